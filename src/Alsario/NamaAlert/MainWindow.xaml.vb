' Main window of a live-program alert list. Closing the window with the system close command hides
' it until Shutdown sets IsClosed, and grid column widths, positions and visibility move between
' the grid and the view model's DataGrid settings. Grouping is rebuilt from the same settings.
' Balloon notifications are queued and shown one at a time through a one-shot DispatcherTimer and
' the tray icon. The queue head is the balloon on screen, and NotifyIcon.Tag holds its Uri for the
' click handler. Toolbar buttons open context menus taken from the window resources.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports Avalon.Windows.Controls
Imports Alsario.NamaAlert.Grouping
Imports Alsario.NamaAlert.Manager
Imports Alsario.NamaAlert.Model
Imports Alsario.NamaAlert.ViewModel
Imports Alsario.NamaAlert.ViewModel.UISettings


Namespace NamaAlert
''' <summary>
''' MainWindow.xaml の相互作用ロジック
''' </summary>
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Filled lazily by the ViewModel property. After the first access it is cached, so a
    ''' DataContext assigned later is not picked up.
    ''' </summary>
    Private WithEvents _ViewModel As MainWindowViewModel
    Protected ReadOnly Property ViewModel As MainWindowViewModel
        Get
            ' The DataContext is converted implicitly to MainWindowViewModel, so a DataContext of
            ' another type fails here.
            If _ViewModel Is Nothing Then _ViewModel = Me.DataContext
            Return _ViewModel
        End Get
    End Property

    ''' <summary>
    ''' Set only by Shutdown. While False, WindowProc turns a system close command into Hide.
    ''' </summary>
    Private IsClosed As Boolean

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' The window handle exists by Loaded, so the HwndSource can be obtained here to hook the
        ' Win32 message loop.
        Dim targetHwnd As HwndSource = PresentationSource.FromDependencyObject(Me)
        targetHwnd.AddHook(New HwndSourceHook(AddressOf WindowProc))
        Me.InitializeColumns()
    End Sub

    Private Function WindowProc(ByVal hwnd As System.IntPtr, ByVal msg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr, ByRef handled As Boolean) As System.IntPtr

        Select Case msg
            Case WindowMessage.SYSCOMMAND
                ' The low four bits of a WM_SYSCOMMAND wParam are used by the system, so they are
                ' masked off before comparing with SC_CLOSE.
                Dim sysCommand As Integer = wParam.ToInt32() And &HFFF0

                'Alt + F4 キー
                If sysCommand = SC_CLOSE AndAlso Me.IsClosed = False Then
                    ' Setting handled stops default processing, so the window is only hidden and
                    ' stays alive to be shown again.
                    Me.Hide()
                    handled = True
                End If

        End Select

        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' The flag is set before Close so that any later SC_CLOSE is no longer intercepted by
    ''' WindowProc.
    ''' </summary>
    Public Sub Shutdown()
        Me.IsClosed = True
        Me.Close()
    End Sub

    Public Sub SetGroup()
        ' Callers may be on a worker thread. The call is re-run synchronously on the UI thread,
        ' and the original call returns without touching the grid.
        If Me.Dispatcher.Thread IsNot Thread.CurrentThread Then
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Sub() SetGroup()))
            Return
        End If

        'コンストラクタの順次初期化とUIコントロールの初期化タイミングがずれるため、ここにも書いておく
        Dim targetGroup As ProgramGroup = Me.ViewModel.UISettings.DataGrid.Group
        ' Grouping is dropped only when no program group is chosen and all three Boolean groupings
        ' are off.
        If targetGroup = ProgramGroup.None AndAlso _
            Me.ViewModel.UISettings.DataGrid.GroupByAlertedProgram = False AndAlso _
            Me.ViewModel.UISettings.DataGrid.GroupByAlertTarget = False AndAlso _
            Me.ViewModel.UISettings.DataGrid.GroupByOffair = False Then

            ' DeferRefresh batches the change, so the view refreshes once when the Using block
            ' disposes it.
            Using Me.LiveProgramDataGrid.Items.DeferRefresh
                Me.LiveProgramDataGrid.Items.GroupDescriptions.Clear()
            End Using
        Else
            Dim g As New GroupingItem
            ' All four settings go into one ProgramGroupDescription. Its descriptions are then
            ' copied into the grid rather than assigning the collection.
            g.GroupDescriptions.Add(New ProgramGroupDescription(targetGroup, Me.ViewModel.UISettings.DataGrid.GroupByAlertedProgram, Me.ViewModel.UISettings.DataGrid.GroupByAlertTarget, Me.ViewModel.UISettings.DataGrid.GroupByOffair))

            Dim gd As ObservableCollection(Of GroupDescription) = Me.LiveProgramDataGrid.Items.GroupDescriptions
            Using Me.LiveProgramDataGrid.Items.DeferRefresh
                gd.Clear()
                For Each gItem As GroupDescription In g.GroupDescriptions
                    gd.Add(gItem)
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Writes one comma-separated entry per column, in column order, using invariant culture. For
    ''' example, widths 120.5 and 80 become "120.5,80". InitializeColumns reads the strings back by
    ''' index.
    ''' </summary>
    Public Sub SerializedColumns()

        Dim widths, visiblePositions As New List(Of String)
        For Each c As Xceed.Wpf.DataGrid.ColumnBase In Me.LiveProgramDataGrid.Columns
            ' Width is converted to Double before formatting, so the stored text is a plain
            ' number.
            widths.Add(CDbl(c.Width).ToString(CultureInfo.InvariantCulture))

            visiblePositions.Add(c.VisiblePosition.ToString(CultureInfo.InvariantCulture))
        Next c
        Me.ViewModel.UISettings.DataGrid.SerializedWidths = String.Join(",", widths.ToArray)
        Me.ViewModel.UISettings.DataGrid.SerializedVisiblePositions = String.Join(",", visiblePositions.ToArray)
    End Sub

#Region "吹き出し処理"
    ''' <summary>
    ''' Created on the first ShowBalloon. Each Start produces one Tick, because the handler stops it
    ''' at once.
    ''' </summary>
    Private WithEvents BalloonTimer As DispatcherTimer
    ''' <summary>
    ''' The head is the balloon shown or about to be shown. It is removed only when the tray icon
    ''' reports the balloon closed.
    ''' </summary>
    Private BalloonContexts As New Queue(Of BalloonTipContext)

    Public Sub ShowBalloon(context As BalloonTipContext)
        ' Marshals onto the UI thread, because the queue and timer are used only there.
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Of BalloonTipContext)(AddressOf ShowBalloon), context)
            Return
        End If

        If BalloonTimer Is Nothing Then
            BalloonTimer = New DispatcherTimer
        End If
        ' A timer still pending for the head of the queue keeps running.
        If Me.BalloonContexts.Count = 0 Then BalloonTimer.Stop()

        Me.BalloonContexts.Enqueue(context)
        ' The timer starts only when this context is the sole item. Later contexts wait until
        ' earlier balloons close.
        If Me.BalloonContexts.Count = 1 Then
            ' An interval of one tick (100 ns) makes the Tick run at the dispatcher's next
            ' opportunity rather than after a real delay.
            BalloonTimer.Interval = New TimeSpan(1)
            BalloonTimer.Start()
        End If
    End Sub

    Private Sub BalloonTimer_Tick(sender As Object, e As EventArgs) Handles BalloonTimer.Tick
        BalloonTimer.Stop()

        'キューにデータがなければ何もしない
        If Me.BalloonContexts.Count = 0 Then
            Me.NotifyIcon.Tag = Nothing
            Return
        End If

        ' Peek rather than Dequeue keeps the context at the head until BalloonTipClosed removes
        ' it.
        Dim context As BalloonTipContext = Me.BalloonContexts.Peek
        Me.NotifyIcon.BalloonTipTitle = context.Title
        Me.NotifyIcon.BalloonTipText = context.Text
        Me.NotifyIcon.Tag = context.Uri '通知窓をクリックされた時にはるデータ

        ' Requests a 10000 ms display time for the balloon.
        Me.NotifyIcon.ShowBalloonTip(10000)
    End Sub

    ''' <summary>
    ''' With A, B and C queued, closing A dequeues it and restarts the timer. The Tick then shows B,
    ''' and so on. After C closes, the queue is empty and Tag is cleared.
    ''' </summary>
    Private Sub NotifyIcon_BalloonTipClosed(sender As Object, e As RoutedEventArgs) Handles NotifyIcon.BalloonTipClosed
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Of Object, RoutedEventArgs)(AddressOf NotifyIcon_BalloonTipClosed), sender, e)
            Return
        End If

        '閉じられた吹き出しをキューから削除
        Me.BalloonContexts.Dequeue()

        'キューにデータがなければ何もしない
        If Me.BalloonContexts.Count = 0 Then
            Me.NotifyIcon.Tag = Nothing
            Return
        End If

        BalloonTimer.Interval = New TimeSpan(1)
        BalloonTimer.Start()
    End Sub

    Private Sub NotifyIcon_Click(sender As Object, e As RoutedEventArgs) Handles NotifyIcon.Click
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Of Object, RoutedEventArgs)(AddressOf NotifyIcon_Click), sender, e)
            Return
        End If
        ' Tag holds the Uri of the current balloon and is cleared when the queue empties. A click
        ' with nothing queued therefore opens nothing.
        If Me.NotifyIcon.Tag IsNot Nothing Then
            Dim uri As Uri = Me.NotifyIcon.Tag

            Manager.BrowserManager.OpenUri(uri, Me.ViewModel.UISettings.BrowserOptions)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Each toolbar button opens its resource-keyed ContextMenu anchored below the clicked button.
    ''' The handlers below follow the same pattern with a different resource key.
    ''' </summary>
    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs)
        ' The resource lookup returns Object and is converted implicitly. A missing key or a
        ' non-ContextMenu resource fails here.
        Dim m As ContextMenu = Me.Resources("AddMenu")
        m.PlacementTarget = sender
        m.Placement = PlacementMode.Bottom
        m.IsOpen = True
    End Sub

    Private Sub ColumnButton_Click(sender As Object, e As RoutedEventArgs)
        Dim m As ContextMenu = Me.Resources("ColumnMenu")
        m.PlacementTarget = sender
        m.Placement = PlacementMode.Bottom
        m.IsOpen = True
    End Sub

    Private Sub RatingButton_Click(sender As Object, e As RoutedEventArgs)
        Dim m As ContextMenu = Me.Resources("RatingMenu")
        m.PlacementTarget = sender
        m.Placement = PlacementMode.Bottom
        m.IsOpen = True
    End Sub

    Private Sub FilterButton_Click(sender As Object, e As RoutedEventArgs)
        Dim m As ContextMenu = Me.Resources("FilterMenu")
        m.PlacementTarget = sender
        m.Placement = PlacementMode.Bottom
        m.IsOpen = True
    End Sub

    Private Sub GroupButton_Click(sender As Object, e As RoutedEventArgs)
        Dim m As ContextMenu = Me.Resources("GroupMenu")
        m.PlacementTarget = sender
        m.Placement = PlacementMode.Bottom
        m.IsOpen = True
    End Sub

    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs)
        Dim m As ContextMenu = Me.Resources("SearchMenu")
        m.PlacementTarget = sender
        m.Placement = Primitives.PlacementMode.Bottom
        m.IsOpen = True
    End Sub

    Private Sub SettingsButton_Click(sender As Object, e As RoutedEventArgs)
        Dim m As ContextMenu = Me.Resources("SettingsMenu")
        m.PlacementTarget = sender
        m.Placement = PlacementMode.Bottom
        m.IsOpen = True
    End Sub

    Private Sub LinkButton_Click(sender As Object, e As RoutedEventArgs)
        Dim m As ContextMenu = Me.Resources("LinkMenu")
        m.PlacementTarget = sender
        m.Placement = PlacementMode.Bottom
        m.IsOpen = True
    End Sub

    Private Sub HelpButton_Click(sender As Object, e As RoutedEventArgs)
        Dim m As ContextMenu = Me.Resources("HelpMenu")
        m.PlacementTarget = sender
        m.Placement = PlacementMode.Bottom
        m.IsOpen = True
    End Sub

    ''' <summary>
    ''' Removes any grouping once the grid control exists. SetGroup applies the configured groups.
    ''' </summary>
    Private Sub LiveProgramDataGrid_Loaded(sender As Object, e As RoutedEventArgs) Handles LiveProgramDataGrid.Loaded
        'コンストラクタの順次初期化とUIコントロールの初期化タイミングがずれるため、ここで空クリアーを行う
        'グループ設定は、ここでコントロールが生成された後のUIスレッドで行う
        Dim gd As ObservableCollection(Of GroupDescription) = Me.LiveProgramDataGrid.Items.GroupDescriptions
        Using Me.LiveProgramDataGrid.Items.DeferRefresh
            gd.Clear()
        End Using
    End Sub

#Region "Column周り"
    ''' <summary>
    ''' Applies visibility, then grouping, then stored widths and positions.
    ''' </summary>
    Private Sub InitializeColumns()
        'デフォルト表示など
        Me.ShowOrHideColumns()

        'グループ化情報この段階でできません
        Me.SetGroup()

        Dim serializedWidths As String = Me.ViewModel.UISettings.DataGrid.SerializedWidths
        Dim serializedVisiblePositions As String = Me.ViewModel.UISettings.DataGrid.SerializedVisiblePositions

        ' RemoveEmptyEntries also drops empty slots, which shifts later values. For example,
        ' "100,,80" gives column 0 the width 100 and column 1 the width 80.
        Dim sw() As String = serializedWidths.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim svp() As String = serializedVisiblePositions.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)


        ' Entries pair with columns by index. Columns beyond the stored lists keep their defaults,
        ' and extra entries are ignored.
        For i As Integer = 0 To Me.LiveProgramDataGrid.Columns.Count - 1
            If sw.Length - 1 >= i Then
                Dim w As Double
                ' Entries that fail to parse are skipped, so that column keeps its current width
                ' or position.
                If Double.TryParse(sw(i), w) Then
                    Me.LiveProgramDataGrid.Columns(i).Width = w
                End If
            End If

            If svp.Length - 1 >= i Then
                Dim v As Integer
                If Integer.TryParse(svp(i), v) Then
                    Me.LiveProgramDataGrid.Columns(i).VisiblePosition = v
                End If
            End If
        Next i
    End Sub

    'Boolean値と列の表示/非表示関連メソッド・イベントハンドラの整理
    Private Sub ShowOrHideColumns()
        ' Copies every visibility flag from the settings onto its column. The method is re-run
        ' whole whenever a column menu item is clicked.
        With Me.ViewModel.UISettings.DataGrid

            Me.IconColumn.Visible = .IconVisible
            Me.TitleColumn.Visible = .TitleVisible
            Me.StationNameColumn.Visible = .StationNameVisible
            Me.CasterColumn.Visible = .CasterVisible
            Me.StartDateTimeColumn.Visible = .StartDateTimeVisible
            Me.VisitorCountColumn.Visible = .VisitorCountVisible
            Me.CommentCountColumn.Visible = .CommentCountVisible
            Me.OfficialTagColumn.Visible = .OfficialTagVisible
            Me.ShortContentColumn.Visible = .ShortContentVisible
            Me.RatingColumn.Visible = .RatingVisible
            Me.AlertMannersColumn.Visible = .AlertMannersVisible
            Me.StationLevelColumn.Visible = .StationLevelVisible
            Me.StationMemberCountColumn.Visible = .StationMemberCountVisible
            Me.StationUpdateDateTimeColumn.Visible = .StationUpdateDateTimeVisible

        End With
    End Sub

    ''' <summary>
    ''' Re-applies all column flags from the settings whenever an item in the column menu is
    ''' clicked.
    ''' </summary>
    Private Sub ColumnButtonMenu_Click(sender As Object, e As RoutedEventArgs)
        Me.ShowOrHideColumns()
    End Sub
#End Region

#Region "ツールバー領域の主メニュー"

#Region "アイテム移動(拡張メニュー)を表示しない"

    ''' <summary>
    ''' Collapses the template part named OverflowGrid, so the toolbar shows no overflow area. A
    ''' template without that part is left unchanged.
    ''' </summary>
    Private Sub LeftSideToolBar_Loaded(sender As Object, e As RoutedEventArgs) Handles LeftSideToolBar.Loaded
        Dim toolBar = DirectCast(sender, ToolBar) '渡されるのは ToolBar。
        'この ToolBar に'OverflowGrid' という名前のテンプレートパーツがあれば、
        Dim overflowGrid = toolBar.Template.FindName("OverflowGrid", toolBar)
        If overflowGrid IsNot Nothing Then
            ' これの Visibility を無効化し、
            DirectCast(overflowGrid, FrameworkElement).Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Same handling as the left toolbar: collapses the template part named OverflowGrid if the
    ''' template has one.
    ''' </summary>
    Private Sub RightSideToolBar_Loaded(sender As Object, e As RoutedEventArgs) Handles RightSideToolBar.Loaded
        Dim toolBar = DirectCast(sender, ToolBar) '渡されるのは ToolBar。
        'この ToolBar に'OverflowGrid' という名前のテンプレートパーツがあれば、
        Dim overflowGrid = toolBar.Template.FindName("OverflowGrid", toolBar)
        If overflowGrid IsNot Nothing Then
            ' これの Visibility を無効化し、
            DirectCast(overflowGrid, FrameworkElement).Visibility = Visibility.Collapsed
        End If
    End Sub
#End Region

#End Region

End Class
End Namespace
