namespace Evletra.NamaAlert
{
	/// <summary>
	/// 通知ログの種類。
	/// </summary>
	public enum LogType
	{
		/// <summary>
		/// 不明な種類。
		/// </summary>
		None,

		/// <summary>
		/// 情報。
		/// </summary>
		Information,

		/// <summary>
		/// 詳細。
		/// </summary>
		Verbose,

		/// <summary>
		/// 警告。
		/// </summary>
		Warning,

		/// <summary>
		/// エラー。
		/// </summary>
		Error,
	}
}
