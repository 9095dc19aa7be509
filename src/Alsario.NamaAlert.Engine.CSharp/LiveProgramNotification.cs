/*
 * Runs live-program monitoring on one background thread and forwards the list's state-change
 * events to LiveNotification. The constructor wires a feeder, an InternalLiveList and two builders
 * that share them; Start, which takes effect only once, sets the mode, preloads programs and
 * launches the worker. Each worker cycle snapshots mode, interval and base URI under
 * ModeSyncRoot_, waits on Gate_, runs the on-air crawl, waits again and then runs the step the
 * mode selects. ChangeCrawlingMode and the BaseUri setter change that shared state from other
 * threads, and Dispose ends the loop.
 */
using System;

using System.Collections.Generic;
using System.Threading;


using Alsario.NamaAlert.Model;
using Alsario.NamaAlert.Engine.Feeder;
using Alsario.NamaAlert.Engine.Inspector;
using Alsario.NamaAlert.Engine.Lists;

namespace Alsario.NamaAlert.Engine
{
    /// <summary>
    /// 生放送のオンエア監視を行うクラスです。
    /// </summary>
    internal class LiveProgramNotification : IDisposable
    {
        private NicoLiveLiveInfoFeeder Feeder_;
        /// <summary>
        /// 生主の生放送(チャンネル生放送含む)のオンエアリストを扱うフィルターです。
        /// </summary>
        private OnAirListBuilder OnAirDetector_;
        /// <summary>
        /// 適当に保持しているリストを放送開始順に並べるためのフィルターです。
        /// </summary>
        private InspectionListBuilder Inspection_;
        /// <summary>
        /// 通知元
        /// </summary>
        private LiveNotification Parent_;
        /// <summary>
        /// オンエアリストを保持するクラス
        /// </summary>
        private InternalLiveList LiveList_;

        private Thread Worker_;
        private ThreadStart threadProcess_;
        private AutoResetEvent Gate_;

        /// <summary>
        /// Guards CrawlingMode_, Interval_, IsStarted_ and BaseUriFormat_ between callers and the
        /// worker thread.
        /// </summary>
        private readonly object ModeSyncRoot_ = new object();
        private CrawlingMode CrawlingMode_;
        private TimeSpan Interval_;

        private bool IsStarted_;
        /// <summary>
        /// Volatile so the worker sees the write made by Dispose without taking a lock.
        /// </summary>
        private volatile bool IsDisposed_;
        private string BaseUriFormat_;

        /// <summary>
        /// Subscriptions go straight to OnAirDetector_, so this class never raises the event
        /// itself.
        /// </summary>
        public event EventHandler FirstCrawlingCompleted
        {
            add
            {
                OnAirDetector_.FirstCrawlingCompleted += value;
            }
            remove
            {
                OnAirDetector_.FirstCrawlingCompleted -= value;
            }
        }

        /// <summary>
        /// 通常監視を開始します。
        /// </summary>
        public void Start()
        {
            Start(CrawlingMode.Normal);
        }
        /// <summary>
        /// 変化監視を開始します。
        /// </summary>
        /// <param name="mode">開始モード。</param>
        public void Start(CrawlingMode mode)
        {
            Start(mode, null, true);
        }
        /// <summary>
        /// 監視情報を指定して監視を開始します。
        /// </summary>
        /// <param name="mode">開始モード。</param>
        /// <param name="programList">あらかじめ取得した情報。これを</param>
        public void Start(CrawlingMode mode, IList<LiveProgram> programList, bool crawlAllPages)
        {
            // Only the first call has an effect, since a Thread can be started once; later calls
            // return before touching the list or mode. Preloaded programs are added without the
            // inject flag, unlike AddProgram, and Ids already held are skipped by the list.
            int i;
            lock (ModeSyncRoot_)
            {
                if (IsStarted_) { return; }
                // ChangeCrawlingMode takes ModeSyncRoot_ again, which a Monitor allows on the
                // thread that already holds it.
                ChangeCrawlingMode(mode);
                if (programList != null)
                {
                    for (i = 0; i < programList.Count; i++)
                    {
                        LiveList_.AddProgram(programList[i], false);
                    }
                }
                if (!crawlAllPages)
                {
                    OnAirDetector_.RepressionReInitialize();
                }
                Worker_.Start();
                IsStarted_ = true;
            }
        }
        /// <summary>
        /// 通常監視を指定した値を元に開始します。
        /// </summary>
        /// <param name="programList">事前に生放送の情報を指定します。</param>
        public void Start(IList<LiveProgram> programList)
        {
            Start(CrawlingMode.Normal, programList, true);
        }
        /// <summary>
        /// 通常監視を指定した値を元に開始します。
        /// </summary>
        /// <param name="programList">事前に生放送の情報を指定します。</param>
        /// <param name="crawlAllPages">事前の生放送情報を先に基準となるRSSから取得するかを表します。</param>
        public void Start(IList<LiveProgram> programList, bool crawlAllPages)
        {
            Start(CrawlingMode.Normal, programList, crawlAllPages);
        }
        /// <summary>
        /// 通常監視を指定した値を元に開始します。
        /// </summary>
        /// <param name="mode">開始モード。</param>
        /// <param name="programList">事前に生放送の情報を指定します。</param>
        public void Start(CrawlingMode mode, IList<LiveProgram> programList)
        {
            Start(mode, programList, true);
        }

        public bool AddProgram(LiveProgram Program)
        {
            // Marks the program as injected, so its first re-sighting in a feed inspection is left
            // out of the known share; returns false for an Id already held. Also usable before
            // Start.
            return LiveList_.AddProgram(Program, true);
        }

        /// <summary>
        /// The worker thread is created here but started only by Start. Gate_ starts signaled, so
        /// the worker's first wait returns at once and the first crawl runs without delay; as a
        /// background thread the worker does not keep the process alive.
        /// </summary>
        public LiveProgramNotification(LiveNotification parent, string baseUri, string userAgent)
        {
            Parent_ = parent;
            Feeder_ = new NicoLiveLiveInfoFeeder(baseUri, userAgent);
            BaseUriFormat_ = baseUri;
            LiveList_ = new InternalLiveList(this);
            OnAirDetector_ = new OnAirListBuilder(
                0,
                0.9,
                LiveList_, Feeder_
            );
            Inspection_ = new InspectionListBuilder(
                1,
                LiveList_, Feeder_
            );
            threadProcess_ = new ThreadStart(ThreadProc);
            Gate_ = new AutoResetEvent(true);
            Worker_ = new Thread(threadProcess_);
            Worker_.Name = "LiveNotificatorWorker";
            Worker_.IsBackground = true;
            CrawlingMode_ = CrawlingMode.Normal;
            Interval_ = DefaultInterval;
            IsStarted_ = false;
            CurrentProgramCount = Define.InvalidValue;
        }

        
        private static readonly TimeSpan ErrorDelay = new TimeSpan(0, 1, 0);
        /// <summary>
        /// Restored by ChangeCrawlingMode whenever the mode is anything other than Sleep.
        /// </summary>
        private static readonly TimeSpan DefaultInterval = new TimeSpan(0, 0, 20);

        private void ThreadProc()
        {
            try
            {
                while (!IsDisposed_)
                {
                    CrawlingMode CrawlingMode;
                    TimeSpan Interval;
                    lock (ModeSyncRoot_)
                    {
                        // These copies stay fixed for the whole cycle, so a mode or interval
                        // change takes effect at the next cycle, apart from the wake-up through
                        // Gate_.
                        CrawlingMode = CrawlingMode_;
                        Interval = Interval_;
                        // A BaseUri set from another thread reaches the feeder here, at the start
                        // of the next cycle.
                        if (Feeder_.BaseUri != BaseUriFormat_)
                        {
                            Feeder_.ChangeURL(BaseUriFormat_);
                        }
                    }

                    // Gate_ is an AutoResetEvent: a single Set releases one wait and resets
                    // itself, so a Set made during the crawl shortens only the following wait.
                    Gate_.WaitOne(Interval, false);
                    if (CrawlingMode != CrawlingMode.Sleep)
                    {
                        try
                        {
                            // In Normal mode this count is overwritten by Inspection_.Routine
                            // later in the same cycle.
                            CurrentProgramCount = OnAirDetector_.RoutineWork();
                        }
                        catch (Exception)
                        {
                            // Backs off for one minute before retrying. The builder is asked to
                            // reinitialize because its state may be incomplete after the failure.
                            // A failure caused by Dispose's interrupt ends the worker instead.
                            if (IsDisposed_) return;
                            // An interrupt from Dispose during this sleep throws
                            // ThreadInterruptedException out of the catch block, ending the worker
                            // through the outer handler.
                            Thread.Sleep(ErrorDelay);
                            OnAirDetector_.RequestReInitialize();
                            Parent_.InvokeSendSystemMessage(
                                new SystemMessageEventArgs(
                                    SystemMessageKind.Verbose,
                                    "Can't connect the Rss Server"
                            ));
                        }
                    }
                    // The feeder may have absorbed Dispose's interrupt and finished the crawl.
                    if (IsDisposed_) return;
                    // Two waits per cycle split the 20-second interval between the feed crawl and
                    // the inspection, so each step runs about every 40 seconds. In Sleep mode the
                    // first wait ends when the mode changes, so the second is skipped and the next
                    // cycle reads the new mode.
                    if (CrawlingMode != CrawlingMode.Sleep)
                    {
                        Gate_.WaitOne(Interval, false);
                    }
                    switch (CrawlingMode)
                    {
                        case CrawlingMode.Normal:
                            try
                            {
                                CurrentProgramCount = Inspection_.Routine();
                                // Continue returns to the loop test, so a disposed worker stops
                                // before its next wait.
                                continue;
                            }
                            catch (Exception)
                            {
                                if (IsDisposed_) return;
                                Thread.Sleep(ErrorDelay);
                                Parent_.InvokeSendSystemMessage(
                                    new SystemMessageEventArgs(
                                        SystemMessageKind.Verbose,
                                        "Can't connect the Rss Server"
                                ));
                                continue;
                            }
                        case CrawlingMode.NormalWithoutClosedNotification:
                            // This mode evicts stale entries through the parameterless
                            // InternalLiveList.Inspect, which sends no off-air events.
                            AlternativeInspection();
                            continue;
                        case CrawlingMode.Sleep: continue;
                        // Any mode other than the three above ends the worker thread.
                        default:
                            return;
                    }
                }
            }
            catch (ThreadInterruptedException) { }
        }

        /// <summary>
        /// 最後の監視で取得した生放送の数。  
        /// 初期値は-1
        /// </summary>
        public int CurrentProgramCount { get; private set; }

        private void AlternativeInspection()
        {
            LiveList_.Inspect();
        }


        /// <summary>
        /// Called by InternalLiveList; its IInspectionList overload calls this while holding the
        /// list's lock, the feed overload only after releasing it.
        /// </summary>
        internal void SendStateChanged(IList<StateChangedEventArgs> EventArgList)
        {
            Parent_.SendStateChanged(EventArgList);
        }

        /// <summary>
        /// Callable before Start, which uses it, and while running. Leaving Sleep sets Gate_ so the
        /// unbounded wait ends and the worker reads the new mode; entering Sleep only takes effect
        /// after the worker's current wait finishes.
        /// </summary>
        public void ChangeCrawlingMode(CrawlingMode mode)
        {
            CrawlingMode Before_;
            lock (ModeSyncRoot_)
            {
                if (mode == CrawlingMode.Sleep)
                {
                    // A -1 millisecond span equals Timeout.Infinite, so WaitOne in Sleep mode
                    // waits until Gate_ is set.
                    Interval_ = new TimeSpan(0, 0, 0, 0, -1);
                }
                else
                {
                    Interval_ = DefaultInterval;
                }
                Before_ = CrawlingMode_;
                CrawlingMode_ = mode;
                if (Before_ == CrawlingMode.Sleep && mode != CrawlingMode.Sleep)
                {
                    Gate_.Set();
                }
            }
        }

        public CrawlingMode CrawlingMode
        {
            get { return CrawlingMode_; }
        }

        public string BaseUri
        {
            get
            {
                string baseUri;
                lock (ModeSyncRoot_)
                {
                    baseUri = BaseUriFormat_;
                }
                return baseUri;
            }
            set
            {
                // A null value is ignored and the previous base URI is kept.
                if (value != null)
                {
                    lock (ModeSyncRoot_)
                    {
                        BaseUriFormat_ = value;
                    }
                }
            }
        }

        public void Dispose()
        {
            // This only interrupts the worker and does not wait for it. An interrupt before Start
            // takes effect when the thread first blocks. Where a catch absorbs the interrupt, the
            // flag ends the worker at its next check.
            IsDisposed_ = true;
            Worker_.Interrupt();
        }
    }
}
