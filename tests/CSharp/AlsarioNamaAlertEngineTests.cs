using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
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
        protected const string FeedUriFormat = "http://live.nicovideo.jp/recent/rss?tab=&sort=&p={0}";

        protected readonly LiveServer Server = new LiveServer();
        private readonly IWebProxy SavedProxy_ = WebRequest.DefaultWebProxy;

        protected LiveServiceTest()
        {
            Server.Start();
            WebRequest.DefaultWebProxy = Server.Proxy;
        }

        public void Dispose()
        {
            WebRequest.DefaultWebProxy = SavedProxy_;
            Server.Stop();
        }
    }

    [Collection("LiveService")]
    public class LiveNotificationTests : LiveServiceTest
    {
        private static readonly TimeSpan Timeout = TimeSpan.FromMinutes(3);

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
            Server.Stations.Add(new StubStation { Id = "co100", Name = "Morning room" });
            Server.AddProgram(new StubProgram { Id = 1001, Title = "Morning talk", StationId = "co100", CasterName = "host", Visitors = 12, Comments = 3, IsFace = true, Start = DateTime.Now.AddMinutes(-5) });
            var started = new BlockingCollection<LiveProgram>();
            using (Start(started))
            {
                LiveProgram program;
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
            var leaving = new StubProgram { Id = 1101, Title = "Short one", StationId = "co110", Start = DateTime.Now.AddMinutes(-10) };
            Server.AddProgram(leaving);
            Server.AddProgram(new StubProgram { Id = 1102, Title = "Long one", StationId = "co111", Start = DateTime.Now.AddMinutes(-5) });
            var started = new BlockingCollection<LiveProgram>();
            var closed = new BlockingCollection<LiveProgram>();
            using (Start(started, closed))
            {
                LiveProgram program;
                Assert.True(started.TryTake(out program, Timeout));
                Assert.True(started.TryTake(out program, Timeout));
                leaving.Closed = true;
                Assert.True(closed.TryTake(out program, Timeout));
                Assert.Equal(1101, program.Id);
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
                var closedPort = new TcpListener(IPAddress.Loopback, 0);
                closedPort.Start();
                WebRequest.DefaultWebProxy = new WebProxy("127.0.0.1", ((IPEndPoint)closedPort.LocalEndpoint).Port);
                closedPort.Stop();
                notification.Start(CrawlingMode.Normal);
                SystemMessageEventArgs message;
                Assert.True(messages.TryTake(out message, Timeout));
                Assert.Equal(SystemMessageKind.Verbose, message.Kind);
                Assert.Empty(started);

                WebRequest.DefaultWebProxy = Server.Proxy;
                LiveProgram program;
                Assert.True(started.TryTake(out program, Timeout));
                Assert.Equal(1201, program.Id);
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
                server.RegisterNotifiedStation("co200");
                server.LiveProgramStarted += (sender, e) => started.Add(e.LiveProgram);
                server.Start();
                Server.AddProgram(new StubProgram { Id = 2002, Title = "Elsewhere", StationId = "co201", CasterId = 8, Start = DateTime.Now });
                Server.AddProgram(new StubProgram { Id = 2001, Title = "Speedrun", StationId = "co200", CasterId = 7, Start = DateTime.Now });

                var raised = new List<LiveProgram>();
                LiveProgram program;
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
    }

    [Collection("LiveService")]
    public class ReserveNotificationTests : LiveServiceTest
    {
        [Fact]
        public void ReservedProgramIsRaisedBeforeItsStart()
        {
            var start = DateTime.Now.AddSeconds(40);
            Server.Stations.Add(new StubStation { Id = "ch300", Name = "Concert hall" });
            Server.AddProgram(new StubProgram { Id = 3001, Title = "Concert", StationId = "ch300", Start = start });
            var started = new BlockingCollection<LiveProgram>();
            using (var notification = new LiveNotification("", FeedUriFormat, TimeSpan.FromSeconds(35)))
            {
                notification.LiveProgramStarted += (sender, e) => started.Add(e.LiveProgram);
                notification.Start(CrawlingMode.Normal);
                LiveProgram program;
                Assert.True(started.TryTake(out program, TimeSpan.FromSeconds(40)));
                Assert.True(DateTime.Now < start);
                Assert.Equal(3001, program.Id);
                Assert.True(program.IsReserved);
                Assert.Equal("Concert hall", program.Station.Name);
            }
        }
    }
}
