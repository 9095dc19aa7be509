namespace Alsario.NamaAlert.Engine.TagService
{
    /// <summary>
    /// パース要素の型
    /// </summary>
    enum ParseElementType
    {
        /// <summary>
        /// 不正な要素
        /// </summary>
        Irregular,
        /// <summary>
        /// タグ
        /// </summary>
        Tag,
        /// <summary>
        /// 文
        /// </summary>
        Sentence,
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
