namespace Alsario.NamaAlert.Model
{
    /// <summary>
    /// タグの属性
    /// </summary>
    public enum TagKind
    {
        /// <summary>
        /// 巣
        /// </summary>
        None,
        /// <summary>
        /// 放送主冒頭のタグ
        /// </summary>
        Caster,
        /// <summary>
        /// アンケートコーナー室外のタグ
        /// </summary>
        User,
        /// <summary>
        /// 自分のコーナータグ
        /// </summary>
        Self
    }
}
