' Source add-in that connects a LiveAlertClient when activated and turns its events into host
' callbacks. Initialize runs first: it keeps the settings and helper and reads the "Mail" and
' "Password" entries. Connection changes are reported through WriteLog, and each program start
' without an error is wrapped in a Message and sent through PostMessage. Both callback properties
' must be set before activation, because the event handlers invoke them without checking.
' Deactivate closes a connected client, drops it and raises Deactivated.
Imports System.ComponentModel.Composition
Imports Evletra.NicoVideo.LiveStreaming
Imports System.ComponentModel

<AddInExport("{3F8B4F49-E709-4850-9D1F-3B71A1C8966D}", "ニコ生アラート（本家）", Description:="ニコ生アラート（本家）APIから情報を取得します。", HasContent:=True, HasSetting:=False)>
<Export(GetType(ISourceAddIn))>
Public Class NicoLiveAlertSource
    Implements ISourceAddIn

    Dim Activated As Boolean

    Dim Mail As String
    Dim Password As String


    Event Deactivated As EventHandler(Of EventArgs) Implements IAddIn.Deactivated

    Protected Sub OnDeactivated(e As EventArgs)
        RaiseEvent Deactivated(Me, e)
    End Sub

    Property PostMessage As PostMessageCallback Implements ISourceAddIn.PostMessage
    Property WriteLog As WriteLogCallback Implements ISourceAddIn.WriteLog



    Dim Settings As ISettings
    Dim Helper As IHelper

    Public Sub Initialize(settings As ISettings, helper As IHelper) Implements IAddIn.Initialize
        Me.Settings = settings
        Me.Helper = helper

        settings.TryGetValue(Of String)("Mail", Mail)
        settings.TryGetValue(Of String)("Password", Password)
    End Sub

    Public Sub Activate() Implements IAddIn.Activate
        Activated = True

        ' Every activation makes a new client, and the WithEvents field hooks the handlers to it.
        Connect()
    End Sub

    Public Sub Deactivate() Implements IAddIn.Deactivate
        Activated = False

        ' Only a connected client is closed. Setting the WithEvents field to Nothing unhooks the
        ' handlers, so a client that is still connecting raises nothing more here.
        If Not AlertClient Is Nothing AndAlso AlertClient.Connected Then
            AlertClient.Close()
        End If
        AlertClient = Nothing

        OnDeactivated(EventArgs.Empty)
    End Sub

    Public Function GetContentControl(message As Message) As System.Windows.Controls.Control Implements IAddIn.GetContentControl
        ' Each call returns a fresh page that is not filled from the stored settings.
        Return New NicoLiveAlertSourceSettingPage
    End Function


    Public Function GetSettingControl() As System.Windows.Controls.Control Implements IAddIn.GetSettingControl
        Throw New NotSupportedException()
    End Function

    Public Function GetSidebarControl() As System.Windows.Controls.Control Implements IAddIn.GetSidebarControl
        Throw New NotSupportedException()
    End Function


    Dim WithEvents AlertClient As LiveAlertClient


    Private Sub Connect()

        AlertClient = New LiveAlertClient
        ' The connection finishes asynchronously. ConnectCompleted is handled but empty, so
        ' progress shows only through ConnectedChanged.
        AlertClient.ConnectAsync(10)
    End Sub

    Private Sub AlertClient_ConnectCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles AlertClient.ConnectCompleted
    End Sub

    Private Sub AlertClient_ConnectedChanged(sender As Object, e As System.EventArgs) Handles AlertClient.ConnectedChanged
        Dim log As New Log

        log.Type = LogType.Information
        ' Connected is read at the time the event is handled, and that picks the log text.
        If AlertClient.Connected Then
            log.Text = "Connected"
            WriteLog.Invoke(Me, log)
        Else
            log.Text = "Disconnected"
            WriteLog.Invoke(Me, log)
        End If
    End Sub

    Private Sub AlertClient_LiveProgramPreviewStart(sender As Object, e As Evletra.NicoVideo.LiveStreaming.PreviewLiveProgramStartEventArgs) Handles AlertClient.LiveProgramPreviewStart
        If Not e.Error Is Nothing Then
        End If
    End Sub

    Private Sub AlertClient_LiveProgramStarted(sender As Object, e As Evletra.NicoVideo.LiveStreaming.LiveProgramStartedEventArgs) Handles AlertClient.LiveProgramStarted
        ' A start that reports an error is dropped, and no message is posted.
        If Not e.Error Is Nothing Then
            Return
        End If

        Dim message As New Message

        ' Only LiveProgram is set. AlertSidebar builds an item only when this is not Nothing.
        message.LiveProgram = e.LiveProgram

        PostMessage.Invoke(Me, message)
    End Sub
End Class
