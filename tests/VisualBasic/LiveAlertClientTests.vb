Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports Evletra.NicoVideo.LiveStreaming
Imports Stubs.LiveService

''' <summary>
''' 016's LiveAlertClient, as NicoLiveAlertSource (008) drives it, against the stand-in for the
''' live service. WebRequest.DefaultWebProxy is process-wide, so these run in one collection.
''' </summary>
<Collection("DefaultWebProxy")>
Public Class LiveAlertClientTests

    ''' <summary>
    ''' This is the upper bound for each Take, so a missing event fails the test instead of blocking
    ''' it.
    ''' </summary>
    Private Shared ReadOnly Timeout As TimeSpan = TimeSpan.FromSeconds(20)

    ''' <summary>
    ''' The alert job: connect (a second Connect before Close is refused), hear of a program as it
    ''' starts on a background thread, which doesn't keep the process alive, look it up, close.
    ''' </summary>
    <Fact>
    Public Sub ConnectsRaisesStartedProgramsFilledFromStreamInfoAndCloses()
        Using server As New LiveServer()
            server.Stations.Add(New StubStation With {.Id = "co123", .Name = "Station One"})
            ' Started before the client connects: the stream replays it on the thread request.
            server.AddProgram(New StubProgram With {.Id = 1000, .Title = "Earlier", .StationId = "co123", .CasterId = 7, .Start = DateTime.Now.AddMinutes(-5)})
            server.Start()
            Dim previousProxy As IWebProxy = WebRequest.DefaultWebProxy
            ' Requests go through WebRequest.DefaultWebProxy, so pointing it at the server sends
            ' the client's traffic there. It is process-wide, so it is restored in Finally.
            WebRequest.DefaultWebProxy = server.Proxy
            Try
                Dim client As New LiveAlertClient
                ' Events are raised on other threads, so each kind is queued here and read in
                ' order by Take, which waits with a limit.
                Dim completed As New BlockingCollection(Of AsyncCompletedEventArgs)
                Dim connectedStates As New BlockingCollection(Of Boolean)
                Dim started As New BlockingCollection(Of LiveProgramStartedEventArgs)
                Dim readInTheBackground As New BlockingCollection(Of Boolean)
                AddHandler client.ConnectCompleted, Sub(sender, e) completed.Add(e)
                AddHandler client.ConnectedChanged, Sub(sender, e) connectedStates.Add(client.Connected)
                ' This is a second handler on the same event, so the thread check is recorded
                ' apart from the event arguments.
                AddHandler client.LiveProgramStarted, Sub(sender, e) readInTheBackground.Add(Threading.Thread.CurrentThread.IsBackground)
                AddHandler client.LiveProgramStarted, Sub(sender, e) started.Add(e)

                ' The call returns before the connection is made. Its outcome arrives only through
                ' ConnectCompleted and ConnectedChanged.
                client.ConnectAsync(10)

                Assert.Null(Take(completed).Error)
                Assert.True(Take(connectedStates))
                Assert.Throws(Of InvalidOperationException)(Sub() client.Connect(10))
                ' The first program heard is the earlier one, replayed by the stream. Id's
                ' ToString joins its prefix "lv" with its number 1000.
                Assert.Equal("lv1000", Take(started).LiveProgram.Id.ToString())
                Assert.True(Take(readInTheBackground))

                server.AddProgram(New StubProgram With {.Id = 1001, .Title = "Now on air", .Description = "A test broadcast", .StationId = "co123", .CasterId = 42, .Start = DateTime.Now.AddMinutes(-1)})

                Dim e1 As LiveProgramStartedEventArgs = Take(started)
                Assert.Null(e1.Error)
                Dim program = e1.LiveProgram
                Assert.Equal("lv1001", program.Id.ToString())
                Assert.Equal("Now on air", program.Title)
                Assert.Equal("A test broadcast", program.Description)
                Assert.Equal(New Uri("http://live.nicovideo.jp/watch/lv1001"), program.Uri)
                ' A user id has an empty prefix, so ToString gives only the digits.
                Assert.Equal("42", program.Caster.Id.ToString())
                Assert.Equal("co123", program.ChannelCommunity.Id.ToString())
                Assert.Equal("Station One", program.ChannelCommunity.Name)
                Assert.Equal(New Uri("http://icon.nimg.jp/community/co123.jpg"), program.ChannelCommunity.IconUri)
                ' This address comes from ChannelCommunity's constructor, which picks the
                ' community format for the "co" prefix.
                Assert.Equal(New Uri("http://com.nicovideo.jp/community/co123"), program.ChannelCommunity.Uri)

                client.Close()

                ' Close raises ConnectedChanged once more, this time with False.
                Assert.False(Take(connectedStates))
                Assert.False(client.Connected)
            Finally
                WebRequest.DefaultWebProxy = previousProxy
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ConnectCompletedCarriesTheErrorWhenTheAlertServerCannotBeReached()
        ' A port that was free a moment ago: nothing answers there.
        Dim port As Integer = FreePort()
        Dim previousProxy As IWebProxy = WebRequest.DefaultWebProxy
        ' Nothing listens on that port, so the request fails and its WebException is expected to
        ' reach ConnectCompleted.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", port)
        Try
            Dim client As New LiveAlertClient
            Dim completed As New BlockingCollection(Of AsyncCompletedEventArgs)
            Dim connectedChanges As Integer = 0
            AddHandler client.ConnectCompleted, Sub(sender, e) completed.Add(e)
            AddHandler client.ConnectedChanged, Sub(sender, e) Threading.Interlocked.Increment(connectedChanges)

            client.ConnectAsync(10)

            Assert.IsType(Of WebException)(Take(completed).Error)
            Assert.False(client.Connected)
            ' A failed connect never raises ConnectedChanged.
            Assert.Equal(0, connectedChanges)
        Finally
            WebRequest.DefaultWebProxy = previousProxy
        End Try
    End Sub

    ''' <summary>The next event, waited for at most wait (default Timeout).</summary>
    Friend Shared Function Take(Of T)(items As BlockingCollection(Of T), Optional wait As TimeSpan? = Nothing) As T
        Dim item As T = Nothing
        ' If(wait, Timeout) uses Timeout when no wait is given. On timeout the assertion fails,
        ' and item would have stayed at its default.
        Assert.True(items.TryTake(item, If(wait, Timeout)), "no event within the timeout")
        Return item
    End Function

    ''' <summary>A port of 127.0.0.1 that was free a moment ago.</summary>
    Friend Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port. Stopping the listener releases it, though
        ' something else may take it before the test uses it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

End Class
