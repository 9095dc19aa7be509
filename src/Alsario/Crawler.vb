#Region " Namespaces "

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports System.Xml.Linq
Imports Alsario.NamaAlert.Engine.LiveNotification
Imports <xmlns:nicolive="http://live.nicovideo.jp/">

#End Region

Partial Public Class Crawler

#Region " Constructors "

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Crawler"/> class.
    ''' </summary>
    Public Sub New()
        ' Each lookup kind has its own worker, so a station, a programme and a feed crawl can
        ' run at the same time. Calls of the same kind share one worker, but for a station or
        ' programme lookup that comes while the last one still runs.
        Me.StationWorker = New BackgroundWorker()
        Me.StationWorker.WorkerSupportsCancellation = True
        Me.ProgramWorker = New BackgroundWorker()
        Me.ProgramWorker.WorkerSupportsCancellation = True
        Me.CrawlWorker = New BackgroundWorker()
        ' Only CrawlWorker reports progress. Calling ReportProgress on the other two workers
        ' would throw InvalidOperationException.
        Me.CrawlWorker.WorkerReportsProgress = True
        Me.CrawlWorker.WorkerSupportsCancellation = True
    End Sub

#End Region

#Region " Private Fields "

    ''' <summary>
    ''' Crawl count modulo 6. A value of 0 marks a full crawl and 1 to 5 a short one. It starts
    ''' at 0, so the first crawl is a full one.
    ''' </summary>
    Private counter As Integer
    ''' <summary>
    ''' Id of the first non-channel programme on page 1 of the last crawl. The next short crawl
    ''' stops once it sees this id again.
    ''' </summary>
    Private recentId As String
    Private maxPage As Integer

#End Region

#Region " Public Events "

    ''' <summary>
    ''' Occurs when web exception is thrown.
    ''' </summary>
    Public Event WebExceptionThrown(ByVal sender As Object, ByVal e As WebExceptionThrownEventArgs)

#End Region

#Region " Station Getting "

    ''' <summary>
    ''' The synchronization object
    ''' </summary>
    Private syncObject As New Object()


#Region " Private Properties "

    ''' <summary>
    ''' Gets or sets the BackgroundWorker instance for getting station.
    ''' </summary>
    Private WithEvents StationWorker As BackgroundWorker

#End Region

#Region " Public Event "

    ''' <summary>
    ''' e.Station is Nothing when the id has neither prefix, the page text does not match the
    ''' pattern or the lookup threw.
    ''' </summary>
    Public Event StationGettingCompleted(ByVal sender As Object, ByVal e As StationCrawlingEventArgs)

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Gets the Station object asynchronously.
    ''' </summary>
    ''' <param name="id">The station id.</param>
    Public Sub GetStationAsync(ByVal id As String)

        ' Cancel pre async method.
        Me.StationWorker.CancelAsync()

        ' DoWork does not stop on the cancel, so a worker still busy is left to finish unheard and
        ' a new one takes the id.
        If Me.StationWorker.IsBusy Then
            Me.StationWorker = New BackgroundWorker() With {.WorkerSupportsCancellation = True}
        End If

        ' Run async method.
        Me.StationWorker.RunWorkerAsync(id)
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Handles the DoWork event of the worker.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.ComponentModel.DoWorkEventArgs"/> instance containing the event data.</param>
    Private Sub StationWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles StationWorker.DoWork
        ' Lower-casing makes the prefix check case-insensitive, and the stored Id is always
        ' lower case.
        Dim station_id = CStr(e.Argument).ToLower()

        ' Specify URI.
        Dim targetUri As Uri
        Dim iconUri As Uri
        Dim pattern As String
        ' The prefix picks both the page address and the pattern. Any other prefix ends with a
        ' Nothing result and sends no request.
        If station_id.StartsWith("co") Then
            targetUri = New Uri(String.Format( _
                My.Settings.CommunityUriFormatForRetrieving, station_id))
            iconUri = New Uri(String.Format( _
                My.Settings.CommunityIconUriFormat, station_id))
            pattern = My.Settings.CommunityPageRegEx
        ElseIf station_id.StartsWith("ch") Then
            targetUri = New Uri(String.Format( _
                My.Settings.ChannelUriFormatForRetrieving, station_id))
            iconUri = New Uri(String.Format( _
                My.Settings.ChannelIconUriFormat, station_id))
            pattern = My.Settings.ChannelPageRegEx
        Else
            ' Completed with null value.
            e.Result = Nothing
            Return
        End If

        ' Get content.
        Dim content = GetContent(targetUri)

        ' Retrieve & Set result.
        Dim m = Regex.Match(content, pattern, RegexOptions.Singleline)
        ' Singleline lets "." in the configured pattern span line breaks. The pattern must
        ' define a group called "name", whose value is URL-decoded before use. An empty page
        ' after a failed request normally gives no match.
        If m.Success Then
            e.Result = New Station() With _
            {
                .Id = station_id,
                .Name = HttpUtility.UrlDecode(m.Groups("name").Value),
                .IconUri = iconUri
            }
        Else
            ' Completed with null value.
            e.Result = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles the RunWorkerCompleted event of the worker.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.ComponentModel.RunWorkerCompletedEventArgs"/> instance containing the event data.</param>
    Private Sub StationWorker_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) _
        Handles StationWorker.RunWorkerCompleted

        ' Canceled?
        If e.Cancelled Then
            ' A cancelled run raises no StationGettingCompleted.
            Return
        End If

        ' Raise StationGettingCompleted event. A lookup that threw gives no station.
        RaiseEvent StationGettingCompleted(Me, New StationCrawlingEventArgs(If(e.Error Is Nothing, e.Result, Nothing)))
    End Sub

#End Region

#End Region

#Region " Program Getting "
#Region " Private Properties "

    Private WithEvents ProgramWorker As BackgroundWorker

#End Region

#Region " Public Event "

    Public Event ProgramGettingCompleted(ByVal sender As Object, ByVal e As ProgramCrawlingEventArgs)

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Gets the program.
    ''' </summary>
    ''' <param name="id">The program's id.</param>
    Public Sub GetProgramAsync(ByVal id As String)
        Me.ProgramWorker.CancelAsync()
        ' As in GetStationAsync, a worker still busy is left to finish unheard.
        If Me.ProgramWorker.IsBusy Then
            Me.ProgramWorker = New BackgroundWorker() With {.WorkerSupportsCancellation = True}
        End If
        Me.ProgramWorker.RunWorkerAsync(id)
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Handles the DoWork event of the ProgramWorker control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.ComponentModel.DoWorkEventArgs"/> instance containing the event data.</param>
    Private Sub ProgramWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) _
        Handles ProgramWorker.DoWork

        ' Every programme lookup waits 3 s (3000 ms) on the worker thread before its request.
        Threading.Thread.Sleep(3000)
        ' The programme id is lower-cased before it goes into the page address and the result.
        Dim programId = CStr(e.Argument).ToLower()
        Dim content = GetContent( _
            New Uri(String.Format(My.Settings.LiveProgramUriFormat, programId)))

        ' Set program basic data.
        Dim program As New LiveProgram() With {.Id = programId}

        ' Set title & content.
        Dim title = ""
        Dim description = ""
        If My.Settings.LiveProgramPage_ProgramRegEx <> "" Then
        Else
            title = content.MatchedText(My.Settings.LiveProgramPage_TitleRegEx, "title").DecodeValue()
            description = content.MatchedText(My.Settings.LiveProgramPage_ContentRegEx, "content").DecodeValue()
        End If

        program.Title = title
        program.Content = description

        ' Set caster.
        program.Caster = content.MatchedText(My.Settings.LiveProgramPage_CasterRegEx, "caster").DecodeValue()

        ' Set result.
        If title = "" AndAlso description = "" Then
            ' The result is Nothing when neither title nor description was found. A caster
            ' alone does not make a result.
            e.Result = Nothing
        Else
            e.Result = program
        End If
    End Sub

    ''' <summary>
    ''' Handles the RunWorkerCompleted event of the ProgramWorker control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.ComponentModel.RunWorkerCompletedEventArgs"/> instance containing the event data.</param>
    Private Sub ProgramWorker_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) _
        Handles ProgramWorker.RunWorkerCompleted

        ' Any exception thrown by a ProgramGettingCompleted handler is caught and dropped
        ' here, so it never reaches the caller.
        Try
            ' Canceled?
            If e.Cancelled Then
                Return
            End If

            ' Raise ProgramGettingCompleted event.
            RaiseEvent ProgramGettingCompleted(Me, New ProgramCrawlingEventArgs(If(e.Error Is Nothing, e.Result, Nothing)))
        Catch ex As Exception

        End Try
    End Sub

#End Region
#End Region

#Region " Live Program "

#Region " Private Properties "

    Private WithEvents CrawlWorker As BackgroundWorker

#End Region

#Region " Public Events "

    Public Event CrawlingProgressChanged(ByVal sender As Object, ByVal e As LiveProgramsCrawlingEventArgs)

    Public Event CrawlingCompleted(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Crawls the live programs.
    ''' </summary>
    ''' <param name="preWaitSeconds">Wait time before exec crawl. Unit = second.</param>
    Public Sub CrawlLivePrograms(Optional ByVal preWaitSeconds As Integer = 55)
        ' Cancel pre async method.
        Me.CrawlWorker.CancelAsync()

        ' Run async method. A crawl still running (DoWork does not stop on the cancel) serves this
        ' call too.
        If Not Me.CrawlWorker.IsBusy Then
            Me.CrawlWorker.RunWorkerAsync(preWaitSeconds)
        End If
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Handles the DoWork event of the CrawlWorker control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.ComponentModel.DoWorkEventArgs"/> instance containing the event data.</param>
    Private Sub CrawlWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) _
        Handles CrawlWorker.DoWork

        ' Waits the given number of seconds before the first request. With the default of 55
        ' the worker sleeps 55000 ms.
        Threading.Thread.Sleep(CInt(e.Argument) * 1000)
        Dim currentPageNumber = 1
        Dim reachedRecentId = False
        Dim allProgramIds As New List(Of String)()

        ' First time crawl target is live programs page.
        ' Recently taken id is used until the first level is complete. 
        Dim recentId = Me.recentId

        ' Start crawl for live programs.
        Dim startCrawlDateTime = Now
        Do

            ' Check target page.
            Dim pageUri As New Uri(String.Format( _
                Globalization.CultureInfo.InstalledUICulture, _
                My.Settings.LiveProgramsFeedUriFormat, currentPageNumber))

            ' A feed format setting that yields a malformed address ends the crawl without any
            ' request.
            If Not pageUri.IsWellFormedOriginalString Then
                ' URI is not well formed.
                Exit Do
            End If

            ' Get user page and retrive live programs from there.
            Dim responseDate As DateTime
            Dim body = GetContent(pageUri, responseDate)
            ' GetContent returns "" after a WebException, so a failed page ends the crawl.
            If body = "" Then
                reachedRecentId = True
                Exit Do
            End If
            Dim result As New LiveProgramsResult() With { _
                .CurrentPage = currentPageNumber}
            Dim programs = RetrieveLivePrograms(body, responseDate)
            For Each program In programs
                result.LivePrograms.Add(program)

                ' Check reached recent id. 
                allProgramIds.Add(program.Id)

            Next
            ' Each page is reported as soon as it is parsed, before the next one is fetched.
            ' The percentage is always 0.
            Me.CrawlWorker.ReportProgress(0, result)

            ' Recently taken id is changed to first crawled other than channel.
            If programs.Count > 0 AndAlso currentPageNumber = 1 Then
                ' Only page 1 updates the stored id, and channels are skipped. If page 1 holds
                ' only channels, the stored id stays as it was.
                For i = 0 To programs.Count - 1
                    If programs(i).Station.Type <> StationType.Channel Then
                        ' This updates the field only. The loop keeps comparing against the
                        ' local copy taken before the crawl, so matching uses the previous
                        ' crawl's id.
                        Me.recentId = programs(i).Id
                        Exit For
                    End If
                Next
            End If

            ' First time and no retrived programs. The service may be under maintenance.
            If programs.Count = 0 Then
                ' An empty page also results when the feed cannot be parsed, because
                ' RetrieveLivePrograms returns only what it read before the failure.
                result.TotalPage = currentPageNumber
                Exit Do
            End If

            ' A full crawl (counter 0) reads pages one after another until 60 s have passed
            ' since the crawl began. It has no page limit and no id check.
            If Me.counter = 0 Then

                ' Check recent id by user history.

                ' Over than 1 minutes?
                If startCrawlDateTime.AddSeconds(60) <= Now Then
                    Exit Do
                End If

                currentPageNumber += 1

            Else
                ' Check recent id by saved programs data.

                ' Contains recent crawled program?
                Dim recentPrograms = From p In programs
                         Where p.Id = recentId

                ' Count runs the query over this page only.
                If recentPrograms.Count > 0 Then reachedRecentId = True

                ' Reach recent id, 3rd page or limit?
                If reachedRecentId OrElse currentPageNumber >= 3 Then
                    Exit Do
                End If

                currentPageNumber += 1
            End If
            ' 100 ms pause between page requests.
            Threading.Thread.Sleep(100)
        Loop
        ' Reached only when DoWork ends without an exception. The count runs 0,1,2,3,4,5,0, so
        ' every sixth completed crawl is a full one.
        Me.counter = (Me.counter + 1) Mod 6
    End Sub

    ''' <summary>
    ''' Retrieves the live programs.
    ''' </summary>
    ''' <param name="body">The body.</param>
    ''' <param name="responseDate">The response date.</param>
    Private Shared Function RetrieveLivePrograms(ByVal body As String, ByVal responseDate As DateTime?) As IList(Of LiveProgram)
        ' Returns the programmes parsed before any failure. A malformed feed gives a partial
        ' or empty list and never an exception.
        Dim programs As New List(Of LiveProgram)()
        Try
            ' TO prevent XDocument format exception
            body = body.Substring(0, body.IndexOf("</rss>") + 6)

            Dim xml = XDocument.Parse(body)
            For Each el In xml...<item>
                Dim description = el.<description>.Value.Replace(vbCrLf, " ").Replace(vbLf, "").Replace(vbCr, "")
                Dim title = el.<title>.Value.Replace(vbCrLf, " ").Replace(vbLf, "").Replace(vbCr, "")

                ' Is face?
                Dim isFace As Boolean = False
                Dim category As String = ""
                ' The literal category only sets IsFace. Of the other categories, the last one
                ' read is kept.
                For Each cat In el...<category>
                    If cat.Value = "顔出し" Then
                        isFace = True
                    Else
                        category = cat.Value
                    End If
                Next

                ' Station data comes from the item itself, and RecentAirdate is the item's
                ' pubDate.
                Dim liveStation = New Station() With { _
                            .Id = el.<nicolive:community_id>.Value, _
                            .Name = el.<nicolive:community_name>.Value, _
                            .RecentAirdate = CDate(el.<pubDate>.Value), _
                            .RecentTitle = title}


                ' CDate, CInt and CBool throw on missing or malformed values, which stops
                ' parsing for the rest of the page.
                Dim program As New LiveProgram() With { _
                    .Id = el.<guid>.Value, _
                    .Title = title, _
                    .Content = description, _
                    .StartDateTime = CDate(el.<pubDate>.Value), _
                    .VisitorCount = CInt(el.<nicolive:view>.Value), _
                    .CommentCount = CInt(el.<nicolive:num_res>.Value), _
                    .IsMemberOnly = CBool(el.<nicolive:member_only>.Value), _
                    .CrawlDateTime = If(responseDate.HasValue, responseDate.Value, Now), _
                    .IsFace = isFace, _
                    .Category = category, _
                    .Station = liveStation}

                ' Caster stays "" when the item has no owner_name element.
                If Not el.<nicolive:owner_name>.Value Is Nothing Then
                    program.Caster = el.<nicolive:owner_name>.Value
                End If
                programs.Add(program)
            Next
        Catch ex As Exception

        End Try
        Return programs
    End Function

    Private Sub CrawlWorker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) _
        Handles CrawlWorker.ProgressChanged

        Dim result = CType(e.UserState, LiveProgramsResult)

        ' Raise CrawlingProgressChanged event.
        RaiseEvent CrawlingProgressChanged(Me, _
            New LiveProgramsCrawlingEventArgs(result.LivePrograms))
    End Sub

    Private Sub CrawlWorker_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) _
        Handles CrawlWorker.RunWorkerCompleted

        ' Canceled?
        If e.Cancelled Then
            Return
        End If

        ' Raise CrawlingCompleted event.
        RaiseEvent CrawlingCompleted(Me, New EventArgs())
    End Sub


#End Region


#End Region

#Region " Common "

#Region " Private Methods "

    ''' <summary>
    ''' Returns "" when the request fails with a WebException. Other exceptions propagate to the
    ''' calling worker. responseDate receives the response's date.
    ''' </summary>
    Private Function GetContent(ByVal uri As Uri, Optional ByRef responseDate As DateTime = Nothing) As String
        Dim result As String = ""

        Dim req = CType(WebRequest.Create(uri), HttpWebRequest)

        ' Apply proxy information (if available)
        req.SetProxyCredentials()
        Try
            ' Get content and return.
            Dim resp = req.GetResponse()
            ' The response's Date header, or the local clock where it has none.
            If Not DateTime.TryParse(resp.Headers(HttpResponseHeader.Date), responseDate) Then responseDate = Now
            ' The body is always decoded as UTF-8, whatever charset the response declares.
            Using stream = resp.GetResponseStream(), _
                sr = New StreamReader(stream, Encoding.UTF8)
                result = sr.ReadToEnd()
            End Using

        Catch ex As WebException
            ' GetContent is called from DoWork, so WebExceptionThrown is raised on the worker
            ' thread. Handlers that touch the UI must marshal to it.
            RaiseEvent WebExceptionThrown(Me, New WebExceptionThrownEventArgs(ex))
        End Try
        Return result
    End Function

#End Region

#End Region

End Class

#Region " EventData "

''' <summary>
''' Event data for StationGettingCompleted. Station may be Nothing.
''' </summary>
Public Class StationCrawlingEventArgs
    Inherits EventArgs


#Region " Public Properties "

    Public ReadOnly Property Station() As Station
        Get
            Return Me._station
        End Get
    End Property

#End Region
    Private _station As Station

#Region " Constructors "

    Public Sub New(ByVal station As Station)
        Me._station = station
    End Sub

#End Region

End Class

''' <summary>
''' Event data for ProgramGettingCompleted. Program is Nothing when the programme page yielded
''' neither title nor description, or the lookup threw.
''' </summary>
Public Class ProgramCrawlingEventArgs
    Inherits EventArgs


#Region " Public Properties "

    Public ReadOnly Property Program() As LiveProgram
        Get
            Return Me._program
        End Get
    End Property

#End Region
    Private _program As LiveProgram

#Region " Constructors "

    Public Sub New(ByVal program As LiveProgram)
        Me._program = program
    End Sub

#End Region

End Class

Public Class LiveProgramsCrawlingEventArgs
    Inherits EventArgs


#Region " Public Properties "

    Public ReadOnly Property Programs() As IList(Of LiveProgram)
        Get
            Return Me._programs
        End Get
    End Property

#End Region
    Private _programs As IList(Of LiveProgram)

#Region " Constructors "

    ''' <summary>
    ''' Keeps the list it was given rather than a copy, so later changes to that list show here.
    ''' </summary>
    Public Sub New(ByVal programs As IList(Of LiveProgram))
        Me._programs = programs
    End Sub

#End Region

End Class

''' <summary>
''' Carries the WebException caught by GetContent.
''' </summary>
Public Class WebExceptionThrownEventArgs
    Inherits EventArgs


#Region " Public Properties "

    Public ReadOnly Property WebException() As WebException
        Get
            Return Me._webException
        End Get
    End Property


#End Region

#Region " Constructors "

    Public Sub New(ByVal ex As WebException)
        Me._webException = ex
    End Sub


#End Region
    Private _webException As WebException
End Class


#End Region
