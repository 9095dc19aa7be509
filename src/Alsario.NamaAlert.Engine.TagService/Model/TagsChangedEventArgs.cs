/*
 * Carries the station ID, caster and tag list of one tag query answer; the constructor turns a
 * null string into an empty string and a null list into an empty list, so none of the properties
 * is ever null.
 */
using System;
using System.Collections.Generic;

namespace Alsario.NamaAlert.Model
{
    public class TagsChangedEventArgs : EventArgs
    {

        /// <summary>
        /// クラスを初期化します
        /// </summary>
        /// <param name="StationId">放送局IDを設定します｡</param>
        /// <param name="Caster">キャスター名を設定します｡</param>
        /// <param name="Tags">タグのリストを設定します｡</param>
        public TagsChangedEventArgs(string StationId, string Caster, IList<TagModel> Tags)
        {
            if (StationId == null)
            {
                this.StationId = "";
            }
            else
            {
                this.StationId = StationId;
            }


            if (Caster == null)
            {
                this.Caster = "";
            }
            else
            {
                this.Caster = Caster;
            }


            if (Tags == null)
            {
                this.Tags = new List<TagModel>();
            }
            else
            {
                // The caller's list is stored by reference, so later changes to it show through
                // Tags.
                this.Tags = Tags;
            }
        }

        /// <summary>
        /// キャスターの名前を読み取ります
        /// </summary>
        public string Caster
        {
            get;
            private set;
        }


        /// <summary>
        /// 放送局IDを読み込みます｡
        /// </summary>
        public string StationId
        {

            get;
            private set;
        }


        /// <summary>
        /// 条件に一致するタグのリストを返します
        /// </summary>
        public IList<TagModel> Tags{
            get;
            private set;
        }
    }
}
