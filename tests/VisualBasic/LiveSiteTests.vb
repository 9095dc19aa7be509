Imports System.IO
Imports System.Net
Imports System.Threading.Tasks
Imports Alsario.NamaAlert.Engine
Imports Alsario.NamaAlert.Model
Imports Stubs.LiveService

''' <summary>
''' LiveSite against the stand-in server, reached through WebRequest.DefaultWebProxy. Every test
''' class that sets the default proxy belongs to this collection, so they never run side by side.
''' </summary>
<Collection("DefaultWebProxy")>
Public Class LiveSiteTests
    Implements IDisposable

    Private ReadOnly Server As New LiveServer()
    Private ReadOnly SavedProxy As IWebProxy = WebRequest.DefaultWebProxy
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "LiveSiteTests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Server.Stations.Add(New StubStation With {.Id = "co1234", .Name = "夜の雑談室", .Level = 42, .MemberCount = 1500})
        Server.Stations.Add(New StubStation With {.Id = "co77", .Name = "Quiet room", .Level = 3, .MemberCount = 12})
        Server.Stations.Add(New StubStation With {.Id = "ch555", .Name = "Official News"})
        Server.Start()
        WebRequest.DefaultWebProxy = Server.Proxy
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        WebRequest.DefaultWebProxy = SavedProxy
        Server.Stop()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

    Private Shared Async Function Within(Of T)(ByVal pending As Task(Of T)) As Task(Of T)
        Assert.Same(pending, Await Task.WhenAny(pending, Task.Delay(TimeSpan.FromSeconds(60))))
        Return pending.Result
    End Function

    ''' <summary>The station look-up job: the worker lower-cases the id and reads the community's thumb page.</summary>
    <Fact>
    Public Async Function GetStationAsyncRaisesStationRetrievedFromTheStationPage() As Task
        Dim site As New LiveSite(Folder)
        Dim retrieved As New TaskCompletionSource(Of NamaAlert.Model.Station)
        AddHandler site.StationRetrieved, Sub(sender, e) retrieved.TrySetResult(e.Station)
        site.GetStationAsync("CO1234")
        Dim station = Await Within(retrieved.Task)
        Assert.Equal("co1234", station.Id)
        Assert.Equal("夜の雑談室", station.Name)
        Assert.Equal(42, station.Level)
        Assert.Equal(1500, station.MemberCount)
        ' The look-up also fills the table that GetCommunityLevelAndMemberCount reads.
        Assert.Equal(1500, site.GetCommunityLevelAndMemberCount("co1234").MemberCount)
    End Function

    <Fact>
    Public Sub AChannelGetsItsNameOnly()
        Dim station = New LiveSite(Folder).GetStation("ch555")
        Assert.Equal("Official News", station.Name)
        Assert.Equal(0, station.Level)
        Assert.Equal(0, station.MemberCount)
    End Sub

    ''' <summary>
    ''' A station whose page can't be fetched (one the site doesn't know, or any while the site is
    ''' down) is not retrieved, and the counts cached for it stay; an id of no known kind is not
    ''' looked up.
    ''' </summary>
    <Fact>
    Public Sub AStationWhosePageCannotBeFetchedIsNotRetrieved()
        Dim site As New LiveSite(Folder)
        Assert.Null(site.GetStation("co999"))
        Assert.Null(site.GetCommunityLevelAndMemberCount("co999"))
        Assert.Null(site.GetStation("lv100"))
        Assert.Equal(1500, site.GetStation("co1234").MemberCount)
        Server.Stop()
        Assert.Null(site.GetStation("co1234"))
        Assert.Equal(1500, site.GetCommunityLevelAndMemberCount("co1234").MemberCount)
    End Sub

    ''' <summary>
    ''' The archive job: the downloaded archive gives each community's level and member count, and a
    ''' LiveSite made later on the same folder reads it at start.
    ''' </summary>
    <Fact>
    Public Async Function DownloadArchiveAsyncFillsLevelsAndMemberCounts() As Task
        Dim site As New LiveSite(Folder)
        Assert.Null(site.GetCommunityLevelAndMemberCount("co77"))
        Dim completed As New TaskCompletionSource(Of Boolean)
        AddHandler site.DownloadCompleted, Sub(sender, e) completed.TrySetResult(True)
        site.DownloadArchiveAsync()
        Await Within(completed.Task)

        For Each reader In {site, New LiveSite(Folder)}
            Dim community = reader.GetCommunityLevelAndMemberCount("co1234")
            Assert.Equal(42, community.Level)
            Assert.Equal(1500, community.MemberCount)
            Assert.Equal(3, reader.GetCommunityLevelAndMemberCount("co77").Level)
            Assert.Null(reader.GetCommunityLevelAndMemberCount("co999"))
            Assert.Null(reader.GetCommunityLevelAndMemberCount("ch555"))
        Next
    End Function

End Class
