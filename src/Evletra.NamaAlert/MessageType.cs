namespace Evletra.NamaAlert
{
	/// <summary>
	/// アラート情報の種類。
	/// </summary>
	public enum MessageType
	{
		/// <summary>
		/// 不明な種類。
		/// </summary>
		None,

		/// <summary>
		/// アラート通知用。
		/// </summary>
		Alert,

		/// <summary>
		/// コメントでやりとりする用。
		/// </summary>
		Communication,
	}
}
