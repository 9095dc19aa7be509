/*
 * Combines a recent-program crawler and a reservation follower behind one start/stop object and
 * turns batches of state changes into three events. The constructor builds the crawler with a
 * reference to this object, so its counters, mode and first-crawl event are available before
 * Start. Start creates the ReserveNotification and starts the crawler, and it does this at most
 * once. Each batch passed to SendStateChanged is dispatched on the thread pool, where
 * SendEventProcess maps each entry's state to LiveProgramClosed, LiveProgramStarted or
 * LiveProgramUpdated. System messages raised through InvokeSendSystemMessage are published as
 * SendSystemMessage with this object as sender.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Xml.XPath;
using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine
{
    /// <summary>
    /// ニコニコ生放送の開始をアラートする機能を提供する、通知エンジンのコンポーネントクラスです。
    /// </summary>
    /// <remarks>
    /// 放送開始をアラートする方法は、生放送ページをクロールする方法、と、
    /// 放送開始情報をニコニココミュニティAPIから受信する方法がサポートされています。
    /// </remarks>
    public class LiveNotification:IDisposable,ISystemMessageSender
    {

        /// <summary>
        /// 生放送開始をアラートするのを担当します。
        /// </summary>
        private LiveProgramNotification LiveProgram_;
        /// <summary>
        /// 新着放送をアラートするのを担当します。
        /// </summary>
        private ReserveNotification ReserveProgram_;

        /// <summary>
        /// Twenty slots; SendStateChanged takes and returns one around each queue call.
        /// </summary>
        private Semaphore LimitGate_;

        /// <summary>
        /// Set after the crawler starts and never cleared here, so each Start overload runs at most
        /// once per instance.
        /// </summary>
        private bool IsStarted_;

        /// <summary>
        /// Stored until Start, where it is handed to the ReserveNotification; ReserveAlertBefore
        /// then reads and writes the live object.
        /// </summary>
        private TimeSpan ReserveRaiseBefore_;
        public event EventHandler<LiveProgramEventArgs> LiveProgramStarted;
        public event EventHandler<LiveProgramEventArgs> LiveProgramClosed;
        public event EventHandler<LiveProgramEventArgs> LiveProgramUpdated;
        /// <summary>
        /// Uses an empty user agent and the recent-programs RSS format, whose {0} placeholder is
        /// filled by the crawler.
        /// </summary>
        public LiveNotification(TimeSpan reserveRaiseBefore)
            : this("",
                "http://live.nicovideo.jp/recent/rss?tab=&sort=&p={0}",
                reserveRaiseBefore)
        {

        }
        /**
         * ニコニコ生放送の開始をアラートする機能を提供する、通知エンジンのコンポーネントクラスを構築します。
         * UserAgentにスクレイピング・パーサーのユーザエージェントを指定します。
         * これはnullでもいいですが将来ハンドラが置き換わったときに使えなくなることがあります。
         * baseUriFormatには最近放送のRSSのURIフォーマットを置換文字列付きで入力してください。
         * */
        public LiveNotification(string userAgent,string baseUriFormat, TimeSpan reserveRaiseBefore)
        {
            this.ReserveRaiseBefore_ = reserveRaiseBefore;
            this.UserAgent = userAgent;
            this.BaseUriFormat = baseUriFormat;
            this.eventProcess = new WaitCallback(SendEventProcess);
            // The crawler is created eagerly and given this object, so CurrentProgramCount,
            // CrawlingMode and FirstCrawlingCompleted work before Start.
            this.LiveProgram_ = new LiveProgramNotification(this,baseUriFormat,this.UserAgent);
            this.LimitGate_ = new Semaphore(20, 20);
        }
        /// <summary>
        /// Backing delegate for the explicit add and remove accessors below; OnSendSystemMessage
        /// invokes it.
        /// </summary>
        EventHandler<SystemMessageEventArgs> SendSystemMessage_;
        /// <summary>
        /// システム メッセージが送信されたときに発生します。
        /// </summary>
        public event EventHandler<SystemMessageEventArgs> SendSystemMessage
        {
            add { SendSystemMessage_ += value; }
            remove { SendSystemMessage_ -= value; }
        }
        /// <summary>
        /// SendSystemMessageイベントを発生させます。
        /// </summary>
        /// <param name="e"></param>
        private void OnSendSystemMessage(object sender, SystemMessageEventArgs e)
        {
            if (SendSystemMessage_ != null)
            {
                SendSystemMessage_(sender, e);
            }
        }
        /// <summary>
        /// 監視を開始します。
        /// </summary>
        public void Start()
        {
            this.Start(CrawlingMode.Normal);
        }
        /// <summary>
        /// 監視を開始します。
        /// </summary>
        public void Start(CrawlingMode mode)
        {
            if (IsStarted_)return;
            // A new ReserveNotification is created only when starting, so ReserveProgram_ stays
            // null until the first Start.
            ReserveProgram_ = new ReserveNotification(this.ReserveRaiseBefore_,this);
            LiveProgram_.Start(mode);
            IsStarted_ = true;
        }
        /// <summary>
        /// 初期取得モード・コンストラクタによって指定されたモードで監視して、引数で渡された放送名のリストにない放送が開始したときのみ生放送番組開始をOFIスロットに送信します。crawlAllPageがfalseならばプロトコルによって取得されたリストである先頭の結果にのみ反応し、trueならば探索された全放送を検査します。
        /// </summary>
        /// <param name="programList"></param>
        /// <param name="crawlAllPages"></param>
        public void Start(CrawlingMode mode,IList<LiveProgram> programList, bool crawlAllPages)
        {
            if (IsStarted_) return;
            ReserveProgram_ = new ReserveNotification(this.ReserveRaiseBefore_, this);
            // The list and flag are passed to the crawler unchanged.
            LiveProgram_.Start(mode,programList, crawlAllPages);
            IsStarted_ = true;
        }
        /// <summary>
        /// 初期取得モード・コンストラクタによって指定されたモードで監視して、引数で渡された放送名のリストにない放送が開始したときのみ生放送番組開始をOFIスロットに送信します。crawlAllPageがfalseならばプロトコルによって取得されたリストである先頭の結果にのみ反応し、trueならば探索された全放送を検査します。
        /// </summary>
        /// <param name="programList"></param>
        /// <param name="crawlAllPages"></param>
        public void Start(IList<LiveProgram> programList, bool crawlAllPages)
        {
            this.Start(CrawlingMode.Normal, programList, crawlAllPages);
        }
        public bool AddProgram(LiveProgram program)
        {
            // Returns the crawler's result unchanged.
            return LiveProgram_.AddProgram(program);
        }
        /// <summary>
        /// 最近放送のRSSのURIフォーマットを指定または返します。
        /// </summary>
        public string BaseUriFormat { get; private set; }
        /// <summary>
        /// 接続する際のユーザエージェントを指定または返します。
        /// </summary>
        public string UserAgent { get; private set; }


        /// <summary>
        /// 保持しているニコ生リストの件数を返します
        /// </summary>
        public int CurrentProgramCount
        {
            get
            {
                // Define.InvalidValue is returned only if no crawler exists, which the constructor
                // otherwise prevents.
                if (LiveProgram_ == null) return Define.InvalidValue;
                return LiveProgram_.CurrentProgramCount;
            }
        }

        internal void SendStateChanged(IList<StateChangedEventArgs> eventArgList)
        {
            LimitGate_.WaitOne();

            // The slot is released right after queuing, so it covers only the QueueUserWorkItem
            // call and not the later SendEventProcess run.
            ThreadPool.QueueUserWorkItem(eventProcess,eventArgList);
            LimitGate_.Release();

        }
        WaitCallback eventProcess;
        private void SendEventProcess(object param)
        {
            // Runs on a pool thread and raises events in the order of the list, one handler call
            // per entry.
            IList<StateChangedEventArgs> eventArgList = param as IList<StateChangedEventArgs>;
            for (int i = 0; i < eventArgList.Count; i++)
            {
                switch (eventArgList[i].State)
                {
                    // Ignore entries raise nothing.
                    case InspectionResult.Ignore:
                        break;
                    case InspectionResult.DetectOffAir:
                        OnLiveProgramClosed(this,new LiveProgramEventArgs(eventArgList[i].Program));
                        break;
                    case InspectionResult.DetectOnAir:
                        OnLiveProgramStarted(this, new LiveProgramEventArgs(eventArgList[i].Program));
                        break;
                    default:
                        // Any state other than the three named ones becomes LiveProgramUpdated,
                        // and only in Normal mode; the mode is read when the batch runs, not when
                        // it was queued.
                        if (this.CrawlingMode == CrawlingMode.Normal)
                        {
                            OnLiveProgramUpdated(this, new LiveProgramEventArgs(eventArgList[i].Program));
                        }
                        break;
                }
            }

        }
        /// <summary>
        /// クロール・モードを切り替えます。
        /// </summary>
        /// <param name="mode"></param>
        public void ChangeCrawlingMode(CrawlingMode mode)
        {
            // The mode change also controls whether later batches raise LiveProgramUpdated.
            LiveProgram_.ChangeCrawlingMode(mode);
        }
        /// <summary>
        /// クロール・モードを返却します。
        /// </summary>
        public CrawlingMode CrawlingMode
        {
            get
            {
                return LiveProgram_.CrawlingMode;
            }
        }


        /// <summary>
        /// 生放送の始まる時間をどれだけ前に知らせるかを指定または返します。
        /// </summary>
        public TimeSpan ReserveAlertBefore
        {
            // Valid only after Start, since ReserveProgram_ is null until then and both accessors
            // dereference it.
            get
            {
                return ReserveProgram_.AlertBefore;
            }
            set
            {
                ReserveProgram_.AlertBefore = value;
            }
        }
        
        private void OnLiveProgramStarted(object sender, LiveProgramEventArgs e)
        {
            if (LiveProgramStarted != null)
            {
                // Handlers run on the thread-pool thread that dispatched the batch.
                LiveProgramStarted(sender,e);
            }
        }
        private void OnLiveProgramClosed(object sender,LiveProgramEventArgs e)
        {
            if (LiveProgramClosed != null)
            {
                LiveProgramClosed(sender, e);
            }
        }
        private void OnLiveProgramUpdated(object sender, LiveProgramEventArgs e)
        {
            if (LiveProgramUpdated != null)
            {
                LiveProgramUpdated(sender, e);
            }
        }
        #region IDisposable メンバ
        /// <summary>
        /// 監視を終了します。
        /// </summary>
        public void Dispose()
        {
            // This stops the crawler and the reserve follower. The semaphore is not disposed.
            LiveProgram_.Dispose();
            // ReserveProgram_ is null if Start was never called.
            if (ReserveProgram_ != null) ReserveProgram_.Dispose();
        }
        internal void InvokeSendSystemMessage(SystemMessageEventArgs e)
        {
            // Entry point for engine components to publish a system message with this object as
            // the sender.
            OnSendSystemMessage(this, e);
        }
        /// <summary>
        /// Subscriptions go straight to the crawler's event, so the crawler raises it, not this
        /// class.
        /// </summary>
        public event EventHandler FirstCrawlingCompleted
        {
            add { this.LiveProgram_.FirstCrawlingCompleted += value; }
            remove { this.LiveProgram_.FirstCrawlingCompleted -= value; }
        }
        #endregion
    }
}
