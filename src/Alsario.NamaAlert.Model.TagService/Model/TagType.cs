namespace Alsario.NamaAlert.Model{
    /// <summary>
    /// タグの種類
    /// </summary>
    public enum TagType{
        
        /// <summary>
        /// なし
        /// </summary>
        None = 0,
        
        /// <summary>
        /// 番組から取ったタグ
        /// </summary>
        Caster = 1,

        /// <summary>
        /// Webから取ったタグ
        /// </summary>
        User = 2,

        /// <summary>
        /// 自身のタグ
        /// </summary>
        Self = 3
    }
}
