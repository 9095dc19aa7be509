namespace Evletra.NamaAlert
{
	/// <summary>
	/// アラートコメントを出力するアドインを実現するクラスが実装するインターフェイスを表す。
	/// </summary>
	public interface IDestinationAddIn : IAddIn
	{
		/// <summary>
		/// <see cref="Message"/>のイベントを処理する。
		/// </summary>
		PostMessageCallback PostMessage { get; set; }

		/// <summary>
		/// <see cref="Message"/>を受信する。
		/// </summary>
		/// <param name="sourceAddIn">アラートコメントを送ってきたアドイン。</param>
		/// <param name="message">アラートコメント送信に使うクラス</param>
		void ReceiveMessage(IAddIn sourceAddIn, Message message);

		/// <summary>
		/// <see cref="Log"/>のイベントを処理する。
		/// </summary>
		void WriteLog(IAddIn sourceAddIn, Log log);
	}
}
