using System;

namespace Evletra.NamaAlert
{
	/// <summary>
	/// アラートログ情報を表す。
	/// </summary>
	public class Log
	{
		/// <summary>
		/// Fields start at defaults: Type is LogType.None and Text is null until set.
		/// </summary>
		private LogType _Type;
		private string _Text;

		/// <summary>
		/// アラートログの種類を取得または設定する。
		/// </summary>
		public LogType Type
		{
			get { return this._Type; }
			set { this._Type = value; }
		}

		/// <summary>
		/// アラートログの文字列を取得または設定する。
		/// </summary>
		public string Text
		{
			get { return this._Text; }
			set { this._Text = value; }
		}
	}
}
