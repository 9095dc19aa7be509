' Keeps one shared, polled picture of the live programs shown on a set of listing pages and raises
' started, updated and ended events as that picture changes. A dispatcher timer ticks every few
' seconds, and each tick starts at most one crawl: all pages, first and last page, first page
' only, or one program's detail page, whichever is due first by the time since its last run. List
' crawls run on a BackgroundWorker that parses every page with regex patterns from the settings
' and reports each page as progress, so the program list is changed only in the progress and
' completion handlers. A tick that starts a crawl leaves the timer stopped, and the crawl's
' completion handler restarts it.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Windows.Threading

Public Class NicoLiveService
#Region "シングルトン"
    ''' <summary>
    ''' Created once when the type initializes; the private constructor makes GetInstance the only
    ''' way to reach it.
    ''' </summary>
    Private Shared service As New NicoLiveService
    Private Sub New()
        ' Three seconds is only the polling step. Each tick just checks whether a crawl is due, so
        ' real crawl gaps are the thresholds in CrawlingTimer_Tick rounded up to the next tick.
        CrawlingTimer.Interval = New TimeSpan(0, 0, 3)
    End Sub
    Public Shared Function GetInstance() As NicoLiveService
        Return service
    End Function
#End Region
#Region "LiveProgramの変更通知"
    ''' <summary>
    ''' Updated and Ended receive the instance held in LivePrograms. Started receives the parsed
    ''' instance that has just been added to it.
    ''' </summary>
    Public Event LiveProgramStarted As EventHandler(Of LiveProgramEventArgs)
    Protected Overridable Sub OnLiveProgramStarted(e As LiveProgramEventArgs)
        RaiseEvent LiveProgramStarted(Me, e)
    End Sub
    Public Event LiveProgramEnded As EventHandler(Of LiveProgramEventArgs)
    Protected Overridable Sub OnLiveProgramEnded(e As LiveProgramEventArgs)
        RaiseEvent LiveProgramEnded(Me, e)
    End Sub
    Public Event LiveProgramUpdated As EventHandler(Of LiveProgramEventArgs)
    Protected Overridable Sub OnLiveProgramUpdated(e As LiveProgramEventArgs)
        RaiseEvent LiveProgramUpdated(Me, e)
    End Sub
#End Region
#Region "クロール開始、終了の管理"
    ''' <summary>
    ''' Programs currently being tracked. UpdateLivePrograms adds an id only when it is absent,
    ''' which keeps ids unique; the SingleOrDefault lookups depend on that.
    ''' </summary>
    Private LivePrograms As New List(Of LiveProgramModel)

    ''' <summary>
    ''' Stamped by CrawlWorker_Completed when a list crawl finishes. Their default value is far in
    ''' the past, so every kind of crawl is due on the first tick.
    ''' </summary>
    Private FirstPageCrawlingDateTime As DateTime
    Private AllPagesCrawlingDateTime As DateTime
    Private LastPageCrawlingDateTime As DateTime
    Private ProgramCrawlingDateTime As DateTime
    Private TimeTableCrawlingDateTime As DateTime

    Private WithEvents CrawlingTimer As New DispatcherTimer()
    Private _scheduling As CrawlScheduling = CrawlScheduling.NoPages
    Property Scheduling() As CrawlScheduling
        Get
            Return _scheduling
        End Get
        Set(ByVal value As CrawlScheduling)
            _scheduling = value
            ' NoPages and None stop polling and every other schedule starts it. The tick handler
            ' also returns at once on NoPages.
            If Not _scheduling = CrawlScheduling.NoPages AndAlso Not _scheduling = CrawlScheduling.None Then
                CrawlingTimer.Start()
            Else
                CrawlingTimer.Stop()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Chooses the thresholds in CrawlingTimer_Tick. Long and any other value share the longer set.
    ''' </summary>
    Private _interval As CrawlInterval = CrawlInterval.Normal
    Property Interval() As CrawlInterval
        Get
            Return _interval
        End Get
        Set(ByVal value As CrawlInterval)
            _interval = value
        End Set
    End Property
    Private _detailCrawlingEnabled As Boolean = True
    Property DetailCrawlingEnabled() As Boolean
        Get
            Return _detailCrawlingEnabled
        End Get
        Set(ByVal value As Boolean)
            _detailCrawlingEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' A program with this id is fetched before the others while it still has no caster. The
    ''' default 0 matches nothing, because RetrieveLivePrograms keeps only positive ids.
    ''' </summary>
    Private HighPriorityId As Integer
    Sub SetHighPriorityId(id As Integer)
        HighPriorityId = id
    End Sub

    Private Sub CrawlingTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles CrawlingTimer.Tick
        ' Stopping first keeps ticks from piling up during a crawl. Each branch that starts a list
        ' or program crawl returns without restarting, and the crawl's completion handler starts
        ' the timer again.
        CrawlingTimer.Stop()
        If Scheduling = CrawlScheduling.NoPages Then Return
        ' The most expensive due crawl wins. With Normal, a full crawl last finished 3 minutes 1
        ' second ago starts now; otherwise the cheaper checks below run. A finished full crawl
        ' also stamps the first and last page times, which pushes those crawls back.
        If Scheduling = CrawlScheduling.AllPages Then
            Dim minutes As Integer
            Select Case Interval
                Case CrawlInterval.Normal : minutes = 3
                Case CrawlInterval.Long : minutes = 6
                Case Else : minutes = 6
            End Select
            If AllPagesCrawlingDateTime.AddMinutes(minutes) < Now Then
                CrawlLivePrograms(CrawlScheduling.AllPages)
                Return
            End If
        End If
        ' With Normal, a first page crawled 20 seconds ago and a last page crawled 70 seconds ago
        ' give a first-and-last crawl here, and that crawl also stamps the first page time.
        If Scheduling = CrawlScheduling.AllPages OrElse Scheduling = CrawlScheduling.FirstAndLastPageOnly Then
            Dim minutes As Integer
            Select Case Interval
                Case CrawlInterval.Normal : minutes = 1
                Case CrawlInterval.Long : minutes = 3
                Case Else : minutes = 3
            End Select
            If LastPageCrawlingDateTime.AddMinutes(minutes) < Now Then
                CrawlLivePrograms(CrawlScheduling.FirstAndLastPageOnly)
                Return
            End If
        End If
        ' This is the cheapest list crawl: 30 seconds with Normal and 60 otherwise. It is reached
        ' only when neither larger crawl is due.
        If Scheduling = CrawlScheduling.AllPages OrElse Scheduling = CrawlScheduling.FirstAndLastPageOnly OrElse Scheduling = CrawlScheduling.FirstPageOnly Then
            Dim seconds As Integer
            Select Case Interval
                Case CrawlInterval.Normal : seconds = 30
                Case CrawlInterval.Long : seconds = 60
                Case Else : seconds = 60
            End Select
            If FirstPageCrawlingDateTime.AddSeconds(seconds) < Now Then
                CrawlLivePrograms(CrawlScheduling.FirstPageOnly)
                Return
            End If
        End If
        ' Detail pages are fetched one program per tick and only when no list crawl is due. The
        ' high-priority program comes first, then the most recently started program that still has
        ' no caster.
        If DetailCrawlingEnabled AndAlso ProgramCrawlingDateTime.AddSeconds(3) < Now Then
            Dim q = From p In LivePrograms Where p.Caster Is Nothing _
                AndAlso p.Id = HighPriorityId
            If q.Count > 0 Then
                CrawlLiveProgram(q.First.Id)
                Return
            Else
                Dim programsWithoutCaster = From p In LivePrograms Where p.Caster Is Nothing _
                    Order By p.StartDateTime Descending
                If programsWithoutCaster.Count > 0 Then
                    CrawlLiveProgram(programsWithoutCaster.First.Id)
                    Return
                End If
            End If
        End If
        ' No crawl was started, so the timer is restarted here to check again on the next tick.
        CrawlingTimer.Start()
    End Sub

#End Region
#Region "LiveProgramの追加、変更の取得"
    Private WithEvents CrawlingLiveProgramWorker As BackgroundWorker


    ''' <summary>
    ''' A fresh worker is made for each crawl. Because the field is WithEvents, assigning it moves
    ''' the handlers to the new instance, and the completion handler disposes it.
    ''' </summary>
    Private Sub CrawlLiveProgram(id As Integer)
        CrawlingLiveProgramWorker = New BackgroundWorker()
        CrawlingLiveProgramWorker.WorkerReportsProgress = True
        CrawlingLiveProgramWorker.WorkerSupportsCancellation = True
        CrawlingLiveProgramWorker.RunWorkerAsync(id)
    End Sub
    Private Sub CrawlingLiveProgramWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles CrawlingLiveProgramWorker.DoWork
        Dim id As Integer = CInt(e.Argument)
        Dim responseDate As DateTime
        ' The response date is not needed for a detail fetch and is dropped.
        e.Result = RetrieveLiveProgram(id, responseDate)
    End Sub
    ''' <summary>
    ''' The program id becomes the URL argument with an "lv" prefix, so id 123 gives "lv123". An
    ''' empty response returns Nothing. Title and content are read only when the whole-program
    ''' pattern setting is empty; otherwise they stay empty and the merge keeps the existing values.
    ''' </summary>
    Public Shared Function RetrieveLiveProgram(id As Integer, ByRef responseDate As DateTime) As LiveProgramModel
        Dim url As String = String.Format(CultureInfo.InvariantCulture, My.Settings.LiveProgramUriFormat _
                         , "lv" & id.ToString)
        Dim htmlBody As String = GetContent(New Uri(url), responseDate)
        If htmlBody = "" Then Return Nothing
        Dim liveProgram As New LiveProgramModel() With {.Id = id}
        If My.Settings.LiveProgramPage_ProgramRegEx = "" Then
            ' CRLF must be replaced before the lone characters. Otherwise "a\r\nb" would lose both
            ' characters and become "ab" instead of "a b".
            liveProgram.Title = htmlBody.MatchedText(My.Settings.LiveProgramPage_TitleRegEx, "title").DecodeValue.Replace(vbCrLf, " ").Replace(vbLf, "").Replace(vbCr, "")
            liveProgram.Content = htmlBody.MatchedText(My.Settings.LiveProgramPage_ContentRegEx, "content").DecodeValue
        End If
        liveProgram.Caster = htmlBody.MatchedText(My.Settings.LiveProgramPage_CasterRegEx, "caster").DecodeValue.Replace(vbCrLf, " ").Replace(vbLf, "").Replace(vbCr, "")
        Return liveProgram
    End Function

    Private Sub CrawlingLiveProgramWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles CrawlingLiveProgramWorker.RunWorkerCompleted
        ' Only a successful fetch is merged. A program that has left the list in the meantime is
        ' ignored.
        If Not e.Cancelled AndAlso e.Error Is Nothing AndAlso e.Result IsNot Nothing Then
            Dim liveProgram As LiveProgramModel = e.Result
            Dim q = From p In LivePrograms Where p.Id = liveProgram.Id
            If q.Count > 0 Then
                Dim p As LiveProgramModel = q.SingleOrDefault
                ' An empty title or content keeps the current value. Caster is always replaced,
                ' and once it is set the tick's without-caster queries stop choosing this program.
                p.Title = If(liveProgram.Title <> "", liveProgram.Title, p.Title)
                p.Content = If(liveProgram.Content <> "", liveProgram.Content, p.Content)
                p.Caster = liveProgram.Caster
                OnLiveProgramUpdated(New LiveProgramEventArgs(q.SingleOrDefault))
            End If
        End If
        ' Polling resumes whether or not the fetch succeeded, so one failed page does not stop
        ' crawling.
        CrawlingLiveProgramWorker.Dispose()
        CrawlingTimer.Start()
    End Sub
#End Region
#Region "LiveProgramListの取得"
    Private WithEvents CrawlingLiveProgramsWorker As BackgroundWorker

    ''' <summary>
    ''' Same worker lifecycle as CrawlLiveProgram. The schedule travels as the argument so that
    ''' DoWork and the completion handler see the value that was chosen at tick time.
    ''' </summary>
    Private Sub CrawlLivePrograms(targetScheduling As CrawlScheduling)
        CrawlingLiveProgramsWorker = New BackgroundWorker()
        CrawlingLiveProgramsWorker.WorkerReportsProgress = True
        CrawlingLiveProgramsWorker.WorkerSupportsCancellation = True
        CrawlingLiveProgramsWorker.RunWorkerAsync(targetScheduling)
    End Sub
    ''' <summary>
    ''' This runs on the worker thread. For each comma-separated URL format it walks that format's
    ''' pages, reports each parsed page, and collects every id it has seen for the sweep at
    ''' completion.
    ''' </summary>
    Private Sub CrawlingWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles CrawlingLiveProgramsWorker.DoWork
        Dim targetScheduling As CrawlScheduling = CType(e.Argument, CrawlScheduling)
        Dim retrievedLiveProgramIds As New List(Of Integer)
        Dim result As New LiveProgramsCrawlingResult() With {.Scheduling = targetScheduling}
        ' Each format string doubles as the CategoryId of the programs found under it.
        ' DeleteLivePrograms compares programs by that value.
        For Each formatLine In My.Settings.LiveProgramsUriFormats.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim page As Integer = 1
            Do
                ' The page number fills the format's first placeholder.
                Dim uri As New Uri(String.Format(CultureInfo.InstalledUICulture, formatLine, page))
                ' A malformed URL ends this format without setting the error flag.
                If Not uri.IsWellFormedOriginalString Then
                    Exit Do
                End If
                Dim responseDate As DateTime
                Dim htmlBody As String = GetContent(uri, responseDate)
                ' An empty body or a missing page count marks the crawl as failed and moves on to
                ' the next format. Ids from other formats are still kept.
                If htmlBody = "" Then
                    result.HasError = True
                    Exit Do
                End If
                Dim totalPage As Integer = RetrieveTotalPage(htmlBody)
                If totalPage < 1 Then
                    result.HasError = True
                    Exit Do
                End If

                Dim retrievedLiveProgramsResult As New LiveProgramsResult() With {.CurrentPage = page, .TotalPage = totalPage}
                For Each liveProgram In RetrieveLivePrograms(htmlBody, responseDate)
                    liveProgram.CategoryId = formatLine
                    retrievedLiveProgramsResult.LivePrograms.Add(liveProgram)
                    retrievedLiveProgramIds.Add(liveProgram.Id)
                Next
                ' The percentage is unused. The page result is handed to
                ' CrawlWorker_ProgressChanged, which applies it to LivePrograms on the thread that
                ' started the worker.
                CrawlingLiveProgramsWorker.ReportProgress(0, retrievedLiveProgramsResult)

                ' With a total of 5 pages, FirstAndLastPageOnly fetches pages 1 and 5 and AllPages
                ' fetches 1 through 5. FirstPageOnly on a format with more than one page reaches
                ' Case Else and ends with HasError set.
                If page = totalPage Then Exit Do
                Select Case targetScheduling
                    Case CrawlScheduling.FirstAndLastPageOnly : page = totalPage
                    Case CrawlScheduling.AllPages : page += 1
                    Case Else : result.HasError = True : Exit Do
                End Select
                ' There is a pause of one and a half seconds between page requests of the same
                ' format.
                Threading.Thread.Sleep(1500)
            Loop
        Next
        Dim completedResult As New LiveProgramsCrawlingResult() With {.HasError = result.HasError, .Scheduling = targetScheduling}
        completedResult.Ids.AddRange(retrievedLiveProgramIds)
        e.Result = completedResult
    End Sub

    ''' <summary>
    ''' The page count is the highest number found among the page links and the selected page link,
    ''' read from group 1. Links 2, 3, 4 with selected page 1 give 4, and a page with no matches
    ''' gives 0, which the caller treats as an error. A group value that is not numeric makes CInt
    ''' throw, and that fails the whole crawl.
    ''' </summary>
    Private Shared Function RetrieveTotalPage(htmlBody As String) As Integer
        Dim total As Integer = 0
        For Each match As Match In System.Text.RegularExpressions.Regex.Matches(htmlBody, My.Settings.LiveProgramsPageLinkRegEx, RegexOptions.Singleline)
            If Not match.Success Then Continue For
            Dim pageNumber As Integer = CInt(match.Groups(1).Value)
            If total < pageNumber Then
                total = pageNumber
            End If
        Next
        For Each match As Match In System.Text.RegularExpressions.Regex.Matches(htmlBody, My.Settings.LiveProgramsSelectedPageLinkRegEx, RegexOptions.Singleline)
            If Not match.Success Then Continue For
            Dim pageNumber As Integer = CInt(match.Groups(1).Value)
            If total < pageNumber Then
                total = pageNumber
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Each match of the element pattern is one program. Its fields come either from one combined
    ''' pattern with named groups or from one pattern per field, depending on whether the combined
    ''' pattern setting is empty.
    ''' </summary>
    Private Shared Function RetrieveLivePrograms(htmlBody As String, responseDate As DateTime?) As IList(Of LiveProgramModel)
        Dim retrievedLivePrograms As New List(Of LiveProgramModel)
        ' Line breaks and surrounding blanks are stripped, so the element pattern setting can be
        ' stored over several lines.
        Dim elementRegEx As String = My.Settings.LiveProgramElementRegEx.Replace(vbLf, "").Replace(vbCr, "").Trim
        For Each liveProgramMatch As Match In System.Text.RegularExpressions.Regex.Matches(htmlBody, elementRegEx, RegexOptions.Singleline)
            If Not liveProgramMatch.Success Then Continue For
            Dim liveProgramText As String = liveProgramMatch.Value
            Dim liveId As String = "", id As Integer
            Dim liveTitle As String = ""
            Dim liveContent As String = ""
            If My.Settings.LiveProgramElement_ProgramRegEx <> "" Then
                Dim programMatch As Match = _
                        System.Text.RegularExpressions.Regex.Match(liveProgramText, My.Settings.LiveProgramElement_ProgramRegEx, RegexOptions.Singleline)
                If programMatch.Success Then
                    ' In combined mode the id group is decoded. In separate mode it is taken as
                    ' matched.
                    liveId = programMatch.Groups("live_id").DecodeValue
                    liveTitle = programMatch.Groups("title").DecodeValue
                    liveContent = programMatch.Groups("content").DecodeValue
                End If
            Else
                liveId = liveProgramText.MatchedText(My.Settings.LiveProgramElement_ProgramIdRegEx, "live_id")
                liveTitle = liveProgramText.MatchedText(My.Settings.LiveProgramElement_TitleRegEx, "title").DecodeValue
                liveContent = liveProgramText.MatchedText(My.Settings.LiveProgramElement_ContentRegEx, "content").DecodeValue
            End If
            ' An element without an id is skipped, including one where the combined pattern did
            ' not match.
            If liveId = "" Then Continue For
            ' Stripping "lv" turns "lv12345" into 12345. Any other leftover text makes CInt throw
            ' and fails the crawl.
            id = CInt(liveId.Replace("lv", ""))
            Dim station As New StationModel() With {.Id = liveProgramText.MatchedText(My.Settings.LiveProgramElement_StationIdRegEx, "sta_id")}
            station.Name = liveProgramText.MatchedText(My.Settings.LiveProgramElement_StationNameRegEx, "sta_name").DecodeValue
            Dim startDateTime As DateTime
            Dim startDateTimeMatch As Match = System.Text.RegularExpressions.Regex.Match(liveProgramText, My.Settings.LiveProgramElement_StartDateTimeRegEx, RegexOptions.Singleline)
            ' Without a match the start time stays at the DateTime default, which is year 1. Times
            ' carry minute precision with seconds set to zero.
            If startDateTimeMatch.Success Then
                startDateTime = New DateTime( _
                    CInt(startDateTimeMatch.Groups("start_year").Value), _
                    CInt(startDateTimeMatch.Groups("start_month").Value), _
                    CInt(startDateTimeMatch.Groups("start_day").Value), _
                    CInt(startDateTimeMatch.Groups("start_hour").Value), _
                    CInt(startDateTimeMatch.Groups("start_minute").Value), 0)
            End If
            Dim liveProgram As New LiveProgramModel() With {.Id = id}
            liveProgram.Title = liveTitle.Replace(vbCrLf, " ").Replace(vbLf, "").Replace(vbCr, "")
            liveProgram.Content = liveContent.Replace(vbCrLf, " ").Replace(vbLf, "").Replace(vbCr, "")
            ' ShortContent gets the same flattened text as Content.
            liveProgram.ShortContent = liveContent.Replace(vbCrLf, " ").Replace(vbLf, "").Replace(vbCr, "")
            liveProgram.StartDateTime = startDateTime
            liveProgram.VisitorCount = CInt(liveProgramText.MatchedText(My.Settings.LiveProgramElement_VisitorCountRegEx, "visitor_count"))
            liveProgram.CommentCount = CInt(liveProgramText.MatchedText(My.Settings.LiveProgramElement_CommentCountRegEx, "comment_count"))
            liveProgram.IsMemberOnly = liveProgramText.MatchedText(My.Settings.LiveProgramElement_MemberOnlyRegEx) <> ""
            liveProgram.IsFace = liveProgramText.MatchedText(My.Settings.LiveProgramElement_FaceRegEx) <> ""
            liveProgram.OfficialTag = liveProgramText.MatchedText(My.Settings.LiveProgramElement_TagRegEx, "tag").DecodeValue
            ' The crawl loop always passes a value, so the crawl time is whatever GetContent put
            ' in responseDate. The local clock is used only when Nothing is passed.
            liveProgram.CrawlingDateTime = If(responseDate.HasValue, responseDate.GetValueOrDefault, Now)
            liveProgram.Station = station
            ' Programs with a non-positive id or an empty station id are dropped.
            If liveProgram.Id > 0 AndAlso station.Id <> "" Then retrievedLivePrograms.Add(liveProgram)
        Next
        Return retrievedLivePrograms
    End Function

    ''' <summary>
    ''' Only the counts and crawl time of known programs are refreshed, and a count never goes down:
    ''' a crawl with 40 visitors after a crawl with 55 keeps 55. Unknown ids are appended and
    ''' announced as started.
    ''' </summary>
    Private Sub UpdateLivePrograms(result As LiveProgramsResult)
        For Each resultLiveProgram In result.LivePrograms
            Dim resultLiveProgramId = resultLiveProgram.Id
            Dim q = From p In LivePrograms Where p.Id = resultLiveProgramId
            If q.Count > 0 Then
                Dim p As LiveProgramModel = q.SingleOrDefault
                p.VisitorCount = If(resultLiveProgram.VisitorCount > p.VisitorCount, resultLiveProgram.VisitorCount, p.VisitorCount)
                p.CommentCount = If(resultLiveProgram.CommentCount > p.CommentCount, resultLiveProgram.CommentCount, p.CommentCount)
                p.CrawlingDateTime = resultLiveProgram.CrawlingDateTime
                OnLiveProgramUpdated(New LiveProgramEventArgs(q.SingleOrDefault))

            Else
                LivePrograms.Add(resultLiveProgram)
                OnLiveProgramStarted(New LiveProgramEventArgs(resultLiveProgram))
            End If
        Next
    End Sub
    ''' <summary>
    ''' This applies only to the last page of a format, and only when that page has programs. The
    ''' smallest id among the page's non-reserved community programs is the cutoff. With page ids
    ''' 500 and 520 the cutoff is 500, so a tracked program 480 in the same category ends and 510
    ''' stays.
    ''' </summary>
    Private Sub DeleteLivePrograms(result As LiveProgramsResult)
        If result.TotalPage = result.CurrentPage _
        AndAlso result.LivePrograms.Count > 0 Then
            Dim ids = From p In result.LivePrograms Where Not p.IsReserved _
                                                      AndAlso p.Station.Kind = StationKind.Community _
                                                      Order By p.Id Select p.Id
            If ids.Count = 0 Then Return
            Dim lastId As Integer = ids.FirstOrDefault
            Dim q = From p In LivePrograms Where Not p.IsReserved _
                                             AndAlso p.Station.Kind = StationKind.Community _
                                             AndAlso p.CategoryId = result.LivePrograms.First.CategoryId _
                                             AndAlso p.Id < lastId
            If q.Count > 0 Then
                ' Each program has Ended raised before it is removed from the list.
                For i As Integer = q.Count - 1 To 0 Step -1
                    OnLiveProgramEnded(New LiveProgramEventArgs(q(i)))
                    LivePrograms.Remove(q(i))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' This runs on the thread that started the worker, so the list is changed there. Removals for
    ''' the page are done before its programs are added or refreshed.
    ''' </summary>
    Private Sub CrawlWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles CrawlingLiveProgramsWorker.ProgressChanged
        Dim result As LiveProgramsResult = CType(e.UserState, LiveProgramsResult)
        DeleteLivePrograms(result)
        UpdateLivePrograms(result)
    End Sub

    Private Sub CrawlWorker_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles CrawlingLiveProgramsWorker.RunWorkerCompleted
        ' A crawl that threw counts as a failed crawl of the set schedule that found nothing.
        Dim result As LiveProgramsCrawlingResult = If(e.Error Is Nothing, CType(e.Result, LiveProgramsCrawlingResult), New LiveProgramsCrawlingResult() With {.HasError = True, .Scheduling = Scheduling})
        If Not e.Cancelled Then
            ' The stamps are set even when the crawl had errors, so a failed crawl waits a full
            ' interval before it is retried.
            Select Case result.Scheduling
                Case CrawlScheduling.AllPages
                    AllPagesCrawlingDateTime = Now
                    FirstPageCrawlingDateTime = Now
                    LastPageCrawlingDateTime = Now
                Case CrawlScheduling.FirstAndLastPageOnly
                    FirstPageCrawlingDateTime = Now
                    LastPageCrawlingDateTime = Now
                Case CrawlScheduling.FirstPageOnly
                    FirstPageCrawlingDateTime = Now
            End Select
        End If
        ' An empty id list would make the sweep below end every tracked program, so a crawl that
        ' found nothing skips it; the timer is restarted either way.
        ' Only an error-free crawl of every page gives a complete list. Any tracked program
        ' missing from it is treated as ended.
        If Not result.HasError AndAlso result.Scheduling = CrawlScheduling.AllPages AndAlso result.Ids.Count > 0 Then
            For i As Integer = LivePrograms.Count - 1 To 0 Step -1
                If Not result.Ids.Contains(LivePrograms(i).Id) Then
                    Dim p As LiveProgramModel = LivePrograms(i)
                    OnLiveProgramEnded(New LiveProgramEventArgs(p))
                    LivePrograms.Remove(p)
                End If
            Next
        End If
        ' A channel program counts as ended once the time from its start to its last crawl exceeds
        ' AirMinutes. If AirMinutes were 30, a program started at 20:00 and crawled at 20:31 would
        ' end. One with no parsed start time dates from year 1 and ends at the first completed
        ' list crawl.
        Dim endedChannelPrograms = From p In LivePrograms Where p.Station.Kind = StationKind.Channel _
                                         AndAlso p.CrawlingDateTime.Subtract(p.StartDateTime).TotalMinutes > My.Settings.AirMinutes
        If endedChannelPrograms.Count > 0 Then
            ' The query runs again on each lookup, so working from the end keeps the remaining indices
            ' stable while programs are removed.
            For i As Integer = endedChannelPrograms.Count - 1 To 0 Step -1
                OnLiveProgramEnded(New LiveProgramEventArgs(endedChannelPrograms(i)))
                LivePrograms.Remove(endedChannelPrograms(i))
            Next
        End If
        ' The worker is disposed and polling resumes, whatever the outcome of the crawl.
        CrawlingLiveProgramsWorker.Dispose()
        CrawlingTimer.Start()
    End Sub
#End Region
End Class
