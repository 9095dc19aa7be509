' Performs single HTTP/1.0 GET and POST requests over a raw TCP socket and reports the decoded
' response body through completion events. A request passes through a chain of asynchronous steps:
' connect, send the hand-built request, receive until the server closes, then parse. The same
' four-item tuple (socket, URI, cookie, byte accumulator) rides along as UserToken on every
' SocketAsyncEventArgs in the chain, so each step can find the socket and the growing response.
' Each step that finishes synchronously is invoked directly by its caller, so the events may fire
' on the calling thread or on a socket completion thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.ComponentModel

Namespace Sockets
''' <summary>
''' .NET Framework の機能で実現できないものは、ここに実装する
''' </summary>
Public Class SimpleSocketClient

    ''' <summary>
    ''' Sent as the User-Agent header only when not empty; Nothing also compares equal to "" here,
    ''' so no header is sent by default.
    ''' </summary>
    Public Property UserAgent As String

#Region "急造実装"
    ''' <summary>
    ''' Raised exactly once per request on each completion path, with either the body in Result or
    ''' an exception in Error.
    ''' </summary>
    Public Event DownloadStringCompleted As EventHandler(Of DownloadStringCompletedEventArgs)
    Protected Sub OnDownloadStringCompleted(ByVal e As DownloadStringCompletedEventArgs)
        RaiseEvent DownloadStringCompleted(Me, e)
    End Sub

    Public Event UploadStringCompleted As EventHandler(Of UploadStringCompletedEventArgs)
    Protected Sub OnUploadStringCompleted(ByVal e As UploadStringCompletedEventArgs)
        RaiseEvent UploadStringCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' Returns at once; the outcome arrives only through DownloadStringCompleted. Each call uses
    ''' its own IPv4 stream socket and accumulator, so concurrent calls do not share state.
    ''' </summary>
    Public Sub DownloadStringAsync(ByVal uri As Uri, ByVal cookie As Cookie)

        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim waitReceiveData As New List(Of Byte)

        Dim connectArg As New SocketAsyncEventArgs
        connectArg.RemoteEndPoint = New DnsEndPoint(uri.Host, uri.Port)
        ' This tuple is the only state passed between the steps; every later handler casts
        ' UserToken back to this exact type, so the item order must stay the same everywhere.
        connectArg.UserToken = New Tuple(Of Socket, Uri, Cookie, List(Of Byte))(socket, uri, cookie, waitReceiveData)

        'リクエストした分のデータを受け取る準備をしておく
        AddHandler connectArg.Completed, AddressOf GetSocket_ConnectCompleted

        '接続が非同期に処理されない場合: すでに接続が完了しているということなので、
        '自分で GetSocket_ConnectCompleted を呼ぶ
        If Not socket.ConnectAsync(connectArg) Then
            GetSocket_ConnectCompleted(socket, connectArg)
        End If

    End Sub

    ''' <summary>
    ''' Mirrors DownloadStringAsync, but it goes through the Post handlers and reports on
    ''' UploadStringCompleted.
    ''' </summary>
    Public Sub UploadStringAsync(ByVal uri As Uri, ByVal cookie As Cookie)

        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim waitReceiveData As New List(Of Byte)

        Dim connectArg As New SocketAsyncEventArgs
        connectArg.RemoteEndPoint = New DnsEndPoint(uri.Host, uri.Port)
        connectArg.UserToken = New Tuple(Of Socket, Uri, Cookie, List(Of Byte))(socket, uri, cookie, waitReceiveData)

        'リクエストした分のデータを受け取る準備をしておく
        AddHandler connectArg.Completed, AddressOf PostSocket_ConnectCompleted

        '接続が非同期に処理されない場合: すでに接続が完了しているということなので、
        '自分で PostSocket_ConnectCompleted を呼ぶ
        If Not socket.ConnectAsync(connectArg) Then
            PostSocket_ConnectCompleted(socket, connectArg)
        End If

    End Sub

    Private Sub GetSocket_ConnectCompleted(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)

        If e.SocketError <> SocketError.Success Then
            ' A connect failure ends the chain here; no request is sent and the socket error code
            ' is wrapped in a SocketException.
            OnDownloadStringCompleted(New DownloadStringCompletedEventArgs(Nothing, New SocketException(e.SocketError), False, Nothing))
            Return
        End If

        Dim carrier = DirectCast(e.UserToken, Tuple(Of Socket, Uri, Cookie, List(Of Byte)))
        Dim socket = carrier.Item1
        Dim uri = carrier.Item2
        Dim cookie = carrier.Item3

        ' Holds an exception from building or starting the send, so it is reported through the
        ' event rather than thrown into the socket completion thread.
        Dim catched As Exception = Nothing

        Try
            Dim sendRequest As String

            ' The request line carries the full absolute URI, not only the path. HTTP/1.0 and
            ' Connection: close keep the body unchunked and let the server's close end the response.
            sendRequest = "GET " & uri.ToString() & " HTTP/1.0" & vbCrLf
            sendRequest &= "Accept: application/x-ms-application, image/jpeg, application/xaml+xml, image/gif, image/pjpeg, application/x-ms-xbap, application/x-shockwave-flash, application/vnd.ms-excel, application/vnd.ms-powerpoint, application/msword, */*" & vbCrLf
            sendRequest &= "Accept-Language: ja-JP,en-US;q=0.5" & vbCrLf
            If UserAgent <> "" Then
                sendRequest &= "User-Agent: " & UserAgent & vbCrLf
            End If
            sendRequest &= "Accept-Encoding: identity" & vbCrLf
            sendRequest &= "Connection: close" & vbCrLf
            sendRequest &= "Host: " & uri.Host & vbCrLf
            If cookie IsNot Nothing Then
                ' The cookie text is followed by a semicolon before the line break.
                sendRequest &= "Cookie: " & cookie.ToString() & ";" & vbCrLf
            End If
            sendRequest &= vbCrLf

            ' The whole request, including the header values, is encoded as UTF-8 bytes.
            Dim sendBytes = Encoding.UTF8.GetBytes(sendRequest)

            Dim sendArg As New SocketAsyncEventArgs
            sendArg.SetBuffer(sendBytes, 0, sendBytes.Length)
            ' Passes the same tuple forward so the receive stage reaches the same socket and
            ' accumulator.
            sendArg.UserToken = e.UserToken

            AddHandler sendArg.Completed, AddressOf GetSocket_SendCompleted

            If Not socket.SendAsync(sendArg) Then
                GetSocket_SendCompleted(socket, sendArg)
            End If

        Catch ex As Exception
            catched = ex
        End Try

        ' Reached only when building or sending failed synchronously; on success the later
        ' handlers raise the event instead.
        If catched IsNot Nothing Then
            OnDownloadStringCompleted(New DownloadStringCompletedEventArgs(Nothing, catched, False, False))
        End If

    End Sub

    ''' <summary>
    ''' Same flow as GetSocket_ConnectCompleted, but it sends a POST and reports on
    ''' UploadStringCompleted.
    ''' </summary>
    Private Sub PostSocket_ConnectCompleted(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)

        If e.SocketError <> SocketError.Success Then
            OnUploadStringCompleted(New UploadStringCompletedEventArgs(Nothing, New SocketException(e.SocketError), False, Nothing))
            Return
        End If

        Dim carrier = DirectCast(e.UserToken, Tuple(Of Socket, Uri, Cookie, List(Of Byte)))
        Dim socket = carrier.Item1
        Dim uri = carrier.Item2
        Dim cookie = carrier.Item3

        Dim catched As Exception = Nothing

        Try
            Dim sendRequest As String

            sendRequest = "POST " & uri.ToString() & " HTTP/1.0" & vbCrLf
            sendRequest &= "Accept: application/x-ms-application, image/jpeg, application/xaml+xml, image/gif, image/pjpeg, application/x-ms-xbap, application/x-shockwave-flash, application/vnd.ms-excel, application/vnd.ms-powerpoint, application/msword, */*" & vbCrLf
            sendRequest &= "Accept-Language: ja-JP,en-US;q=0.5" & vbCrLf
            If UserAgent <> "" Then
                sendRequest &= "User-Agent: " & UserAgent & vbCrLf
            End If
            sendRequest &= "Accept-Encoding: identity" & vbCrLf
            sendRequest &= "Connection: close" & vbCrLf
            sendRequest &= "Host: " & uri.Host & vbCrLf
            If cookie IsNot Nothing Then
                sendRequest &= "Cookie: " & cookie.ToString() & ";" & vbCrLf
            End If

            sendRequest &= "Accept-Encoding: identity" & vbCrLf
            sendRequest &= "Connection: close" & vbCrLf
            sendRequest &= "Content-Type: application/x-www-form-urlencoded" & vbCrLf
            ' Content-Length is 0 and nothing follows the blank line, so the request carries no
            ' body; any data must be in the URI itself.
            sendRequest &= "Content-Length: 0" & vbCrLf

            sendRequest &= vbCrLf

            Dim sendBytes = Encoding.UTF8.GetBytes(sendRequest)

            Dim sendArg As New SocketAsyncEventArgs
            sendArg.SetBuffer(sendBytes, 0, sendBytes.Length)
            sendArg.UserToken = e.UserToken

            AddHandler sendArg.Completed, AddressOf PostSocket_SendCompleted

            If Not socket.SendAsync(sendArg) Then
                PostSocket_SendCompleted(socket, sendArg)
            End If

        Catch ex As Exception
            catched = ex
        End Try

        If catched IsNot Nothing Then
            OnUploadStringCompleted(New UploadStringCompletedEventArgs(Nothing, catched, False, False))
        End If

    End Sub

    Private Sub GetSocket_SendCompleted(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)

        ' With a VB upper bound of &H1000, the array holds 4097 bytes, and each receive can return
        ' up to that many.
        Dim receiveBuffer(&H1000) As Byte
        Dim receiveArg As New SocketAsyncEventArgs
        receiveArg.SetBuffer(receiveBuffer, 0, receiveBuffer.Length)
        receiveArg.UserToken = e.UserToken

        AddHandler receiveArg.Completed, AddressOf GetSocket_ReceiveCompleted

        ' Starts the receive loop; the same receiveArg and buffer are reused for every read of
        ' this response.
        ReceiveData(receiveArg, AddressOf GetSocket_ReceiveCompleted)

    End Sub

    ''' <summary>
    ''' Counterpart of GetSocket_SendCompleted for the POST chain.
    ''' </summary>
    Private Sub PostSocket_SendCompleted(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)

        Dim receiveBuffer(&H1000) As Byte
        Dim receiveArg As New SocketAsyncEventArgs
        receiveArg.SetBuffer(receiveBuffer, 0, receiveBuffer.Length)
        receiveArg.UserToken = e.UserToken

        AddHandler receiveArg.Completed, AddressOf PostSocket_ReceiveCompleted

        ReceiveData(receiveArg, AddressOf PostSocket_ReceiveCompleted)

    End Sub

    ''' <summary>
    ''' Runs after each read. Non-empty reads are appended and another read is started; a zero-byte
    ''' completion is taken as the end of the response, which the Connection: close request relies
    ''' on.
    ''' </summary>
    Private Sub GetSocket_ReceiveCompleted(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        '取り出す
        Dim waitReceiveData As List(Of Byte) = DirectCast(e.UserToken, Tuple(Of Socket, Uri, Cookie, List(Of Byte))).Item4

        If e.BytesTransferred > 0 Then

            ' Only the first BytesTransferred bytes of the shared buffer are copied, since the
            ' rest may still hold data from an earlier read.
            For i As Integer = 0 To e.BytesTransferred - 1
                waitReceiveData.Add(e.Buffer(i))
            Next

            ' Reuses e for the next read, so the loop continues until a read returns no bytes.
            ReceiveData(e, AddressOf GetSocket_ReceiveCompleted)

        Else
            Dim lastDataIndex As Integer
            ' Scans for the first CR LF CR LF. Example: "HTTP/1.0 200 OK" + CRLFCRLF + "abc" has
            ' the terminator at index 15, so lastDataIndex is 19 and the body is "abc". With fewer
            ' than four bytes the loop does not run and lastDataIndex stays 0.
            For i As Integer = 0 To waitReceiveData.ToArray().Length - 4
                If If(waitReceiveData(i) = 13 AndAlso
                      waitReceiveData(i + 1) = 10 AndAlso
                      waitReceiveData(i + 2) = 13 AndAlso
                      waitReceiveData(i + 3) = 10, 1, 0) = 1 Then
                    lastDataIndex = i + 4
                    Exit For
                End If
            Next

            ' Everything after the headers is decoded as UTF-8 exactly as received. Of the status
            ' line and headers, only the status code is examined.
            Dim body As String = Encoding.UTF8.GetString(waitReceiveData.ToArray(), lastDataIndex, waitReceiveData.Count() - lastDataIndex)

            ' Zero means no header terminator was found. This, and a status other than 2xx, is
            ' reported as a WebException.
            If IsSuccessResponse(waitReceiveData, lastDataIndex) Then
                OnDownloadStringCompleted(New DownloadStringCompletedEventArgs(body, Nothing, False, Nothing))
            Else
                OnDownloadStringCompleted(New DownloadStringCompletedEventArgs(Nothing, New WebException, False, Nothing))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same accumulate-then-parse logic as GetSocket_ReceiveCompleted, ending on
    ''' UploadStringCompleted.
    ''' </summary>
    Private Sub PostSocket_ReceiveCompleted(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        '取り出す
        Dim waitReceiveData As List(Of Byte) = DirectCast(e.UserToken, Tuple(Of Socket, Uri, Cookie, List(Of Byte))).Item4

        If e.BytesTransferred > 0 Then

            For i As Integer = 0 To e.BytesTransferred - 1
                waitReceiveData.Add(e.Buffer(i))
            Next

            ReceiveData(e, AddressOf PostSocket_ReceiveCompleted)

        Else
            Dim lastDataIndex As Integer
            For i As Integer = 0 To waitReceiveData.ToArray().Length - 4
                If If(waitReceiveData(i) = 13 AndAlso
                      waitReceiveData(i + 1) = 10 AndAlso
                      waitReceiveData(i + 2) = 13 AndAlso
                      waitReceiveData(i + 3) = 10, 1, 0) = 1 Then
                    lastDataIndex = i + 4
                    Exit For
                End If
            Next

            ' As in the GET handler, the body is everything after the headers, decoded as UTF-8.
            Dim body As String = Encoding.UTF8.GetString(waitReceiveData.ToArray(), lastDataIndex, waitReceiveData.Count() - lastDataIndex)

            ' A missing header terminator or a non-2xx status yields a bare WebException with no
            ' response details.
            If IsSuccessResponse(waitReceiveData, lastDataIndex) Then
                OnUploadStringCompleted(New UploadStringCompletedEventArgs(body, Nothing, False, Nothing))
            Else
                OnUploadStringCompleted(New UploadStringCompletedEventArgs(Nothing, New WebException, False, Nothing))
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when the headers, the first headerLength bytes, were found (headerLength above zero) and
    ''' their status line has a 2xx code.
    ''' </summary>
    Private Shared Function IsSuccessResponse(ByVal received As List(Of Byte), ByVal headerLength As Integer) As Boolean
        ' In Like, # matches one digit and * matches the rest. For example, "HTTP/1.1 200 OK…"
        ' matches, while "HTTP/1.1 404 Not Found" and "HTTP/2 200" do not. The headers are decoded
        ' as ASCII, which is enough for the status line.
        Return headerLength > 0 AndAlso Encoding.ASCII.GetString(received.ToArray(), 0, headerLength) Like "HTTP/#.# 2*"
    End Function

    ''' <summary>
    ''' Issues one receive on the tuple's socket. When ReceiveAsync completes synchronously,
    ''' Completed is not raised, so receiveCompleted is called directly to keep the loop going.
    ''' </summary>
    Private Sub ReceiveData(ByVal e As SocketAsyncEventArgs, ByVal receiveCompleted As EventHandler(Of SocketAsyncEventArgs))

        Dim socket = DirectCast(e.UserToken, Tuple(Of Socket, Uri, Cookie, List(Of Byte))).Item1

        If Not socket.ReceiveAsync(e) Then
            receiveCompleted(socket, e)
        End If

    End Sub

#End Region

End Class

''' <summary>
''' Completion data for UploadStringCompleted, which carries the response body or the failure from
''' the base class.
''' </summary>
Public Class UploadStringCompletedEventArgs
    Inherits AsyncCompletedEventArgs

    Public Sub New(ByVal result As String, ByVal [error] As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New([error], cancelled, userState)

        Me._Result = result
    End Sub

    Private _Result As String
    Public ReadOnly Property Result As String
        Get
            ' Throws when the operation failed or was cancelled, so Error must be checked before
            ' Result is read on a failed request.
            RaiseExceptionIfNecessary()

            Return Me._Result
        End Get
    End Property

End Class
End Namespace
