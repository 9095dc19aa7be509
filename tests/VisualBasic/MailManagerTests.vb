Imports System.Text
Imports System.Threading
Imports System.Text.RegularExpressions

''' <summary>
''' The mail channel: MailManager sends through SmtpClient to Debian's aiosmtpd, which each test
''' starts on a free port of 127.0.0.1 and stops.
''' </summary>
Public Class MailManagerTests

    ''' <summary>aiosmtpd in debug mode, its printed messages and its log kept.</summary>
    Private NotInheritable Class SmtpServer
        Implements IDisposable

        Private ReadOnly Server As Process
        Private ReadOnly Output As New StringBuilder()
        Private ReadOnly Log As New StringBuilder()
        Private ReadOnly Changed As New AutoResetEvent(False)
        Public ReadOnly Port As Integer

        Public Sub New(ByVal ParamArray options As String())
            Port = LiveAlertClientTests.FreePort()
            Dim info As New ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -d -l 127.0.0.1:" & Port & " " & String.Join(" ", options)) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Server = Process.Start(info)
            AddHandler Server.OutputDataReceived, Sub(sender, e) Append(Output, e.Data)
            AddHandler Server.ErrorDataReceived, Sub(sender, e) Append(Log, e.Data)
            Server.BeginOutputReadLine()
            Server.BeginErrorReadLine()
            Assert.True(WaitFor(Function() LogText.Contains("Server is listening")), LogText)
        End Sub

        Private Sub Append(ByVal text As StringBuilder, ByVal line As String)
            If line Is Nothing Then Return
            SyncLock text
                text.AppendLine(line)
            End SyncLock
            Changed.Set()
        End Sub

        Public ReadOnly Property OutputText As String
            Get
                SyncLock Output
                    Return Output.ToString()
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property LogText As String
            Get
                SyncLock Log
                    Return Log.ToString()
                End SyncLock
            End Get
        End Property

        ''' <summary>Waits, at most 30 s, until the server has printed or logged what makes the condition true.</summary>
        Public Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
            Dim deadline = DateTime.UtcNow.AddSeconds(30)
            Do Until condition()
                Dim left = deadline - DateTime.UtcNow
                If left <= TimeSpan.Zero Then Return False
                Changed.WaitOne(left)
            Loop
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Server.HasExited Then Server.Kill()
            Server.WaitForExit()
            Server.Dispose()
        End Sub
    End Class

    Private Shared Function Settings(ByVal port As Integer) As Alsario.MailSettings
        Return New Alsario.MailSettings With {
            .ToAddress = "user@example.com", .FromAddress = "alert@example.com", .SmtpServer = "127.0.0.1",
            .Port = port, .Encoding = "UTF-8", .UserName = "", .Password = ""}
    End Function

    ''' <summary>The alert's mail, as AlertManager sends it: from the program's name, in the chosen encoding.</summary>
    <Fact>
    Public Sub SendDeliversTheAlertMail()
        Using server As New SmtpServer()
            Alsario.MailManager.SetSettings(Settings(server.Port))
            Alsario.MailManager.Send("テスト番組", "http://live.nicovideo.jp/watch/lv1" & vbCrLf & "番組の説明")
            Assert.True(server.WaitFor(Function() server.OutputText.Contains("END MESSAGE")), server.LogText)

            Dim mail = server.OutputText
            Assert.Contains("From: ""NamaAlert"" <alert@example.com>", mail)
            Assert.Contains("To: ""user@example.com"" <user@example.com>", mail)
            Assert.Contains("charset=utf-8", mail)
            Dim subject = Regex.Match(mail, "Subject: =\?utf-8\?([QB])\?(.*)\?=")
            Assert.Equal("テスト番組", Decode(subject.Groups(2).Value, subject.Groups(1).Value))
            Dim transfer = Regex.Match(mail, "Content-Transfer-Encoding: (\S+)").Groups(1).Value
            Dim body = Regex.Match(mail, "X-Peer: [^\n]*\n\n(.*)------------ END MESSAGE", RegexOptions.Singleline).Groups(1).Value
            Assert.Equal("http://live.nicovideo.jp/watch/lv1" & vbCrLf & "番組の説明", Decode(body, transfer).TrimEnd())
        End Using
    End Sub

    ''' <summary>
    ''' A server that refuses the mail (here: too large for its size limit) costs the alert nothing
    ''' more than the mail: Send returns at once and the failure stays on the worker.
    ''' </summary>
    <Fact>
    Public Sub AMailTheServerRefusesIsDroppedQuietly()
        Using server As New SmtpServer("-s", "64")
            Alsario.MailManager.SetSettings(Settings(server.Port))
            Alsario.MailManager.Send("テスト番組", New String("x"c, 200))
            Assert.True(server.WaitFor(Function() server.LogText.Contains("connection lost")), server.LogText)
            Assert.Contains(">> b'DATA'", server.LogText)
            Assert.DoesNotContain("MESSAGE FOLLOWS", server.OutputText)
        End Using
    End Sub

    ''' <summary>Undoes base64 (B) or quoted-printable (Q) of UTF-8 text.</summary>
    Private Shared Function Decode(ByVal text As String, ByVal transfer As String) As String
        If transfer.ToUpperInvariant().StartsWith("B") Then
            Return Encoding.UTF8.GetString(Convert.FromBase64String(Regex.Replace(text, "\s", "")))
        End If
        Dim bytes As New List(Of Byte)
        For Each part In Regex.Split(text.Replace("_", " "), "(=[0-9A-F]{2})")
            If Regex.IsMatch(part, "^=[0-9A-F]{2}$") Then bytes.Add(Convert.ToByte(part.Substring(1), 16)) Else bytes.AddRange(Encoding.ASCII.GetBytes(part))
        Next
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

End Class
