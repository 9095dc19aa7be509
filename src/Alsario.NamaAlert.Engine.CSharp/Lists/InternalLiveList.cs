/*
 * Keeps the set of live programs currently believed on air, keyed by program Id, and turns each
 * inspection into state-change events sent through the owning LiveProgramNotification. Feed
 * results enter through the FeedingLivePrograms overload of Inspect, which adds new programs and
 * reports what share was already known. The IInspectionList overload drops programs judged off air
 * several times in a row. The parameterless Inspect evicts, without events, programs that started
 * long before the newest one. Each entry's ValuePair carries a miss counter that Increment raises
 * and Reset clears, so removal waits for repeated misses, and every change to Dict_ happens under
 * SyncRoot_.
 */
using System;

using System.Collections.Generic;
using System.Xml.XPath;

using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine.Lists
{
    /// <summary>
    /// [LiveNotification]内部で保持するリストです。
    /// </summary>
    internal sealed class InternalLiveList
    {
        /// <summary>
        /// 各番組ごとの監視用補助クラスです。  
        /// <para>
        /// 変化フラグを設定することにより、番組が監視対象から下取られた直後数回の監視で
        /// その番組情報の更新がなかったとしても監視対象から除外しないようにします。
        /// </para>
        /// また、途中参加時の重複イベント発生フラグの保持も行っています。
        /// </summary>
        private class ValuePair
        {
            /// <summary>
            /// Set by Increment and cleared by the next Reset, so one Reset after a miss keeps the
            /// count instead of zeroing it.
            /// </summary>
            private bool OpFlag_;

            public ValuePair(LiveProgram program) : this(program, false) { }

            /// <summary>
            /// IsInject marks entries added through AddProgram with the inject flag; the feed
            /// overload of Inspect clears it on the first re-sighting instead of counting that
            /// sighting as already known.
            /// </summary>
            public ValuePair(LiveProgram program, bool IsInject)
            {
                Program = program;
                Count = 0;
                OpFlag_ = false;
                this.IsInject = IsInject;
            }
            /// <summary>
            /// 担当している生放送番組が途中参加時、監視プログラム起動時のヒット分である場合
            /// trueになるプロパティです。  
            /// このプロパティがfalseの場合はClosed後の初回オンエア。
            /// </summary>
            public bool IsInject { get; set; }

            public LiveProgram Program { get; private set; }
            /// <summary>
            /// Number of misses recorded by Increment; the inspections compare it with Limit, and
            /// it only drops back to zero through Reset.
            /// </summary>
            public int Count { get; private set; }

            public void Increment()
            {
                Count++;
                OpFlag_ = true;
            }
            /// <summary>
            /// 番組に動きがあったかどうか判定し、必要な場合は生存回数をリセットするメソッドです。
            /// </summary>
            public void Reset()
            {
                if (OpFlag_)
                {
                    OpFlag_ = false;
                    return;
                }
                // Reached only when no Increment happened since the last Reset, so a program seen
                // again starts its miss count from zero. A single Reset after an Increment only
                // clears the flag and keeps the count.
                Count = 0;
            }
        }

        /// <summary>
        /// Miss threshold: the IInspectionList overload of Inspect removes a program once Count
        /// reaches 2, the parameterless overload only once Count exceeds 2.
        /// </summary>
        private const int Limit = 2;
        private Dictionary<int, ValuePair> Dict_;
        private readonly object SyncRoot_ = new object();

        /// <summary>
        /// StateChangedイベントの発生イベントが処理中の番組を [LiveNotification]本体に教えるために保持します。
        /// </summary>
        public LiveProgramNotification Parent { get; private set; }
        /// <summary>
        /// [コミュニティ]の監視している生放送の最終発見時刻です。  
        /// 副作用を防ぐため通常生放送のタイムシフト情報の更新がされてもこのオブジェクトには変更は反映されません。  
        /// Inspectionメソッドで結果が取得できます。
        /// </summary>
        public DateTime CommunityFastestTime { get; private set; }

        public InternalLiveList(LiveProgramNotification Parent)
        {
            Dict_ = new Dictionary<int, ValuePair>();
            CommunityFastestTime = DateTime.MinValue;
            this.Parent = Parent;
        }

        /// <summary>
        /// Applies one feed result: known programs yield Exists events and a Reset, unknown ones
        /// are inserted with a DetectOnAir event and may raise CommunityFastestTime. Returns the
        /// share of target programs that were already known and not freshly injected, e.g. 9 of 10
        /// gives 0.9; an empty target returns 0 without dividing.
        /// </summary>
        public double Inspect(FeedingLivePrograms InspectionTarget)
        {
            var IncomeEvent = new List<StateChangedEventArgs>();
            var ReInspected = new List<StateChangedEventArgs>();
            int count_all = 0, count_flag = 0, i;
            ValuePair value;
            lock (SyncRoot_)
            {
                for (i = 0; i < InspectionTarget.Count; i++)
                {
                    if (Dict_.ContainsKey(InspectionTarget[i].Id))
                    {
                        value = Dict_[InspectionTarget[i].Id];
                        // An injected entry is left out of the known share on its first sighting
                        // here; clearing the flag lets later sightings count.
                        if (!value.IsInject) { count_flag++; }
                        else
                        {
                            value.IsInject = false;
                        }
                        ReInspected.Add(new StateChangedEventArgs(InspectionResult.Exists, InspectionTarget[i]));
                        // Zeroes the miss count unless Increment ran since the last Reset, in
                        // which case only the flag is cleared.
                        Dict_[InspectionTarget[i].Id].Reset();
                    }
                    else
                    {
                        // 挿入処理
                        Dict_.Add(InspectionTarget[i].Id, new ValuePair(InspectionTarget[i]));
                        IncomeEvent.Add(new StateChangedEventArgs(InspectionResult.DetectOnAir, InspectionTarget[i]));
                        // Keeps the latest start time seen, not the earliest; the parameterless
                        // Inspect measures its cutoff from this value.
                        if (CommunityFastestTime < InspectionTarget[i].StartDateTime)
                        {
                            CommunityFastestTime = InspectionTarget[i].StartDateTime;
                        }
                    }
                    count_all++;
                }
            }
            // Events are sent after the lock is released and only when something new arrived: the
            // new programs go out before the Exists events for known ones, and a round with no new
            // program sends nothing.
            if (IncomeEvent.Count != 0)
            {
                Parent.SendStateChanged(IncomeEvent);
                Parent.SendStateChanged(ReInspected);
            }

            if(count_flag == 0) { return 0.0; }
            return ((double)count_flag) / ((double)count_all);
        }

        public int Count
        {
            get { return Dict_.Count; }
        }

        // 通常生放送版
        public void Inspect(IInspectionList InspectionTarget)
        {
            // Applies an off-air check: each held program is judged by the target, and a
            // DetectOffAir verdict either removes it (Count already at Limit) or records a miss.
            // E.g. three DetectOffAir verdicts in a row take Count from 0 to 1, then 1 to 2, then
            // remove it with an event; any other verdict in between leaves the flag unset, so the
            // closing Reset returns Count to 0.
            lock (SyncRoot_)
            {
                var EventArgList = new List<StateChangedEventArgs>();
                foreach (var data in Dict_)
                {
                    InspectionResult status = InspectionTarget.Inspect(data.Value.Program);
                    if (status == InspectionResult.DetectOffAir)
                    {
                        if (data.Value.Count >= Limit)
                        {
                            EventArgList.Add(new StateChangedEventArgs(InspectionResult.DetectOffAir, data.Value.Program));
                        }
                        else
                        {
                            data.Value.Increment();
                        }
                    }
                }
                // Removal waits until the enumeration ends, because changing a Dictionary while
                // enumerating it makes the enumerator throw.
                for (int i = 0; i < EventArgList.Count; i++)
                {
                    Dict_.Remove(EventArgList[i].Program.Id);
                }

                // Every program in the target is then reported in the same list as the removals,
                // Exists if held and DetectOnAir if inserted now; insertion here leaves
                // CommunityFastestTime unchanged.
                foreach (var program in InspectionTarget)
                {
                    if (Dict_.ContainsKey(program.Id))
                    {
                        EventArgList.Add(
                            new StateChangedEventArgs(InspectionResult.Exists, program)
                        );
                    }
                    else
                    {
                        // 挿入処理
                        Dict_.Add(program.Id, new ValuePair(program));
                        EventArgList.Add(
                            new StateChangedEventArgs(InspectionResult.DetectOnAir, program)
                        );
                    }
                }

                // 送信処理
                if (EventArgList.Count != 0)
                {
                    // Sent while SyncRoot_ is still held.
                    Parent.SendStateChanged(EventArgList);
                }
                // Resetting every entry after the pass keeps the counts of programs that just
                // missed and zeroes those that did not.
                foreach (var item in Dict_.Values)
                {
                    item.Reset();
                }
            }
        }

        /// <summary>
        /// 指定された番組情報を監視対象に追加します。  
        ///  既に追加されていた番組情報だった場合は何もせずにfalseを返します。
        /// </summary>
        /// <param name="Program">監視対象に追加したい番組情報</param>
        /// <returns>
        /// 追加処理に成功した場合はtrue。  
        /// 指定の番組が追加済みの為に処理ができなかった場合はfalse。
        /// </returns>
        public bool AddProgram(LiveProgram Program, bool injectFlag)
        {
            // injectFlag is stored on the new entry; a duplicate Id leaves the existing entry, its
            // counter and CommunityFastestTime untouched.
            lock (SyncRoot_)
            {
                if (Dict_.ContainsKey(Program.Id))
                {
                    return false;
                }
                Dict_.Add(Program.Id, new ValuePair(Program, injectFlag));
                if (CommunityFastestTime < Program.StartDateTime)
                {
                    CommunityFastestTime = Program.StartDateTime;
                }
                return true;
            }
        }

        /// <summary>
        /// 時間的に次の放送予約が可能になっている場合にもオンエアリストに残っているプログラム一掃する
        ///  信頼性向上の為一分少ない時間で計算しています。
        /// </summary>
        internal void Inspect()
        {
            // Evicts without sending events; MinValue means no program has been added yet. The
            // cutoff is 31 minutes before the latest start time: a latest start of 12:00 gives
            // 11:29, so a channel program started at 11:00 goes at once, while any other needs
            // Count above Limit and from Count 0 is removed on the fourth call unless a Reset
            // zeroes it in between.
            DateTime communityMinTime = CommunityFastestTime;
            if (communityMinTime == DateTime.MinValue)
            {
                return;
            }
            communityMinTime -= new TimeSpan(0, 31, 0);
            List<int> RemoveList = new List<int>();
            lock (SyncRoot_)
            {
                foreach (var pair in Dict_)
                {
                    if (pair.Value.Program.StartDateTime < communityMinTime)
                    {
                        if (pair.Value.Program.Station.Kind == StationKind.Channel)
                        {
                            RemoveList.Add(pair.Key);
                        }
                        else if (pair.Value.Count > Limit)
                        {
                            RemoveList.Add(pair.Key);
                        }
                        else
                        {
                            pair.Value.Increment();
                        }
                    }
                }
                for (int i = 0; i < RemoveList.Count; i++)
                {
                    Dict_.Remove(RemoveList[i]);
                }
            }
        }
    }
}
