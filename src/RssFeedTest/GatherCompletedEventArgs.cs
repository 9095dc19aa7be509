/*
 * Event arguments that carry one ExistsInspectorList, set by the constructor and read-only
 * afterwards.
 */
using System;

namespace RssFeedTest
{
    public class GatherCompletedEventArgs : EventArgs
    {
        public GatherCompletedEventArgs(ExistsInspectorList list)
        {
            InspectionList = list;
        }
        public ExistsInspectorList InspectionList { get; private set; }

    }
}
