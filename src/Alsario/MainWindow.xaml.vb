Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports Alsario.NamaAlert
Imports Alsario.NamaAlert.Contract
Imports Alsario.NamaAlert.Engine

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Partial Public Class MainWindow
    Implements IApplicationService

#Region "Fields"

    ''' <summary>
    ''' Routed command identities. Each one is handled by the method below that carries its name
    ''' plus _Executed, and by a CanExecute handler where one exists.
    ''' </summary>
    Public Shared ReadOnly AddStationsCommand As New RoutedCommand("AddStations", GetType(MainWindow))
    Public Shared ReadOnly DeleteStationsCommand As New RoutedCommand("DeleteStations", GetType(MainWindow))
    Public Shared ReadOnly DeleteKeywordsCommand As New RoutedCommand("DeleteKeywords", GetType(MainWindow))
    Public Shared ReadOnly OpenUrisCommand As New RoutedCommand("OpenUris", GetType(MainWindow))
    Public Shared ReadOnly CopyUriCommand As New RoutedCommand("CopyUri", GetType(MainWindow))
    Public Shared ReadOnly ShowAlertSettingsCommand As New RoutedCommand("ShowAlertSettings", GetType(MainWindow))
    Public Shared ReadOnly FilterProgramsCommand As New RoutedCommand("FilterPrograms", GetType(MainWindow))
    Public Shared ReadOnly SetTimerCommand As New RoutedCommand("SetTimer", GetType(MainWindow))
    Public Shared ReadOnly OpenNiconamaCommentViewerCommand As New RoutedCommand("OpenNiconamaCommentViewer", GetType(MainWindow))

    ''' <summary>
    ''' The notify icon stays visible while the window is hidden. Its context menu is rebuilt by
    ''' ChangeTrayStatus whenever the set of alerted programs changes.
    ''' </summary>
    Private WithEvents TrayIcon As New Forms.NotifyIcon
    Private WithEvents Crawler As New Crawler
    ''' <summary>
    ''' Set only by the tray exit item. While it is False, a system close command hides the window
    ''' to the tray instead of closing it.
    ''' </summary>
    Private IsClosed As Boolean
    Private Settings As New UserSettings
    Private AlertManager As AlertManager
    Private WithEvents ConfigClient As ServiceReference.ConfigSoapClient
    ''' <summary>
    ''' Station ids read from NgStations.txt by Load. A newly started program from one of these
    ''' stations is never added to the program list.
    ''' </summary>
    Private NgStationIds As New List(Of String)
    Private WithEvents LiveCommentServer As LiveCommentServer
    Private WithEvents LiveNotification As LiveNotification
    ''' <summary>
    ''' Last bounds seen in the normal window state. Save writes these when the window is maximized
    ''' or minimized, so the stored size is never the maximized size.
    ''' </summary>
    Private WindowRect As New Rect
    ''' <summary>
    ''' FilterTimer and StationTimer debounce typing: each keystroke restarts a one-second
    ''' countdown, and the tick does the work once and stops the timer.
    ''' </summary>
    Private WithEvents FilterTimer As New DispatcherTimer
    Private WithEvents StationTimer As New DispatcherTimer
    ''' <summary>
    ''' Station found by the crawler for the id typed in the station box. It is added only on Enter
    ''' or the add button, and cleared whenever the text is searched again.
    ''' </summary>
    Private AddTarget As Station
    Private WithEvents RamenTimer As New DispatcherTimer
    Private ChangingModeDateTime As DateTime
    ''' <summary>
    ''' One-shot timer that switches crawling to a reduced mode five minutes after the window goes
    ''' to the tray or is minimized.
    ''' </summary>
    Private WithEvents NotificationTimer As New DispatcherTimer
    ''' <summary>
    ''' Repeats every 30 seconds while crawling is in a reduced mode, pruning old programs from the
    ''' list.
    ''' </summary>
    Private WithEvents SleepingTimer As New DispatcherTimer

    Private ReadOnly Property Context As NamaAlertDataContext
        Get
            ' Only valid after Start assigns the DataContext. Before that, the cast yields Nothing
            ' and every member that uses Context would fail.
            Return DirectCast(DataContext, NamaAlertDataContext)
        End Get
    End Property

#End Region

#Region "Initialize"

    Public Sub New()

        InitializeComponent()
        ' Five minutes of hidden or minimized time before NotificationTimer_Tick reduces crawling.
        NotificationTimer.Interval = New TimeSpan(0, 5, 0)

        AddHandler Me.SizeChanged, AddressOf MainWindow_SizeChanged

    End Sub

    Public Sub Start()

        ' The tray comes first so the balloon manager has an icon before any notification can
        ' arrive.
        InitializeTray()
        Station.SetCachePath(Path.Combine(UserDataPath, "cache"))

        Dim newContext As New NamaAlertDataContext
        newContext.SetUserSettings(Settings)
        ' The data context must be set before the grids are bound, because Context reads it back.
        Me.DataContext = newContext
        ProgramDataGrid.ItemsSource = CollectionViewSource.GetDefaultView(Context.LivePrograms)
        StationDataGrid.ItemsSource = CollectionViewSource.GetDefaultView(Context.Stations)
        ' Load fills the same Settings object the context and AlertManager share, so it must run
        ' before AlertManager is built from it.
        Load()

        AlertManager = New AlertManager(Settings)
        AddStatusBarText(My.Resources.ApplicationName & " Ver. " & My.Resources.Version)

        ' The cast relies on the default view of the program collection being a
        ' ListCollectionView. The filter is evaluated for every program each time the view
        ' refreshes.
        Dim programsView = DirectCast(ProgramDataGrid.ItemsSource, ListCollectionView)
        programsView.Filter = AddressOf FilterProgram

        Try
            ' With ReadConfig, notification starts only from ConfigClient_GetSettingsCompleted,
            ' after the remote settings are applied. Otherwise it starts at once with the local
            ' settings.
            If My.Settings.ReadConfig Then
                ConfigClient = New ServiceReference.ConfigSoapClient("ConfigSoap", My.Settings.ConfigSoapUri)
                ConfigClient.GetSettingsAsync(My.Resources.Version)
            Else
                InitializeNotification()
            End If

        Catch ex As Exception
            ' No config call runs whose completion would start the notification.
            If My.Settings.ReadConfig Then InitializeNotification()
        End Try

        ' A session that ended in the tray starts hidden-mode timing immediately, so crawling is
        ' reduced after five minutes.
        If Context.Settings.General.IsInTray Then
            NotificationTimer.Start()
        End If

        Try
            ' Hosts this window as the single service instance (InstanceContextMode.Single). Its
            ' IApplicationService members are called from service threads, which is why most of
            ' them marshal to the Dispatcher first.
            ApplicationServer.Open(Me)
        Catch ex As Exception
            ' The API could not be opened: the status bar says so.
            AddStatusBarText(Now.ToString("HH:mm") & " API: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the bounds of the normal state, which Save writes while the window is maximized or
    ''' minimized.
    ''' </summary>
    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        If WindowState = WindowState.Normal Then
            WindowRect = New Rect(Left, Top, ActualWidth, ActualHeight)
        End If
    End Sub

#End Region

#Region "Windows Messages"

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        ' The HwndSource exists only once the window has a handle, so the message hook is attached
        ' on Loaded rather than in the constructor.
        Dim source = TryCast(PresentationSource.FromDependencyObject(Me), Interop.HwndSource)

        If source IsNot Nothing Then
            source.AddHook(AddressOf WindowProc)
        End If

    End Sub

    Private Function WindowProc(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        Const WM_QUERYENDSESSION = &H11
        Const WM_ENDSESSION = &H16
        Const WM_SYSCOMMAND = &H112
        Const SC_CLOSE = 61536

        ' Returning IntPtr.Zero with handled left False lets WPF process every message normally.
        ' Only the hide-to-tray path suppresses the default close.
        Select Case msg
            Case WM_QUERYENDSESSION, WM_ENDSESSION
                ' Settings are written when Windows asks to end the session, because the window
                ' may never get a normal close.
                Save()
            Case WM_SYSCOMMAND
                ' The low four bits of the SC_ value are used by the system, so they are masked
                ' off before comparing with SC_CLOSE.
                If (wParam.ToInt32() And &HFFF0) = SC_CLOSE Then
                    If IsClosed = False Then
                        Me.Hide()
                        Context.Settings.General.IsInTray = True
                        handled = True
                        NotificationTimer.Start()
                    Else
                        Save()
                    End If
                End If
        End Select

        Return IntPtr.Zero
    End Function

#End Region

#Region "Live Notification"

    ''' <summary>
    ''' Creates the feed crawler and an anonymous comment-server session. The server is told about
    ''' every favourite station before it starts, so starts on those stations can be reported by
    ''' either source.
    ''' </summary>
    Private Sub InitializeNotification()

        LiveNotification = New LiveNotification(My.Settings.UserAgent, My.Settings.LiveProgramsFeedUriFormat, TimeSpan.FromSeconds(3))
        LiveCommentServer = LiveCommentServer.CreateAnonymousSession(My.Settings.UserAgent)

        For Each favorite In Context.Stations
            LiveCommentServer.RegisterNotifiedStation(favorite.Id)
        Next
        LiveCommentServer.Start()
        LiveNotification.Start(CrawlingMode.Normal)

    End Sub

    Private Sub StartedLiveProgramProcedure(program As model.LiveProgram)

        ' Merges a started program into the list, or adds it. It then updates the matching
        ' favourite station and runs the alert check. Both event sources route here on the UI
        ' thread.
        Dim found As IEnumerable(Of LiveProgram)
        ' List ids are the numeric id with an lv prefix, e.g. 12345 becomes lv12345. Lookups
        ' everywhere in this window compare against this form.
        Dim programId As String = "lv" & program.Id.ToString()
        Try
            found = Context.LivePrograms.Where(Function(p) p.Id = programId)
            If found.Count > 0 Then
                Dim existing = found.First()
                ' On a repeat report, counts only grow, the shorter title wins, and the caster
                ' changes only when a non-empty name is given. The other fields take the newest
                ' values.
                existing.VisitorCount = If(program.VisitorCount > existing.VisitorCount, program.VisitorCount, existing.VisitorCount)
                existing.CommentCount = If(program.CommentCount > existing.CommentCount, program.CommentCount, existing.CommentCount)
                existing.Title = If(program.Title.Length < existing.Title.Length, program.Title, existing.Title)
                existing.Caster = If(program.CasterName <> "", program.CasterName, existing.Caster)
                existing.CrawlDateTime = program.CrawlingDateTime
                existing.IsMemberOnly = program.IsMemberOnly
                existing.IsFace = program.IsFace
                existing.Category = program.OfficialTag
                Resort(found.First())
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        ' NG stations are filtered only for new programs; a program already in the list keeps
        ' being merged above.
        If NgStationIds.Contains(program.Station.Id) Then Exit Sub

        Dim newProgram As New LiveProgram
        With newProgram
            .Id = programId
            .Title = If(program.Title <> "", program.Title, .Title)
            .Content = If(program.Content <> "", program.Content, If(program.ShortContent <> "", program.ShortContent, .Content))
            .Caster = If(program.CasterName IsNot Nothing, program.CasterName, .Caster)
            ' These compare against the defaults of a fresh LiveProgram, so the model's counts and
            ' flags are taken unless they fall below those defaults.
            .CommentCount = If(program.CommentCount > .CommentCount, program.CommentCount, .CommentCount)
            .VisitorCount = If(program.VisitorCount > .VisitorCount, program.VisitorCount, .VisitorCount)
            .IsMemberOnly = If(program.IsMemberOnly, program.IsMemberOnly, .IsMemberOnly)
            .IsFace = If(program.IsFace, program.IsFace, .IsFace)
            .StartDateTime = program.StartDateTime
            .Category = If(program.OfficialTag <> "", program.OfficialTag, .Category)
            .CrawlDateTime = program.CrawlingDateTime
            .Station = New Station
            .Station.Id = program.Station.Id
            .Station.Name = program.Station.Name
            .Station.RecentAirdate = program.StartDateTime
            .Station.RecentTitle = program.Title
            .Station.IsOnAir = True
            .Station.IconUri = program.Station.IconUri
        End With

        ' A program already in the alert manager's history is marked alerted at once. The flag
        ' later decides whether only the station count is refreshed.
        Dim added As Boolean = False
        If AlertManager.AlertedIds.Contains(programId) Then
            newProgram.IsAlerted = True
            added = True
        End If
        Context.LivePrograms.Add(newProgram)

        Dim setStationOnAir As Boolean = False
        Dim stationId As String = program.Station.Id
        Dim stations As IEnumerable(Of Station)
        Try
            stations = Context.Stations.Where(Function(item) item.Id = stationId)
            If stations.Count > 0 Then
                ' The favourite is updated unless its stored airdate is more than five minutes
                ' after this start. For example, a stored 20:10 and a start at 20:00 gives 20:10
                ' <= 20:05, which is false, so nothing changes.
                If stations.First().RecentAirdate <= program.StartDateTime.AddMinutes(5) Then
                    With stations.First()
                        .Name = program.Station.Name
                        .RecentAirdate = program.StartDateTime
                        .RecentTitle = program.Title
                        .IsOnAir = True
                    End With
                    setStationOnAir = True
                End If
            End If
        Catch ex As Exception
        End Try
        If setStationOnAir Then
            Try
                ' Refresh can throw InvalidOperationException, for example while the view is being
                ' edited. That is ignored and the grid refreshes later.
                CollectionViewSource.GetDefaultView(Context.Stations).Refresh()
            Catch ex As InvalidOperationException
            End Try
        End If

        Try
            ' Alert is handed the whole program list. When it reports an alert, the station is
            ' registered with the comment server and the program view and tray menu are refreshed.
            If AlertManager.Alert(Context.LivePrograms) Then
                LiveCommentServer.RegisterNotifiedStation(stationId)
                Try
                    CollectionViewSource.GetDefaultView(Context.LivePrograms).Refresh()
                Catch ex As Exception
                End Try
                ChangeTrayStatus()
            Else
                If added Then
                    Try
                        Context.AlertedStationsCount = Context.Stations.Where(Function(s) s.IsOnAir).Count()
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            AddStatusBarText(Now.ToString("HH:mm") & " " & ex.ToString() & " [01]")
        End Try

    End Sub

    Private Sub LiveCommentServer_LiveProgramStarted(sender As Object, e As model.LiveProgramEventArgs) Handles LiveCommentServer.LiveProgramStarted

        If Me.Dispatcher.CheckAccess = False Then
            ' Invoke blocks the event thread until the UI thread has run the handler, so list
            ' changes stay on the UI thread and events are processed one at a time.
            Me.Dispatcher.Invoke(New Action(Of Object, model.LiveProgramEventArgs)(AddressOf Me.LiveCommentServer_LiveProgramStarted), DispatcherPriority.Background, sender, e)
            Exit Sub
        End If

        ' The feed crawler gets a clone of the program the comment server reported, so both
        ' sources know it. The original goes through the shared start procedure.
        LiveNotification.AddProgram(DirectCast(e.LiveProgram.Clone(), model.LiveProgram))

        StartedLiveProgramProcedure(e.LiveProgram)
    End Sub

    Private Sub LiveNotification_LiveProgramStarted(sender As Object, e As model.LiveProgramEventArgs) Handles LiveNotification.LiveProgramStarted

        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of Object, model.LiveProgramEventArgs)(AddressOf Me.LiveNotification_LiveProgramStarted), DispatcherPriority.Background, sender, e)
            Exit Sub
        End If

        StartedLiveProgramProcedure(e.LiveProgram)

    End Sub

    Private Sub LiveNotification_LiveProgramClosed(sender As Object, e As model.LiveProgramEventArgs) Handles LiveNotification.LiveProgramClosed
        ' 放送終了
        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of Object, model.LiveProgramEventArgs)(AddressOf Me.LiveNotification_LiveProgramClosed), DispatcherPriority.Background, sender, e)
            Exit Sub
        End If

        ' On airのステータスを更新
        Dim stations = Context.Stations.Where(Function(c) c.Id = e.LiveProgram.Station.Id)
        ' The station goes off air only when this program is its only entry in the list. A station
        ' with two listed programs keeps IsOnAir.
        If stations.Count > 0 Then
            Dim lives = Context.LivePrograms.Where(Function(p) p.Station.Id = e.LiveProgram.Station.Id)
            If lives.Count = 1 Then
                If lives.First().Id = "lv" & e.LiveProgram.Id.ToString() Then stations.First().IsOnAir = False
            End If
            Try
                CollectionViewSource.GetDefaultView(Context.Stations).Refresh()
            Catch ex As Exception
            End Try
        End If

        ' プログラムを削除
        Dim removeTarget = Context.LivePrograms.Where(Function(p) p.Id = "lv" & e.LiveProgram.Id.ToString())
        ' The alerted flag is read before removal, so the tray menu is rebuilt only when an
        ' alerted program disappears.
        If removeTarget.Count > 0 Then
            Dim isAlerted As Boolean = removeTarget.First().IsAlerted
            Context.LivePrograms.Remove(removeTarget.First())
            If isAlerted Then
                ChangeTrayStatus()
            End If
        End If
        ProgramDataGrid.UpdateLayout()
    End Sub

    Private Sub LiveNotification_LiveProgramUpdated(sender As Object, e As model.LiveProgramEventArgs) Handles LiveNotification.LiveProgramUpdated

        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of Object, model.LiveProgramEventArgs)(AddressOf Me.LiveNotification_LiveProgramUpdated), DispatcherPriority.Background, sender, e)
            Exit Sub
        End If

        Dim program As model.LiveProgram = e.LiveProgram
        Dim programId As String = "lv" & program.Id.ToString()
        Dim update = Context.LivePrograms.Where(Function(p) p.Id = programId)
        ' Updates for programs not in the list are dropped. A program only enters the list through
        ' a start event.
        If update.Count = 0 Then Exit Sub

        With update.First()
            .VisitorCount = If(program.VisitorCount > .VisitorCount, program.VisitorCount, .VisitorCount)
            .CommentCount = If(program.CommentCount > .CommentCount, program.CommentCount, .CommentCount)
            .Caster = If(program.CasterName <> "", program.CasterName, .Caster)
            .CrawlDateTime = program.CrawlingDateTime
            ' Member-only and face flags are sticky: once True, a later False report does not
            ' clear them. Title is not updated here.
            .IsMemberOnly = program.IsMemberOnly OrElse .IsMemberOnly
            .IsFace = program.IsFace OrElse .IsFace
            .Category = If(program.OfficialTag <> "", program.OfficialTag, .Category)
            .StartDateTime = program.StartDateTime
        End With

        Dim setStationOnAir As Boolean = False
        Dim stationId As String = program.Station.Id
        Dim stations = Context.Stations.Where(Function(c) c.Id = stationId)
        If stations.Count > 0 Then
            If stations.First().RecentAirdate <= program.StartDateTime.AddMinutes(5) Then
                With stations.First()
                    .Name = program.Station.Name
                    .RecentAirdate = program.StartDateTime
                    .RecentTitle = program.Title
                    .IsOnAir = True
                End With
                setStationOnAir = True
                Try
                    CollectionViewSource.GetDefaultView(Context.Stations).Refresh()
                Catch ex As Exception
                End Try
            End If
        End If

        ' Only sets the flag, never clears it, and does not refresh the tray.
        If AlertManager.AlertedIds.Contains(programId) Then update.First().IsAlerted = True

        Resort(update.First())
    End Sub

    ''' <summary>
    ''' The DataGrid does not re-sort an item whose values change in place. The program is replaced
    ''' with a copy so it is placed by the current sort, but only when a sort column is one that
    ''' updates can change.
    ''' </summary>
    Private Sub Resort(program As LiveProgram)

        Dim propertyNames = ProgramDataGrid.Items.SortDescriptions.Select(Function(d) d.PropertyName)

        If Not propertyNames.Contains("VisitorCount") AndAlso
           Not propertyNames.Contains("CommentCount") AndAlso
           Not propertyNames.Contains("VisitorCountPerMinute") AndAlso
           Not propertyNames.Contains("CommentCountPerMinute") AndAlso
           Not propertyNames.Contains("IsAlerted") Then Exit Sub


        ' The copy shares the same Station object. Station changes made elsewhere therefore still
        ' show on the row.
        Dim newProgram = New LiveProgram With {
                                .Id = program.Id,
                                .Title = program.Title,
                                .Content = program.Content,
                                .StartDateTime = program.StartDateTime,
                                .VisitorCount = program.VisitorCount,
                                .CommentCount = program.CommentCount,
                                .IsMemberOnly = program.IsMemberOnly,
                                .IsAlerted = program.IsAlerted,
                                .Station = program.Station,
                                .CrawlDateTime = program.CrawlDateTime,
                                .Caster = program.Caster,
                                .Category = program.Category,
                                .IsFace = program.IsFace
                               }
        ' Selection is captured before the swap, because removing the selected row clears or moves
        ' the selection.
        Dim currentIndex = ProgramDataGrid.SelectedIndex

        Dim selected = DirectCast(ProgramDataGrid.SelectedItem, LiveProgram)
        Dim selectedAgain As Boolean = False
        If selected IsNot Nothing AndAlso selected.Id = newProgram.Id Then selectedAgain = True

        Context.LivePrograms.Remove(program)
        Context.LivePrograms.Add(newProgram)
        ' Restores selection in three cases. If another program was selected, it is reselected. If
        ' the replaced program was selected, its copy is selected. If nothing matched, the old
        ' index is used.
        If Context.LivePrograms.Contains(selected) Then
            ProgramDataGrid.SelectedItem = selected
        Else
            If selectedAgain Then
                ProgramDataGrid.SelectedItem = newProgram
            ElseIf currentIndex >= 0 Then
                ProgramDataGrid.SelectedIndex = currentIndex
            End If
        End If

    End Sub

#End Region

#Region "RoutedCommand Handling"

    Private Sub AddStationsCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' The program's own Station object is added as the favourite. A second selected program
        ' from the same station is skipped, because the first one is already in Context.Stations
        ' when it is checked.
        For Each program As LiveProgram In ProgramDataGrid.SelectedItems
            Dim stationId As String = program.Station.Id
            If Context.Stations.Where(Function(c) c.Id = stationId).Count = 0 Then
                Dim addedStation = program.Station
                With addedStation
                    .RecentAirdate = program.StartDateTime
                    .RecentTitle = program.Title
                    .AlertByWindow = Settings.DefaultAlert.AlertByWindow
                End With
                program.IsAlerted = True
                Context.Stations.Add(addedStation)
            End If
        Next
        ' Refreshes the filtered program view so the alerted flag set above is shown. The change
        ' is then saved and the tray rebuilt.
        CollectionViewSource.GetDefaultView(ProgramDataGrid.ItemsSource).Refresh()
        StationTabItem.IsSelected = True

        Save()
        ChangeTrayStatus()

    End Sub

    ''' <summary>
    ''' Enables a command when the grid raising it has at least one selected row. For any other
    ''' source, CanExecute stays False.
    ''' </summary>
    Private Sub ForDataGridRowsCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If e.Source Is ProgramDataGrid Then
            If ProgramDataGrid.SelectedItems.Count > 0 Then e.CanExecute = True
        ElseIf e.Source Is StationDataGrid Then
            If StationDataGrid.SelectedItems.Count > 0 Then e.CanExecute = True
        ElseIf e.Source Is KeywordDataGrid Then
            If KeywordDataGrid.SelectedItems.Count > 0 Then e.CanExecute = True
        End If
    End Sub

    ''' <summary>
    ''' Enables a command only for exactly one selected row in the program or station grid. The
    ''' keyword grid never enables it.
    ''' </summary>
    Private Sub ForOnlyDataGridRowCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If e.Source Is ProgramDataGrid Then
            If ProgramDataGrid.SelectedItems.Count = 1 Then e.CanExecute = True
        ElseIf e.Source Is StationDataGrid Then
            If StationDataGrid.SelectedItems.Count = 1 Then e.CanExecute = True
        End If
    End Sub

    Private Sub OpenUrisCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        Dim parameter As String = CStr(e.Parameter)
        Dim programs As New List(Of LiveProgram)
        Dim uris As New List(Of Uri)

        ' The parameter chooses the source. "program" takes the selected programs, "liveprogram"
        ' takes the first live program of each selected on-air station, and "station" takes the
        ' station pages.
        Select Case parameter
            Case "program"
                For Each program As LiveProgram In ProgramDataGrid.SelectedItems
                    programs.Add(program)
                Next
            Case "liveprogram"
                For Each selectedStation As Station In StationDataGrid.SelectedItems
                    If selectedStation.IsOnAir Then
                        Dim stationId As String = selectedStation.Id
                        Dim found As IEnumerable(Of LiveProgram)
                        found = Context.LivePrograms.Where(Function(p) p.Station.Id = stationId)
                        If found.Count > 0 Then
                            programs.Add(found.First())
                        End If
                    End If
                Next
            Case "station"
                For Each selectedStation As Station In StationDataGrid.SelectedItems
                    uris.Add(selectedStation.Uri)
                Next
        End Select

        ' The confirmation defaults to No and counts only program pages, so any number of station
        ' pages open without asking.
        If programs.Count >= 5 Then
            If CenterMessageBox.Show(Me, "5個以上選択されています。開きますか？", My.Resources.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Asterisk, MessageBoxResult.No, MessageBoxOptions.None) =
                MessageBoxResult.No Then Exit Sub
        End If

        For Each program In programs
            BrowserManager.OpenUri(program)
        Next
        For Each uri In uris
            BrowserManager.OpenUri(uri)
        Next

    End Sub

    Private Sub CopyUriCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        Dim parameter As String = CStr(e.Parameter)
        Dim uri As Uri = Nothing

        ' The command is enabled only for one selected row, so SelectedItem is that row. For
        ' "liveprogram", the first on-air station that has a listed program is used.
        Select Case parameter
            Case "program"
                uri = (DirectCast(ProgramDataGrid.SelectedItem, LiveProgram)).Uri
            Case "liveprogram"
                For Each selectedStation As Station In StationDataGrid.SelectedItems
                    If selectedStation.IsOnAir Then
                        Dim stationId As String = selectedStation.Id
                        Dim found As IEnumerable(Of LiveProgram)
                        found = Context.LivePrograms.Where(Function(p) p.Station.Id = stationId)
                        If found.Count > 0 Then
                            uri = found.First().Uri
                            Exit For
                        End If
                    End If
                Next
            Case "station"
                uri = (DirectCast(StationDataGrid.SelectedItem, Station)).Uri
        End Select

        ' When no URI was found, the ToString call throws inside the Try and the clipboard is left
        ' as it was.
        Try
            Clipboard.SetText(uri.ToString())
        Catch ex As Exception
        End Try

    End Sub

    Private Sub ShowAlertSettingsCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        Dim targets As New List(Of AlertTarget)
        ' Targets come from the visible tab. Keyword rows that are not Keyword objects are
        ' skipped. An empty list still opens the settings window.
        If StationTabItem.IsSelected Then
            If StationDataGrid.SelectedItems.Count > 0 Then
                For Each selectedStation As Station In StationDataGrid.SelectedItems
                    targets.Add(selectedStation)
                Next
            End If
        ElseIf KeywordTabItem.IsSelected Then
            If KeywordDataGrid.SelectedItems.Count > 0 Then
                For Each item In KeywordDataGrid.SelectedItems
                    If TypeOf item Is Keyword Then
                        targets.Add(TryCast(item, Keyword))
                    End If
                Next
            End If
        End If

        With New AlertSettingsWindow(targets, Settings)
            .Owner = Me
            .ShowDialog()
        End With

    End Sub

    Private Sub DeleteStationsCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        If CenterMessageBox.Show(Me, "削除します。よろしいですか？",
               My.Resources.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Asterisk, MessageBoxResult.No, MessageBoxOptions.None) = MessageBoxResult.No Then Exit Sub

        ' Walks backwards because removing a station from the bound collection removes it from
        ' SelectedItems too. A forward loop would skip items.
        For index = StationDataGrid.SelectedItems.Count - 1 To 0 Step -1
            Try
                Dim selectedStation = DirectCast(StationDataGrid.SelectedItems(index), Station)
                Context.Stations.Remove(selectedStation)
                ' Programs from a deleted station lose their alerted mark. The tray menu is not
                ' rebuilt here.
                Dim targets = Context.LivePrograms.Where(Function(p) p.Station.Id = selectedStation.Id)
                For Each target In targets
                    target.IsAlerted = False
                Next
            Catch ex As Exception
            End Try
        Next
        Save()

    End Sub

    Private Sub DeleteKeywordsCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        If CenterMessageBox.Show(Me, "削除します。よろしいですか？",
               My.Resources.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Asterisk, MessageBoxResult.No, MessageBoxOptions.None) = MessageBoxResult.No Then Exit Sub

        ' Same backwards walk as for stations, since each removal shrinks SelectedItems.
        For index = KeywordDataGrid.SelectedItems.Count - 1 To 0 Step -1
            Try
                Context.Keywords.Remove(DirectCast(KeywordDataGrid.SelectedItems(index), Keyword))
            Catch ex As Exception
            End Try
        Next
        Save()
    End Sub

    Private Sub DeleteKeywordsCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Needs more than one row in the grid. Any selected item that is not a Keyword leaves
        ' CanExecute False.
        If KeywordDataGrid.Items.Count > 1 Then
            Dim o As Object
            For Each o In KeywordDataGrid.SelectedItems
                If TypeOf (o) IsNot Keyword Then Exit Sub
            Next
            e.CanExecute = True
        End If
    End Sub

#End Region

#Region "Filter Program"

    Private Sub FilterTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles FilterTimer.Tick
        ' Runs once after typing pauses; the refresh re-evaluates FilterProgram for every program.
        DirectCast(ProgramDataGrid.ItemsSource, ListCollectionView).Refresh()
        FilterTimer.Stop()
    End Sub

    ''' <summary>
    ''' Filter syntax: space, full-width space or &amp; starts a required keyword, | an alternative,
    ''' and - an exclusion. Matching is a substring search on title, station, description and
    ''' caster, all normalised the same way as the filter text.
    ''' </summary>
    Private Function FilterProgram(sender As Object) As Boolean

        Dim program As LiveProgram = DirectCast(sender, LiveProgram)
        Dim positiveKeywords As New List(Of String)
        Dim negativeKeywords As New List(Of String)
        Dim ngKeywords As New List(Of String)

        Dim currentKeywords As IList(Of String) = positiveKeywords
        ' The trailing space guarantees the last keyword is flushed. For "abc|def -xyz", ABC
        ' becomes required, DEF an alternative and XYZ an exclusion: each keyword goes to the list
        ' chosen by the separator before it.
        Dim filters As String = FilterTextBox.Text.ToUpperAsciiAlphanumeric & " "

        Dim current As String = ""
        For Each c As Char In filters
            ' Consecutive separators do not create empty keywords, because a keyword is flushed
            ' only when it has characters.
            If " 　&|-".Contains(c) AndAlso current.Length > 0 Then
                currentKeywords.Add(current)
                current = ""
            End If
            Select Case c
                Case " "c, "　"c, "&"c
                    currentKeywords = positiveKeywords
                Case "|"c
                    currentKeywords = negativeKeywords
                Case "-"c
                    currentKeywords = ngKeywords
                Case Else
                    current &= c
            End Select
        Next

        ' An empty or separator-only filter shows every program.
        If positiveKeywords.Count = 0 AndAlso negativeKeywords.Count = 0 AndAlso ngKeywords.Count = 0 Then Return True

        Dim programTitle As String = program.Title.ToUpperAsciiAlphanumeric
        Dim stationName As String = program.Station.Name.ToUpperAsciiAlphanumeric
        Dim programContent As String = program.Content.ToUpperAsciiAlphanumeric
        ' Caster may be Nothing, so it is treated as empty text; the other fields are used as they
        ' are.
        Dim programCaster As String = If(program.Caster, "").ToUpperAsciiAlphanumeric

        ' Precedence: any exclusion match hides the program, any alternative match shows it, and
        ' otherwise every required keyword must match.
        For Each k As String In ngKeywords
            If (programTitle.Contains(k) OrElse stationName.Contains(k) OrElse programContent.Contains(k) OrElse programCaster.Contains(k)) Then
                Return False
            End If
        Next
        For Each k As String In negativeKeywords
            If (programTitle.Contains(k) OrElse stationName.Contains(k) OrElse programContent.Contains(k) OrElse programCaster.Contains(k)) Then
                Return True
            End If
        Next
        If positiveKeywords.Count = 0 Then
            ' Without "|" keywords, a program that no "-" keyword excluded stays.
            Return negativeKeywords.Count = 0
        Else
            For Each k As String In positiveKeywords
                If Not (programTitle.Contains(k) OrElse stationName.Contains(k) OrElse programContent.Contains(k) OrElse programCaster.Contains(k)) Then
                    Return False
                End If
            Next
        End If
        Return True

    End Function

    Private Sub FilterTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not TypeOf sender Is TextBox Then Exit Sub
        ' Setting Interval on a running DispatcherTimer restarts its countdown, so refresh waits
        ' until typing has stopped for a second.
        FilterTimer.Interval = New TimeSpan(0, 0, 1)
        FilterTimer.Start()
    End Sub

    Private Sub FilterProgramsCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        FilterTextBox.Focus()
    End Sub
#End Region

#Region "Add Station"

    Private Sub StationTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles StationTimer.Tick
        ' Any target from earlier text is dropped before the new text is searched, so Enter cannot
        ' add a stale station.
        AddTarget = Nothing
        StationTimer.Stop()
        Dim text As String = StationTextBox.Text.ToLower.Trim()
        If text = "" Then Exit Sub
        ' Takes the first co or ch id anywhere in the lower-cased text. For example, " CO123 "
        ' becomes co123. Text without such an id does nothing.
        Dim m As Match = Regex.Match(text, "(?<id>(co|ch)\d+)")
        If m.Success = False Then Exit Sub
        AddStatusBarText("")
        ' The result arrives in StationGettingCompleted. A Nothing station leaves AddTarget empty,
        ' so Enter does nothing.
        Crawler.GetStationAsync(m.Groups("id").Value)
    End Sub

    Private Sub StationTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not TypeOf sender Is TextBox Then Exit Sub
        StationTimer.Interval = New TimeSpan(0, 0, 1)
        StationTimer.Start()
    End Sub

    Private Sub StationGettingCompleted(sender As Object, e As StationCrawlingEventArgs) Handles Crawler.StationGettingCompleted
        If e.Station Is Nothing Then Exit Sub
        AddTarget = e.Station
        AddTarget.AlertByWindow = True
        AddStatusBarText(e.Station.Name & "を追加します")
    End Sub

    Private Sub AddSearchedStation()

        ' Adds the searched station unless its id is already a favourite, then clears the target,
        ' status text and input. The button clears even when nothing was found.
        If AddTarget IsNot Nothing Then
            If Context.Stations.Where(Function(s) s.Id = AddTarget.Id).Count > 0 Then
                CenterMessageBox.Show(Me, "既に追加されています。", My.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Asterisk, MessageBoxResult.None, MessageBoxOptions.None)
            Else
                Context.Stations.Add(AddTarget)
            End If
        End If
        AddTarget = Nothing
        AddStatusBarText("")
        StationTextBox.Text = ""

    End Sub

    Private Sub AddStationButton_Click(sender As Object, e As RoutedEventArgs)
        AddSearchedStation()
    End Sub

    Private Sub StationTextBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Enter Then Exit Sub
        If AddTarget IsNot Nothing Then
            AddSearchedStation()
        End If
    End Sub
#End Region

#Region "Status Bar"

    Public Sub AddStatusBarText(text As String)

        ' Callers on other threads, such as the service host, are marshalled synchronously to the
        ' UI thread before the bound text is set.
        If Not Dispatcher.Thread Is Thread.CurrentThread Then
            Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Of String)(AddressOf AddStatusBarText), text)
            Exit Sub
        End If

        Context.StatusBarText = text

    End Sub

#End Region

#Region "DataGrid PreviewMouseDoubleClick"

    Private Sub ProgramDataGrid_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)

        Dim o = DirectCast(e.OriginalSource, DependencyObject)

        ' Walks up from the clicked element to the nearest cell or column header. A double-click
        ' on a header, or outside both, opens nothing.
        While Not o Is Nothing AndAlso Not (TypeOf (o) Is System.Windows.Controls.DataGridCell) AndAlso Not (TypeOf (o) Is System.Windows.Controls.Primitives.DataGridColumnHeader)
            o = VisualTreeHelper.GetParent(o)
        End While

        If o Is Nothing Then Exit Sub

        If TypeOf o Is System.Windows.Controls.Primitives.DataGridColumnHeader Then
        ElseIf TypeOf o Is System.Windows.Controls.DataGridCell Then
            If e.ChangedButton <> MouseButton.Left Then Exit Sub
            If ProgramDataGrid.SelectedItems.Count <> 1 Then Exit Sub
            BrowserManager.OpenUri(DirectCast(ProgramDataGrid.SelectedItem, LiveProgram))
        End If

    End Sub

    Private Sub ProgramDataGrid_RowDetailsVisibilityChanged(sender As Object, e As System.Windows.Controls.DataGridRowDetailsEventArgs)
        Try
            If TypeOf e.Row.Item Is LiveProgram Then
                ' Row details are about to be shown, so the station is flagged to load what it
                ' displays.
                DirectCast(e.Row.Item, LiveProgram).Station.NeedDisplay = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StationDataGrid_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)

        Dim o = TryCast(e.OriginalSource, DependencyObject)
        While Not o Is Nothing AndAlso Not (TypeOf o Is System.Windows.Controls.DataGridCell) AndAlso Not (TypeOf o Is System.Windows.Controls.Primitives.DataGridColumnHeader)
            o = VisualTreeHelper.GetParent(o)
        End While

        If o Is Nothing Then Exit Sub

        If TypeOf o Is System.Windows.Controls.Primitives.DataGridColumnHeader Then
        ElseIf TypeOf o Is System.Windows.Controls.DataGridCell Then
            If e.ChangedButton <> MouseButton.Left Then Exit Sub
            If StationDataGrid.SelectedItems.Count <> 1 Then Exit Sub

            Dim selectedStation = DirectCast(StationDataGrid.SelectedItem, Station)
            ' An off-air station opens its station page. An on-air station opens its first listed
            ' program, or the station page when none is listed.
            If selectedStation.IsOnAir = False Then
                BrowserManager.OpenUri(selectedStation.Uri)
            Else
                Dim stationId As String = selectedStation.Id
                Dim found As IEnumerable(Of LiveProgram)
                found = Context.LivePrograms.Where(Function(p) p.Station.Id = stationId)
                If found.Count > 0 Then
                    BrowserManager.OpenUri(found.First())
                Else
                    BrowserManager.OpenUri(selectedStation.Uri)
                End If
            End If
        End If

    End Sub

#End Region

#Region "DataGrid DataGridCell PreviewMouseDoubleClick"

    ''' <summary>
    ''' Returns the element itself when it already has type T; otherwise it climbs visual parents.
    ''' It returns Nothing at the root.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As UIElement)(ByVal element As UIElement) As T
        Dim parent As UIElement = element
        While parent IsNot Nothing
            Dim correctlyTyped As T = TryCast(parent, T)
            If correctlyTyped IsNot Nothing Then
                Return correctlyTyped
            End If
            parent = TryCast(VisualTreeHelper.GetParent(parent), UIElement)
        End While
        Return Nothing
    End Function

    Private Sub DataGridCell_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)

        ' Select all cells in the row when clicking from any cell in the row
        Dim cell = TryCast(sender, System.Windows.Controls.DataGridCell)
        ' Selects the row on the first click instead of needing focus first. Cells that are
        ' editing or read-only keep the grid's default behaviour.
        If cell IsNot Nothing AndAlso Not cell.IsEditing AndAlso Not cell.IsReadOnly Then
            If Not cell.IsFocused Then
                cell.Focus()
            End If
            Dim parentGrid = FindVisualParent(Of System.Windows.Controls.DataGrid)(cell)
            If parentGrid IsNot Nothing Then
                ' In cell selection mode only this cell is selected; in full-row mode the whole
                ' row is.
                If parentGrid.SelectionUnit <> System.Windows.Controls.DataGridSelectionUnit.FullRow Then
                    If Not cell.IsSelected Then
                        cell.IsSelected = True
                    End If
                Else
                    Dim row = FindVisualParent(Of System.Windows.Controls.DataGridRow)(cell)
                    If row IsNot Nothing AndAlso Not row.IsSelected Then
                        row.IsSelected = True
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#Region "Settings Window Button Click"

    Private Sub GeneralSettingsButton_Click(sender As Object, e As RoutedEventArgs)
        With New GeneralSettingsWindow(Settings.General)
            .Owner = Me
            .ShowDialog()
        End With
    End Sub

#End Region

#Region "User Settings"

    ''' <summary>
    ''' Fixed folder under the roaming application data folder. It holds the settings file, the NG
    ''' station list and the station cache.
    ''' </summary>
    Private ReadOnly Property UserDataPath() As String
        Get
            Return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "Alsario\NamaAlert\1.0.0.0")
        End Get
    End Property

    Public Sub Load()


        Dim ns = XNamespace.Get("")
        Dim xNameSettings = ns.GetName("settings")
        Dim xNameUI = ns.GetName("UI")
        Dim xNameProgramDataGrid = ns.GetName("ProgramDataGrid")
        Dim xNameStationDataGrid = ns.GetName("StationDataGrid")
        Dim xNameKeywordDataGrid = ns.GetName("KeywordDataGrid")

        Try
            Dim filePath As String = Path.Combine(UserDataPath, My.Resources.UserSettingsFile)
            If File.Exists(filePath) Then
                Dim document = XDocument.Load(filePath)
                ' The first child of settings goes to the user settings. Save always writes the
                ' user settings first, so a reordered file would be read wrongly.
                If document.Elements(xNameSettings).Elements().Count > 0 Then
                    Settings.Deserialize(document.Elements(xNameSettings).Elements().First())
                    If document.Elements(xNameSettings).Elements(xNameUI).Elements(xNameProgramDataGrid).Count > 0 Then
                        ProgramDataGrid.Deserialize(document.Elements(xNameSettings).Elements(xNameUI).Elements(xNameProgramDataGrid).First())
                    End If
                    If document.Elements(xNameSettings).Elements(xNameUI).Elements(xNameStationDataGrid).Count > 0 Then
                        StationDataGrid.Deserialize(document.Elements(xNameSettings).Elements(xNameUI).Elements(xNameStationDataGrid).First())
                    End If
                    If document.Elements(xNameSettings).Elements(xNameUI).Elements(xNameKeywordDataGrid).Count > 0 Then
                        KeywordDataGrid.Deserialize(document.Elements(xNameSettings).Elements(xNameUI).Elements(xNameKeywordDataGrid).First())
                    End If
                End If
            End If

            ' One station id per line. CR and LF both split lines, and blank lines are dropped.
            ' Any exception above, such as malformed XML, also skips this list without a message.
            filePath = Path.Combine(UserDataPath, "NgStations.txt")
            If File.Exists(filePath) Then
                Dim serializedText As String = My.Computer.FileSystem.ReadAllText(filePath, Encoding.UTF8)
                Dim lines As String() = serializedText.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For Each line As String In lines
                    NgStationIds.Add(line.Trim())
                Next
            End If
        Catch ex As Exception
        End Try

        ' On-air state is never trusted from disk; it is rebuilt from live notifications after
        ' start.
        For Each savedStation In Settings.Stations
            savedStation.IsOnAir = False
        Next
    End Sub

    Public Sub Save()

        Dim ns = XNamespace.Get("")
        Dim xNameSettings = ns.GetName("settings")
        Dim xNameUI = ns.GetName("UI")
        Dim xNameMainWin = ns.GetName("MainWindow")
        Dim xNameWidth = ns.GetName("Width")
        Dim xNameHeight = ns.GetName("Height")
        Dim xNameLeft = ns.GetName("Left")
        Dim xNameTop = ns.GetName("Top")

        If Not Directory.Exists(UserDataPath) Then My.Computer.FileSystem.CreateDirectory(UserDataPath)

        Dim bounds As Rect
        ' In a maximized or minimized window, Left, Top and the actual size are not the normal
        ' bounds, so the last bounds recorded by SizeChanged are used.
        If Me.WindowState = WindowState.Normal Then
            bounds = New Rect(Me.Left, Me.Top, Me.ActualWidth, Me.ActualHeight)
        Else
            bounds = WindowRect
        End If

        ' Element order matters: Load reads the user settings as the first child of settings and
        ' looks up grid layouts by name under UI.
        Dim document = New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
                                                  (New XElement(xNameSettings,
                                                          Settings.Serialize(""),
                                                          (New XElement(xNameUI,
                                                                        ProgramDataGrid.Serialize(),
                                                                        StationDataGrid.Serialize(),
                                                                        KeywordDataGrid.Serialize(),
                                                                        New XElement(xNameMainWin,
                                                                                     New XElement(xNameWidth, bounds.Width),
                                                                                     New XElement(xNameHeight, bounds.Height),
                                                                                     New XElement(xNameLeft, bounds.Left),
                                                                                     New XElement(xNameTop, bounds.Top)))))))
        document.Save(Path.Combine(UserDataPath, My.Resources.UserSettingsFile))

    End Sub

#End Region

#Region "TrayIcon en Menu"

    Private Sub InitializeTray()

        TrayIcon.Icon = My.Resources.TrayIconNormal
        TrayIcon.Text = My.Resources.ApplicationName
        TrayIcon.Visible = True

        ' The initial menu has open, a separator and exit. ChangeTrayStatus rebuilds the same
        ' fixed items below any alerted programs.
        TrayIcon.ContextMenu = New Forms.ContextMenu
        TrayIcon.ContextMenu.MenuItems.Add("開く", New EventHandler(AddressOf TrayOpenMenuItem_Click))
        TrayIcon.ContextMenu.MenuItems.Add("-")
        TrayIcon.ContextMenu.MenuItems.Add("終了", New EventHandler(AddressOf TrayCloseMenuItem_Click))

        BalloonManager.SetNotifyIcon(TrayIcon)

    End Sub

    Private Sub ChangeTrayStatus()

        ' Both queries are deferred and re-run each time they are enumerated. The menu is cleared
        ' later, so tagItems must be evaluated before that.
        Dim tagItems = From i As Object In TrayIcon.ContextMenu.MenuItems
                       Where TypeOf DirectCast(i, Forms.MenuItem).Tag Is LiveProgram
                       Select DirectCast(i, Forms.MenuItem).Tag

        Dim sourceItems = From p As LiveProgram In Context.LivePrograms
                          Where p.IsAlerted
                          Order By p.StartDateTime Descending

        Dim changed As Boolean = False
        ' Rebuilds only when the menu and the alerted list differ. For example, a menu holding lv1
        ' and lv2 against alerted lv1 and lv3 has equal counts, but lv2 has no match, so the menu
        ' is rebuilt.
        If tagItems.Count <> sourceItems.Count Then
            changed = True
        Else
            For Each item In tagItems
                If sourceItems.Where(Function(ap) ap.Id = DirectCast(item, LiveProgram).Id).Count <> 1 Then
                    changed = True
                    Exit For
                End If
            Next
        End If

        If Not changed Then Exit Sub

        TrayIcon.ContextMenu.MenuItems.Clear()

        If sourceItems.Count > 0 Then
            TrayIcon.Icon = My.Resources.TrayIconAlerted
            ' Alerted programs are listed newest first, each tagged with its program for
            ' TrayMenuItem_Click. The tray icon switches to the alerted image.
            For Each program As LiveProgram In sourceItems
                Dim mi = New Forms.MenuItem(program.Title, New EventHandler(AddressOf TrayMenuItem_Click))
                mi.Tag = program

                TrayIcon.ContextMenu.MenuItems.Add(mi)

            Next
            TrayIcon.ContextMenu.MenuItems.Add("-")
        Else
            TrayIcon.Icon = My.Resources.TrayIconNormal
        End If

        Try
            Context.AlertedProgramsCount = sourceItems.Count
            Context.AlertedStationsCount = Context.Stations.Where(Function(s) s.IsOnAir).Count
        Catch ex As Exception
        End Try

        TrayIcon.ContextMenu.MenuItems.Add("開く", New EventHandler(AddressOf TrayOpenMenuItem_Click))
        TrayIcon.ContextMenu.MenuItems.Add("-")
        TrayIcon.ContextMenu.MenuItems.Add("終了", New EventHandler(AddressOf TrayCloseMenuItem_Click))

    End Sub

    Private Sub TrayMenuItem_Click(sender As Object, e As EventArgs)
        If Not TypeOf sender Is Forms.MenuItem Then Exit Sub
        Dim mi As Forms.MenuItem = DirectCast(sender, Forms.MenuItem)
        If Not TypeOf mi.Tag Is LiveProgram Then Exit Sub
        Try
            BrowserManager.OpenUri(DirectCast(mi.Tag, LiveProgram))
        Catch ex As Exception
            Forms.MessageBox.Show("URLを開くのに失敗しました")
        End Try
    End Sub

    ''' <summary>
    ''' Brings the window back and leaves tray mode, then restarts full crawling if it was reduced
    ''' while hidden.
    ''' </summary>
    Private Sub ShowWindow()
        Me.Show()
        Me.Visibility = Visibility.Visible
        If WindowState = Windows.WindowState.Minimized Then
            WindowState = System.Windows.WindowState.Normal
        End If
        Activate()
        Context.Settings.General.IsInTray = False

        RestartLiveNotification()
    End Sub

    Private Sub TrayOpenMenuItem_Click(sender As Object, e As EventArgs)
        ShowWindow()
    End Sub

    Private Sub TrayCloseMenuItem_Click(sender As Object, e As EventArgs)
        ' Marks a real exit before closing, hides the icon and saves first.
        IsClosed = True
        TrayIcon.Visible = False
        Save()
        Me.Close()
    End Sub

    Private Sub TrayIcon_MouseDoubleClick(sender As Object, e As Forms.MouseEventArgs) Handles TrayIcon.MouseDoubleClick

        If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub
        ShowWindow()

    End Sub

#End Region

#Region "Ramen"

    Private Sub SetTimerCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' The parameter is minutes; 0 stops the timer, and any other value restarts it with that
        ' length.
        Dim minutes As Integer = CInt(e.Parameter)
        If minutes = 0 Then
            StopTimer(Nothing)
        Else
            StartTimer(Nothing, New TimeSpan(0, minutes, 0))
        End If
    End Sub

    Private Sub RamenTimer_Tick(sender As Object, e As EventArgs) Handles RamenTimer.Tick
        ' The ramen timer is one-shot: it stops on its first tick and clears the running flag
        ' before showing the alert.
        RamenTimer.Stop()
        Context.RunningTimer = False
        With New AlertWindow(
            New AlertWindowDataContext() With {
                .Title = "ラーメンタイマー",
                .Icon = New BitmapImage(New Uri("http://icon.nicovideo.jp/community/co0000000.jpg")),
                .Content = "あぷぷぇ！",
                .FooterLeft = RamenTimer.Interval.Minutes.ToString() & "分経過",
                .FooterRight = "(残り0分)",
                .Uri = New Uri("http://ch.nicovideo.jp/community/co0000000")
            }
        )
            .Show()
        End With
    End Sub

#End Region

#Region "Check Update"

    ''' <summary>
    ''' Reads a version such as 12-03-15.2 as 2012-03-15 plus 2 hours. The Substring calls need at
    ''' least eight characters, or they throw. A text that does not match the pattern gives
    ''' DateTime's default value.
    ''' </summary>
    Private Function GetVersionDateTime(Version As String) As DateTime
        Dim result As New DateTime

        Dim yy As String = Version.Substring(0, 2)
        Dim mm As String = Version.Substring(3, 2)
        Dim dd As String = Version.Substring(6, 2)

        Dim m As Match = Regex.Match(Version, "^(?<y>\d+)\-(?<m>\d+)\-(?<d>\d+)((\.)(?<n>\d+))?$")
        If m.Success Then
            result = New DateTime(2000 + CInt(m.Groups("y").Value), CInt(m.Groups("m").Value), CInt(m.Groups("d").Value))
            If m.Groups("n").Value <> "" Then
                result = result.AddHours(CInt(m.Groups("n").Value))
            End If
        End If

        Return result
    End Function

    Private Sub ConfigClient_GetSettingsCompleted(sender As Object, e As ServiceReference.GetSettingsCompletedEventArgs) Handles ConfigClient.GetSettingsCompleted
        Try
            ' LatestVersion only produces a status message. Every other key is written into
            ' My.Settings by name, and unknown keys or wrong types are skipped.
            For Each pair As ServiceReference.KeyValuePair In e.Result
                If pair.Key = "LatestVersion" Then
                    If GetVersionDateTime(My.Resources.Version) < GetVersionDateTime(pair.Value) Then
                        AddStatusBarText(My.Resources.ApplicationName & " Ver. " & My.Resources.Version & " (最新は Ver. " & pair.Value & "です。更新してください。)")
                    End If
                Else
                    Try
                        My.Settings(pair.Key) = pair.Value
                    Catch ex As Exception
                    End Try
                End If
            Next

            My.Settings.Save()
            ConfigClient.Close()
        Catch ex As Exception
        End Try

        ' Runs after both success and failure, since e.Result throws on a failed call and that is
        ' caught above. The notification therefore always starts once the config call completes.
        InitializeNotification()
    End Sub

    Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Opens the user data folder in the shell.
            Process.Start(UserDataPath)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RegisterStartupMenuItem_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub ContextMenu_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)

        Dim startmnu = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
        Dim refAppPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), "Programs\NamaAlert project\ニコ生アラート\ニコ生アラート（βa）.appref-ms")
        Dim startUpPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), "ニコ生アラート（βa）.appref-ms")
        Dim startupRegisteredExists As Boolean = File.Exists(startUpPath)

    End Sub

#End Region

#Region "Live Notification"

    Private Sub NotificationTimer_Tick(sender As Object, e As EventArgs) Handles NotificationTimer.Tick
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New Action(Of Object, EventArgs)(AddressOf NotificationTimer_Tick), DispatcherPriority.Send, sender, e)
            Exit Sub
        End If

        ' Before the config call completes, there is no crawler to slow down.
        If LiveNotification Is Nothing Then Exit Sub

        ' One-shot: stopped here and started again only when the window goes to the tray or is
        ' minimized.
        NotificationTimer.Stop()
        Try
            ' With no keywords, crawling goes to Sleep; otherwise it keeps crawling but without
            ' closed notifications. The 30-second pruning timer starts either way.
            If Context.Keywords.Count = 0 Then
                LiveNotification.ChangeCrawlingMode(CrawlingMode.Sleep)
            Else
                LiveNotification.ChangeCrawlingMode(CrawlingMode.NormalWithoutClosedNotification)
            End If

            SleepingTimer.Interval = New TimeSpan(0, 0, 30)
            SleepingTimer.Start()
        Catch ex As Exception
        End Try
        ChangingModeDateTime = Now()
    End Sub

    Private Sub SleepingTimer_Tick(sender As Object, e As EventArgs) Handles SleepingTimer.Tick
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New Action(Of Object, EventArgs)(AddressOf SleepingTimer_Tick), DispatcherPriority.Send, sender, e)
            Exit Sub
        End If


        Try
            ' In reduced modes, closed programs may not be reported, so any program that started
            ' more than 30 minutes ago is removed. For example, a start at 20:00 is removed at
            ' 20:31.
            If Not LiveNotification.CrawlingMode = CrawlingMode.Normal Then
                For index = Context.LivePrograms.Count - 1 To 0 Step -1
                    Dim p = Context.LivePrograms(index)
                    If p.StartDateTime.AddMinutes(30) < Now() Then
                        Context.LivePrograms.Remove(p)
                    End If
                Next
                ChangeTrayStatus()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RestartLiveNotification()

        ' Leaves reduced mode by rebuilding from scratch. On-air flags and the program list are
        ' cleared, and a new crawler is started, which reports the current programs again.
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New Action(AddressOf RestartLiveNotification), DispatcherPriority.Send, Nothing)
            Exit Sub
        End If

        NotificationTimer.Stop()
        SleepingTimer.Stop()

        If LiveNotification Is Nothing Then Exit Sub
        ' A crawler already in Normal mode is left running, so restoring a window that never
        ' reached the reduced mode loses nothing.
        If LiveNotification.CrawlingMode = CrawlingMode.Normal Then Exit Sub

        Try
            LiveNotification.Dispose()
        Catch ex As Exception
        End Try

        Dim onAirStations = Context.Stations.Where(Function(s) s.IsOnAir)
        For Each onAirStation In onAirStations
            onAirStation.IsOnAir = False
        Next

        ' Assigning the WithEvents field moves the Handles clauses to the new crawler, so its
        ' events reach the handlers above.
        LiveNotification = New LiveNotification(My.Settings.UserAgent, My.Settings.LiveProgramsFeedUriFormat, TimeSpan.FromSeconds(3))

        Context.LivePrograms.Clear()
        LiveNotification.Start()

    End Sub

    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged

        ' Minimizing starts the countdown to reduced crawling; any other state returns to full
        ' crawling.
        Select Case Me.WindowState
            Case Windows.WindowState.Minimized
                NotificationTimer.Start()
            Case Else
                RestartLiveNotification()
        End Select

    End Sub

#End Region

#Region "IApplicationService"

    Public Sub AddFavorite(stationId As String) Implements IApplicationService.AddFavorite
        ' inter thread
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Of String)(AddressOf AddFavorite), stationId)
            Exit Sub
        End If

        ' already exist
        If Context.Stations.Where(Function(s) s.Id = stationId).Count > 0 Then Exit Sub

        ' recent
        Dim recent As IEnumerable(Of Station)
        ' Prefers the name from a listed program, which needs no request. Only the id and name are
        ' copied into a new Station.
        recent = From p As LiveProgram In Context.LivePrograms
                Where p.Station.Id = stationId
                Select p.Station
        If recent.Count > 0 Then
            Dim s As New Station()
            s.Id = stationId
            s.Name = recent.First().Name
            Context.Stations.Add(s)

            Exit Sub
        End If

        ' history
        Dim retrieved As Station
        ' Otherwise the station page is fetched synchronously on the UI thread. Nothing is added
        ' when the page cannot be read or matched.
        retrieved = GetStation(stationId)
        If retrieved IsNot Nothing Then
            Context.Stations.Add(retrieved)
        End If

    End Sub

    Private Function GetStation(id As String) As Station
        Dim requestUri As Uri
        Dim pattern, html As String
        ' The id prefix chooses the URI format and page pattern from settings. Ids that start with
        ' neither co nor ch return Nothing.
        If id.StartsWith("co") Then
            requestUri = New Uri(String.Format(My.Settings.CommunityUriFormatForRetrieving, id))
            pattern = My.Settings.CommunityPageRegEx
        ElseIf id.StartsWith("ch") Then
            requestUri = New Uri(String.Format(My.Settings.ChannelUriFormatForRetrieving, id))
            pattern = My.Settings.ChannelPageRegEx
        Else
            Return Nothing
        End If

        html = GetContent(requestUri)
        Dim m As Match = Regex.Match(html, pattern, RegexOptions.Singleline)
        If m.Success Then
            Dim s As New Station
            s.Id = id
            ' The pattern must capture a group called name, whose value is URL-decoded to give the
            ' station name.
            s.Name = HttpUtility.UrlDecode(m.Groups("name").Value)

            Return s
        End If

        Return Nothing
    End Function

    Private Function GetContent(uri As Uri) As String
        ' Proxy credentials are applied before the request. A WebException gives an empty string,
        ' which the station regex then fails to match.
        Dim htmlRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(uri), HttpWebRequest)
        htmlRequest.SetProxyCredentials()

        Dim html As String = ""
        Try
            Dim htmlResponse As WebResponse = htmlRequest.GetResponse()
            Using htmlRsps As Stream = htmlResponse.GetResponseStream
                Using html_sr As New StreamReader(htmlRsps, Encoding.UTF8)
                    html = html_sr.ReadToEnd()
                End Using
            End Using
        Catch wx As WebException
        End Try
        Return html
    End Function

    Public Function GetAlertedLivePrograms() As System.Collections.Generic.IList(Of Model.LiveProgram) Implements IApplicationService.GetAlertedLivePrograms
        Return GetLivePrograms(Function(item) item.IsAlerted)
    End Function

    Private Function GetLivePrograms(filter As Func(Of LiveProgram, Boolean)) As IList(Of Model.LiveProgram)
        'inter thread
        If Not Dispatcher.CheckAccess Then
            ' Called from service threads; Invoke runs the body on the UI thread and returns its
            ' list.
            Return DirectCast(Dispatcher.Invoke(New Func(Of Func(Of LiveProgram, Boolean), IList(Of Model.LiveProgram))(AddressOf GetLivePrograms), DispatcherPriority.Normal, filter), IList(Of Model.LiveProgram))
        End If

        Dim ret As New List(Of Model.LiveProgram)
        Dim programs As IEnumerable(Of LiveProgram)
        Dim p As Model.LiveProgram
        Try
            programs = Context.LivePrograms.Where(filter)
            For Each program In programs
                p = New Model.LiveProgram
                p.CasterName = program.Caster
                p.CommentCount = program.CommentCount
                p.Content = program.Content
                p.CrawlingDateTime = program.CrawlDateTime
                ' Strips the lv prefix back to the numeric id, e.g. lv12345 becomes 12345. A
                ' failed conversion ends the loop, returning only the programs converted so far.
                p.Id = CInt(program.Id.Substring(2))
                p.IsAlerted = program.IsAlerted
                p.IsFace = program.IsFace
                p.IsMemberOnly = program.IsMemberOnly
                ' Every listed program is on air, because closed ones are removed from the list.
                p.IsOnAir = True
                p.OfficialTag = program.Category
                p.Title = program.Title
                p.VisitorCount = program.VisitorCount
                ret.Add(p)
            Next
        Catch ex As Exception
        End Try
        Return ret
    End Function

    Public Function GetAllLivePrograms() As System.Collections.Generic.IList(Of Model.LiveProgram) Implements IApplicationService.GetAllLivePrograms
        Return GetLivePrograms(Function(item) True)
    End Function

    Public Function GetFavoriteStations() As System.Collections.Generic.IList(Of Model.Station) Implements IApplicationService.GetFavoriteStations
        'inter thread
        If Not Dispatcher.CheckAccess Then
            Return DirectCast(Dispatcher.Invoke(New Func(Of IList(Of Model.Station))(AddressOf GetFavoriteStations), DispatcherPriority.Normal, Nothing), IList(Of Model.Station))
        End If

        Dim ret As New List(Of Model.Station)
        Dim s As Model.Station
        Try
            ' Every favourite is reported as an alert target, with only its id, icon and name.
            For Each item In Context.Stations
                s = New Model.Station
                s.Id = item.Id
                s.IsAlertTarget = True
                s.IconUri = item.IconUri
                s.Name = item.Name
                ret.Add(s)
            Next
        Catch ex As Exception
        End Try
        Return ret
    End Function

    Public Function GetVoteCountCombination(percentCombination As System.Collections.Generic.IList(Of Integer)) As System.Collections.Generic.IList(Of Integer) Implements IApplicationService.GetVoteCountCombination
        Dim ret As New List(Of Integer)
        ' Percentages are padded or cut to four slots, with missing ones set to 0. All zeros
        ' returns four zeros without a request.
        Dim pCombination(3) As Integer
        For i = 0 To 3
            pCombination(i) = If(percentCombination.Count > i, percentCombination(i), 0)
        Next
        If pCombination.Sum() = 0 Then
            ret.AddRange(pCombination)
            Return ret
        End If
        ' A slot at 1000 takes the answer 1 in that slot and 0 elsewhere without a request. For
        ' example, 0, 1000, 0, 0 gives 0, 1, 0, 0.
        If pCombination.Where(Function(p) p = 1000).Count() > 0 Then
            For i = 0 To 3
                ret.Add(0)
                If pCombination(i) = 1000 Then
                    ret(i) = 1
                End If
            Next
            Return ret
        End If
        Try
            Dim requestUri As String = String.Format("http://vote-counter.example/vote/showresult/{0}/{1}/{2}/{3}", pCombination(0), pCombination(1), pCombination(2), pCombination(3))
            Dim request As HttpWebRequest
            request = DirectCast(HttpWebRequest.Create(requestUri), HttpWebRequest)
            request.UserAgent = My.Settings.UserAgent & " " & My.Resources.Version
            Dim html As String = ""
            Using response As WebResponse = request.GetResponse()
                Using sr As New StreamReader(response.GetResponseStream())
                    html = sr.ReadToEnd()
                End Using
            End Using

            Dim doc As XDocument = XDocument.Parse(html)
            Dim ns = XNamespace.Get("")
            Dim xNameResponse As XName = ns.GetName("VoteShowResultResponse")
            Dim xNameResult As XName = ns.GetName("Result")
            Dim xNameCount1 As XName = ns.GetName("Count1")
            Dim xNameCount2 As XName = ns.GetName("Count2")
            Dim xNameCount3 As XName = ns.GetName("Count3")
            Dim xNameCount4 As XName = ns.GetName("Count4")

            ' Expects VoteShowResultResponse/Result/Count1 to Count4. A failure part-way returns
            ' only the counts added before it.
            With doc.Elements(xNameResponse).Elements(xNameResult)
                ret.Add(CInt(.Elements(xNameCount1).Value))
                ret.Add(CInt(.Elements(xNameCount2).Value))
                ret.Add(CInt(.Elements(xNameCount3).Value))
                ret.Add(CInt(.Elements(xNameCount4).Value))
            End With

            Return ret

        Catch ex As Exception
        End Try

        Return ret

    End Function

    Public Function IsFavorite(stationId As String) As Boolean Implements IApplicationService.IsFavorite
        Dim result As Integer
        Try
            ' Reads the collection from the calling thread without marshalling. Any exception
            ' counts as not a favourite.
            result = Context.Stations.Where(Function(s) s.Id = stationId).Count()
        Catch ex As Exception
            Return False
        End Try
        Return result > 0
    End Function

    Public Sub Register(applicationId As Guid, path As String) Implements IApplicationService.Register
        Try
            ' Only a registration with this one fixed application id is kept, and its path becomes
            ' the comment viewer launched by OpenNiconamaCommentViewerCommand.
            If applicationId.ToString().ToUpperInvariant() = "1C2F8706-9970-4C7A-884E-0BEB9F6CB870" Then
                Context.Settings.General.NiconamaCommentViewerPath = path
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub StartTimer(id As String, time As System.TimeSpan) Implements IApplicationService.StartTimer
        'inter thread
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New Action(Of String, TimeSpan)(AddressOf StartTimer), DispatcherPriority.Normal, id, time)
            Exit Sub
        End If

        ' Stopping first makes a second StartTimer restart the countdown with the new length.
        RamenTimer.Stop()
        RamenTimer.Interval = time
        Context.RunningTimer = True
        RamenTimer.Start()
    End Sub

    Public Sub StopTimer(id As String) Implements IApplicationService.StopTimer
        'inter thread
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New Action(Of String)(AddressOf StopTimer), DispatcherPriority.Normal, id)
            Exit Sub
        End If

        RamenTimer.Stop()
        Context.RunningTimer = False
    End Sub

    Private Sub OpenNiconamaCommentViewerCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' Passes the first selected program's lv id to the registered viewer. No selection or
            ' an empty path throws, and the exception is ignored.
            Dim id As String = (DirectCast(ProgramDataGrid.SelectedItems(0), LiveProgram)).Id
            Process.Start(Context.Settings.General.NiconamaCommentViewerPath, id)
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
