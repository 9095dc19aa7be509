/*
 * Watches a remote message server for program-start notices and raises LiveProgramStarted for the
 * ones that pass a filter. The static helpers log in with a mail address and password to get a
 * ticket, then read an alert-status XML document that gives the server address, port and thread,
 * plus the followed community ids. Start launches one background thread. That thread connects over
 * TCP, sends a thread request and splits the incoming bytes into zero-terminated XML frames. Each
 * frame goes to the thread pool, where EventSend filters it against the ids added through
 * RegisterNotifiedStation, and Query fetches stream details to build a LiveProgram. Two semaphores
 * bound the work: at most 20 pending frames and at most 2 concurrent stream lookups. Dispose
 * clears IsStarted and aborts the worker.
 */
using System;
using System.Net.Sockets;
using System.Net;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using System.Threading;

using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine
{
    /// <summary>
    /// Both constructors are private, so instances come only from the static factories, and the
    /// authenticated factory blocks on a login and a status request before it returns.
    /// </summary>
    public class LiveCommentServer:IDisposable
    {
        public static LiveCommentServer CreateAuthenticSession(NetworkCredential credential)
        {
            return CreateAuthenticSession(credential,"");
        }
        public static LiveCommentServer CreateAuthenticSession(NetworkCredential credential,string userAgent)
        {
            // The second user agent is used only for the alert-status request; this overload
            // supplies a fixed default for it.
            return CreateAuthenticSession(credential, userAgent, "NicoLiveAlert 1.0.0");
        }

        public static LiveCommentServer CreateAuthenticSession(NetworkCredential credential, string userAgent, string userAgentForGettingAlertStatus)
        {

            string mailAddress = "";
            string password = "";
            // A null credential leaves both strings empty, not null, so IsAnonymousSession reports
            // false and the constructor still attempts a login with empty values.
            if (credential != null)
            {
                mailAddress = credential.UserName;
                password = credential.Password;
            }
            // Network or parse failures during the constructor's community fetch are swallowed, so
            // this returns even when offline, with an empty RegisteredStationIds.
            return new LiveCommentServer(mailAddress, password, userAgent, userAgentForGettingAlertStatus);
        }
        /// <summary>
        /// ログインをせずに匿名セッションとして放送を受信します。
        /// </summary>
        /// <remarks>ログイン時に受信できる放送をすべて受信できるわけではありません。</remarks>
        /// <returns></returns>
        public static LiveCommentServer CreateAnonymousSession()
        {
            return CreateAnonymousSession("");
        }
        /// <summary>
        /// ログインをせずに匿名セッションとして放送を受信します。
        /// </summary>
        /// <remarks>ログイン時に受信できる放送をすべて受信できるわけではありません。</remarks>
        /// <param name="userAgent"></param>
        /// <returns></returns>
        public static LiveCommentServer CreateAnonymousSession(string userAgent)
        {
            return CreateAnonymousSession(userAgent, "NicoLiveAlert 1.0.0");
        }
        /// <summary>
        /// ログインをせずに匿名セッションとして放送を受信します。
        /// </summary>
        /// <remarks>ログイン時に受信できる放送をすべて受信できるわけではありません。</remarks>
        /// <param name="userAgent"></param>
        /// <param name="userAgentForGettingAlertStatus"></param>
        /// <returns></returns>
        public static LiveCommentServer CreateAnonymousSession(string userAgent, string userAgentForGettingAlertStatus)
        {
            // This constructor leaves MailAddress and Password null, which is exactly what
            // IsAnonymousSession tests.
            return new LiveCommentServer(userAgent,userAgentForGettingAlertStatus);
        }
        /// <summary>
        /// ニコニコ生放送のチケットを取得します。ログインが拒否された場合はnullを返却し、通信の失敗は例外になります。
        /// </summary>
        /// <param name="mailAddress"></param>
        /// <param name="password"></param>
        /// <returns></returns>
        public static string GetTicket(string mailAddress, string password,string userAgent)
        {
            // A null argument returns null with no request sent, the same value callers treat as a
            // refused login.
            if (mailAddress == null || password == null) return null;
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create("https://secure.nicovideo.jp/secure/login?site=nicolive_antenna");
            request.Method = "POST";
            request.UserAgent = userAgent;
            request.ContentType = "application/x-www-form-urlencoded";
            // Both values are percent-escaped, so an '&' or '=' inside a password cannot split or
            // add form fields.
            string contentString = string.Format("mail={0}&password={1}&",Uri.EscapeDataString(mailAddress),Uri.EscapeDataString(password));
            var contentStringAsUtf8 = System.Text.Encoding.UTF8.GetBytes(contentString);
            using (var requestStream = request.GetRequestStream())
            {
                requestStream.Write(contentStringAsUtf8, 0, contentStringAsUtf8.Length);
            }
            XmlDocument document = new XmlDocument();
            // With no resolver, loading the response cannot fetch external DTDs or entities that
            // it references.
            document.XmlResolver = null;
            // Only malformed XML is mapped to null here; connection and HTTP errors from
            // GetResponse still propagate as exceptions, as the summary states.
            try
            {
                using (var response = request.GetResponse())
                using (var stream = response.GetResponseStream())
                {
                    document.Load(stream);
                }
            }
            catch (XmlException)
            {
                return null;
            }

            var navigator = document.CreateNavigator();
            XPathNavigator node;
            node = navigator.SelectSingleNode("/nicovideo_user_response");
            string status = node.GetAttribute("status", string.Empty);
            // The status is compared after ToLower, so "OK" and "ok" both pass; any other value
            // counts as a refused login.
            if (status.ToLower() != "ok") return null;

            node = navigator.SelectSingleNode("/nicovideo_user_response/ticket");

            // The ticket is the element's inner markup, taken as-is and placed unchanged into the
            // form body by GetServerData.
            return node.InnerXml;

        }
        /// <summary>
        /// フォローしているコミュニティの放送のゲートウェイを返す
        /// </summary>
        /// <param name="Ticket"></param>
        /// <returns></returns>
        private static ServerData GetServerData(string Ticket, string UserAgent)
        {
            // A null ticket returns null, so a refused login from GetTicket can be passed straight
            // in.
            if (Ticket == null) return null;
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create("http://live.nicovideo.jp/api/getalertstatus");
            request.UserAgent = UserAgent;
            request.Method = "POST";
            request.ContentType = "application/x-www-form-urlencoded";
            string contentString = string.Format("ticket={0}&",Ticket);
            var contentStringAsUtf8 = System.Text.Encoding.UTF8.GetBytes(contentString);
            using (var requestStream = request.GetRequestStream())
            {
                requestStream.Write(contentStringAsUtf8, 0, contentStringAsUtf8.Length);
            }
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            // Unlike GetTicket, both network and XML errors propagate from here;
            // RefreshCommunities and ThreadMain catch them.
            using (var response = request.GetResponse())
            using (var stream = response.GetResponseStream())
            {
                document.Load(stream);
            }
            var navigator = document.CreateNavigator();
            XPathNavigator node;
            node = navigator.SelectSingleNode("/getalertstatus");
            string status = node.GetAttribute("status", string.Empty);
            if (status.ToLower() != "ok") return null;
            ServerData serverData = new ServerData();

            // The address, port and thread read below drive the TcpClient connection and the
            // thread request in ThreadMain.
            node = navigator.SelectSingleNode("/getalertstatus/ms/addr");
            serverData.Address = node.InnerXml;

            node = navigator.SelectSingleNode("/getalertstatus/ms/port");
            // SetPort uses int.Parse, so a missing or non-numeric port text throws instead of
            // returning null.
            serverData.SetPort(node.InnerXml);

            node = navigator.SelectSingleNode("/getalertstatus/ms/thread");
            serverData.Thread = node.InnerXml;

            // Every community_id element is appended in document order; if there are none,
            // Communities stays empty rather than null.
            var iterator = navigator.Select("/getalertstatus/communities/community_id");
            while (iterator.MoveNext())
            {
                serverData.AddCommunities(iterator.Current.InnerXml);
            }

            return serverData;

        }
        /// <summary>
        /// 全放送サーバーのゲートウェイを返す
        /// </summary>
        /// <returns></returns>
        private static ServerData GetServerData(string userAgent)
        {
            // The anonymous variant sends a plain request with no ticket and reads the same root
            // and ms paths, but no communities, so its Communities list is always empty.
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create("http://live.nicovideo.jp/api/getalertinfo");
            request.UserAgent = userAgent;
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            using (var response = request.GetResponse())
            using (var stream = response.GetResponseStream())
            {
                document.Load(stream);
            }
            var navigator = document.CreateNavigator();
            XPathNavigator node;
            node = navigator.SelectSingleNode("/getalertstatus");
            string status = node.GetAttribute("status", string.Empty);
            if (status.ToLower() != "ok") return null;
            ServerData serverData = new ServerData();

            node = navigator.SelectSingleNode("/getalertstatus/ms/addr");
            serverData.Address = node.InnerXml;

            node = navigator.SelectSingleNode("/getalertstatus/ms/port");
            serverData.SetPort(node.InnerXml);

            node = navigator.SelectSingleNode("/getalertstatus/ms/thread");
            serverData.Thread = node.InnerXml;

            return serverData;

        }
        /// <summary>
        /// コミュニティを再取得する
        /// </summary>
        /// <returns></returns>
        private static System.Collections.Generic.List<string> RefreshCommunities(string mailAddress,string password, string userAgent, string userAgentForGettingAlertStatus)
        {
            // Every failure path ends in an empty list, never null or an exception, so both the
            // constructor and RefreshCommunities() can wrap the result directly.
            System.Collections.Generic.List<string> communities = new System.Collections.Generic.List<string>();
            try
            {
                string ticket = GetTicket(mailAddress, password, userAgent);
                if (ticket == null)
                {
                    return communities;
                }
                ServerData servDataAuth = GetServerData(ticket, userAgentForGettingAlertStatus);
                // If the status is not ok, GetServerData returns null and this dereference throws;
                // the catch below then returns an empty list.
                return servDataAuth.Communities;
            }
            catch
            {
                return new System.Collections.Generic.List<string>();
            }
        }


        #region イベントハンドラ
        /// <summary>
        /// LiveProgramStarted is raised on thread-pool threads from EventSend, and
        /// AuthenticationFailed is raised on the worker thread, never on the thread that called
        /// Start.
        /// </summary>
        public event EventHandler<LiveProgramEventArgs> LiveProgramStarted;
        public event EventHandler AuthenticationFailed;
        #endregion

        private Thread WorkingThread_;
        private MemoryStream Buffer_;
        /// <summary>
        /// Ninety seconds (1 min 30 s) of waiting before a retry after a failed status fetch or a
        /// failed connection.
        /// </summary>
        private readonly TimeSpan DefaultDelay_ = new TimeSpan(0, 1, 30);
        /// <summary>
        /// Becomes a 60000 ms socket receive timeout, so a silent minute makes ReadByte throw; the
        /// connection is then closed and re-established.
        /// </summary>
        private readonly TimeSpan DefaultTimeOut_ = new TimeSpan(0, 1, 0);
        private TcpClient client_;
        /// <summary>
        /// QueryGate_ allows two concurrent stream-info requests in Query; ThreadPoolSemaphore
        /// allows 20 frames queued or running in EventSend before the reader blocks.
        /// </summary>
        private Semaphore QueryGate_;
        private Semaphore ThreadPoolSemaphore;

        private LiveCommentServer(string userAgent, string userAgentForGettingAlertStatus)
        {
            QueryGate_ = new Semaphore(2,2);
            ThreadPoolSemaphore = new Semaphore(20, 20);
            // The thread is created here but started only by Start; as a background thread it does
            // not keep the process alive.
            WorkingThread_ = new Thread(ThreadMain);
            WorkingThread_.Name = "ApiRecieverWorker";
            WorkingThread_.IsBackground = true;
            Buffer_ = new System.IO.MemoryStream();

            // One delegate is reused for every queued frame.
            CallBack_ = new WaitCallback(EventSend);

            MailAddress = null;
            Password = null;
            IsStarted = false;
            client_ = null;

            Inspector_ = new System.Collections.Generic.HashSet<string>();
            // An empty read-only list, so RegisteredStationIds is never null even before any
            // fetch.
            RegisteredStationIds_ = new System.Collections.ObjectModel.ReadOnlyCollection<string>(new System.Collections.Generic.List<string>());

            UserAgent = userAgent;
            UserAgentForGettingAlertStatus = userAgentForGettingAlertStatus;

            EnableFiltering = true;

        }
        private LiveCommentServer(string mailAddress, string password, string userAgent, string userAgentForGettingAlertStatus)
            : this(userAgent, userAgentForGettingAlertStatus)
        {
            MailAddress = mailAddress;
            Password = password;

            Inspector_ = new System.Collections.Generic.HashSet<string>();
            // This runs the login and status request synchronously on the caller's thread; the
            // lines around it reassign values the chained constructor already set.
            RegisteredStationIds_ = new System.Collections.ObjectModel.ReadOnlyCollection<string>( LiveCommentServer.RefreshCommunities(mailAddress, password,userAgent, userAgentForGettingAlertStatus));

            UserAgent = userAgent;
            UserAgentForGettingAlertStatus = userAgentForGettingAlertStatus;

            EnableFiltering = true;

        }
        /// <summary>
        /// When false, EventSend forwards every notice regardless of the ids added through
        /// RegisterNotifiedStation; both constructors set it to true.
        /// </summary>
        public bool EnableFiltering { get; set; }

        /// <summary>
        /// 接続する際のユーザエージェントを指定または返します。
        /// </summary>
        public string UserAgent { get; private set; }
        /// <summary>
        /// アラートステータスを取得する際のユーザエージェントを指定または返します。
        /// </summary>
        public string UserAgentForGettingAlertStatus { get; private set; }

        /// <summary>
        /// 匿名セッションかどうかを返します。
        /// </summary>
        public bool IsAnonymousSession
        {
            get
            {
                // Only null counts as missing, so empty strings from a null credential make the
                // session authenticated.
                if (this.MailAddress == null || this.Password == null) return true;
                else return false;
            }
        }
        /// <summary>
        /// リスナー開始
        /// </summary>
        public bool IsStarted{ get; private set; }
        /// <summary>
        /// メールアドレス
        /// </summary>
        public string MailAddress { get; private set; }
        /// <summary>
        /// パスワード
        /// </summary>
        public string Password { get; private set; }

        /// <summary>
        /// Holds the ids added by RegisterNotifiedStation, which EventSend matches against each
        /// notice's second field; writes are made under a lock on the set itself.
        /// </summary>
        System.Collections.Generic.HashSet<string> Inspector_;
        /// <summary>
        /// The collection is replaced as a whole rather than changed in place, so a caller holding
        /// the old instance keeps a fixed snapshot.
        /// </summary>
        System.Collections.ObjectModel.ReadOnlyCollection<string> RegisteredStationIds_;
        public System.Collections.ObjectModel.ReadOnlyCollection<string> RegisteredStationIds 
        {
            get { return RegisteredStationIds_; }
        }
        /// <summary>
        /// フォローしている放送局を再取得します
        /// </summary>
        public void RefreshCommunities()
        {
            // An anonymous session keeps its current list and makes no requests.
            if (!IsAnonymousSession)
            {
                RegisteredStationIds_ =
                    new System.Collections.ObjectModel.ReadOnlyCollection<string>(
                        LiveCommentServer.RefreshCommunities(
                            this.MailAddress,
                            this.Password,
                            this.UserAgent,
                            this.UserAgentForGettingAlertStatus));
            }
        }

        public void RegisterNotifiedStation(string id)
        {
            if (id == null) return;
            lock(Inspector_)
            {
                // A duplicate id is ignored; ids are never removed, so the set only grows.
                if (!Inspector_.Contains(id)) Inspector_.Add(id);
            }
        }

        public void Start()
        {
            // Repeated calls while IsStarted is true do nothing, so the worker thread starts at
            // most once per flag cycle.
            if(IsStarted)return;
            IsStarted = true;
            WorkingThread_.Start();
        }

        private void ThreadMain()
        {
            try
            {
                // If the constructor's fetch produced nothing, the worker tries once more here,
                // off the caller's thread.
                if (this.RegisteredStationIds.Count == 0) this.RefreshCommunities();

                while (true)
                {
                    ServerData remoteParams = null;
                    try
                    {
                        #region リモートパラメータを取得する
                        // Every pass of the outer loop logs in again and fetches fresh server
                        // parameters, so each reconnect uses a new ticket.
                        if (this.IsAnonymousSession)
                        {
                            remoteParams = GetServerData(this.UserAgent);
                        }
                        else
                        {
                            string ticket = LiveCommentServer.GetTicket(MailAddress, Password, this.UserAgent);
                            if (ticket != null) remoteParams = GetServerData(ticket, this.UserAgentForGettingAlertStatus);
                        }

                        // Null means a refused login or a status other than ok; the thread raises
                        // AuthenticationFailed and ends for good, while IsStarted stays true, so
                        // Start will not launch it again.
                        if (remoteParams == null)
                        {
                            this.OnAuthenticationFailed(this, EventArgs.Empty);
                            return;
                        }
                        #endregion
                    }
                    catch (System.Exception)
                    {
                        // Any exception here, whether network, XML or a missing element, leads to
                        // a 90 s wait, a community refresh and another attempt, with no limit on
                        // retries.
                        Thread.Sleep(DefaultDelay_);
                        this.RefreshCommunities();
                        continue;
                    }


                    try
                    {
                        client_ = new TcpClient(remoteParams.Address, remoteParams.Port);
                    }
                    catch (SocketException)
                    {
                        // An unreachable message server is tried again after the same delay.
                        Thread.Sleep(DefaultDelay_);
                        continue;
                    }
                    client_.ReceiveTimeout = (int)(DefaultTimeOut_.TotalMilliseconds);
                    // The request is a single XML element ended by a zero byte, the same delimiter
                    // the reader below uses to split incoming frames.
                    string threadParam = string.Format("<thread thread=\"{0}\" version=\"20061206\" res_from=\"-200\"/>\0", remoteParams.Thread);
                    System.IO.Stream netStream = client_.GetStream();

                    byte[] command = System.Text.Encoding.UTF8.GetBytes(threadParam);
                    netStream.Write(command, 0, command.Length);
                    netStream.Flush();

                    command = null;

                    // Collects the bytes of the current frame until its terminating zero byte.
                    MemoryStream memStream = new MemoryStream();
                    StreamReader uReader = new StreamReader(memStream);
                    while (true)
                    {
                        // The flag is checked before each byte, so clearing IsStarted ends the
                        // loop at the next byte received or at the next receive timeout.
                        if (!IsStarted)break;
                        int i = -1;
                        try
                        {
                            // Any read error, including the receive timeout, closes the client and
                            // leaves the inner loop, so reconnection happens at once with no
                            // delay.
                            i=netStream.ReadByte();
                        }
                        catch (System.Exception)
                        {
                            client_.Close();
                            break;
                        }
                        // For example, the bytes of "<x>123,co1,456</x>" followed by 0 are parsed
                        // as one XmlDocument and queued; the zero byte itself is not stored.
                        if (i == 0)
                        {
                            #region XML化

                            memStream.Position = 0;
                            System.Xml.XmlDocument xml = new XmlDocument();
                            xml.XmlResolver = null;
                            xml.Load(memStream);
                            // A slot is taken before queuing and released in EventSend's finally
                            // block, so once 20 frames are outstanding the reader waits here.
                            ThreadPoolSemaphore.WaitOne();
                            ThreadPool.QueueUserWorkItem(CallBack_, xml);
                            // Setting the length to zero also moves Position back to 0, so the
                            // next bytes start a fresh frame.
                            memStream.SetLength(0);
                            #endregion
                        }
                        else if (i == -1)
                        {
                            client_.Close();
                            break;
                        }
                        else
                        {
                            memStream.WriteByte((byte)i);
                        }

                    }
                    // Reaching here without a stop request means the connection ended; the outer
                    // loop reconnects with new parameters.
                    if (!IsStarted) break;
                }
            }
            catch (ThreadAbortException)
            {
                // Dispose aborts the worker and lands here; client_ may still be null if no
                // connection was made, and the empty catch absorbs that.
                try 
                {
                        client_.Close();
                }
                catch { }
            }
        }

        WaitCallback CallBack_;
        private void EventSend(object param)
        {
            // InnerText joins all text in the frame, and it must split into exactly three comma
            // fields: "123,co1,456" gives live id "123", filter key "co1" and caster id "456".
            System.Xml.XmlDocument xml = param as System.Xml.XmlDocument;
            // Any exception, from the lookup or from a LiveProgramStarted handler, is swallowed,
            // and the finally block always gives the semaphore slot back.
            try
            {
                if (xml == null) return;
                string[] parts = xml.InnerText.Split(',');
                if (parts.Length != 3) return;
                // The notice is dropped only when filtering is on and its second field was never
                // registered.
                if (!this.Inspector_.Contains(parts[1]) && this.EnableFiltering) return;
                LiveProgram program = Query(parts[0],parts[2],this.UserAgent);
                if (program != null)
                {
                    OnLiveProgramStarted(this,new LiveProgramEventArgs(program));
                }

            }
            catch (System.Exception)
            {
            }
            finally
            {
                ThreadPoolSemaphore.Release();
            }
        }
       private LiveProgram Query(string LiveID, string CasterID,string UserAgent)
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            // At most two lookups run at once; the slot is released right after the download, so
            // parsing below does not hold it.
            QueryGate_.WaitOne();
            try
            {
                WebClient client = new WebClient();

                // The numeric live id is prefixed with "lv" to form the request path, e.g. "123"
                // becomes lv123.
                HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(string.Format( @"http://live.nicovideo.jp/api/getstreaminfo/lv{0}",LiveID));
                request.UserAgent = UserAgent;
                using (var response = request.GetResponse())
                using (var stream = response.GetResponseStream())
                {
                    doc.Load(stream);
                }
            }
            finally
            {
                QueryGate_.Release();
            }
            XPathNavigator navi = doc.SelectSingleNode("/getstreaminfo").CreateNavigator();
            string st = navi.GetAttribute("status",string.Empty);
            // A status other than ok or an empty request_id makes the lookup return null, and
            // EventSend then raises nothing.
            if (st.ToLower() != "ok") return null;
            LiveProgram program = new LiveProgram();
            st = navi.SelectSingleNode("request_id").InnerXml;
            if (st == null || st.Length == 0) return null;


            // int.Parse throws on non-numeric ids, and EventSend's catch then drops the notice.
            program.Id = int.Parse(LiveID);
            program.CasterId = int.Parse(CasterID);

            // From here title, description and default_community are read relative to streaminfo.
            navi = navi.SelectSingleNode("streaminfo");

            #region 放送番組

            #region タイトル

            st = navi.SelectSingleNode("title").InnerXml;
            program.Title = st;

            #endregion

            #region 概要

            st = navi.SelectSingleNode("description").InnerXml;
            program.ShortContent = st;

            #endregion

            #region ステーション

            st = navi.SelectSingleNode("default_community").InnerXml;
            program.Station.Id = st;
            // An absolute path moves the navigator to communityinfo, so name and thumbnail are
            // read relative to it.
            navi = navi.SelectSingleNode("/getstreaminfo/communityinfo");

            #region ステーション名

            st = navi.SelectSingleNode("name").InnerXml;
            program.Station.Name = st;

            #endregion

            #region ステーションアイコン

            st = navi.SelectSingleNode("thumbnail").InnerXml;
            // new Uri throws on an empty or relative thumbnail value, which drops the whole
            // notice.
            program.Station.IconUri = new Uri(st);

            #endregion

            #endregion

            program.IsOnAir = true;

            #region 放送開始日時

            // The start time is the local clock at lookup time, not a value from the response.
            program.StartDateTime = System.DateTime.Now;
            #endregion

            program.CrawlingDateTime = System.DateTime.Now;
            program.CasterName = null;

            #endregion
            return program;
        }


        private void OnLiveProgramStarted(object Sender, LiveProgramEventArgs e)
        {
            if (LiveProgramStarted != null)
            {
                // Handlers run synchronously on the pool thread that processed the frame.
                LiveProgramStarted(Sender, e);
            }
        }

        private void OnAuthenticationFailed(object sender, EventArgs e)
        {
            if (AuthenticationFailed != null)
            {
                // Raised on the worker thread just before it ends.
                AuthenticationFailed(sender, e);
            }
        }

        public void Dispose()
        {
            this.IsStarted = false;
            // IsStarted is cleared first so a running read loop also stops; the abort raises
            // ThreadAbortException in the worker, whose handler closes the socket.
            WorkingThread_.Abort();
        }

        /// <summary>
        /// Carries one status response: the message server's address, port and thread, plus any
        /// community ids it listed.
        /// </summary>
        private class ServerData
        {
            public ServerData()
            {
                Address = null;
                Port = 0;
                Thread = null;
                Communities = new System.Collections.Generic.List<string>();
            }
            public void AddCommunities(string communityID)
            {
                Communities.Add(communityID);
            }
            public void SetPort(string port)
            {
                Port = int.Parse(port);
            }
            public string Address { get; set; }
            public int Port { get; private set; }
            public string Thread { get; set; }
            public System.Collections.Generic.List<string> Communities { get; private set; }
        }
    }
}
