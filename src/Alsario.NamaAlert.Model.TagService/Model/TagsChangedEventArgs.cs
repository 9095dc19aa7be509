/*
 * Carries the station, caster and tags of one change notification. Null arguments are replaced
 * with an empty string or an empty list, so handlers never see null properties.
 */
using System;
using System.Collections.Generic;

namespace Alsario.NamaAlert.Model
{
    /// <summary>
    /// タグが変更されたときに送出されるイベントの引数クラス
    /// </summary>
    public class TagsChangedEventArgs : EventArgs
    {
        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="StationId">要求があった局ID</param>
        /// <param name="Caster">要求があった出演者コード</param>
        /// <param name="Tags">変更後のタグ</param>
        /// <remarks>受け取ったタグはそのまま入れます。</remarks>
        public TagsChangedEventArgs(string StationId,string Caster,IList<TagKind> Tags)
        {
            //involuntary
            if (StationId == null)
            {
                // Null becomes an empty string; any other value, including whitespace, is kept as
                // given.
                this.StationId = "";
            }
            else
            {
                this.StationId = StationId;
            }

            //involuntary
            if (Caster == null)
            {
                this.Caster = "";
            }
            else
            {
                this.Caster = Caster;
            }

            //insert tag
            if (Tags == null)
            {
                // Each instance gets its own empty list, so handlers can enumerate Tags without a
                // null check.
                this.Tags = new List<TagKind>();
            }
            else
            {
                this.Tags = Tags;
            }
        }

        /// <summary>
        /// 出演者
        /// </summary>
        public string Caster { get; private set; }
        
        /// <summary>
        /// 要求があった局ID
        /// </summary>
        public string StationId { get; private set; }

        /// <summary>
        /// タグ
        /// </summary>
        public IList<TagKind> Tags { get; private set; }
    }
}
