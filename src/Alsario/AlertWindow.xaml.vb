' Shows a topmost alert that fades in to 0.9 opacity, waits eight seconds, fades out and then
' closes. Each open alert claims a slot in a list shared by all instances, under a lock. The slot
' sets its screen position and is freed when the window closes, so a later alert can reuse it. The
' countdown pauses while the pointer is over the window; once the fade-out starts, IsClosing stops
' the mouse handlers from restarting it. OpenUri opens the alert's address and starts the fade-out
' at once.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Partial Public Class AlertWindow

#Region "Fields"

    Private FadeInAnimation As DoubleAnimation
    Private FadeOutAnimation As DoubleAnimation
    Private ActiveTimer As DispatcherTimer
    Private WindowPositionIndex As Integer
    ''' <summary>
    ''' One entry per screen slot, True while an alert holds it; shared by every instance and only
    ''' read or changed inside SyncLock LockObject.
    ''' </summary>
    Private Shared WindowPosition As List(Of Boolean) = New List(Of Boolean)()
    Private Shared LockObject As Object = New Object()
    ''' <summary>
    ''' Set once the fade-out begins; from then on, mouse enter and leave no longer stop or restart
    ''' the countdown.
    ''' </summary>
    Private IsClosing As Boolean
    Private Uri As Uri

#End Region

#Region "Constructor"

    Public Sub New(ByVal context As AlertWindowDataContext)
        InitializeComponent()

        DataContext = context
        Title = context.Title
        Uri = context.Uri

        Dim workArea As Rect = SystemParameters.WorkArea
        Dim savedWindowPositionIndex As Integer

        Dim newWindowSpotFound As Boolean
        ' Reuses the lowest free slot first and appends a new one only when every slot is taken,
        ' so alerts stay packed toward the corner.
        SyncLock LockObject
            For index As Integer = 0 To WindowPosition.Count - 1
                If WindowPosition(index) = False Then
                    WindowPosition(index) = True
                    WindowPositionIndex = index
                    newWindowSpotFound = True
                    Exit For
                End If
            Next

            If newWindowSpotFound = False Then
                WindowPosition.Add(True)
                WindowPositionIndex = WindowPosition.Count - 1
            End If
        End SyncLock

        savedWindowPositionIndex = WindowPositionIndex + 1

        ' Slots stack upward from the bottom-right corner of the work area and wrap into a new
        ' column to the left. Example: a work area 1000 high with Height 200 fits 5 per column;
        ' slot 6 (savedWindowPositionIndex 7) gives Floor(6/5)=1 and 6 Mod 5=1, so Left = Right -
        ' 2*Width and Top = Bottom - 400.
        Dim numberFitOnScreen As Double = Math.Floor((workArea.Bottom - workArea.Top) / Height)
        Left = workArea.Right - (Width * (1 + Math.Floor((savedWindowPositionIndex - 1) / numberFitOnScreen)))
        Top = workArea.Bottom - (Height * (1 + (((savedWindowPositionIndex - 1) Mod numberFitOnScreen))))

        FadeInAnimation = New DoubleAnimation()
        FadeInAnimation.From = 0
        FadeInAnimation.To = 0.9
        FadeInAnimation.Duration = TimeSpan.Parse("0:0:0.5")

        ' No From value is set, so the fade-out starts from whatever opacity the window has at
        ' that moment.
        FadeOutAnimation = New DoubleAnimation()
        FadeOutAnimation.To = 0
        FadeOutAnimation.Duration = TimeSpan.Parse("0:0:0.5")
    End Sub

    Private Sub AlertWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Topmost = True
        Visibility = Windows.Visibility.Visible

        AddHandler FadeInAnimation.Completed, AddressOf FadeInCompleted
        BeginAnimation(OpacityProperty, FadeInAnimation)
    End Sub

    ''' <summary>
    ''' The 8-second countdown only begins after the fade-in finishes, and while the pointer is
    ''' over the alert only once it leaves.
    ''' </summary>
    Private Sub FadeInCompleted(ByVal sender As Object, ByVal e As EventArgs)
        ActiveTimer = New DispatcherTimer()
        ActiveTimer.Interval = TimeSpan.Parse("0:0:8")
        AddHandler ActiveTimer.Tick, AddressOf FadeOut
        If IsMouseOver = False Then
            ActiveTimer.Start()
        End If
    End Sub

    Private Sub FadeOutCompleted(ByVal sender As Object, ByVal e As EventArgs)
        Close()
    End Sub

    Private Sub FadeOut(ByVal sender As Object, ByVal e As EventArgs)
        IsClosing = True
        AddHandler FadeOutAnimation.Completed, AddressOf FadeOutCompleted

        ' SnapshotAndReplace takes over from any running opacity animation, so a fade-out started
        ' during the fade-in continues from the current opacity instead of jumping.
        BeginAnimation(OpacityProperty, FadeOutAnimation, HandoffBehavior.SnapshotAndReplace)
    End Sub

    Private Sub AlertWindow_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Closed
        SyncLock LockObject
            ' Frees this slot so the next alert can take its position.
            WindowPosition(WindowPositionIndex) = False
        End SyncLock
    End Sub

    Private Sub AlertWindow_Closing(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Stops the countdown so its tick cannot fire again while the window is closing.
        If ActiveTimer IsNot Nothing Then
            ActiveTimer.Stop()
        End If
    End Sub

    Private Sub AlertWindow_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles MyBase.MouseEnter
        If IsClosing = False AndAlso ActiveTimer IsNot Nothing Then
            ActiveTimer.Stop()
        End If
    End Sub

    Private Sub AlertWindow_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles MyBase.MouseLeave
        If IsClosing = False AndAlso ActiveTimer IsNot Nothing Then
            ActiveTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Copies the address as text; an ArgumentNullException from the copy is caught and ignored.
    ''' </summary>
    Private Sub MenuItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Clipboard.SetText(Uri.ToString())
        Catch ex As ArgumentNullException
        End Try
    End Sub

#End Region

#Region "ButtonClick"

    Private Sub OpenUri(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        BrowserManager.OpenUri(Uri)
        ' Stops the countdown before fading out so its tick cannot start a second fade-out.
        If ActiveTimer IsNot Nothing Then
            ActiveTimer.Stop()
        End If

        FadeOut(Me, New EventArgs())
    End Sub

    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Close()
    End Sub

    Private Sub Window_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' DragMove needs the left button to be down, hence the check.
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            DragMove()
        End If
    End Sub

#End Region

End Class
