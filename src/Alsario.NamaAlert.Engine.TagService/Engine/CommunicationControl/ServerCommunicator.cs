/*
 * Runs two independent polling loops against the tag server. One loop sends the tag additions,
 * deletions and modifications queued in OneWayTransactor; the other asks for the tags of the
 * station/caster entries queued in InteractiveTransactor and raises TagChanged for each answer.
 * Callers only queue work through Add, Delete and Get, and nothing is sent until Start starts both
 * DispatcherTimers. In each loop a tick stops its timer and runs a BackgroundWorker whose DoWork
 * makes the calls and records success in a flag; the completion handler then picks the next
 * interval and restarts the timer, so each loop has at most one request in flight.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Threading;
using Alsario.NamaAlert.Model;
using Alsario.NamaAlert.Engine.TagService.TagServer;

namespace Alsario.NamaAlert.Engine.CommunicationControl
{
    /// <summary>
    /// Holds one worker, timer, client and transactor per loop; Dispose stops the timers so no
    /// further rounds begin.
    /// </summary>
    internal sealed class ServerCommunicator : IDisposable
    {
       
        private BackgroundWorker OneWayWorker;//一発送信のバックグラウンドワーカ
        private BackgroundWorker InteractiveWorker;//対話送信のバックグラウンドワーカ

        private DispatcherTimer OneWayTimer;//一発送信のインターバル
        private DispatcherTimer InteractiveTimer;//対話送信のインターバル

        /// <summary>
        /// Each client is replaced after every round, because a closed or aborted WCF client cannot
        /// be opened again.
        /// </summary>
        private TagServerClient OneWayClient;
        private TagServerClient InteractiveClient;

        /// <summary>
        /// Add, Delete and Get fill these, and the workers read them at the start of each round.
        /// </summary>
        private OneWayTransactor OneWayTransactor;
        private InteractiveTransactor InteractiveTransactor;

        private static readonly TimeSpan DefaultErrorInterval = new TimeSpan(0,20,0);//20分
        private static readonly TimeSpan DefaultOneWayInterval = new TimeSpan(0,10,0);//10分
        private bool IsOneWayNormalComplete;//一発送信が成功した時trueになる
        private bool IsInteractiveNormalComplete;//対話送信が成功した時trueになる
        /// <summary>
        /// Written by DoWork on the worker thread and read by RunWorkerCompleted after DoWork has
        /// finished.
        /// </summary>
        private GetReturn QueryResult;//問い合わせメソッドのリザルト

        /// <summary>
        /// コミュニケーションコントロールで登録したタグの問い合わせが帰ってきた時に発生します｡
        /// </summary>
        public event EventHandler<TagsChangedEventArgs> TagChanged;

        /// <summary>
        /// アプリケーションIDと鍵を指定して､サーバとの通信を開始するコミュニケーションコントロールのインスタンスを作る｡
        /// </summary>
        public ServerCommunicator(string ApplicationId,string KeySeed)
            :this(ApplicationId,KeySeed,DefaultOneWayInterval,DefaultErrorInterval)
        {
        }

        /// <summary>
        /// アプリケーションIDと鍵と一発送信の間隔を指定して､サーバとの通信を開始するコミュニケーションコントロールのインスタンスを作る｡
        /// </summary>
        public ServerCommunicator(string ApplicationId, string KeySeed, TimeSpan OneWayInterval,TimeSpan ErrorInterval)
        {
            this.OneWayInterval = OneWayInterval;
            this.ErrorInterval = ErrorInterval;

            OneWayWorker = new BackgroundWorker();
            OneWayWorker.DoWork += OneWayWorker_DoWork;
            OneWayWorker.RunWorkerCompleted += OneWayWorker_RunWorkerCompleted;

            InteractiveWorker = new BackgroundWorker();
            InteractiveWorker.DoWork += InteractiveWorker_DoWork;
            InteractiveWorker.RunWorkerCompleted += InteractiveWorker_RunWorkerCompleted;

            OneWayClient = new TagServerClient();
            InteractiveClient = new TagServerClient();

            this.OneWayTransactor = new OneWayTransactor();
            this.InteractiveTransactor = new InteractiveTransactor();

            this.OneWayTimer = new DispatcherTimer();
            OneWayTimer.Tick += OneWayTimer_Tick;
            OneWayTimer.Interval = OneWayInterval;

            // The query loop's first wait also uses OneWayInterval; later waits come from the
            // server's Delay or from ErrorInterval.
            this.InteractiveTimer = new DispatcherTimer();
            this.InteractiveTimer.Tick += InteractiveTimer_Tick;
            this.InteractiveTimer.Interval = OneWayInterval;

            this.IsOneWayNormalComplete = true;
            this.IsInteractiveNormalComplete = true;
            this.QueryResult = null;
        }

        /// <summary>
        /// Stopping the timer before RunWorkerAsync keeps a later tick from starting the worker
        /// while it is still busy, which would throw InvalidOperationException; the completion
        /// handler restarts the timer.
        /// </summary>
        private void InteractiveTimer_Tick(object sender, EventArgs e)
        {
            this.InteractiveTimer.Stop();
            this.InteractiveWorker.RunWorkerAsync();
        }

        /// <summary>
        /// Raises one TagChanged per TagInformation in QueryResult, with each returned tag string
        /// wrapped as a User-kind TagModel; QueryResult must be non-null.
        /// </summary>
        private void RaiseEvent()
        {
            foreach (TagInformation info in QueryResult.TagInformations)
            {
                var tags = info.TagValues.Select(tmp => new TagModel(tmp, TagKind.User)).ToList();
                OnTagChanged(this, new TagsChangedEventArgs(info.StationId, info.Caster, tags));
            }
        }

        private void OnTagChanged(object sender, TagsChangedEventArgs e)
        {
            if (TagChanged != null)
            {
                TagChanged(sender, e);
            }
        }

        /// <summary>
        /// Same stop-then-run pattern as the query timer, for the sending loop.
        /// </summary>
        private void OneWayTimer_Tick(object sender,EventArgs e)
        {
            this.OneWayTimer.Stop();
            this.OneWayWorker.RunWorkerAsync();
        }

        /// <summary>
        /// RunWorkerAsync is called from a DispatcherTimer tick, so this handler and any TagChanged
        /// handlers run on the dispatcher thread.
        /// </summary>
        private void InteractiveWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {

            if (IsInteractiveNormalComplete)
            {
                if (QueryResult != null)
                {
                    RaiseEvent();
                    // Delay is counted in units of 10 * 100000 = 1,000,000 ticks, which is 0.1
                    // second; for example, Delay 600 gives a 60-second wait.
                    InteractiveTimer.Interval = new TimeSpan(10 * 100000 * QueryResult.Delay);
                    // The server's delay also becomes the sending loop's interval after its next
                    // successful round.
                    OneWayInterval = InteractiveTimer.Interval;
                }
            }
            else
            {
                // When the query was skipped because there were no entries, the interval stays as
                // it was, including an ErrorInterval left by an earlier failure.
                this.InteractiveTimer.Interval=this.ErrorInterval;
            }

            // Runs on every branch; without it the query loop would stop for good.
            this.InteractiveTimer.Start();
        }

        private void InteractiveWorker_DoWork(object sender, DoWorkEventArgs e)
        {
           
            var entries = this.InteractiveTransactor.GetEntry();

            // Reset each round so that only a failure in this round selects ErrorInterval.
            this.IsInteractiveNormalComplete = true;

            try
            {
                this.InteractiveClient.Open();

                // With no queued entries, no query is sent and QueryResult is cleared, so no event
                // is raised.
                if (entries != null)
                {
                    QueryResult = this.InteractiveClient.GetTags(this.GetToken(), entries);

                }
                else
                {
                    QueryResult = null;
                }

            }
            catch (System.ServiceModel.CommunicationException)
            {
                // Only these two exception types mark the round as failed.
                this.IsInteractiveNormalComplete = false;
            }
            catch (TimeoutException)
            {
                this.IsInteractiveNormalComplete = false;
            }
            finally
            {
                // A faulted channel is aborted because Close on it throws.
                if (this.InteractiveClient.State == System.ServiceModel.CommunicationState.Faulted) this.InteractiveClient.Abort();
                else this.InteractiveClient.Close();
                this.InteractiveClient = new TagServerClient();
            }
        }

        /// <summary>
        /// A successful round waits OneWayInterval, which the query loop may have changed to the
        /// server's delay.
        /// </summary>
        private void OneWayWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (this.IsOneWayNormalComplete)
            {
                this.OneWayTimer.Interval = OneWayInterval;
            }
            else
            {
                this.OneWayTimer.Interval = this.ErrorInterval;
            }
            this.OneWayTimer.Start();

            
        }

        /// <summary>
        /// Reads one set of add, delete and modify parameters per round and sends them in that
        /// order; an exception in one call skips the calls after it.
        /// </summary>
        private void OneWayWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            var parameters = this.OneWayTransactor.GetParameters();
            var Add = parameters.GetAddParameters();
            var Delete = parameters.GetDeleteParameters();
            var Modify = parameters.GetModifyParameters();

            this.IsOneWayNormalComplete = true;

            try
            {
                this.OneWayClient.Open();

                // Each kind of request is sent only when its parameters are non-null.
                if (Add != null)
                {
                    this.OneWayClient.Add(this.GetToken(), Add);
                }

                if (Delete != null)
                {
                    this.OneWayClient.Delete(this.GetToken(), Delete);
                }

                if (Modify != null)
                {
                   
                    
                    this.OneWayClient.Modify(this.GetToken(), Modify);
                }

            }catch(System.ServiceModel.CommunicationException)
            {
                this.IsOneWayNormalComplete = false;
            }
            catch(TimeoutException)
            {
                this.IsOneWayNormalComplete = false;
            }
            finally
            {
                if (this.OneWayClient.State == System.ServiceModel.CommunicationState.Faulted) this.OneWayClient.Abort();
                else this.OneWayClient.Close();
                // A fresh client for the next round, as for the query loop.
                this.OneWayClient = new TagServerClient();
            }
        }

        /// <summary>
        /// サーバとの通信を開始する｡
        /// </summary>
        public void Start()
        {
            // The first round of each loop runs after one full interval, not at once.
            this.OneWayTimer.Start();
            this.InteractiveTimer.Start();
        }

        /// <summary>
        /// Every request gets its own new token object.
        /// </summary>
        private AuthorizationTokenParameter GetToken()
        {
            return new AuthorizationTokenParameter();
        }

        /// <summary>
        /// Only queues the change; it is sent on a later tick of the sending loop.
        /// </summary>
        public void Add(string StationId, string Caster, IList<TagModel> Tags)
        {
            this.OneWayTransactor.Add(StationId, Caster, Tags);
        }

        public void Delete(string StationId,string Caster, IList<TagModel> Tags)
        {
            this.OneWayTransactor.Delete(StationId, Caster, Tags);
        }

        /// <summary>
        /// Only queues the entry; the answer arrives later through TagChanged.
        /// </summary>
        public void Get(string StationId, string Caster)
        {
            this.InteractiveTransactor.AddEntry(StationId, Caster);
        }

        /// <summary>
        /// Set by the constructor, then replaced by the server's delay after each query that
        /// returns a result.
        /// </summary>
        public TimeSpan OneWayInterval{
            get;
            private set;
            }


        public TimeSpan ErrorInterval
        { 
            get;
            private set;
        }

        /// <summary>
        /// Abort is used instead of Close so that Dispose does not wait on the channels.
        /// </summary>
        public void Dispose()
        {
            this.OneWayTimer.Stop();
            this.InteractiveTimer.Stop();
            this.OneWayWorker.Dispose();
            this.InteractiveWorker.Dispose();
            this.OneWayClient.Abort();
            this.InteractiveClient.Abort();
        }
    }
}
