' Runs the main window's model for a live-broadcast alert tool. LiveNotification events bring
' programs in, and each one is merged with stored station data from UserData and with alert
' settings from the loaded plugins. The results go into an observable program list, which is shown
' through Xceed DataGrid views that are sorted and filtered, alongside the commands the window
' binds to. InitializeAsync must run first: it creates the program list and the comment server,
' then a background thread loads plugins, restores saved alert targets and starts both feeds.
' Collection changes are marshalled to the UI dispatcher, and a one-minute timer plus shutdown
' write changed stations back to the database.
Imports System.Windows
Imports System.Windows.Threading
Imports System.ComponentModel
Imports Alsario.NamaAlert.Engine
Imports Alsario.NamaAlert.Extension
Imports Alsario.NamaAlert.ViewModel
Imports Alsario.NamaAlert.ViewModel.UISettings

Namespace NamaAlert.ViewModel
    ''' <summary>
    ''' Window-facing view model; most collection and alert-manner updates funnel through the
    ''' dispatcher-marshalling helpers below, so event handlers may run on any thread.
    ''' </summary>
    Public Class MainWindowViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Created on the background thread in Initialize; it stays Nothing until then, which is
        ''' why the timer and LiveNotification are started only after it is assigned.
        ''' </summary>
        Private UserData As Engine.UserData
        ''' <summary>
        ''' Assigned in InitializeAsync; WithEvents lets the Handles clause below attach as soon as
        ''' the assignment happens.
        ''' </summary>
        Private WithEvents LiveCommentServer As Engine.LiveCommentServer

        ''' <summary>
        ''' Set at the very start of InitializeAsync, before the background work finishes, so True
        ''' means initialization has begun, not that data is loaded.
        ''' </summary>
        Private _IsInitialized As Boolean = False
        Public ReadOnly Property IsInitialized() As Boolean
            Get
                Return Me._IsInitialized
            End Get
        End Property

        ''' <summary>
        ''' UI-thread dispatcher; every marshalling helper compares against it with CheckAccess and
        ''' uses a synchronous Invoke, so callers wait until the UI thread has done the work.
        ''' </summary>
        Private _DispatcherUIThread As System.Windows.Threading.Dispatcher
        Public ReadOnly Property DispatcherUIThread() As System.Windows.Threading.Dispatcher
            Get
                Return Me._DispatcherUIThread
            End Get
        End Property
        ''' <summary>
        ''' Only stores the path and dispatcher; nothing is loaded or started until InitializeAsync
        ''' is called.
        ''' </summary>
        Public Sub New(ByVal path As Model.ApplicationPath, ByVal dispatcher As Windows.Threading.Dispatcher)
            Me._Path = path
            Me._DispatcherUIThread = dispatcher
        End Sub

        ''' <summary>
        ''' The program collection and comment server are created synchronously so bindings and
        ''' Initialize find them; the shared StationViewModel.CachePath is set before any station
        ''' view model is built. The remaining work runs on a new thread and this method returns at
        ''' once.
        ''' </summary>
        Public Sub InitializeAsync()
            Me._IsInitialized = True

            Me._LivePrograms = New ObjectModel.ObservableCollection(Of LiveProgramViewModel)()
            Me.LiveCommentServer = Engine.LiveCommentServer.CreateAnonymousSession()
            StationViewModel.CachePath = Me.Path.CacheFolder

            Dim thread As New System.Threading.Thread(AddressOf Me.Initialize)
            thread.Start()
        End Sub
        ''' <summary>
        ''' Order matters: plugins are loaded before user data because RefreshAlertManners maps
        ''' stored plugin Guids onto Plugins; saved programs must be in the list before alert-target
        ''' stations are registered; notification starts last so its handlers find UserData and the
        ''' plugins ready.
        ''' </summary>
        Private Sub Initialize()
            ' The archive download runs on its own; when it completes, LiveSite_DownloadCompleted
            ' fills community level and member count into the rows present then.
            If Me.UISettings.DetailsOptions.EnableCommunityLevelAndMemberCountDownload Then
                Me.LiveSite.DownloadArchiveAsync()
            End If

            Me.InitializePlugins()

            Me.UserData = New Engine.UserData(Me.Path.DatabaseFileName)
            Me.InitializeUserData()

            SyncLock Me.LiveProgramsSyncObject
                ' The query is deferred and evaluated by the For Each, so it runs while the lock
                ' is still held.
                Dim stationIds =
                    From p In Me.LivePrograms
                    Where p.Station.IsAlertTarget
                    Select p.Station.Id
                For Each id As String In stationIds
                    Me.LiveCommentServer.RegisterNotifiedStation(id)
                Next
            End SyncLock

            Me.LiveNotification.Start()
            Me.LiveCommentServer.Start()
        End Sub

#Region "User Data"
        ''' <summary>
        ''' Re-enters itself on the UI thread through a synchronous Invoke, so the background
        ''' Initialize waits here until every saved program has been added. IsChanged is reset after
        ''' the alert manners are applied so restored values are not written back by the next save.
        ''' </summary>
        Private Sub InitializeUserData()
            If Me.DispatcherUIThread.CheckAccess = False Then
                Me.DispatcherUIThread.Invoke(New Action(AddressOf Me.InitializeUserData), Threading.DispatcherPriority.Background)
                Exit Sub
            End If

            For Each program As Model.LiveProgram In Me.UserData.LoadAlertTargetPrograms()
                Dim liveprogram_vm As New LiveProgramViewModel(program)
                Me.RefreshAlertManners(liveprogram_vm.Station, program.Station.PluginGuids)
                liveprogram_vm.Station.IsChanged = False

                Me.AddLiveProgram(liveprogram_vm)
            Next

            ' New TimeSpan(0, 1, 0) is one minute; the timer starts only after UserData exists, so
            ' SaveUserData never runs against Nothing from a tick.
            Me.UserDataTimer.Interval = New TimeSpan(0, 1, 0)
            Me.UserDataTimer.Start()
        End Sub
        ''' <summary>
        ''' A DispatcherTimer raises Tick on the dispatcher of the thread that created it, here the
        ''' thread that constructed this view model.
        ''' </summary>
        Private WithEvents UserDataTimer As New DispatcherTimer
        Private Sub UserDataTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles UserDataTimer.Tick
            Me.SaveUserData()
        End Sub

        ''' <summary>
        ''' Saves in two batches under the list lock. Changed alert-target stations go out with
        ''' their whole program through SaveLivePrograms; other changed stations go out as stations
        ''' only through SaveStations. Clones give the database layer a snapshot, and IsChanged is
        ''' cleared per item so the next tick skips it.
        ''' </summary>
        Private Sub SaveUserData()
            SyncLock Me.LiveProgramsSyncObject
                Dim changed_program_vm =
                    From p In Me.LivePrograms
                    Where p.Station.IsChanged AndAlso p.Station.IsAlertTarget
                ' Count runs the deferred query once and the For Each runs it again; clearing
                ' IsChanged inside the loop does not skip items because the predicate is checked
                ' as each item is reached.
                If changed_program_vm.Count > 0 Then
                    Dim changed_program As New List(Of Model.LiveProgram)()
                    For Each pvm As LiveProgramViewModel In changed_program_vm
                        changed_program.Add(DirectCast(pvm.ToModel.Clone, Model.LiveProgram))
                        pvm.Station.IsChanged = False
                    Next
                    Me.UserData.SaveLivePrograms(changed_program)
                End If

                ' Example: a non-target station whose rating was edited has IsChanged True and
                ' IsAlertTarget False, so it lands in this second batch only.
                Dim changed_station_vm =
                    From p In Me.LivePrograms
                    Where p.Station.IsChanged AndAlso Not p.Station.IsAlertTarget
                    Select p.Station
                If changed_station_vm.Count > 0 Then
                    Dim changed_station As New List(Of Model.Station)()
                    For Each svm As StationViewModel In changed_station_vm
                        changed_station.Add(svm.ToModel.Clone)
                        svm.IsChanged = False
                    Next
                    Me.UserData.SaveStations(changed_station)
                End If
            End SyncLock
        End Sub
#End Region

#Region "Properties"
        Private ReadOnly _Path As Model.ApplicationPath
        Protected ReadOnly Property Path() As Model.ApplicationPath
            Get
                Return Me._Path
            End Get
        End Property

        ''' <summary>
        ''' Builds "Data Source=&lt;database file&gt;;" with the invariant culture so the text does
        ''' not depend on the user's locale.
        ''' </summary>
        Protected ReadOnly Property ConnectionString() As String
            Get
                Return String.Format(System.Globalization.CultureInfo.InvariantCulture,
                            "Data Source={0};",
                            Me.Path.DatabaseFileName)
            End Get
        End Property
#End Region

#Region "Plugin"
        Private WithEvents PluginFinder As New Engine.PluginFinder
        ''' <summary>
        ''' Re-enters on the UI thread, then scans the application folder. A plugin whose Guid is
        ''' already listed keeps its view model and only gets a fresh PluginWrapper, so its settings
        ''' and bindings survive; unknown Guids get a new view model.
        ''' </summary>
        Private Sub InitializePlugins()
            If Me.DispatcherUIThread.CheckAccess = False Then
                Me.DispatcherUIThread.Invoke(New Action(AddressOf Me.InitializePlugins), Threading.DispatcherPriority.Background)
                Exit Sub
            End If

            For Each fileinfo As Engine.PluginFileInfo In Me.PluginFinder.FindPlugins(Me.Path.ApplicationFolder)
                Dim pluginGuid As Guid = fileinfo.Guid
                SyncLock Me.PluginsSyncObject
                    ' SingleOrDefault would throw if two listed plugins shared a Guid; adding only
                    ' unseen Guids here keeps each Guid listed once.
                    Dim pvm = From p In Me.Plugins
                              Where p.Guid = pluginGuid
                    If pvm.Count > 0 Then
                        pvm.SingleOrDefault.SetEntity(New PluginWrapper(fileinfo.Path))
                        Continue For
                    End If
                End SyncLock

                Dim plugin_vm As New PluginViewModel(New PluginWrapper(fileinfo.Path))
                ' The plugin with this fixed Guid starts enabled; every other new plugin keeps the
                ' IsEnabled value its view model starts with. Both sides are upper-cased so letter
                ' case in the Guid text does not matter.
                If plugin_vm.Guid.ToString.ToUpperInvariant = "F1E417E1-EF49-4e5d-8783-F9A882AF7FBD".ToUpperInvariant Then
                    plugin_vm.IsEnabled = True
                End If
                Me.AddPlugin(plugin_vm)
            Next
        End Sub
        ''' <summary>
        ''' Adds on the UI thread because CollectionChanged drives the bound grid and the handler
        ''' wiring in _Plugins_CollectionChanged.
        ''' </summary>
        Private Sub AddPlugin(ByVal plugin As PluginViewModel)
            If Me.DispatcherUIThread.CheckAccess = False Then
                Me.DispatcherUIThread.Invoke(Threading.DispatcherPriority.Background, New Action(Of PluginViewModel)(AddressOf Me.AddPlugin), plugin)
                Exit Sub
            End If
            SyncLock Me.PluginsSyncObject
                Me.Plugins.Add(plugin)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Created lazily under PluginsSyncObject by the Plugins getter; being WithEvents,
        ''' assigning it attaches _Plugins_CollectionChanged.
        ''' </summary>
        Private WithEvents _Plugins As ObjectModel.ObservableCollection(Of PluginViewModel)
        Private ReadOnly PluginsSyncObject As New Object()
        Public ReadOnly Property Plugins() As ObjectModel.ObservableCollection(Of PluginViewModel)
            Get
                SyncLock Me.PluginsSyncObject
                    If Me._Plugins Is Nothing Then
                        Me._Plugins = New ObjectModel.ObservableCollection(Of PluginViewModel)()
                    End If
                    Return Me._Plugins
                End SyncLock
            End Get
        End Property
        Private WithEvents _PluginsViewSource As Xceed.Wpf.DataGrid.DataGridCollectionViewSource
        ''' <summary>
        ''' Built on first read and bound to the Plugins collection, which the Plugins getter
        ''' creates if needed.
        ''' </summary>
        Public ReadOnly Property PluginsViewSource() As Xceed.Wpf.DataGrid.DataGridCollectionViewSource
            Get
                If Me._PluginsViewSource Is Nothing Then
                    Me._PluginsViewSource = New Xceed.Wpf.DataGrid.DataGridCollectionViewSource()
                    Me._PluginsViewSource.Source = Me.Plugins
                End If
                Return Me._PluginsViewSource
            End Get
        End Property
        ''' <summary>
        ''' Added plugins have their options and balloon-tip requests forwarded to this view model's
        ''' events; removed plugins lose the options forwarding. Replace and Reset actions are not
        ''' handled.
        ''' </summary>
        Private Sub _Plugins_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Plugins.CollectionChanged
            If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Add Then
                For Each obj In e.NewItems
                    Dim p As PluginViewModel = DirectCast(obj, PluginViewModel)
                    AddHandler p.RequestEditPluginOptions, AddressOf Me.OnEditPluginOptions
                    AddHandler p.RequestShowBalloonTip, AddressOf Me.OnRequestShowBalloonTip
                Next
            ElseIf e.Action = Collections.Specialized.NotifyCollectionChangedAction.Remove Then
                For Each obj In e.OldItems
                    Dim p As PluginViewModel = DirectCast(obj, PluginViewModel)
                    RemoveHandler p.RequestEditPluginOptions, AddressOf Me.OnEditPluginOptions
                Next
            End If
        End Sub
        Public Event RequestEditPluginOptions As EventHandler(Of EventArgs)
        ''' <summary>
        ''' Re-raised with the plugin as sender so the window knows which plugin's options to edit.
        ''' </summary>
        Private Sub OnEditPluginOptions(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent RequestEditPluginOptions(sender, e)
        End Sub
        Public Event RequestShowBalloonTip As EventHandler(Of ShowBalloonTipEventArgs)
        Protected Overridable Sub OnRequestShowBalloonTip(ByVal sender As Object, ByVal e As ShowBalloonTipEventArgs)
            RaiseEvent RequestShowBalloonTip(sender, e)
        End Sub
#End Region

#Region "LiveNotification"
        ''' <summary>
        ''' Notification source constructed with a five-second TimeSpan; its started, closed and
        ''' updated events are handled below.
        ''' </summary>
        Private WithEvents LiveNotification As New LiveNotification(New TimeSpan(0, 0, 5))
        ''' <summary>
        ''' Stays Nothing until InitializeAsync creates it.
        ''' </summary>
        Private WithEvents _LivePrograms As ObjectModel.ObservableCollection(Of LiveProgramViewModel)
        Public ReadOnly Property LivePrograms() As ObjectModel.ObservableCollection(Of LiveProgramViewModel)
            Get
                Return Me._LivePrograms
            End Get
        End Property
        Private WithEvents _LiveProgramsViewSource As Xceed.Wpf.DataGrid.DataGridCollectionViewSource
        ''' <summary>
        ''' Built on first read with an ascending sort on the Group property; each View.Refresh
        ''' re-runs _LiveProgramsViewSource_Filter over every row.
        ''' </summary>
        Public ReadOnly Property LiveProgramsViewSource() As Xceed.Wpf.DataGrid.DataGridCollectionViewSource
            Get
                If Me._LiveProgramsViewSource Is Nothing Then
                    Me._LiveProgramsViewSource = New Xceed.Wpf.DataGrid.DataGridCollectionViewSource
                    Me._LiveProgramsViewSource.SortDescriptions.Add(New ComponentModel.SortDescription("Group", ComponentModel.ListSortDirection.Ascending))
                    Me._LiveProgramsViewSource.Source = Me._LivePrograms
                End If
                Return Me._LiveProgramsViewSource
            End Get
        End Property
        Private ReadOnly LiveProgramsSyncObject As New Object
        ''' <summary>
        ''' Counts alerted rows under the list lock; no change notification is raised for this value
        ''' here.
        ''' </summary>
        Public ReadOnly Property AlertedProgramsCount() As Integer
            Get
                SyncLock Me.LiveProgramsSyncObject
                    Return (From p In Me.LivePrograms Where p.IsAlerted).Count
                End SyncLock
            End Get
        End Property
        ''' <summary>
        ''' Runs the Add on the UI thread (synchronously, at Background priority) and takes the list
        ''' lock there, so background readers holding the lock never see the list mid-change.
        ''' </summary>
        Private Sub AddLiveProgram(ByVal program As LiveProgramViewModel)
            If Me.DispatcherUIThread.CheckAccess = False Then
                Me.DispatcherUIThread.Invoke(Threading.DispatcherPriority.Background, New Action(Of LiveProgramViewModel)(AddressOf Me.AddLiveProgram), program)
                Exit Sub
            End If

            SyncLock Me.LiveProgramsSyncObject
                Me.LivePrograms.Add(program)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Same marshalling as AddLiveProgram, for removal.
        ''' </summary>
        Private Sub RemoveLiveProgram(ByVal program As LiveProgramViewModel)
            If Me.DispatcherUIThread.CheckAccess = False Then
                Me.DispatcherUIThread.Invoke(Threading.DispatcherPriority.Background, New Action(Of LiveProgramViewModel)(AddressOf Me.RemoveLiveProgram), program)
                Exit Sub
            End If

            SyncLock Me.LiveProgramsSyncObject
                Me.LivePrograms.Remove(program)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Runs on the UI thread because it reads Plugins and rebuilds the station's alert manners,
        ''' which the grid may be showing.
        ''' </summary>
        Private Sub RefreshAlertManners(ByVal station As StationViewModel, ByVal guids As IList(Of Guid))
            If Me.DispatcherUIThread.CheckAccess = False Then
                Me.DispatcherUIThread.Invoke(Threading.DispatcherPriority.Background, New Action(Of StationViewModel, IList(Of Guid))(AddressOf Me.RefreshAlertManners), station, guids)
                Exit Sub
            End If

            station.RefreshAlertManners(Me.Plugins, guids)
        End Sub

        Private Sub LiveCommentServer_ProgramStart(ByVal sender As Object, ByVal e As Model.LiveProgramEventArgs) Handles LiveCommentServer.LiveProgramStarted

        End Sub

        ''' <summary>
        ''' Stations on the NG list are dropped when that option is on. Otherwise a new on-air row
        ''' is built, its alert flag, note, rating and plugin choices are overlaid from the stored
        ''' station (none for unknown stations), and IsChanged is reset so these restored values are
        ''' not saved again.
        ''' </summary>
        Private Sub LiveNotification_LiveProgramStarted(ByVal sender As Object, ByVal e As Model.LiveProgramEventArgs) Handles LiveNotification.LiveProgramStarted
            If Me.UISettings.NGOptions.IsEnabled Then
                Dim stationIds = From s In Me.UISettings.NGOptions.Stations Where s.Id = e.LiveProgram.Station.Id
                If stationIds.Count > 0 Then Exit Sub
            End If

            Dim program_vm As New LiveProgramViewModel(e.LiveProgram)
            program_vm.IsOnAir = True

            Dim data As Model.Station = Me.UserData.LoadStation(program_vm.Station.Id)
            If data IsNot Nothing Then
                With program_vm.Station
                    .IsAlertTarget = data.IsAlertTarget
                    .Note = data.Note
                    .Rating = data.Rating
                End With
                Me.RefreshAlertManners(program_vm.Station, data.PluginGuids)
            Else
                Me.RefreshAlertManners(program_vm.Station, New List(Of Guid)())
            End If
            program_vm.Station.IsChanged = False

            ' Level and member count are filled only when the communities table is available;
            ' otherwise they stay unset until LiveSite_DownloadCompleted runs.
            If program_vm.Station.Kind = Model.StationKind.Community AndAlso Me.LiveSite.IsCommunitiesTableEnabled Then
                Dim stationModel As Model.Station = Me.LiveSite.GetCommunityLevelAndMemberCount(program_vm.Station.Id)
                If stationModel IsNot Nothing Then
                    program_vm.Station.Level = stationModel.Level
                    program_vm.Station.MemberCount = stationModel.MemberCount
                End If
            End If

            ' The row to replace is found under the lock but removed after it is released:
            ' RemoveLiveProgram and AddLiveProgram wait on the UI thread, which takes the same
            ' lock, so holding it here could block both threads.
            Dim removingProgramvms As LiveProgramViewModel = Nothing
            SyncLock Me.LiveProgramsSyncObject
                ' Matching is by station Id, so a station keeps one row and its new broadcast
                ' replaces the old one.
                Dim removing = From p In Me.LivePrograms
                               Where p.Station.Id = program_vm.Station.Id
                If removing.Count > 0 Then
                    removingProgramvms = removing.SingleOrDefault
                End If
            End SyncLock
            If removingProgramvms IsNot Nothing Then
                Me.RemoveLiveProgram(removingProgramvms)
            End If
            Me.AddLiveProgram(program_vm)

            ' Each plugin is paired with each alert manner of the station and kept when the Guids
            ' match and the plugin has an alert function and both are enabled. Example: three
            ' plugins and two manners, one naming enabled alert-capable plugin A, give one
            ' ExecuteAlert on A with its own cloned program.
            If program_vm.Station.IsAlertTarget AndAlso program_vm.IsAlerted = False Then
                Dim alertingPlugins = From plugin In Me.Plugins
                                      From am In program_vm.Station.AlertManners
                                      Where plugin.Guid = am.Plugin.Guid AndAlso
                                             plugin.HasAlertFunction AndAlso
                                             plugin.IsEnabled AndAlso
                                             am.IsEnabled
                                      Select plugin
                For Each pvm As PluginViewModel In alertingPlugins
                    pvm.ExecuteAlert(DirectCast(program_vm.ToModel.Clone, Model.LiveProgram))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Matched by program Id, not station Id; unknown programs are ignored. Alert-target rows
        ''' stay in the list marked off-air and the program is saved right away; other rows are
        ''' removed.
        ''' </summary>
        Private Sub LiveNotification_LiveProgramClosed(ByVal sender As Object, ByVal e As Model.LiveProgramEventArgs) Handles LiveNotification.LiveProgramClosed
            Dim removingProgramvms As LiveProgramViewModel = Nothing
            SyncLock Me.LiveProgramsSyncObject
                Dim removing = From p In Me.LivePrograms
                               Where p.Id = e.LiveProgram.Id
                If removing.Count = 0 Then
                    Exit Sub
                Else
                    removingProgramvms = removing.SingleOrDefault
                End If
            End SyncLock

            If removingProgramvms.Station.IsAlertTarget = True Then
                removingProgramvms.IsOnAir = False
                Me.UserData.SaveLiveProgram(DirectCast(removingProgramvms.ToModel.Clone, Model.LiveProgram))
            Else
                RemoveLiveProgram(removingProgramvms)
            End If
        End Sub

        ''' <summary>
        ''' The lock is held while properties of an existing row change; the collection itself is
        ''' not modified, so no UI-thread marshalling is needed here.
        ''' </summary>
        Private Sub LiveNotification_LiveProgramUpdated(ByVal sender As Object, ByVal e As Model.LiveProgramEventArgs) Handles LiveNotification.LiveProgramUpdated
            SyncLock Me.LiveProgramsSyncObject
                Me.UpdateLiveProgram(e.LiveProgram)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Merges an update without going backwards: counts only grow, the reserved flag only turns
        ''' on, and empty caster or content text never overwrites a known value. Example: a row with
        ''' 120 comments stays at 120 when an update reports 100. FirstOrDefault tolerates duplicate
        ''' Ids.
        ''' </summary>
        Private Sub UpdateLiveProgram(ByVal program As Model.LiveProgram)
            Dim updatingProgramvms = From p In Me.LivePrograms
                                     Where p.Id = program.Id
            If updatingProgramvms.Count = 0 Then
                Exit Sub
            End If
            Dim updatingProgramvm As LiveProgramViewModel = updatingProgramvms.FirstOrDefault
            With updatingProgramvm
                If program.CommentCount > .CommentCount Then
                    .CommentCount = program.CommentCount
                End If
                If program.VisitorCount > .VisitorCount Then
                    .VisitorCount = program.VisitorCount
                End If
                If Not .IsReserved AndAlso program.IsReserved Then
                    .IsReserved = True
                End If
                If program.CasterName <> "" Then
                    .Caster = program.CasterName
                End If
                If program.Content <> "" Then
                    .Content = program.Content
                End If
            End With
        End Sub
        Private WithEvents _SystemMessages As New ObjectModel.ObservableCollection(Of Model.SystemMessage)()
        ''' <summary>
        ''' Exposed for binding; the list itself is created with the view model.
        ''' </summary>
        Public ReadOnly Property SystemMessages() As ObjectModel.ObservableCollection(Of Model.SystemMessage)
            Get
                Return Me._SystemMessages
            End Get
        End Property

        ''' <summary>
        ''' Created with the view model, so UISettings is never Nothing when handlers and filters
        ''' read it.
        ''' </summary>
        Private _UISettings As New UISettingsViewModel()
        Public ReadOnly Property UISettings() As UISettingsViewModel
            Get
                Return Me._UISettings
            End Get
        End Property
#End Region

#Region "LiveSite (自動更新)"
        Private WithEvents LiveSite As New LiveSite("")
        ''' <summary>
        ''' Refreshes level and member count for every community row present when the archive
        ''' finishes; rows added later get them in LiveNotification_LiveProgramStarted.
        ''' </summary>
        Private Sub LiveSite_DownloadCompleted(ByVal sender As Object, ByVal e As EventArgs) Handles LiveSite.DownloadCompleted
            SyncLock Me.LiveProgramsSyncObject
                For Each program As LiveProgramViewModel In Me.LivePrograms
                    If program.Station.Kind = Model.StationKind.Community Then
                        Dim stationModel As Model.Station = Me.LiveSite.GetCommunityLevelAndMemberCount(program.Station.Id)
                        If stationModel IsNot Nothing Then
                            program.Station.Level = stationModel.Level
                            program.Station.MemberCount = stationModel.MemberCount
                        End If
                    End If
                Next
            End SyncLock
        End Sub
#End Region

#Region "AlertTargetCommand"
        Private _AddAlertTargetCommand As System.Windows.Input.ICommand
        ''' <summary>
        ''' Lazily created; CanOperateAlertTarget enables it only for a StationViewModel parameter.
        ''' </summary>
        Public ReadOnly Property AddAlertTargetCommand() As System.Windows.Input.ICommand
            Get
                If Me._AddAlertTargetCommand Is Nothing Then
                    Me._AddAlertTargetCommand = New RelayCommand(AddressOf AddAlertTarget, AddressOf CanOperateAlertTarget)
                End If
                Return Me._AddAlertTargetCommand
            End Get
        End Property
        ''' <summary>
        ''' Refreshes the view so filters that depend on the alert-target flag re-evaluate at once.
        ''' </summary>
        Private Sub AddAlertTarget(ByVal obj As Object)
            Dim station As StationViewModel = DirectCast(obj, StationViewModel)
            station.IsAlertTarget = True
            Me.Filter()
        End Sub

        Private _DeleteAlertTargetCommand As System.Windows.Input.ICommand
        Public ReadOnly Property DeleteAlertTargetCommand() As System.Windows.Input.ICommand
            Get
                If Me._DeleteAlertTargetCommand Is Nothing Then
                    Me._DeleteAlertTargetCommand = New RelayCommand(AddressOf DeleteAlertTarget, AddressOf CanOperateAlertTarget)
                End If
                Return Me._DeleteAlertTargetCommand
            End Get
        End Property
        ''' <summary>
        ''' Clearing AlertManners means a station added back later starts with no alert plugins
        ''' selected.
        ''' </summary>
        Private Sub DeleteAlertTarget(ByVal obj As Object)
            Dim station As StationViewModel = DirectCast(obj, StationViewModel)
            station.IsAlertTarget = False
            station.AlertManners.Clear()
            Me.Filter()
        End Sub

        ''' <summary>
        ''' Shared CanExecute for adding and deleting alert targets.
        ''' </summary>
        Private Function CanOperateAlertTarget(ByVal obj As Object) As Boolean
            Return TypeOf obj Is StationViewModel
        End Function
#End Region

#Region "Command_Search)"
        Private _SearchCommand As System.Windows.Input.ICommand
        Public ReadOnly Property SearchCommand() As System.Windows.Input.ICommand
            Get
                If Me._SearchCommand Is Nothing Then
                    Me._SearchCommand = New RelayCommand(AddressOf TriggerSearch)
                End If
                Return Me._SearchCommand
            End Get
        End Property

        Private _ClearSearchCommand As System.Windows.Input.ICommand
        Public ReadOnly Property ClearSearchCommand() As System.Windows.Input.ICommand
            Get
                If Me._ClearSearchCommand Is Nothing Then
                    Me._ClearSearchCommand = New RelayCommand(AddressOf ClearSearch)
                End If
                Return Me._ClearSearchCommand
            End Get
        End Property

        Private _SearchText As String = ""
        ''' <summary>
        ''' Setting this does not filter; only SearchCommand applies the text.
        ''' </summary>
        Public Property SearchText() As String
            Get
                Return Me._SearchText
            End Get
            Set(ByVal value As String)
                Me._SearchText = value
                Me.OnPropertyChanged("SearchText")
            End Set
        End Property


        ''' <summary>
        ''' Keeps the raw trimmed text for regex mode and the empty check, and a normalized copy
        ''' with a trailing space so the last keyword is flushed by the separator handling in
        ''' Search. Example: "abc" becomes "abc " and "abc" is added at the space.
        ''' </summary>
        Private Sub TriggerSearch(ByVal obj As Object)
            Me.InputedSearchText = Me.SearchText.Trim
            Me.NormalizedSearchText = Me.SearchText.ToNormalize(Me.UISettings.SearchOptions) & " "
            Me.Filter()
        End Sub

        ''' <summary>
        ''' Only empties the box; the last applied search stays in effect until SearchCommand runs
        ''' again.
        ''' </summary>
        Private Sub ClearSearch(ByVal obj As Object)
            Me.SearchText = ""
        End Sub

        ''' <summary>
        ''' Both are Nothing until the first search; VB's string equality treats Nothing as "", so
        ''' the filter's empty check still passes.
        ''' </summary>
        Private InputedSearchText As String
        Private NormalizedSearchText As String

        ''' <summary>
        ''' Splits the query into three lists: space, full-width space and "&amp;" start required
        ''' keywords, "|" starts optional ones and "-" starts excluded ones, each separator choosing
        ''' the list for the keyword that follows. Example: "cat |dog -fish " gives required {cat},
        ''' optional {dog}, excluded {fish}; "e-mail" gives required {e} and excluded {mail}.
        ''' </summary>
        Private Function Search(ByVal program As LiveProgramViewModel) As Boolean
            If Me.UISettings.SearchOptions.UseRegEx Then
                Return SearchUsingRegEx(program, Me.InputedSearchText)
            End If

            Dim ls_must_have As New List(Of String)()
            Dim ls_or_mode As New List(Of String)()
            Dim ls_cannot_have As New List(Of String)()

            Dim targetList As IList(Of String) = ls_must_have
            Dim keyword As String = ""

            For Each c As Char In Me.NormalizedSearchText
                If " 　&|-".Contains(c) AndAlso keyword.Length > 0 Then
                    targetList.Add(keyword)
                    keyword = ""
                End If

                Select Case c
                    Case " "c, "　"c, "&"c
                        targetList = ls_must_have
                    Case "|"c
                        targetList = ls_or_mode
                    Case "-"c
                        targetList = ls_cannot_have
                    Case Else
                        keyword &= c
                End Select
            Next

            ' A query made only of separators yields no keywords and shows every row.
            If ls_must_have.Count = 0 AndAlso ls_or_mode.Count = 0 AndAlso ls_cannot_have.Count = 0 Then
                Return True
            End If

            ' Title, station name, content and caster are joined and normalized the same way as
            ' the query, so the settings in SearchOptions apply to both sides.
            Dim text As String = String.Join(" ", program.Title,
                                                  program.Station.Name,
                                                  program.Content,
                                                  If(program.Caster, ""))
            text = text.ToNormalize(Me.UISettings.SearchOptions)

            ' Any excluded keyword hides the row first; then any optional match shows it. Example:
            ' required {cat}, optional {dog}: a text with "dog" but no "cat" is shown by the
            ' optional match, and a text with only "cat" is shown by the required check.
            For Each keyword In ls_cannot_have
                If text.Contains(keyword) Then
                    Return False
                End If
            Next
            For Each keyword In ls_or_mode
                If text.Contains(keyword) Then
                    Return True
                End If
            Next
            ' When there are only optional keywords and none of them matches, the row is hidden;
            ' with exclusions alone, a row that none of them hides is shown.
            If ls_must_have.Count = 0 Then
                Return ls_or_mode.Count = 0
            End If
            For Each keyword In ls_must_have
                If Not text.Contains(keyword) Then
                    Return False
                End If
            Next
            Return True
        End Function
        ''' <summary>
        ''' The pattern is normalized like the text; fields are joined with line breaks and matched
        ''' in Multiline mode. An invalid pattern throws ArgumentException, which is turned into no
        ''' match, so a mistyped expression hides rows instead of failing.
        ''' </summary>
        Private Function SearchUsingRegEx(ByVal program As LiveProgramViewModel, _
                                          ByVal pattern As String) As Boolean
            If pattern = "" Then Return False

            Dim targetText As String = String.Join(vbCrLf, program.Title,
                                                           program.Station.Name,
                                                           program.Content,
                                                           If(program.Caster, ""))
            targetText = targetText.ToNormalize(Me.UISettings.SearchOptions)

            Try
                Return Text.RegularExpressions.Regex.IsMatch(targetText, pattern.ToNormalize(Me.UISettings.SearchOptions), Text.RegularExpressions.RegexOptions.Multiline)
            Catch ex As ArgumentException
                Return False
            End Try
        End Function
#End Region

#Region "Command_Filter"
        Private _FilterCommand As System.Windows.Input.ICommand
        ''' <summary>
        ''' Lets the window re-run the row filter after a filter setting changes.
        ''' </summary>
        Public ReadOnly Property FilterCommand() As System.Windows.Input.ICommand
            Get
                If Me._FilterCommand Is Nothing Then
                    Me._FilterCommand = New RelayCommand(AddressOf Filter)
                End If
                Return Me._FilterCommand
            End Get
        End Property
        Private Sub Filter()
            Me.Filter(Nothing)
        End Sub
        ''' <summary>
        ''' The getter builds the view source if needed; View.Refresh re-runs the Filter event for
        ''' every row.
        ''' </summary>
        Private Sub Filter(ByVal obj As Object)
            If Me.LiveProgramsViewSource IsNot Nothing Then
                Me.LiveProgramsViewSource.View.Refresh()
            End If
        End Sub
        ''' <summary>
        ''' Each enabled FilterBy setting hides the rows that have that property, checked in order
        ''' with the first hit deciding. Only rows no setting hides reach the keyword search.
        ''' Example: with FilterByStar3 on, a station rated 3 is hidden whatever the search text.
        ''' </summary>
        Private Sub _LiveProgramsViewSource_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs) Handles _LiveProgramsViewSource.Filter
            If TypeOf e.Item Is LiveProgramViewModel = False Then
                e.Accepted = False
                Exit Sub
            End If
            Dim program As LiveProgramViewModel = DirectCast(e.Item, LiveProgramViewModel)

            If program Is Nothing OrElse program Is DBNull.Value Then
                e.Accepted = False
                Exit Sub
            End If

            '★♡による絞り込み
            If Me.UISettings.DataGrid.FilterByStar5 AndAlso program.Station.Rating = 5 Then
                e.Accepted = False
                Exit Sub
            End If
            If Me.UISettings.DataGrid.FilterByStar4 AndAlso program.Station.Rating = 4 Then
                e.Accepted = False
                Exit Sub
            End If
            If Me.UISettings.DataGrid.FilterByStar3 AndAlso program.Station.Rating = 3 Then
                e.Accepted = False
                Exit Sub
            End If
            If Me.UISettings.DataGrid.FilterByStar2 AndAlso program.Station.Rating = 2 Then
                e.Accepted = False
                Exit Sub
            End If
            If Me.UISettings.DataGrid.FilterByStar1 AndAlso program.Station.Rating = 1 Then
                e.Accepted = False
                Exit Sub
            End If
            If Me.UISettings.DataGrid.FilterByStar0 AndAlso program.Station.Rating = 0 Then
                e.Accepted = False
                Exit Sub
            End If

            'チャンネル・コミュニティによる絞り込み
            If Me.UISettings.DataGrid.FilterByChannel AndAlso program.Station.Kind = Model.StationKind.Channel Then
                e.Accepted = False
                Exit Sub
            End If
            If Me.UISettings.DataGrid.FilterByCommunity AndAlso program.Station.Kind = Model.StationKind.Community Then
                e.Accepted = False
                Exit Sub
            End If

            'プレミアムジェネレーション・クローズド放送による絞り込み
            If Me.UISettings.DataGrid.FilterByMemberOnly AndAlso program.IsMemberOnly Then
                e.Accepted = False
                Exit Sub
            End If

            If Me.UISettings.DataGrid.FilterByFace AndAlso program.IsFace Then
                e.Accepted = False
                Exit Sub
            End If

            '予約注目放送による絞り込み
            If Me.UISettings.DataGrid.FilterByReserved AndAlso program.IsReserved Then
                e.Accepted = False
                Exit Sub
            End If

            '監視リストによる絞り込み
            If Me.UISettings.DataGrid.FilterByAlertTarget AndAlso program.Station.IsAlertTarget Then
                e.Accepted = False
                Exit Sub
            End If

            '放送中による絞り込み
            If Me.UISettings.DataGrid.FilterByOnAir AndAlso program.IsOnAir Then
                e.Accepted = False
                Exit Sub
            End If

            '放送終了による絞り込み
            If Me.UISettings.DataGrid.FilterByOffAir AndAlso Not program.IsOnAir Then
                e.Accepted = False
                Exit Sub
            End If

            'キーワードによる検索
            If Me.InputedSearchText = "" Then
                e.Accepted = True
                Exit Sub
            End If

            e.Accepted = Me.Search(program)
        End Sub
#End Region

#Region "Command_Browser"
        Private _OpenUriCommand As System.Windows.Input.ICommand
        Public ReadOnly Property OpenUriCommand() As System.Windows.Input.ICommand
            Get
                If Me._OpenUriCommand Is Nothing Then
                    Me._OpenUriCommand = New RelayCommand(AddressOf OpenUri, AddressOf HasText)
                End If
                Return Me._OpenUriCommand
            End Get
        End Property
        ''' <summary>
        ''' A Uri is used as is and a string is parsed into one; the browser options decide how
        ''' BrowserManager opens it.
        ''' </summary>
        Private Sub OpenUri(ByVal obj As Object)
            If obj Is Nothing Then Exit Sub

            Dim uri As Uri = If(TypeOf obj Is Uri, _
                                DirectCast(obj, Uri), _
                                New Uri(CStr(obj)))
            Manager.BrowserManager.OpenUri(uri, Me.UISettings.BrowserOptions)
        End Sub

        Private _CopyUriCommand As System.Windows.Input.ICommand
        Public ReadOnly Property CopyUriCommand() As System.Windows.Input.ICommand
            Get
                If Me._CopyUriCommand Is Nothing Then
                    Me._CopyUriCommand = New RelayCommand(AddressOf CopyUri, AddressOf HasText)
                End If
                Return Me._CopyUriCommand
            End Get
        End Property
        Private Sub CopyUri(ByVal obj As Object)
            ' HasText lets both strings and Uri values through; either is copied as its text.
            Dim uri As String = Convert.ToString(obj, System.Globalization.CultureInfo.InvariantCulture)
            ' Any exception from the clipboard, such as it being held by another process, is
            ' swallowed, so the copy then does nothing.
            Try
                Clipboard.SetText(uri)
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' CanExecute for both URI commands: only a non-Nothing Uri or String enables them.
        ''' </summary>
        Private Function HasText(ByVal obj As Object) As Boolean
            If obj Is Nothing OrElse _
               Not (TypeOf obj Is Uri OrElse TypeOf obj Is String) Then
                Return False
            End If
            Return True
        End Function
#End Region

#Region "Command Application Shutdown"
        Public Event ApplicationShutdown As EventHandler(Of EventArgs)
        ''' <summary>
        ''' Raised last in ShutdownApplication, so listeners see it only after the final save.
        ''' </summary>
        Protected Overridable Sub OnApplicationShutdown(ByVal e As EventArgs)
            RaiseEvent ApplicationShutdown(Me, e)
        End Sub

        Private _ShutdownApplicationCommand As System.Windows.Input.ICommand
        Public ReadOnly Property ShutdownApplicationCommand() As System.Windows.Input.ICommand
            Get
                If Me._ShutdownApplicationCommand Is Nothing Then
                    Me._ShutdownApplicationCommand = New RelayCommand(AddressOf ShutdownApplication)
                End If
                Return Me._ShutdownApplicationCommand
            End Get
        End Property

        ''' <summary>
        ''' Notification is disposed before the final save, and the shutdown event comes last so the
        ''' window closes after data has been written.
        ''' </summary>
        Private Sub ShutdownApplication(ByVal obj As Object)
            Me.LiveNotification.Dispose()

            Me.SaveUserData()

            Me.OnApplicationShutdown(New EventArgs)
        End Sub
#End Region

#Region "Command_ShowApplication"
        Public Event ApplicationShow As EventHandler(Of EventArgs)
        ''' <summary>
        ''' Lets the window bring itself back into view.
        ''' </summary>
        Protected Overridable Sub OnApplicationShow(ByVal e As EventArgs)
            RaiseEvent ApplicationShow(Me, e)
        End Sub

        Private _ShowApplicationCommand As System.Windows.Input.ICommand
        Public ReadOnly Property ShowApplicationCommand() As System.Windows.Input.ICommand
            Get
                If Me._ShowApplicationCommand Is Nothing Then
                    Me._ShowApplicationCommand = New RelayCommand(AddressOf ShowApplication)
                End If
                Return Me._ShowApplicationCommand
            End Get
        End Property
        Private Sub ShowApplication(ByVal obj As Object)
            Me.OnApplicationShow(New EventArgs)
        End Sub
#End Region

#Region "Command_ShowTopmost)"
        Public Event RequestShowTopmost As EventHandler(Of Model.BooleanEventArgs)
        Protected Overridable Sub OnShowTopmost(ByVal e As Model.BooleanEventArgs)
            RaiseEvent RequestShowTopmost(Me, e)
        End Sub
        Private _ShowTopmostCommand As System.Windows.Input.ICommand
        Public ReadOnly Property ShowTopmostCommand() As System.Windows.Input.ICommand
            Get
                If Me._ShowTopmostCommand Is Nothing Then
                    Me._ShowTopmostCommand = New RelayCommand(AddressOf ShowTopmost)
                End If
                Return Me._ShowTopmostCommand
            End Get
        End Property
        ''' <summary>
        ''' Passes the current Topmost setting so the window can apply it.
        ''' </summary>
        Private Sub ShowTopmost(ByVal obj As Object)
            Me.OnShowTopmost(New Model.BooleanEventArgs(Me.UISettings.Topmost))
        End Sub
#End Region

#Region "Command_ShowOptionsWindow"
        Public Event RequestShowOptionsWindow As EventHandler(Of EventArgs)
        ''' <summary>
        ''' The window opens the options dialog in response.
        ''' </summary>
        Protected Overridable Sub OnShowOptionsWindow(ByVal e As EventArgs)
            RaiseEvent RequestShowOptionsWindow(Me, e)
        End Sub
        Private _ShowOptionsWindowCommand As System.Windows.Input.ICommand
        Public ReadOnly Property ShowOptionsWindowCommand() As System.Windows.Input.ICommand
            Get
                If Me._ShowOptionsWindowCommand Is Nothing Then
                    Me._ShowOptionsWindowCommand = New RelayCommand(AddressOf ShowOptionsWindow)
                End If
                Return Me._ShowOptionsWindowCommand
            End Get
        End Property
        Private Sub ShowOptionsWindow(ByVal obj As Object)
            Me.OnShowOptionsWindow(New EventArgs)
        End Sub
#End Region

#Region "Command_ShowImportWindow"
        Public Event RequestShowImportWindow As EventHandler(Of EventArgs)
        ''' <summary>
        ''' The window opens the import dialog in response.
        ''' </summary>
        Protected Overridable Sub OnShowImportWindow(ByVal e As EventArgs)
            RaiseEvent RequestShowImportWindow(Me, e)
        End Sub
        Private _ShowImportWindowCommand As System.Windows.Input.ICommand
        Public ReadOnly Property ShowImportWindowCommand() As System.Windows.Input.ICommand
            Get
                If Me._ShowImportWindowCommand Is Nothing Then
                    Me._ShowImportWindowCommand = New RelayCommand(AddressOf Me.ShowImportWindow)
                End If
                Return Me._ShowImportWindowCommand
            End Get
        End Property
        Private Sub ShowImportWindow(ByVal obj As Object)
            Me.OnShowImportWindow(New EventArgs)
        End Sub
#End Region
    End Class

End Namespace
