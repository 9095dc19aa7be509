using System;

namespace Alsario.NamaAlert.Engine.TagService
{
    /// <summary>
    /// トークンの型
    /// </summary>
    enum TokenType
    {
        /// <summary>
        /// 未定義
        /// </summary>
        NotAvailable,
        /// <summary>
        /// 文字列
        /// </summary>
        String,
        /// <summary>
        /// 左かっこ
        /// </summary>
        LeftBracket,
        /// <summary>
        /// 右かっこ
        /// </summary>
        RightBracket,
        /// <summary>
        /// 改行
        /// </summary>
        LineBreak,
        /// <summary>
        /// ファイル終端子
        /// </summary>
        EOF
    }
}
