/*
 * Holds one page of feed results as a list that remembers the feed's reported total and which
 * station kinds have been added. It also computes the newest and oldest start times. Both time
 * properties return null for an empty list.
 */
using System;
using System.Collections.Generic;
using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine.Lists
{
    internal class FeedingLivePrograms : List<LiveProgram>
    {
        public FeedingLivePrograms(int TotalPrograms)
        {
            this.TotalPrograms = TotalPrograms;
        }

        public int TotalPrograms { get; private set; }

        public DateTime? CommunityLiveFastest
        {
            get
            {
                if (Count == 0)
                    return null;
                // The seed is the first item whatever its kind; later items replace it only when
                // they are community programs that start later.
                DateTime Result = this[0].StartDateTime;
                for (int i = 1; i < this.Count; i++)
                    if (Result < this[i].StartDateTime && this[i].Station.Kind == StationKind.Community)
                        Result = this[i].StartDateTime;
                return Result;
            }
        }

        public DateTime? CommunityLiveOldest
        {
            get
            {
                if (Count == 0)
                    return null;
                // Seeded from the first item of any kind; later items replace it only when they
                // are community programs that start earlier.
                DateTime Result = this[0].StartDateTime;
                for (int i = 1; i < this.Count; i++)
                    if (Result > this[i].StartDateTime && this[i].Station.Kind == StationKind.Community)
                        Result = this[i].StartDateTime;
                return Result;
            }
        }
        /// <summary>
        /// 中身があればtrueを返します｡
        /// </summary>
        public bool HasValue
        {
            get
            {
                return this.Count != 0;
            }
        }

        /// <summary>
        /// Set only by this class's Add and never cleared, even when items are removed.
        /// </summary>
        public bool HasCommunity { get; private set; }
        public bool HasChannel { get; private set; }
        public bool HasOfficial { get; private set; }

        /// <summary>
        /// new hides List.Add rather than overriding it, so calls through a List&lt;LiveProgram&gt;
        /// reference, AddRange or Insert skip the flags.
        /// </summary>
        public new void Add(LiveProgram item)
        {
            // Station kinds other than these three add the item without setting any flag.
            switch (item.Station.Kind)
            {
                case StationKind.Channel:
                    HasChannel = true;
                    break;
                case StationKind.Community:
                    HasCommunity = true;
                    break;
                case StationKind.Official:
                    HasOfficial = true;
                    break;
            }
            base.Add(item);
        }
    }
}
