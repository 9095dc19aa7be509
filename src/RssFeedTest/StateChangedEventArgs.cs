/*
 * Event arguments that carry one FeedData, which LiveNotificator adds to its on-air queue.
 */
using System;

namespace RssFeedTest
{
    public class StateChangedEventArgs : EventArgs
    {
        public StateChangedEventArgs(FeedData ChangedData)
        {
            this.ChangedData = ChangedData;
        }

        public FeedData ChangedData { get; private set; }

    }
}
