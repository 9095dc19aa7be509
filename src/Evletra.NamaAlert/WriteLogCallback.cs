namespace Evletra.NamaAlert
{
	/// <summary>
	/// <see cref="ISourceAddIn.WriteLog"/>で使うイベントハンドラを表す。
	/// </summary>
	/// <param name="sourceAddIn">アラートログを送ってきたアドイン。</param>
	/// <param name="log">アラートログ送信に使うクラス</param>
	public delegate void WriteLogCallback(IAddIn sourceAddIn, Log log);
}
