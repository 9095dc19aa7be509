using System;

namespace Alsario.NamaAlert.Engine.TagService
{
    /// <summary>
    /// パース要素
    /// </summary>
    class ParseElement
    {
        /// <summary>
        /// パース要素を初期化します
        /// </summary>
        /// <param name="Value">パース要素の値</param>
        /// <param name="Type">パース要素の型</param>
        public ParseElement(String Value, ParseElementType Type)
        {
            // Value may be null (EOF) or empty (a tag with nothing between brackets), so consumers
            // should check Type before using it.
            this.Value = Value;
            this.Type = Type;
        }

        /// <summary>
        /// パース要素の型を取得します
        /// </summary>
        public ParseElementType Type { get; private set; }

        /// <summary>
        /// パース要素の値を取得します
        /// ただしパース要素の型によっては
        /// 値はnull
        /// </summary>
        public String Value { get; private set; }
    }
}
