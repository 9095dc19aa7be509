' Sends notification e-mail over SMTP without blocking the caller. Send builds a MailMessage and
' an SmtpClient, then hands both to a BackgroundWorker whose DoWork handler does the actual send.
' The two-argument Send reads every connection value from the shared settings, so SetSettings must
' run first.
Imports System.ComponentModel
Imports System.Net.Mail

Public NotInheritable Class MailManager

#Region "メンバ変数"

    Private Shared _settings As MailSettings

#End Region

#Region "パブリックメソッド"

    ''' <summary>
    ''' メール設定を行います。
    ''' </summary>
    ''' <param name="settings">MailSettingsインスタンス</param>
    Public Shared Sub SetSettings(settings As MailSettings)
        _settings = settings
    End Sub

#End Region

#Region "プライベートメソッド"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. e.Argument is the array built in Send, with the client at index 0
    ''' and the message at index 1. Any send failure is caught here and never reaches the caller.
    ''' </summary>
    Private Shared Sub MailSend_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Try
            ' 引数として渡してきた値を簡易キャストする
            Dim ary As Object() = CType(e.Argument, Object())

            ' メール送信する
            CType(ary(0), SmtpClient).Send(CType(ary(1), MailMessage))
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "パブリックメソッド"

    ''' <summary>
    ''' メール送信を行います。
    ''' </summary>
    ''' <param name="title"></param>
    ''' <param name="body"></param>
    Public Shared Sub Send(ByVal title As String, ByVal body As String, ByVal toAddress As String, ByVal fromAddress As String, ByVal smtpServer As String, ByVal port As Integer, ByVal encoding As String, ByVal enableSsl As Boolean, ByVal userName As String, ByVal password As String)
        Dim mesg As New MailMessage()
        ' The name must be one that GetEncoding recognises. Because this line sits before the Try,
        ' an unknown name throws to the caller.
        Dim enc As Text.Encoding = Text.Encoding.GetEncoding(encoding)
        Try
            ' 設定反映
            mesg.SubjectEncoding = enc
            mesg.BodyEncoding = enc
            mesg.From = New MailAddress(fromAddress, My.Resources.ApplicationName, enc)
            mesg.[To].Add(New MailAddress(toAddress, toAddress, enc))
            mesg.Subject = title
            mesg.Body = body
            Dim client As New SmtpClient()
            client.Host = smtpServer
            client.Port = port
            client.EnableSsl = enableSsl
            ' VB compares Nothing as equal to "", so either value leaves the client without
            ' explicit credentials. The stored password passes through Decrypt before use.
            If userName <> "" Then
                client.Credentials = New System.Net.NetworkCredential(userName, password.Decrypt)
            End If
            Dim worker As New BackgroundWorker()
            AddHandler worker.DoWork, New DoWorkEventHandler(AddressOf MailSend_DoWork)
            worker.RunWorkerAsync(New Object() {client, mesg})
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub Send(ByVal title As String, ByVal body As String)
        ' If _settings is still Nothing, this throws NullReferenceException, because no Try wraps
        ' it.
        Send(title, body, _settings.ToAddress, _settings.FromAddress, _settings.SmtpServer, _settings.Port, _settings.Encoding, _settings.EnableSsl, _settings.UserName, _settings.Password)
    End Sub

#End Region

End Class
