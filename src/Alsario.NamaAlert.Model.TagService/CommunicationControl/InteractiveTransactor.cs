/*
 * Queues station and caster pairs for a later tag query and hands them out in one batch. AddEntry
 * ignores null or blank input and pairs already queued. GetEntry turns every queued pair into a
 * GetParameter, empties the queue, and returns null when nothing is queued. Both methods take
 * SyncRoot, so a pair added during a drain lands in the next batch.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using TagServer = Alsario.NamaAlert.Model.TagServer;

namespace Alsario.NamaAlert.CommunicationControl
{
    internal class InteractiveTransactor {

        //sync object
        private readonly object SyncRoot;

        //Collection
        private Dictionary<LiveInfo, object> Dict;

        //constructor
        public InteractiveTransactor()
        {
            //initialize
            SyncRoot = new object();
            Dict = new Dictionary<LiveInfo, object>();
        }

        public void AddEntry(string StationId, string Caster)
        {
            //checking
            if (StationId == null || Caster == null
                || StationId.Trim().Length == 0 || Caster.Trim().Length == 0)
            {
                return;
            }
            // The dictionary's key comparison for LiveInfo decides what counts as a duplicate.
            // Every stored value is null, so the dictionary serves as a set of pairs.
            LiveInfo Info = new LiveInfo(StationId, Caster);


            lock (SyncRoot)
            {

                //is containd
                if (Dict.ContainsKey(Info))
                {
                    //contains this key
                    return;
                }
                //is not containd
                Dict.Add(Info, null);
            }//lock
        }

        public TagServer.GetParameter[] GetEntry()
        {
            lock (SyncRoot)
            {
                //is any entry
                if (Dict.Count==0)
                {
                    //empty
                    return null;
                }
                //has entry
                TagServer.GetParameter[] ret =
                    (from tmp in Dict
                     select new TagServer.GetParameter()
                     {
                         StationId = tmp.Key.StationId,
                         Caster = tmp.Key.Caster
                     }).ToArray();
                // The queue is cleared inside the same lock that built the array, so each pair is
                // returned by exactly one call.
                Dict.Clear();

                return ret;
            }//lock
        }
    }
}
