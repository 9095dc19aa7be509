' Receives the chat comments of one live broadcast over a TCP connection. The first Receive
' fetches the player status and starts a reader thread. That thread connects to the comment
' server, splits its byte stream at null bytes, queues each chat message under CommentsLock, and
' signals WaitHandle after every message. Receive blocks on that signal while the queue is empty.
' With AutoReceiving on, queued comments are also pushed out through ReceiveCompleted. Both the
' owner and the reader call Close, the reader when it stops.
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Thread
Imports System.Net
Imports System.Threading
Imports System.Net.WebSockets
Imports Alsario.NicoVideo.LiveStreaming
Imports System.Globalization

Namespace LiveStreaming
Public Class LiveCommentClient
    Inherits LiveClientBase
    Implements IDisposable

#Region "Constants"

    Private Const ThreadFormat As String = "<thread thread=""{0}"" version=""20061206"" res_from=""{1}"" />"
    Private Const PostKeyUrlFormat As String = "http://watch.live.nicovideo.jp/api/getpostkey?thread={0}&block_no={1}"

#End Region

#Region "Fields"

    ''' <summary>
    ''' Set by DoConnectionSequence before the reader starts; the reader takes the server address,
    ''' port and thread from it.
    ''' </summary>
    Private PlayerStatus As PlayerStatus
    Private PublishStatus As PublishStatus
    Private Client As TcpClient
    Private NetworkStream As NetworkStream
    ''' <summary>
    ''' Auto-reset: each Set releases one waiting Receive, or stays signalled until the next
    ''' WaitOne.
    ''' </summary>
    Private WaitHandle As New AutoResetEvent(False)
    Private Comments As New Queue(Of Comment)
    ''' <summary>
    ''' Guards Comments between the reader thread and callers; by default it does not allow
    ''' recursion.
    ''' </summary>
    Private CommentsLock As New ReaderWriterLockSlim
    ''' <summary>
    ''' Cleared only by Close; Receive reconnects whenever it finds it False, including after Close.
    ''' </summary>
    Private _Connected As Boolean
    Private _AutoReceiving As Boolean

#End Region

#Region "Constructors"

    Public Sub New(ByVal id As Id, ByVal cookie As Net.Cookie)

        MyBase.New(id, cookie)

    End Sub


#End Region

#Region "Properties"

    Public ReadOnly Property Connected As Boolean
        Get
            Return Me._Connected
        End Get
    End Property

    ''' <summary>
    ''' Turning this on while connected delivers every queued comment through ReceiveCompleted at
    ''' once, on the caller's thread. While it is on, the reader thread delivers each later comment
    ''' as it arrives.
    ''' </summary>
    Public Property AutoReceiving As Boolean
        Get
            Return Me._AutoReceiving
        End Get
        Set(ByVal value As Boolean)
            Me._AutoReceiving = value
            If value AndAlso Me.Connected Then

                Me.RaiseReceiveCompleted()

            End If
        End Set
    End Property

#End Region

#Region "Methods"

    Public Event ConnectedChanged As EventHandler(Of EventArgs)

    Protected Sub OnConnectedChanged(ByVal e As EventArgs)
        RaiseEvent ConnectedChanged(Me, e)
    End Sub

    Public Event GetPlayerStatusCompleted As EventHandler(Of GetPlayerStatusCompletedEventArgs)

    Protected Sub OnGetPlayerStatusCompleted(ByVal e As GetPlayerStatusCompletedEventArgs)
        RaiseEvent GetPlayerStatusCompleted(Me, e)
    End Sub

    Public Event GetPublishStatusCompleted As EventHandler(Of GetPublishStatusCompletedEventArgs)

    Protected Sub OnGetPublishStatusCompleted(ByVal e As GetPublishStatusCompletedEventArgs)
        RaiseEvent GetPublishStatusCompleted(Me, e)
    End Sub

    Public Event ReceiveCompleted As EventHandler(Of ReceiveCompletedEventArgs)

    Protected Sub OnReceiveCompleted(ByVal e As ReceiveCompletedEventArgs)
        RaiseEvent ReceiveCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' Runs on the caller's thread, so a failing status fetch throws from Receive before any thread
    ''' starts. Connected turns True once the reader starts, before its TCP connection exists.
    ''' </summary>
    Private Sub DoConnectionSequence()

        '放送情報取得
        Me.PlayerStatus = Me.GetPlayerStatus()
        Dim readerThread As New System.Threading.Thread(AddressOf Me.ReceiveComments)
        readerThread.Name = "CommentGettingProcedure"
        readerThread.Start()
        Me._Connected = True
        Me.OnConnectedChanged(EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' Each resource is closed in its own Try, so a failing stream still lets the client close.
    ''' ConnectedChanged fires only on a True-to-False change, so the second of two calls raises
    ''' nothing.
    ''' </summary>
    Public Sub Close()

        Try

            If Me.NetworkStream IsNot Nothing Then

                Me.NetworkStream.Close()

            End If

        Catch ex As Exception

        Finally

            Me.NetworkStream = Nothing

        End Try

        Try

            If Me.Client IsNot Nothing Then

                Me.Client.Close()

            End If

        Catch ex As Exception

        Finally

            Me.Client = Nothing

        End Try

        If Me._Connected Then

            Me._Connected = False
            Me.OnConnectedChanged(EventArgs.Empty)

        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing when the wait ends on an empty queue: either the reader stopped, or the
    ''' signal came from a message that queued nothing.
    ''' </summary>
    Public Function Receive() As Comment

        If Me._Connected = False Then

            Me.DoConnectionSequence()

        End If

        '通常は、以下はFalseを返す
        Me.CommentsLock.EnterReadLock()
        Dim CommentCount As Integer = Me.Comments.Count
        Me.CommentsLock.ExitReadLock()
        ' The lock is released before waiting, because waiting while holding it would keep the
        ' reader from enqueueing.
        If CommentCount = 0 Then

            Me.WaitHandle.WaitOne()

        End If

        Dim c As Comment
        Me.CommentsLock.EnterWriteLock()
        ' Checked again because the queue may have been drained since the wait.
        c = If(Me.Comments.Count > 0, Me.Comments.Dequeue(), Nothing)
        Me.CommentsLock.ExitWriteLock()
        Return c

    End Function

    Public Function ReceiveNext() As Boolean

        Me.CommentsLock.EnterReadLock()
        Dim CommentCount As Integer = Me.Comments.Count
        Me.CommentsLock.ExitReadLock()
        Return CommentCount > 0

    End Function

    Private Sub RaiseReceiveCompleted()

        ' Comments that the reader queues while this loop runs are delivered in the same loop.
        Do While Me.ReceiveNext()

            Me.CommentsLock.EnterWriteLock()
            ' The handler runs while the write lock is held, so it must not call Receive or
            ' ReceiveNext, which take the lock again. The reader thread and the AutoReceiving
            ' setter may both drain, so the count is read again under the lock.
            If Me.Comments.Count > 0 Then Me.OnReceiveCompleted(New ReceiveCompletedEventArgs(Me.Comments.Dequeue(), Nothing, False, Nothing))
            Me.CommentsLock.ExitWriteLock()

        Loop


    End Sub

    ''' <summary>
    ''' Body of the reader thread; it ends at the end of the stream, on a failed read, or after the
    ''' disconnect chat.
    ''' </summary>
    Private Sub ReceiveComments()

        Try
            Me.Client = New TcpClient(Me.PlayerStatus.MediaServer.Address, Me.PlayerStatus.MediaServer.Port)
        Catch ex As SocketException
            ' An unreachable comment server ends the reader as a closed stream does below.
            Me.Close()
            Me.WaitHandle.Set()
            Return
        End Try
        Me.NetworkStream = Me.Client.GetStream()

        Dim connectString As String
        ' The request is one XML element ended by a null byte, the same delimiter the server uses;
        ' -100 is sent as res_from.
        connectString = String.Format(CultureInfo.InvariantCulture, ThreadFormat, Me.PlayerStatus.MediaServer.Thread, -100) & vbNullChar
        Dim buffer As Byte() = Encoding.UTF8.GetBytes(connectString)
        Me.NetworkStream.Write(buffer, 0, buffer.Length)
        Me.NetworkStream.Flush()
        ' Holds the message in progress across reads, since one message may span several 4096-byte
        ' chunks.
        Dim EndlessStream As New List(Of Byte)

        Dim receivedBytes As Byte()
        Dim readByteCount As Integer
        Dim receivedByteId As Integer
        Dim receivedCommentText As String
        Dim cmt As ChatComment

        Do
            receivedBytes = New Byte(4095) {}
            Try
                readByteCount = Me.NetworkStream.Read(receivedBytes, 0, receivedBytes.Length)
            Catch ex As Exception
                ' Close or Dispose closed the stream (or cleared it), or the server dropped the
                ' connection: reading ends as at the end of the stream.
                readByteCount = 0
            End Try
            If readByteCount <= 0 Then

                Exit Do

            End If
            For receivedByteId = 0 To readByteCount - 1

                If receivedBytes(receivedByteId) <> 0 Then

                    EndlessStream.Add(receivedBytes(receivedByteId))

                Else

                    ' Decoding whole messages keeps multi-byte UTF-8 characters intact when they
                    ' straddle chunk boundaries.
                    receivedCommentText = Encoding.UTF8.GetString(EndlessStream.ToArray)
                    EndlessStream.Clear()
                    Try

                        Me.CommentsLock.EnterWriteLock()
                        ' Other messages are discarded, yet the Finally below still sets
                        ' WaitHandle.
                        If receivedCommentText.StartsWith("<chat ") Then

                            cmt = New ChatComment(receivedCommentText)
                            Me.Comments.Enqueue(cmt)
                            ' The disconnect chat is queued first; Exit Do still runs the Finally,
                            ' which releases the lock and signals.
                            If (cmt.Text = "/disconnect") AndAlso (cmt.Premium = 2) Then

                                Exit Do

                            End If

                        End If

                    Finally

                        Me.CommentsLock.ExitWriteLock()
                        WaitHandle.Set()
                        ' Called after the write lock is released, since RaiseReceiveCompleted
                        ' takes the same lock again.
                        If Me._AutoReceiving Then Me.RaiseReceiveCompleted()

                    End Try

                End If

            Next

        Loop

        ' Reached at end of stream, after a disconnect chat, or when the read fails.
        Me.Close()
        Try
            ' Wakes a Receive that waits for a comment that will not come, so it returns Nothing.
            Me.WaitHandle.Set()
        Catch ex As ObjectDisposedException
            ' Dispose has already closed the handle.
        End Try

    End Sub

#Region "IDisposable Support"

    Private disposedValue As Boolean ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        ' Close runs first so the reader's pending read fails and the reader winds down; its final
        ' Set allows for the handle closed here.
        If Not Me.disposedValue Then

            If disposing Then

                Me.Close()
                Me.CommentsLock.Dispose()
                Me.WaitHandle.Close()

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。

    Public Sub Dispose() Implements IDisposable.Dispose

        '解放時に、このコードを変更しないでください。上の Dispose(ByVal disposing As Boolean) にクリーンアップ コードを記述します。

        Me.Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

#End Region

    ''' <summary>
    ''' Each call fetches a new status for LiveId with the client's cookie.
    ''' </summary>
    Public Function GetPlayerStatus() As PlayerStatus

        Dim p As New PlayerStatus(Me.LiveId, Me.Cookie)
        p.Fill()
        Return p

    End Function

    Public Sub GetPlayerStatusAsync()

        Throw New NotSupportedException

    End Sub

    Public Function GetPublishStatus() As PublishStatus

        Dim p As New PublishStatus(Me.LiveId, Me.Cookie)
        p.Fill()
        Return p

    End Function

    Public Sub GetPublishStatusAsync()

        Throw New NotSupportedException

    End Sub

#End Region


End Class
End Namespace
