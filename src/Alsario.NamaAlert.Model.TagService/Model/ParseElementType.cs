namespace Alsario.NamaAlert.Model
{
    /// <summary>
    /// エレメントの種類
    /// </summary>
    internal enum ParseElementType
    {
        /// <summary>
        /// 判別不能
        /// </summary>
        Irregular = 0,

        /// <summary>
        /// タグ
        /// </summary>
        Tag = 1,

        /// <summary>
        /// 文例
        /// </summary>
        Sentence = 2,

        /// <summary>
        /// 行終了
        /// </summary>
        LineBreak = 3,

        /// <summary>
        /// すべて解析完了した
        /// </summary>
        EOF = 4
    }
}
