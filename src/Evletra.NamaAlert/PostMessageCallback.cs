namespace Evletra.NamaAlert
{
	/// <summary>
	/// <see cref="ISourceAddIn.PostMessage"/>で使うイベントハンドラを表す。
	/// </summary>
	/// <param name="sourceAddIn">アラートつぶやきを送ってきたアドイン。</param>
	/// <param name="message">アラートつぶやき送信に使うクラス。</param>
	public delegate void PostMessageCallback(IAddIn sourceAddIn, Message message);
}
