/*
 * Holds one alert passed between add-ins as plain get/set fields: the live program, the alert kind
 * and an untyped tag, none checked.
 */
using Evletra.NicoVideo.LiveStreaming;
using System;

namespace Evletra.NamaAlert
{
	/// <summary>
	/// アラート情報を表す。
	/// </summary>
	public class Message
	{
		private LiveProgram _LiveProgram;
		/// <summary>
		/// Stays MessageType.None until a caller sets it.
		/// </summary>
		private MessageType _Type;
		/// <summary>
		/// Never read or interpreted by this class.
		/// </summary>
		private object _Tag;

		/// <summary>
		/// 生放送情報を取得または設定する。
		/// </summary>
		public LiveProgram LiveProgram
		{
			get { return this._LiveProgram; }
			set { this._LiveProgram = value; }
		}

		/// <summary>
		/// アラートの種類を取得または設定する。
		/// </summary>
		public MessageType Type
		{
			get { return this._Type; }
			set { this._Type = value; }
		}

		/// <summary>
		/// オブジェクトを取得または設定する。
		/// </summary>
		public object Tag
		{
			get { return this._Tag; }
			set { this._Tag = value; }
		}
	}
}
