using System.Collections;
using System.Collections.Generic;

namespace Evletra.NamaAlert
{
	/// <summary>
	/// アドインの設定を司る役割を持つインターフェイスを表す。
	/// </summary>
	public interface ISettings : ICollection
	{
		/// <summary>
		/// 指定したキーに関連付けられている値を取得または設定する。
		/// </summary>
		object this[string key] { get; set; }

		/// <summary>
		/// 全てのキーの一覧。
		/// </summary>
		ICollection<string> Keys { get; }

		/// <summary>
		/// 文字列を追加する。
		/// </summary>
		/// <param name="key">アドインの設定を一意に表すためのキー。</param>
		/// <param name="value">保存する値。</param>
		void Add(string key, string value);

		/// <summary>
		/// 整数値を追加する。
		/// </summary>
		/// <param name="key">アドインの設定を一意に表すためのキー。</param>
		/// <param name="value">保存する値。</param>
		void Add(string key, int value);

		/// <summary>
		/// 真偽値を追加する。
		/// </summary>
		/// <param name="key">アドインの設定を一意に表すためのキー。</param>
		/// <param name="value">保存する値。</param>
		void Add(string key, bool value);

		/// <summary>
		/// 設定を保存する。
		/// </summary>
		void Save();

		/// <summary>
		/// 設定を全て削除する。
		/// </summary>
		void Clear();

		/// <summary>
		/// 値を取り除く。
		/// </summary>
		/// <param name="key">設定を指定するもの。</param>
		/// <returns>取り除いたらTrue。</returns>
		bool Remove(string key);

		/// <summary>
		/// 指定したキーと関連する値が設定に含まれているかを調べる。
		/// </summary>
		/// <param name="key">一意のキー。</param>
		/// <returns>設定が含まれていたらTrue。</returns>
		bool Contains(string key);

		/// <summary>
		/// 指定したキーと関連する値を取得する。
		/// </summary>
		/// <typeparam name="T"><paramref name="value"/>の型。</typeparam>
		/// <param name="key">一意のキー。</param>
		/// <param name="value">(Out)指定したキーと関連する値。</param>
		/// <returns>見つかったらTrue。</returns>
		bool TryGetValue<T>(string key, ref T value);
	}
}
