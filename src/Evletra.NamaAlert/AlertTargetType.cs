namespace Evletra.NamaAlert
{
	/// <summary>
	/// アラート対象の種類。
	/// </summary>
	public enum AlertTargetType
	{
		/// <summary>
		/// 不明な種類。
		/// </summary>
		None,

		/// <summary>
		/// ニコニコ生放送公式生放送。
		/// </summary>
		Official,

		/// <summary>
		/// 生放送チャンネル。
		/// </summary>
		Channel,

		/// <summary>
		/// 生放送コミュニティ。
		/// </summary>
		Community,

		/// <summary>
		/// ニコニコユーザー。
		/// </summary>
		User,

		/// <summary>
		/// Ustream字幕放送。
		/// </summary>
		Ustream,

		/// <summary>
		/// Stickam。
		/// </summary>
		Stickam,

		/// <summary>
		/// キーワード。
		/// </summary>
		Keyword,
	}
}
