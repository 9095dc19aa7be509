namespace Evletra.NamaAlert
{
	/// <summary>
	/// アラートコメントを発生させるアドインを実現するクラスが実装するインターフェイスを表す。
	/// </summary>
	public interface ISourceAddIn : IAddIn
	{
		/// <summary>
		/// <see cref="Message"/>のイベントを処理する。
		/// </summary>
		PostMessageCallback PostMessage { get; set; }

		/// <summary>
		/// <see cref="Log"/>のイベントを処理する。
		/// </summary>
		WriteLogCallback WriteLog { get; set; }
	}
}
