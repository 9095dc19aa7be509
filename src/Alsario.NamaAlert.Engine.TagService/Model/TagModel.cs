/*
 * Holds one tag's text and kind, set only in the constructor; OneWayTransactor forwards only
 * User-kind tags whose text is not blank.
 */
using System;

namespace Alsario.NamaAlert.Model
{
    public class TagModel
    {
        public TagModel(String value, TagKind kind)
        {
            Value = value;
            Kind = kind;
        }

        /// <summary>
        /// タグの値
        /// </summary>
        public String Value { get; private set; }
        /// <summary>
        /// タグの属性
        /// </summary>
        public TagKind Kind { get; private set; }
    }
}
