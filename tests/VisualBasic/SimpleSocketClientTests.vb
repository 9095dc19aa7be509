Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Sockets
Imports System.Text
Imports Evletra.NicoVideo.Sockets

''' <summary>016's SimpleSocketClient (GET and empty POST over its own socket) against servers on 127.0.0.1.</summary>
Public Class SimpleSocketClientTests

    <Fact>
    Public Sub DownloadAndUploadCompleteWithTheErrorWhenTheConnectionIsRefused()
        Dim uri As New Uri("http://127.0.0.1:" & LiveAlertClientTests.FreePort() & "/api/getalertinfo")
        Dim client As New SimpleSocketClient
        Dim downloads As New BlockingCollection(Of DownloadStringCompletedEventArgs)
        Dim uploads As New BlockingCollection(Of UploadStringCompletedEventArgs)
        AddHandler client.DownloadStringCompleted, Sub(sender, e) downloads.Add(e)
        AddHandler client.UploadStringCompleted, Sub(sender, e) uploads.Add(e)

        client.DownloadStringAsync(uri, Nothing)
        client.UploadStringAsync(uri, Nothing)

        Assert.IsType(Of SocketException)(LiveAlertClientTests.Take(downloads).Error)
        Assert.IsType(Of SocketException)(LiveAlertClientTests.Take(uploads).Error)
    End Sub

    ''' <summary>
    ''' The framework's HttpListener answers as an ordinary HTTP/1.1 server does: it keeps the
    ''' connection open after an answer, sends a body of unknown length in chunks to an HTTP/1.1
    ''' request, and here compresses the body when the request accepts gzip.
    ''' </summary>
    <Fact>
    Public Sub DownloadAndUploadReadTheAnswersOfAnOrdinaryHttpServer()
        Dim port As Integer = LiveAlertClientTests.FreePort()
        Using listener As New Net.HttpListener
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Dim serving As New Threading.Thread(Sub() Serve(listener)) With {.IsBackground = True}
            serving.Start()
            Dim client As New SimpleSocketClient With {.UserAgent = "test"}
            Dim downloads As New BlockingCollection(Of DownloadStringCompletedEventArgs)
            Dim uploads As New BlockingCollection(Of UploadStringCompletedEventArgs)
            AddHandler client.DownloadStringCompleted, Sub(sender, e) downloads.Add(e)
            AddHandler client.UploadStringCompleted, Sub(sender, e) uploads.Add(e)
            ' Shorter than the 15 s that Mono's HttpListener keeps an idle connection open: an answer
            ' that only waits for the server to close comes too late.
            Dim wait As TimeSpan = TimeSpan.FromSeconds(10)

            client.DownloadStringAsync(New Uri("http://127.0.0.1:" & port & "/api/getalertinfo"), New Net.Cookie("user_session", "anonymous"))
            Assert.Equal("<answer method=""GET"">生放送</answer>", LiveAlertClientTests.Take(downloads, wait).Result)
            client.UploadStringAsync(New Uri("http://127.0.0.1:" & port & "/api/getalertinfo"), Nothing)
            Assert.Equal("<answer method=""POST"">生放送</answer>", LiveAlertClientTests.Take(uploads, wait).Result)

            client.DownloadStringAsync(New Uri("http://127.0.0.1:" & port & "/missing"), Nothing)
            Assert.IsType(Of Net.WebException)(LiveAlertClientTests.Take(downloads, wait).Error)
            client.UploadStringAsync(New Uri("http://127.0.0.1:" & port & "/missing"), Nothing)
            Assert.IsType(Of Net.WebException)(LiveAlertClientTests.Take(uploads, wait).Error)
        End Using
    End Sub

    Private Shared Sub Serve(listener As Net.HttpListener)
        Try
            Do
                Dim context As Net.HttpListenerContext = listener.GetContext()
                Dim body As Byte() = Encoding.UTF8.GetBytes("<answer method=""" & context.Request.HttpMethod & """>生放送</answer>")
                If context.Request.Url.AbsolutePath = "/missing" Then context.Response.StatusCode = 404
                Dim output As Stream = context.Response.OutputStream
                If (If(context.Request.Headers("Accept-Encoding"), "")).Contains("gzip") Then
                    context.Response.AddHeader("Content-Encoding", "gzip")
                    output = New GZipStream(output, CompressionMode.Compress)
                End If
                output.Write(body, 0, body.Length)
                output.Close()
            Loop
        Catch ex As Net.HttpListenerException
            ' The listener was stopped.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

End Class
