/*
 * Drives two timer-based loops against the tag server. The one-way loop sends queued add, delete
 * and modify requests; the interactive loop asks for the tags of queued station and caster pairs.
 * Each tick stops its DispatcherTimer and starts its BackgroundWorker. DoWork drains the matching
 * transactor, calls the SOAP client and records success in a flag. RunWorkerCompleted then picks
 * the next interval from that flag and restarts the timer. Add, Delete and Get only queue work,
 * and nothing is sent until Start has been called.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.ComponentModel;    //backgroundworker
using System.Windows.Threading; //dispatchertimer

using System.ServiceModel;

using Alsario.NamaAlert.Model;
using Alsario.NamaAlert.Model.TagServer;

namespace Alsario.NamaAlert.CommunicationControl
{
    /// <summary>
    /// NaMa◎Alertシステムのタグサーバとの通信を制御する進行役
    /// </summary>
    /// <remarks>
    /// 関連クラス：
    /// ==========================================================
    /// OneWayTransactor クラス
    /// Add & Delete & Modify Work
    /// 
    /// InteractiveTransactor クラス
    /// Get Work
    /// 
    /// 関連クラス
    /// ==========================================================
    /// </remarks>
    internal sealed class ServerCommunicator : IDisposable
    {
        //constant Field

        //待ち受け時間設定 new TimeSpan(Hour,minute,sec,millisec)
        //はるかにでかいエラー時の待ち時間
        private static readonly TimeSpan _DefaultErrorInterval = 
            new TimeSpan(0, 20, 0);

        
        //少し遅めのループ
        private static readonly TimeSpan _DefaultOneWayInterval= 
            new TimeSpan(0, 10, 0);



        //Field
        
        //workers
        private BackgroundWorker OneWayWorker;
        /// <summary>
        /// Each worker is started only from its own timer's tick, after that timer was stopped, so
        /// RunWorkerAsync is never called while that worker is busy.
        /// </summary>
        private BackgroundWorker InteractiveWorker;

        //timer
        private DispatcherTimer OneWayTimer;
        /// <summary>
        /// Both timers start with OneWayInterval; only InteractiveTimer later switches to a delay
        /// supplied by the server.
        /// </summary>
        private DispatcherTimer InteractiveTimer;

        //client
        private TagServerSoapClient OneWayClient;
        /// <summary>
        /// Each loop has its own client, and each DoWork replaces its client after closing or
        /// aborting it.
        /// </summary>
        private TagServerSoapClient InteractiveClient;

        //transactor
        private OneWayTransactor OneWayTransactor;
        private InteractiveTransactor InteractiveTransactor;

        //結果出力用フラグ
        //ロードタイマの再設定時に参照

        /// <summary>
        /// OneWay:エラーがでたらfalseに
        /// </summary>
        private bool IsOneWayNormalComplete;

        /// <summary>
        /// Interactive:エラーがでたらfalseに
        /// </summary>
        private bool IsInteractiveNormalComplete;


        /// <summary>
        /// GetHeaderが返してきた結果
        /// </summary>
        private GetReturn QueryResult;

        //算出した署名
        private TokenProcessor TokenGenerator;

        //event case one
        //タグが変更されたときに送出
        /// <summary>
        /// タグが変更されたときに送出
        /// </summary>
        public event EventHandler<TagsChangedEventArgs> TagChanged;
        

        //constructor

        /// <summary>
        /// サーバと通信するクラスのデフォルトコンストラクタです。
        /// </summary>
        /// <param name="ApplicationId">アプリケーションID</param>
        /// <param name="KeySeed">サーバに渡す署名のキーのシード</param>
        public ServerCommunicator(string ApplicationId,string KeySeed):
            this(ApplicationId,KeySeed,_DefaultOneWayInterval,_DefaultErrorInterval)
        {
        }
        
        /// <summary>
        /// サーバと通信するクラスのコンストラクタです。
        /// </summary>
        /// <param name="ApplicationId">アプリケーションID</param>
        /// <param name="KeySeed">サーバに渡す署名のキーのシード</param>
        /// <param name="OneWayInterval">一方通行のトランザクションの送出間隔</param>
        /// <param name="ErrorInterval">通信がエラーになったときの待ち時間</param>
        public ServerCommunicator(string ApplicationId, string KeySeed, TimeSpan OneWayInterval, TimeSpan ErrorInterval)
        {
            //intervals
            this.OneWayInterval = OneWayInterval;
            this.ErrorInterval = ErrorInterval;

            //backgroundworker
            OneWayWorker = new BackgroundWorker();
            // DoWork runs on a pool thread. RunWorkerCompleted is raised through the
            // synchronization context captured by RunWorkerAsync, which here is the dispatcher
            // thread the timer ticked on.
            OneWayWorker.DoWork += new DoWorkEventHandler(OneWayWorker_DoWork);
            OneWayWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(OneWayWorker_RunWorkerCompleted);

            //backgroundworker
            InteractiveWorker = new BackgroundWorker();
            InteractiveWorker.DoWork += new DoWorkEventHandler(InteractiveWorker_DoWork);
            InteractiveWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(InteractiveWorker_RunWorkerCompleted);

            //clients
            //BindingはApp.configから読む
            OneWayClient = new TagServerSoapClient();
            InteractiveClient = new TagServerSoapClient();


            //Class
            this.OneWayTransactor = new OneWayTransactor();
            this.InteractiveTransactor = new InteractiveTransactor();
        
            
            //ワーカーを働かすタイマ
            OneWayTimer = new DispatcherTimer();
            OneWayTimer.Tick += new EventHandler(OneWayTimer_Tick);
            OneWayTimer.Interval = OneWayInterval;

            InteractiveTimer = new DispatcherTimer();
            InteractiveTimer.Tick += new EventHandler(InteractiveTimer_Tick);
            // Until a server reply sets a delay, the interactive loop waits OneWayInterval.
            InteractiveTimer.Interval = OneWayInterval;//最初だけ違うと思う

            //初期
            IsOneWayNormalComplete = true;
            // Each DoWork resets its own flag to true before trying, so a flag reflects only the
            // latest run.
            IsInteractiveNormalComplete = true;


            //歩兵
            TokenGenerator = new TokenProcessor(ApplicationId, KeySeed);



            //null
            QueryResult = null;
        }
        //EventHandler

        //backgroundWorker
        private void InteractiveTimer_Tick(object sender, EventArgs e)
        {
            // Stopping first keeps the timer from ticking again while the worker runs; the
            // completed handler restarts it.
            InteractiveTimer.Stop();

            //startup
            InteractiveWorker.RunWorkerAsync();
        }

        /// <summary>
        /// イベントを送出する
        /// </summary>
        private void RaiseEvent()
        {
            List<TagKind> list;
            // DoWork assigned QueryResult before completion, and it is read here on the completion
            // thread. Each TagInformation becomes one TagChanged event.
            foreach (TagInformation info in QueryResult.TagInformations)
            {
                // Every returned value is wrapped as a User tag.
                list = (from tmp in info.TagValues
                        select new TagKind(tmp, TagType.User)).ToList<TagKind>();
                OnTagChanged(this, new TagsChangedEventArgs(info.StationId, info.Caster, list));
            }//foreach

        }

        //event caller
        private void OnTagChanged(object sender, TagsChangedEventArgs e)
        {
            //invoke if has listeners
            if (TagChanged != null)
            {
                TagChanged(sender, e);
            }
        }
        
        //backgroundWorker
        private void OneWayTimer_Tick(object sender, EventArgs e)
        {
            OneWayTimer.Stop();

            //startup
            OneWayWorker.RunWorkerAsync();
        }
        private void InteractiveWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Only CommunicationException and TimeoutException clear the flag; any other exception
            // leaves it true. After a reply, the next wait is Delay times 1,000,000 ticks. For
            // example, Delay 50 gives 50,000,000 ticks, which is 5 seconds at 100 ns per tick.
            if (IsInteractiveNormalComplete)
            {
                //通信成功
                if (QueryResult != null)
                {
                    //更新があった場合
                    //タグが更新されたので，バインド先へ更新の通知を出す

                    //輪転機へ!
                    RaiseEvent();

                    //ウェイトを延長
                    InteractiveTimer.Interval =
                        new TimeSpan((long)(QueryResult.Delay * 1000000));
                }
                else
                {
                    //送った記録がない
                    //ウェイトは据え置き
                }
            }
            else
            {
                //通信エラー
                InteractiveTimer.Interval = ErrorInterval;
            }//if

            // The timer restarts after every outcome, so the loop continues after errors. After a
            // run with no entries the interval is left as it was, which may still be ErrorInterval
            // from an earlier failure.
            InteractiveTimer.Start();
        }


        /// <summary>
        /// 取得動作ループ
        /// </summary>
        private void InteractiveWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            //Paramerter Get
            GetParameter[] entries = InteractiveTransactor.GetEntry();

            // Set before the try so that an earlier failure does not carry over into this run.
            IsInteractiveNormalComplete = true;

            // Open is called even when there are no entries, so a connection failure still marks
            // the run failed without any query being sent.
            try
            {
                //Communicate
                InteractiveClient.Open();

                //has job
                if (entries != null)
                {
                    // The entries were already removed from the queue, so on failure they are not
                    // retried unless queued again.
                    // Stored in a field and read on completion, where the event is raised.
                    QueryResult = InteractiveClient.GetTags(
                        TokenGenerator.GetToken(), entries);
                }
                else {
                    //jobがない
                    QueryResult = null;
                }

            }//try
            catch (CommunicationException)
            {
                //mark */
                IsInteractiveNormalComplete = false;
            }
            catch (TimeoutException)
            {
                IsInteractiveNormalComplete = false;
            }
            finally
            {
                // A faulted channel can only be aborted; calling Close on it would throw.
                if (InteractiveClient.State == CommunicationState.Faulted) InteractiveClient.Abort();
                else InteractiveClient.Close();
                // A closed or aborted client cannot be opened again, so the next run gets a new
                // instance.
                InteractiveClient = new TagServerSoapClient();
            }//Final
        }

        /// <summary>
        /// タグ更新動作が終わったときの処理
        /// </summary>
        private void OneWayWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Unlike the interactive loop, this interval is reset on every run: OneWayInterval
            // after success, ErrorInterval after failure.
            if (IsOneWayNormalComplete)
            {
                //通信成功
                OneWayTimer.Interval = OneWayInterval;
            }
            else {
                //通信エラー
                OneWayTimer.Interval = ErrorInterval;
            }//if


            OneWayTimer.Start();
        }
        
        /// <summary>
        /// 更新動作ループ
        /// </summary>
        private void OneWayWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            //locked collection
            ParametersCollection Params = OneWayTransactor.GetParameters();
            // GetParameters has already emptied the queue, so requests from a failed run are not
            // sent again.
            AddDeleteParamerter[] add = Params.GetAddParameters();
            AddDeleteParamerter[] delete = Params.GetDeleteParameters();
            ModifyParameter[] modify = Params.GetModifyParameters();

            IsOneWayNormalComplete = true;

            // ここで，サーバー通信
            try
            {
                OneWayClient.Open();

                //Comment PostとModifyとDelete
                if (add != null)
                {
                    // A token is requested separately for each call. The calls run in the order
                    // add, delete, modify, and an exception in one skips those after it.
                    OneWayClient.Add(TokenGenerator.GetToken(), add);
                }
                if (delete != null)
                {
                    OneWayClient.Delete(TokenGenerator.GetToken(), delete);
                }
                if (modify != null)
                {
                    OneWayClient.Modify(TokenGenerator.GetToken(), modify);
                }
            }//try
            catch (CommunicationException)
            {
                //mark */
                IsOneWayNormalComplete = false;
            }
            catch (TimeoutException)
            {
                IsOneWayNormalComplete = false;
            }
            finally
            {
                if (OneWayClient.State == CommunicationState.Faulted) OneWayClient.Abort();
                else OneWayClient.Close();
                // A new client replaces the closed or aborted one so the next run can open it.
                OneWayClient = new TagServerSoapClient();
            }//Final
        }




        //method

        /// <summary>
        /// 同期を開始します。
        /// </summary>
        public void Start()
        {
            // A DispatcherTimer fires its first tick only after its Interval has passed, so
            // nothing is sent immediately.
            OneWayTimer.Start();
            InteractiveTimer.Start();
        }
        

        /// <summary>
        /// 次回の同期でサーバに送るAddコードを登録します
        /// </summary>
        /// <param name="StationId">局ID</param>
        /// <param name="Caster">出演者</param>
        /// <param name="Tags">タグコレクション</param>
        public void Add(string StationId,string Caster,IList<TagKind> Tags)
        {
            // This only queues the tags; they go out on the next one-way run.
            OneWayTransactor.Add(StationId, Caster,Tags);
        }

        /// <summary>
        /// 次回の同期でサーバに送るDeleteコードを登録します
        /// </summary>
        /// <param name="StationId">局ID</param>
        /// <param name="Caster">出演者</param>
        /// <param name="Tags">タグコレクション</param>
        public void Delete(string StationId, string Caster,IList<TagKind> Tags)
        {
            OneWayTransactor.Delete(StationId, Caster, Tags);
        }
        
        /// <summary>
        /// 次回の同期でサーバに問い合わせるパラメータを登録します
        /// </summary>
        /// <param name="StationId">局ID</param>
        /// <param name="Caster">出演者</param>
        public void Get(string StationId,string Caster)
        {
           // This only queues the pair; the answer arrives later through TagChanged.
           InteractiveTransactor.AddEntry(StationId,Caster);
        }
        

        /// <summary>
        /// 一方通行のトランザクションの送出間隔
        /// </summary>
        public TimeSpan OneWayInterval { get; private set; }

        /// <summary>
        /// 通信がエラーになったときの待ち時間
        /// </summary>
        public TimeSpan ErrorInterval { get; private set; }

        

        /// <summary>
        /// サーバ通信を終了するメソッド
        /// </summary>
        public void Dispose()
        {

            //timer stops
            OneWayTimer.Stop();
            InteractiveTimer.Stop();
            
            //worker object dispose
            OneWayWorker.Dispose();
            InteractiveWorker.Dispose();


            //ClientをAbortして泣きやませます
            OneWayClient.Abort();
            // Abort tears each client down at once, without a graceful close.
            InteractiveClient.Abort();
        }

    }
}
