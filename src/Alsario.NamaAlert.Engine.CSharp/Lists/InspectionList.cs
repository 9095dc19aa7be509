/*
 * Records known programs by Id and tracks the latest start time among community-station programs,
 * then classifies a target program against that state. Add updates both pieces of state. Inspect
 * first treats any target starting at or after that latest time as out of range; otherwise it
 * reports Exists for a known Id and DetectOffAir for an unknown one. Until a community program is
 * added the latest time stays DateTime.MinValue, so every target is out of range.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine.Lists {
    class InspectionList : IInspectionList, IEnumerable<LiveProgram> {

        public InspectionList() {
            ExistsDict_ = new Dictionary<int, LiveProgram>();
            CommunityLatestPubTime = DateTime.MinValue;
        }

        /// <summary>
        /// コミュニティ生放送の（確知されている）最終公開時刻を取得します。
        /// <para>
        /// ここに登録される時刻は、終了した放送の終了時刻である可能性があります。
        /// この判断は登録されてから公式服情報のクロールを一定時間続けて、その時間内に見つけることが出来なければ
        /// 終了した放送であると判定されます。
        /// </para>
        /// </summary>
        public DateTime CommunityLatestPubTime { get; private set; }

        /// <summary>
        /// コミュニティ生放送の調査要求をおこないます。
        /// <para>
        /// 現在、知っている企画放送の最終公開時刻より古い放送で、かつ知らない放送であれば
        /// <see cref="InspectionResult.DetectOffAir"/>を返します。
        /// </para>
        /// </summary>
        public InspectionResult Inspect(LiveProgram InspectionTarget) {
            // 目標とする放送の指定がどちらの場合も判定できるようにしている。
            // あんまりスマートじゃない仕様

            // Start 指定の場合
            if(InspectionTarget.StartDateTime >= CommunityLatestPubTime) {
                // A start time equal to the latest one also counts as out of range.
                return InspectionResult.InspectionOutOfRange;
            }

            // ID 指定の場合
            if(ExistsDict_.ContainsKey(InspectionTarget.Id)) {
                return InspectionResult.Exists;
            }

            return InspectionResult.DetectOffAir;
        }

        /// <summary>
        /// 放送を追加します。
        /// </summary>
        public void Add(LiveProgram item) {
            // もし、追加するものがコミュニティ企画放送でかつその放送開始時刻が
            // 現在登録されている放送の開始時刻より新しければ上書きする
            // 検査の高速化のため。
            if(item.Station.Kind == StationKind.Community && item.StartDateTime > CommunityLatestPubTime) {
                CommunityLatestPubTime = item.StartDateTime;
            }
            // A duplicate Id keeps the program stored first, although the duplicate's start time
            // can still have raised CommunityLatestPubTime above.
            if(!ExistsDict_.ContainsKey(item.Id)) {
                ExistsDict_.Add(item.Id, item);
            }
        }

        public void Add(FeedingLivePrograms List) {
            for(int i = 0; i < List.Count; i++) {
                Add(List[i]);
            }
        }

        // debug
        public System.Collections.Generic.IEnumerator<LiveProgram> GetEnumerator() {
            // Yields the stored programs in the dictionary's enumeration order, which is not
            // guaranteed to be insertion order.
            return ExistsDict_.Select<KeyValuePair<int, LiveProgram>, LiveProgram>(tmp => { return tmp.Value; }).GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
            return GetEnumerator();
        }

        private Dictionary<int, LiveProgram> ExistsDict_;
    }
}
