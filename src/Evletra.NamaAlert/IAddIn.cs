using System;
using System.Windows.Controls;

namespace Evletra.NamaAlert
{
	/// <summary>
	/// アドインを実現するクラスが実装するインターフェイスを表す。
	/// </summary>
	public interface IAddIn
	{
		/// <summary>
		/// アドインが切断されたイベント。
		/// </summary>
		event EventHandler<EventArgs> Deactivated;

		/// <summary>
		/// アドインを初期化する。
		/// </summary>
		/// <param name="settings">アドインの設定情報。</param>
		/// <param name="helper">アドインを支援する情報。</param>
		void Initialize(ISettings settings, IHelper helper);

		/// <summary>
		/// アドインを有効化する。
		/// </summary>
		void Activate();

		/// <summary>
		/// アドインを無効化する。
		/// </summary>
		void Deactivate();

		/// <summary>
		/// アラートコメント表示のコントロールを取得。
		/// </summary>
		/// <param name="message">アラート情報。</param>
		/// <returns>
		/// アラートコメント表示のコントロール。
		/// </returns>
		Control GetContentControl(Message message);

		/// <summary>
		/// 設定コントロールを取得。
		/// </summary>
		/// <returns>
		/// 設定コントロール。
		/// </returns>
		Control GetSettingControl();

		/// <summary>
		/// サイドバーに表示するコントロールを取得。
		/// </summary>
		/// <returns>
		/// サイドバーに表示するコントロール。
		/// </returns>
		Control GetSidebarControl();
	}
}
