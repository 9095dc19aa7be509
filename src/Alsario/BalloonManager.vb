' Queues programs for the tray icon's balloon tip and shows them one by one from a dispatcher
' timer, five seconds apart. A click opens the Uri of the balloon shown last. SetNotifyIcon must
' be called first; otherwise ticks still dequeue programs but show nothing.
Imports System.Windows.Threading

Public Class BalloonManager
    Private Shared WithEvents BalloonTimer As New DispatcherTimer
    Private Shared BalloonPrograms As New Queue(Of LiveProgram)
    Private Shared WithEvents TrayNotifyIcon As System.Windows.Forms.NotifyIcon
    Private Shared LockObject As New Object

    Private Sub New()

    End Sub

    Public Shared Sub SetNotifyIcon(ByVal notifyIcon As System.Windows.Forms.NotifyIcon)
        BalloonManager.TrayNotifyIcon = notifyIcon
    End Sub

    Public Shared Sub ShowBalloon(ByVal program As LiveProgram)
        SyncLock LockObject
            ' An empty queue gets a one-tick (100 ns) interval so the first balloon shows at once;
            ' items already pending keep the 5-second spacing.
            If BalloonPrograms.Count = 0 Then
                BalloonTimer.Interval = New TimeSpan(1)
            End If

            BalloonPrograms.Enqueue(program)
        End SyncLock

        BalloonTimer.Start()
    End Sub

    Private Shared Sub ShowBalloon(ByVal sender As Object, ByVal e As EventArgs) Handles BalloonTimer.Tick
        BalloonTimer.Stop()

        Dim LiveProgram As LiveProgram = BalloonPrograms.Dequeue
        Dim remainMinutes As String = AlertManager.RemainingMinutesText(LiveProgram.StartDateTime)

        If TrayNotifyIcon IsNot Nothing Then
            TrayNotifyIcon.BalloonTipTitle = LiveProgram.Title
            TrayNotifyIcon.BalloonTipText = LiveProgram.Content & vbCrLf & LiveProgram.Station.Name & " " & LiveProgram.StartDateTime.ToString("HH:mm") & remainMinutes
            ' Tag carries the Uri for the click handler, and each new balloon overwrites it.
            TrayNotifyIcon.Tag = LiveProgram.Uri
            TrayNotifyIcon.ShowBalloonTip(5000)
        End If

        If BalloonPrograms.Count > 0 Then
            ' The spacing matches the 5000 ms timeout passed above.
            BalloonTimer.Interval = New TimeSpan(0, 0, 5)
            BalloonTimer.Start()
        End If
    End Sub

    Private Shared Sub NotifyIcon_BalloonTipClicked(ByVal sender As Object, ByVal e As EventArgs) Handles TrayNotifyIcon.BalloonTipClicked
        Try
            BrowserManager.OpenUri(DirectCast(TrayNotifyIcon.Tag, Uri))
        Catch ex As Exception
        End Try
    End Sub
End Class
