using System;
using System.Windows.Threading;

namespace Evletra.NamaAlert
{
	/// <summary>
	/// アドインを実現するクラスを支援する役割を持つインターフェイスを表す。
	/// </summary>
	public interface IHelper
	{
		/// <summary>
		/// Webブラウザでページを開く。
		/// </summary>
		/// <param name="uri">URI。</param>
		void OpenUri(Uri uri);

		/// <summary>
		/// アドイン向けの<see cref="Dispatcher"/>オブジェクトを取得。
		/// </summary>
		Dispatcher Dispatcher { get; }
	}
}
