' Listens to the alert server for programs going live and raises events for each one. Connect
' fetches AlertInfo on the caller's thread, marks the client connected, and starts a background
' reader. The reader sends a thread request, then reads null-terminated messages byte by byte. It
' passes each chat message to ParseComment, which raises LiveProgramPreviewStart with the parsed
' program. Unless a handler marks it handled, ParseComment then looks up stream details and raises
' LiveProgramStarted. All these events run on the reader thread, and the reader calls Close when
' it stops.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Evletra.NicoVideo.LiveStreaming

Namespace LiveStreaming
Public Class LiveAlertClient
    Implements IDisposable

#Region "Constants"

    ''' <summary>
    ''' The trailing null character ends the request, just as it ends each message the server sends.
    ''' </summary>
    Private Const ThreadFormat As String = "<thread thread=""{0}"" version=""20061206"" res_from=""{1}"" />" & vbNullChar

#End Region

#Region "Fields"

    Private Client As TcpClient
    Private NetworkStream As NetworkStream
    ''' <summary>
    ''' Holds the negated count from Connect; it is sent as res_from.
    ''' </summary>
    Private InitialReadCount As Integer
    Private AlertInfo As AlertInfo
    Private _Connected As Boolean

#End Region

#Region "Constructors"


#End Region

#Region "Properties"

    Public ReadOnly Property Connected As Boolean
        Get
            Return Me._Connected
        End Get
    End Property

#End Region

#Region "Events"

    Public Event LiveProgramStarted As EventHandler(Of LiveProgramStartedEventArgs)

    Protected Sub OnLiveProgramStarted(ByVal e As LiveProgramStartedEventArgs)

        RaiseEvent LiveProgramStarted(Me, e)

    End Sub

    Public Event LiveProgramPreviewStart As EventHandler(Of PreviewLiveProgramStartEventArgs)

    Protected Sub OnLiveProgramPreviewStart(ByVal e As PreviewLiveProgramStartEventArgs)

        RaiseEvent LiveProgramPreviewStart(Me, e)

    End Sub

    Public Event ConnectedChanged As EventHandler(Of EventArgs)

    Protected Sub OnConnectedChanged(ByVal e As EventArgs)

        RaiseEvent ConnectedChanged(Me, e)

    End Sub

    Public Event ConnectCompleted As EventHandler(Of AsyncCompletedEventArgs)

    Protected Sub OnConnectCompleted(ByVal e As AsyncCompletedEventArgs)

        RaiseEvent ConnectCompleted(Me, e)

    End Sub

#End Region

#Region "Methods"

    'シークエンス
    Public Sub Connect()

        Me.Connect(1)

    End Sub

    ''' <summary>
    ''' The range 0 to 200 is checked before anything else, and the count is negated: Connect(5)
    ''' sends res_from -5, and Connect() sends -1.
    ''' </summary>
    Public Sub Connect(ByVal initialReadCount As Integer)

        If (initialReadCount < 0) OrElse (initialReadCount > 200) Then

            Throw New ArgumentOutOfRangeException("initialReadCount")

        End If

        ' A second reader would take over the fields of the first, so a connection is closed
        ' before the next one.
        If Me._Connected Then

            Throw New InvalidOperationException()

        End If

        Me.InitialReadCount = -initialReadCount

        Me.AlertInfo = New AlertInfo
        ' Runs synchronously; if it throws, Connect fails before Connected changes or any thread
        ' starts.
        Me.AlertInfo.Fill()
        Dim communicationThread As New Threading.Thread(AddressOf Me.DoAlertProcedure)
        communicationThread.Name = "NicoLiveCommentServer thread"
        ' A background thread, so an open connection does not keep the process alive.
        communicationThread.IsBackground = True
        ' Set before the reader starts, so a reader that ends at once finds it True and its Close
        ' sets it back to False.
        If Me._Connected = False Then

            Me._Connected = True
            Me.OnConnectedChanged(EventArgs.Empty)

        End If
        communicationThread.Start()

    End Sub

    ''' <summary>
    ''' Runs Connect on a worker thread, then raises ConnectCompleted there, with the exception
    ''' that Connect threw, if any, as Error.
    ''' </summary>
    Public Sub ConnectAsync(ByVal initialReadCount As Integer)

        Dim connectThread As New Threading.Thread(
            Sub()
                Dim [error] As Exception = Nothing
                Try
                    Me.Connect(initialReadCount)
                Catch ex As Exception
                    [error] = ex
                End Try
                Me.OnConnectCompleted(New AsyncCompletedEventArgs([error], False, Nothing))
            End Sub)
        connectThread.Start()

    End Sub

    ''' <summary>
    ''' Connected is cleared and ConnectedChanged raised before the socket closes, and only on a
    ''' True-to-False change, so the reader's own Close after the owner's Close raises nothing.
    ''' Closing the stream from another thread makes the reader's pending ReadByte throw, which ends
    ''' the reader.
    ''' </summary>
    Public Sub Close()

        If Me._Connected Then

            Me._Connected = False
            Me.OnConnectedChanged(EventArgs.Empty)

        End If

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

    End Sub

    ''' <summary>
    ''' Any failure while connecting or writing is swallowed here; the Finally still runs Close, so
    ''' ConnectedChanged reports the end.
    ''' </summary>
    Private Sub DoAlertProcedure()

        Try

            Dim connectString As String = String.Format(ThreadFormat, Me.AlertInfo.MediaServer.Thread, Me.InitialReadCount)

            Me.Client = New TcpClient(Me.AlertInfo.MediaServer.Address, Me.AlertInfo.MediaServer.Port)
            Me.NetworkStream = Me.Client.GetStream()
            Dim buffer As Byte() = Encoding.UTF8.GetBytes(connectString)
            Me.NetworkStream.Write(buffer, 0, buffer.Length)
            Me.NetworkStream.Flush()

            Using data As New MemoryStream

                Do

                    ' ReadByte returns -1 at the end of the stream; a null byte ends the message
                    ' in progress.
                    Dim readByte As Integer = -1
                    Try

                        readByte = Me.NetworkStream.ReadByte()

                    Catch ex As Exception

                        Exit Sub

                    End Try

                    If readByte = 0 Then

                        data.Position = 0
                        ' A message that is not well-formed XML, or whose parsing throws, is
                        ' dropped without stopping the loop.
                        Try

                            Dim line As String = Encoding.UTF8.GetString(data.ToArray())
                            If line.StartsWith("<chat") Then

                                Me.ParseComment(XDocument.Parse(line))

                            End If
                        Catch ex As Exception

                        End Try
                        ' Empties the buffer for the next message.
                        data.SetLength(0)

                    ElseIf readByte = -1 Then

                        Exit Sub

                    Else

                        data.WriteByte(Convert.ToByte(readByte))

                    End If

                Loop

            End Using

        Catch ex As Exception

        Finally

            Me.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Reads the chat element's text as comma-separated fields: program, station, caster. For
    ''' 12345,co678,901 the program Id becomes lv12345 because a digits-only field gets the lv
    ''' prefix; the station is co678 and the caster is 901. With fewer than three fields, no events
    ''' are raised.
    ''' </summary>
    Private Sub ParseComment(ByVal document As XDocument)

        Dim ns As XNamespace = XNamespace.Get("")

        Dim previewArgs As PreviewLiveProgramStartEventArgs
        Dim program As LiveProgram = Nothing
        Dim stationId As Id = Nothing
        Try

            Dim infoString As String = document.Elements(ns.GetName("chat")).Value
            Dim info() As String = infoString.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            If info.Length < 3 Then Exit Sub
            stationId = New Id(info(1))
            program = New LiveProgram(If(Text.RegularExpressions.Regex.IsMatch(info(0), "^\d+$"), New Id("lv" & info(0)), New Id(info(0))))
            program.Caster = New User(New Id(info(2)))

            Select Case stationId.Prefix
                Case "co"
                    program.ChannelCommunity = New ChannelCommunity(stationId)
                Case "ch"
                    program.ChannelCommunity = New ChannelCommunity(stationId)
            End Select
            previewArgs = New PreviewLiveProgramStartEventArgs(program)
            ' An exception thrown by a preview handler is caught below, so the event is raised a
            ' second time carrying that error.
            Me.OnLiveProgramPreviewStart(previewArgs)

        Catch ex As Exception

            previewArgs = New PreviewLiveProgramStartEventArgs(program, ex)
            Me.OnLiveProgramPreviewStart(previewArgs)

        End Try

        ' If parsing failed before the program was built, program is Nothing and the lookup below
        ' fails, so LiveProgramStarted reports Nothing together with that error.
        If previewArgs.Handled Then

            Exit Sub

        End If

        Try

            Dim streamInfo As StreamInfo = Nothing
            Try
                streamInfo = New StreamInfo(program.Id)
            Catch ex As NicoVideoException
                ' A member-only program is reported as started without a title, description or
                ' station details.
                If ex.ErrorCode = "not_permitted" Then
                    program.IsMemberOnly = True
                    Me.OnLiveProgramStarted(New LiveProgramStartedEventArgs(program))
                    Exit Sub
                Else
                    Throw ex
                End If

            End Try

            program.Title = streamInfo.Title
            program.Description = streamInfo.Description

            ' Both prefixes fill the same ChannelCommunity; a station with any other prefix has
            ' none, and nothing is filled.
            Select Case stationId.Prefix
                Case "co"
                    Dim c As ChannelCommunity = program.ChannelCommunity
                    c.Name = streamInfo.StationName
                    c.IconUri = streamInfo.StationIconUri
                Case "ch"
                    Dim c As ChannelCommunity = program.ChannelCommunity
                    c.Name = streamInfo.StationName
                    c.IconUri = streamInfo.StationIconUri

            End Select

            Me.OnLiveProgramStarted(New LiveProgramStartedEventArgs(program))

        Catch ex As Exception

            ' Also reached when a LiveProgramStarted handler throws, so that event is then raised
            ' again with the error.
            Me.OnLiveProgramStarted(New LiveProgramStartedEventArgs(program, ex))

        End Try

    End Sub

#Region "IDisposable Support"
    '重複する呼び出しを検出するには

    Private disposedValue As Boolean ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposedValue Then

            If disposing Then

                Me.Close()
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

#End Region

End Class
End Namespace
