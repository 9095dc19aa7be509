/*
 * Collects (StationId, Caster) pairs from any thread and hands them out in batches. AddEntry
 * stores each non-blank pair once, using the dictionary only as a set with null values. GetEntry
 * takes the whole batch and empties the store. Both methods lock SyncRoot, so an entry added while
 * a drain is running goes into either that batch or the next one.
 */
using System;
using System.Linq;
using System.Collections.Generic;

namespace Alsario.NamaAlert.Engine.CommunicationControl {
    internal class InteractiveTransactor {
        private readonly object SyncRoot;
        /// <summary>
        /// Only the keys matter; duplicates are decided by LiveInfo's own equality.
        /// </summary>
        private Dictionary<LiveInfo,object> Dict;

        public InteractiveTransactor() {
            SyncRoot = new object();
            Dict = new Dictionary<LiveInfo, object>();
        }

        public void AddEntry(string StationId, string Caster) {
            // Null, empty or whitespace-only values are dropped silently rather than rejected with
            // an exception.
            if(StationId == null || Caster == null || StationId.Trim().Length == 0 || Caster.Trim().Length == 0) {
                return;
            }

            var LiveInfo = new LiveInfo(StationId,Caster);
            lock(SyncRoot) {
                if(Dict.ContainsKey(LiveInfo)) {
                    return;
                } else {
                    Dict.Add(LiveInfo,null);
                }
            }
        }

        /// <summary>
        /// Drains the store: returns null when nothing is pending, otherwise one GetParameter per
        /// stored pair, and leaves the store empty.
        /// </summary>
        public TagServer.GetParameter[] GetEntry() {
            lock(SyncRoot) {
                if(Dict.Count == 0) {
                    return null;
                }
                var Result = (from tmp in this.Dict select
                        new TagServer.GetParameter() {
                            StationId = tmp.Key.StationId,
                            Caster = tmp.Key.Caster
                        }
                    ).ToArray();
                // Clearing inside the same lock as the copy means no entry added in between can be
                // lost.
                this.Dict.Clear();
                return Result;
            }
        }
    }
}
