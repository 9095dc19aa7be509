/*
 * Records the GuIds of a set of feed items and the latest PubDate among them, then classifies
 * other items against that record. An item newer than that date is OutOfRange; otherwise it is
 * Exists when its GuId was added and Deleted when not.
 */
using System;
using System.Collections.Generic;

namespace RssFeedTest
{
    public class ExistsInspectorList
    {
        private HashSet<string> InspectionSet;

        public ExistsInspectorList()
        {
            InspectionSet = new HashSet<string>();

            HeadDate = DateTime.MinValue;
        }

        public InspectionResult Inspect(FeedData Data)
        {
            // With nothing added, HeadDate is MinValue, so any later-dated item is OutOfRange.
            if (Data.PubDate > HeadDate)
            {
                return InspectionResult.OutOfRange;
            }
            if(InspectionSet.Contains(Data.GuId))
            {
                return InspectionResult.Exists;
            }
            else
            {
                return InspectionResult.Deleted;
            }
        }

        public void Add(FeedData Data)
        {
            // A GuId that is already present returns at once, so a duplicate never moves HeadDate.
            if (!InspectionSet.Contains(Data.GuId))
            {
                InspectionSet.Add(Data.GuId);
            }
            else
            {
                return;
            }

            if (Data.PubDate > HeadDate)
            {
                HeadDate = Data.PubDate;
            }
        }

        public DateTime HeadDate { get; private set; }

        public void Clear()
        {
            InspectionSet.Clear();
            HeadDate = DateTime.MinValue;
        }
    }
}
