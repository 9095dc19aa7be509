/*
 * Runs the engine's LiveNotification and LiveCommentServer against a LiveServer stub that each
 * test starts on the loopback address and installs as the process-wide default web proxy, so every
 * WebRequest the engine sends lands on the stub. Tests give the stub programs and stations, then
 * wait on BlockingCollections that the engine's events fill from worker threads. Several tests
 * swap DefaultWebProxy mid-test for a refused or silent port to drive failure paths, then swap it
 * back. Because that proxy is global, the three test classes share one collection with parallel
 * runs disabled, and the base class restores the saved proxy when each test is disposed.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using Alsario.NamaAlert.Engine;
using Alsario.NamaAlert.Model;
using Stubs.LiveService;
using Xunit;

namespace Alsario.Tests.AlsarioNamaAlertEngine
{
    /// <summary>The tests that point the web proxy at the live service's stand-in run one at a time.</summary>
    [CollectionDefinition("LiveService", DisableParallelization = true)]
    public class LiveServiceCollection
    {
    }

    /// <summary>Starts the stand-in on 127.0.0.1 and points WebRequest.DefaultWebProxy at it.</summary>
    public abstract class LiveServiceTest : IDisposable
    {
        /// <summary>
        /// The recent-programs feed the engine pages through; {0} takes the page number.
        /// </summary>
        protected const string FeedUriFormat = "http://live.nicovideo.jp/recent/rss?tab=&sort=&p={0}";

        /// <summary>
        /// xUnit builds a new test class instance for each test, so each test gets a fresh server
        /// with no programs or stations.
        /// </summary>
        protected readonly LiveServer Server = new LiveServer();
        /// <summary>
        /// Field initializers run before the constructor body, so this holds the proxy that was in
        /// place before the test swaps in the server's.
        /// </summary>
        private readonly IWebProxy SavedProxy_ = WebRequest.DefaultWebProxy;

        protected LiveServiceTest()
        {
            Server.Start();
            WebRequest.DefaultWebProxy = Server.Proxy;
        }

        /// <summary>
        /// The proxy is restored before the server stops, so no request is left pointing at a
        /// stopped server.
        /// </summary>
        public void Dispose()
        {
            WebRequest.DefaultWebProxy = SavedProxy_;
            Server.Stop();
        }

        /// <summary>A port on 127.0.0.1 that nothing listens on, so a connection to it is refused.</summary>
        internal static int ClosedPort()
        {
            // Port 0 lets the system pick a free port; stopping the listener releases it, so the
            // returned port has no listener.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }
    }

    [Collection("LiveService")]
    public class LiveNotificationTests : LiveServiceTest
    {
        /// <summary>
        /// Bounds each wait for an event, so a missing event fails the test instead of hanging it.
        /// </summary>
        private static readonly TimeSpan Timeout = TimeSpan.FromMinutes(3);

        /// <summary>
        /// Handlers are attached before Start, so nothing the first crawl raises is missed; the
        /// caller disposes the returned notification.
        /// </summary>
        private LiveNotification Start(BlockingCollection<LiveProgram> started, BlockingCollection<LiveProgram> closed = null)
        {
            var notification = new LiveNotification("", FeedUriFormat, TimeSpan.FromSeconds(3));
            notification.LiveProgramStarted += (sender, e) => started.Add(e.LiveProgram);
            if (closed != null) notification.LiveProgramClosed += (sender, e) => closed.Add(e.LiveProgram);
            notification.Start(CrawlingMode.Normal);
            return notification;
        }

        [Fact]
        public void ProgramInFeedIsStartedWithWhatTheFeedSays()
        {
            // The station is registered so that the program's Station.Name can be checked against
            // it.
            Server.Stations.Add(new StubStation { Id = "co100", Name = "Morning room" });
            Server.AddProgram(new StubProgram { Id = 1001, Title = "Morning talk", StationId = "co100", CasterName = "host", Visitors = 12, Comments = 3, IsFace = true, Start = DateTime.Now.AddMinutes(-5) });
            var started = new BlockingCollection<LiveProgram>();
            using (Start(started))
            {
                LiveProgram program;
                // TryTake returns false once Timeout passes, which fails the assertion.
                Assert.True(started.TryTake(out program, Timeout));
                Assert.Equal(1001, program.Id);
                Assert.Equal("Morning talk", program.Title);
                Assert.Equal("co100", program.Station.Id);
                Assert.Equal("Morning room", program.Station.Name);
                Assert.Equal("host", program.CasterName);
                Assert.Equal(12, program.VisitorCount);
                Assert.Equal(3, program.CommentCount);
                Assert.True(program.IsFace);
            }
        }

        [Fact]
        public void ProgramThatLeavesTheFeedIsClosed()
        {
            // The reference is kept so Closed can be set later, which makes IsOnAir false for this
            // program.
            var leaving = new StubProgram { Id = 1101, Title = "Short one", StationId = "co110", Start = DateTime.Now.AddMinutes(-10) };
            Server.AddProgram(leaving);
            Server.AddProgram(new StubProgram { Id = 1102, Title = "Long one", StationId = "co111", Start = DateTime.Now.AddMinutes(-5) });
            var started = new BlockingCollection<LiveProgram>();
            var closed = new BlockingCollection<LiveProgram>();
            using (Start(started, closed))
            {
                LiveProgram program;
                // Both programs must be seen as started before one closes; closing 1101 earlier
                // could mean it is never started at all.
                Assert.True(started.TryTake(out program, Timeout));
                Assert.True(started.TryTake(out program, Timeout));
                leaving.Closed = true;
                Assert.True(closed.TryTake(out program, Timeout));
                Assert.Equal(1101, program.Id);
                // Only 1101 may close; 1102 stays on air.
                Assert.Empty(closed);
            }
        }

        [Fact]
        public void UnreachableFeedSendsSystemMessageAndCrawlingGoesOn()
        {
            Server.AddProgram(new StubProgram { Id = 1201, Title = "Late find", StationId = "co120", Start = DateTime.Now.AddMinutes(-1) });
            var started = new BlockingCollection<LiveProgram>();
            var messages = new BlockingCollection<SystemMessageEventArgs>();
            var notification = new LiveNotification("", FeedUriFormat, TimeSpan.FromSeconds(3));
            using (notification)
            {
                notification.LiveProgramStarted += (sender, e) => started.Add(e.LiveProgram);
                notification.SendSystemMessage += (sender, e) => messages.Add(e);
                // Swapped after the handlers are attached and before Start, so the very first
                // crawl cannot connect.
                WebRequest.DefaultWebProxy = new WebProxy("127.0.0.1", ClosedPort());
                notification.Start(CrawlingMode.Normal);
                SystemMessageEventArgs message;
                Assert.True(messages.TryTake(out message, Timeout));
                Assert.Equal(SystemMessageKind.Verbose, message.Kind);
                // The failed crawl must raise no program.
                Assert.Empty(started);

                // With the server reachable again, a later cycle of the same worker must still
                // find 1201.
                WebRequest.DefaultWebProxy = Server.Proxy;
                LiveProgram program;
                Assert.True(started.TryTake(out program, Timeout));
                Assert.Equal(1201, program.Id);
            }
        }

        [Fact]
        public void CrawlingResumesWhenSleepEnds()
        {
            Server.AddProgram(new StubProgram { Id = 1301, Title = "Before the nap", StationId = "co130", Start = DateTime.Now.AddMinutes(-1) });
            var started = new BlockingCollection<LiveProgram>();
            using (var notification = Start(started))
            {
                LiveProgram program;
                Assert.True(started.TryTake(out program, Timeout));
                // Sleep is requested only after the first program has been seen.
                notification.ChangeCrawlingMode(CrawlingMode.Sleep);
                // The inspection that ends the running cycle still finds this one; then the worker sleeps.
                Server.AddProgram(new StubProgram { Id = 1302, Title = "Nap time", StationId = "co131", Start = DateTime.Now });
                Assert.True(started.TryTake(out program, Timeout));
                Assert.Equal(1302, program.Id);
                // Nothing marks the moment the worker goes to sleep after that inspection; a
                // mode change before it would not be a wake-up from sleep.
                Thread.Sleep(TimeSpan.FromSeconds(2));

                // Switching back to Normal wakes the sleeping worker; 1303 is added after the
                // wake-up, so only a resumed crawl can find it.
                notification.ChangeCrawlingMode(CrawlingMode.Normal);
                Server.AddProgram(new StubProgram { Id = 1303, Title = "After the nap", StationId = "co132", Start = DateTime.Now });
                Assert.True(started.TryTake(out program, TimeSpan.FromMinutes(1)));
                Assert.Equal(1303, program.Id);
            }
        }

        [Fact]
        public void DisposeDuringACrawlStopsTheWorker()
        {
            var started = new BlockingCollection<LiveProgram>();
            // Set by FirstCrawlingCompleted; shows that the crawl cut short by Dispose returned.
            var crawled = new ManualResetEventSlim();
            var notification = new LiveNotification("", FeedUriFormat, TimeSpan.FromSeconds(3));
            notification.LiveProgramStarted += (sender, e) => started.Add(e.LiveProgram);
            notification.FirstCrawlingCompleted += (sender, e) => crawled.Set();
            // This listener accepts connections but never answers, so a request sent through it
            // blocks.
            var silent = new TcpListener(IPAddress.Loopback, 0);
            var accepted = new List<TcpClient>();
            silent.Start();
            try
            {
                // The crawl's first request goes to a server that never answers.
                WebRequest.DefaultWebProxy = new WebProxy("127.0.0.1", ((IPEndPoint)silent.LocalEndpoint).Port);
                notification.Start(CrawlingMode.Normal);
                string requestLine;
                // Connections are accepted until one asks for the feed; earlier ones stay open in
                // accepted and unanswered. Through a proxy the request line carries the full URI,
                // so the path check works.
                do
                {
                    var accept = silent.AcceptTcpClientAsync();
                    Assert.True(accept.Wait(Timeout));
                    accepted.Add(accept.Result);
                    requestLine = new StreamReader(accept.Result.GetStream()).ReadLine();
                } while (!requestLine.Contains("/recent/rss"));
                // Disposed while the feed request is still hanging; the proxy then points back at
                // the server, so any later crawl would reach it.
                notification.Dispose();
                WebRequest.DefaultWebProxy = Server.Proxy;

                // The interrupted crawl is expected to finish and raise FirstCrawlingCompleted
                // even after Dispose.
                Assert.True(crawled.Wait(Timeout));
                Server.AddProgram(new StubProgram { Id = 1401, Title = "After the end", StationId = "co140", Start = DateTime.Now.AddMinutes(-1) });
                LiveProgram program;
                // Thirty seconds with no start for 1401 shows no crawl ran after Dispose.
                Assert.False(started.TryTake(out program, TimeSpan.FromSeconds(30)));
            }
            finally
            {
                // Runs whether or not an assertion failed; on the passing path this is a second
                // Dispose call on the same notification.
                notification.Dispose();
                silent.Stop();
                // Closing the accepted clients ends the connections that were left hanging.
                accepted.ForEach(client => client.Close());
            }
        }
    }

    [Collection("LiveService")]
    public class LiveCommentServerTests : LiveServiceTest
    {
        [Fact]
        public void AnonymousSessionRaisesProgramsOfRegisteredStationsOnly()
        {
            Server.Stations.Add(new StubStation { Id = "co200", Name = "Game room" });
            var started = new BlockingCollection<LiveProgram>();
            using (var server = LiveCommentServer.CreateAnonymousSession(""))
            {
                // Only co200 is registered, so program 2002 on co201 must not be raised.
                server.RegisterNotifiedStation("co200");
                server.LiveProgramStarted += (sender, e) => started.Add(e.LiveProgram);
                server.Start();
                // The unregistered program is added first, so if it were raised it would reach
                // raised before 2001 does.
                Server.AddProgram(new StubProgram { Id = 2002, Title = "Elsewhere", StationId = "co201", CasterId = 8, Start = DateTime.Now });
                Server.AddProgram(new StubProgram { Id = 2001, Title = "Speedrun", StationId = "co200", CasterId = 7, Start = DateTime.Now });

                var raised = new List<LiveProgram>();
                LiveProgram program;
                // Collects until 2001 arrives or 30 seconds pass with nothing new; Assert.Single
                // then fails if 2002 was raised too.
                while (started.TryTake(out program, TimeSpan.FromSeconds(30)))
                {
                    raised.Add(program);
                    if (program.Id == 2001) break;
                }
                program = Assert.Single(raised);
                Assert.Equal(2001, program.Id);
                Assert.Equal(7, program.CasterId);
                Assert.Equal("Speedrun", program.Title);
                Assert.Equal("co200", program.Station.Id);
                Assert.Equal("Game room", program.Station.Name);
            }
        }

        [Fact]
        public void SignedInSessionOutlivesAnUnreachableNetwork()
        {
            // Every request, sign-in included, goes to a refused port.
            WebRequest.DefaultWebProxy = new WebProxy("127.0.0.1", ClosedPort());
            using (var server = LiveCommentServer.CreateAuthenticSession(new NetworkCredential("viewer@example.com", "secret")))
            {
                server.Start();
                // False means the worker thread was still running five seconds after Start.
                Assert.False(WorkerEnds(server));
            }
        }

        [Fact]
        public void RefusedAlertServerDoesNotEndTheWorker()
        {
            // Only the alert stream's port is closed; the HTTP requests still reach the server.
            Server.AlertPort = ClosedPort();
            using (var server = LiveCommentServer.CreateAnonymousSession(""))
            {
                server.Start();
                Assert.False(WorkerEnds(server));
            }
        }

        /// <summary>
        /// Whether the session's alert worker ends within five seconds. The test host keeps running
        /// when a worker thread throws (its config sets the legacy unhandled-exception policy), so
        /// such a worker simply ends.
        /// </summary>
        private static bool WorkerEnds(LiveCommentServer server)
        {
            // Reads the session's private thread field by reflection; if the field name no longer
            // matches, GetField returns null and GetValue throws NullReferenceException.
            var worker = (Thread)typeof(LiveCommentServer).GetField("WorkingThread_", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(server);
            // Join returns true only if the thread ended within the five seconds.
            return worker.Join(TimeSpan.FromSeconds(5));
        }
    }

    [Collection("LiveService")]
    public class ReserveNotificationTests : LiveServiceTest
    {
        [Fact]
        public void ReservedProgramIsRaisedBeforeItsStart()
        {
            Server.Stations.Add(new StubStation { Id = "ch300", Name = "Concert hall" });
            // A channel station; the program comes from the schedule, so it must be marked
            // reserved.
            var program = RaiseBeforeStart(new StubProgram { Id = 3001, Title = "Concert", StationId = "ch300" });
            Assert.True(program.IsReserved);
            Assert.Equal("Concert hall", program.Station.Name);
        }

        [Fact]
        public void ReservedProgramIsRaisedWhenTheFirstScheduleRequestFails()
        {
            // The first timeline request is refused and every later request reaches the server, so
            // the engine has to retry the schedule.
            WebRequest.DefaultWebProxy = new FirstScheduleRequestRefused(Server.Port, ClosedPort());
            RaiseBeforeStart(new StubProgram { Id = 3101, Title = "Recital", StationId = "ch310" });
        }

        /// <summary>
        /// Adds a program that starts in 40 seconds, runs the engine with a lead of 35 seconds and
        /// returns what it raises, which must come before the start.
        /// </summary>
        private LiveProgram RaiseBeforeStart(StubProgram reserved)
        {
            // Starts 40 seconds from now with a 35 second lead, so the program becomes due about 5
            // seconds in and must be raised before the 40 seconds pass.
            reserved.Start = DateTime.Now.AddSeconds(40);
            Server.AddProgram(reserved);
            var started = new BlockingCollection<LiveProgram>();
            using (var notification = new LiveNotification("", FeedUriFormat, TimeSpan.FromSeconds(35)))
            {
                notification.LiveProgramStarted += (sender, e) => started.Add(e.LiveProgram);
                notification.Start(CrawlingMode.Normal);
                LiveProgram program;
                // The wait is as long as the time to the start; the next assertion checks that the
                // raise came before the start.
                Assert.True(started.TryTake(out program, TimeSpan.FromSeconds(40)));
                Assert.True(DateTime.Now < reserved.Start);
                Assert.Equal(reserved.Id, program.Id);
                return program;
            }
        }

        /// <summary>Sends the first schedule request to a port that refuses it, and every request after it to the stand-in.</summary>
        private class FirstScheduleRequestRefused : IWebProxy
        {
            private readonly Uri Server_;
            private readonly Uri Refusing_;
            /// <summary>
            /// 0 until the first timeline request has been sent to the refusing port, 1 after.
            /// </summary>
            private int Refused_;

            public FirstScheduleRequestRefused(int serverPort, int refusingPort)
            {
                Server_ = new Uri("http://127.0.0.1:" + serverPort + "/");
                Refusing_ = new Uri("http://127.0.0.1:" + refusingPort + "/");
            }

            public ICredentials Credentials { get; set; }

            public Uri GetProxy(Uri destination)
            {
                // The path is tested first, so only a timeline request can use up the refusal;
                // Interlocked.Exchange sets the flag to 1 and returns its old value, so only the
                // first such request sees 0 and gets the refusing port, even when requests run at
                // once.
                return destination.AbsolutePath == "/api/timeline.php" && Interlocked.Exchange(ref Refused_, 1) == 0 ? Refusing_ : Server_;
            }

            public bool IsBypassed(Uri host)
            {
                // Nothing is bypassed, so every request, the loopback ones included, goes through
                // GetProxy.
                return false;
            }
        }
    }
}
