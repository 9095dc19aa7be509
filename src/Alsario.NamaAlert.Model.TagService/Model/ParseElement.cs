using System;

namespace Alsario.NamaAlert.Model{
    /// <summary>
    /// パーサが認識するエレメント
    /// </summary>
    internal class ParseElement{

        //constructor
        public ParseElement(string Value, ParseElementType Type)
        {
            // Value may be null, as for the end-of-source element.
            this.Value = Value;
            this.Type = Type;
        }


        //properties

        /// <summary>
        /// 種類
        /// </summary>
        public ParseElementType Type { get; private set; }

        /// <summary>
        /// 値
        /// </summary>
        public string Value{ get; private set; }
    }
}
