using System;

namespace Alsario.NamaAlert.Model
{
    /// <summary>
    /// 字句解析機構のトークン分類
    /// </summary>
    internal enum TokenType
    {
        /// <summary>
        /// 不明
        /// </summary>
        NotAvailable,

        /// <summary>
        /// 文字列
        /// </summary>
        String,

        /// <summary>
        /// 左括弧
        /// </summary>
        LeftBracket,
        
        /// <summary>
        /// 右括弧
        /// </summary>
        RightBracket,

        /// <summary>
        /// 行終了
        /// </summary>
        LineBreak,
        
        /// <summary>
        /// 終端文字
        /// </summary>
        EOF
    }
}
