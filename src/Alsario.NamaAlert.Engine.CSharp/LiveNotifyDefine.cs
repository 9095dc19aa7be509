/*
 * Shared constants for retry limits, paging and delays, plus enumerations for crawling mode and
 * status. It also defines event arguments that pair an InspectionResult with its program.
 */
using System;
using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine
{
    #region Define

    internal static class Define
    {
        /// <summary>
        /// InternalRetryLimit bounds XML repair passes (11 repairs); ExternalRetryLimit bounds
        /// retries after the first attempt.
        /// </summary>
        public const int InternalRetryLimit = 10;
        public const int ExternalRetryLimit = 3;
        /// <summary>
        /// Page numbers reaching this value throw, so feeds are read up to page 99.
        /// </summary>
        public const int RssFeedLimit = 100;
        /// <summary>
        /// -1 marks an unknown page size, page number or program count.
        /// </summary>
        public const int InvalidValue = -1;
        /// <summary>
        /// Three-second sleep between retry attempts.
        /// </summary>
        public static readonly TimeSpan InternalRetryDelay = new TimeSpan(0, 0, 3);
        public static readonly TimeSpan RoutineDelay = new TimeSpan(0, 0, 0, 0, 10);
    }
    #endregion Define

    #region CrawlingMode
    public enum CrawlingMode
    {
        Normal = 0,
        NormalWithoutClosedNotification = 1,
        Sleep = 2,
    }
    #endregion CrawlingMode

    #region StatusType
    public enum StatusType : byte
    {
        Local = 0,
        Sync = 1,
        RecentError = 2,
    }
    #endregion StatusType

    #region StateChangedEventArgs
    internal class StateChangedEventArgs : EventArgs
    {
        public StateChangedEventArgs(InspectionResult State, LiveProgram Program)
        {
            this.State = State;
            this.Program = Program;
        }
        public InspectionResult State { get; private set; }
        public LiveProgram Program { get; private set; }
    }
    #endregion StateChangedEventArgs
}
