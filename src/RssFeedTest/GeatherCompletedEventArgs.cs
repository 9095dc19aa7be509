using System;

namespace RssFeedTest
{
    /// <summary>
    /// Carries the inspection list produced by one snapshot pass.
    /// </summary>
    public class GeatherCompletedEventArgs : EventArgs
    {
        public GeatherCompletedEventArgs(ExistsInspectorList list)
        {
            InspectionList = list;
        }
        public ExistsInspectorList InspectionList { get; private set; }

    }
}
