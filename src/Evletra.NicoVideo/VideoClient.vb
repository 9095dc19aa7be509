' Fetches a video's thumbnail-info XML by Id and copies its fields into Info. The Id constructor
' creates Info, then Fill downloads the document and hands it to the parsing overload, so
' CreateVideoInfo only needs to construct a client and read Info. Bad XML, a non-OK status and
' field conversion errors all surface as NicoVideoException.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Globalization

''' <summary>
''' 動画の情報などを取得するクライアントです。
''' </summary>
Public Class VideoClient
    Inherits IdClientBase

    Private Const VideoInfoUrlFormat As String = "http://ext.nicovideo.jp/api/getthumbinfo/{0}"

    Public ReadOnly Property Info As VideoInfo


    ''' <summary>
    ''' <see cref="VideoClient"/>クラスの新しいインスタンスを初期化します。
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' <see cref="VideoClient"/>クラスの新しいインスタンスを初期化します。
    ''' </summary>
    ''' <param name="videoId">動画を識別する<see cref="Id"/>。</param>
    Public Sub New(ByVal videoId As Id)
        MyBase.New(videoId)
        ' Info must exist before Fill runs, because Fill writes each parsed field into it.
        _Info = New VideoInfo(videoId)
        Fill()
    End Sub

    Public Sub Connect(ByVal videoId As Id)
    End Sub

    Public Sub Connect()
    End Sub

    Public Shared Function CreateVideoInfo(ByVal videoId As Id) As VideoInfo
        Using client As New VideoClient(videoId)
            Return client.Info
        End Using
    End Function

    Private Sub Fill()
        Dim xmlDocumentText As String = GetContent(New Uri(String.Format(CultureInfo.InvariantCulture, VideoInfoUrlFormat, Id)))
        Fill(xmlDocumentText)
    End Sub

    Private Sub Fill(ByVal xmlDocumentText As String)
        Dim xDocument As XDocument = Nothing
        Try
            xDocument = XDocument.Parse(xmlDocumentText)
        Catch ex As XmlException
            ' Malformed XML is wrapped with no message, and the XmlException is kept as the inner
            ' exception.
            Throw New NicoVideoException(Nothing, ex)
        End Try

        ' The status check ignores case, so "ok" passes too. Any other status puts the reply's
        ' error code and description into the exception.
        If xDocument.<nicovideo_thumb_response>.@status.ToUpperInvariant() <> "OK" Then
            Throw New NicoVideoException(xDocument.<nicovideo_thumb_response>.@status, _
                                         xDocument.<nicovideo_thumb_response>.<error>.<code>.Value, _
                                         xDocument.<nicovideo_thumb_response>.<error>.<description>.Value, _
                                         Nothing)
        End If

        Try
            _Info.Title = xDocument.<nicovideo_thumb_response>.<thumb>.<title>.Value
            _Info.Description = xDocument.<nicovideo_thumb_response>.<thumb>.<description>.Value
            _Info.ThumbnailUri = New Uri(xDocument.<nicovideo_thumb_response>.<thumb>.<thumbnail_url>.Value)
            Dim lengthText As String = xDocument.<nicovideo_thumb_response>.<thumb>.<length>.Value()
            ' The length text is minutes:seconds, e.g. "3:45" gives colonIndex 1, minutes "3" and
            ' seconds "45", hence 3 min 45 s. A text without a colon makes Substring throw, which
            ' the Catch below wraps.
            Dim colonIndex As Integer = lengthText.IndexOf(":")
            Dim minutes As String = lengthText.Substring(0, colonIndex)
            Dim seconds As String = lengthText.Substring(colonIndex + 1)
            _Info.Duration = New TimeSpan(0, Convert.ToInt32(minutes), Convert.ToInt32(seconds))

            ' A count that fails to parse leaves its property at 0 rather than stopping the fill.
            With xDocument.<nicovideo_thumb_response>.<thumb>
                If Not Int32.TryParse(.<view_counter>.Value, _Info.ViewCount) Then
                End If

                If Not Int32.TryParse(.<comment_num>.Value, _Info.CommentCount) Then
                End If

                If Not Int32.TryParse(.<mylist_counter>.Value, _Info.MyListCount) Then
                End If
            End With
        Catch ex As Exception
            Throw New NicoVideoException(xDocument.<nicovideo_thumb_response>.@status, Nothing, Nothing, ex)
        End Try
    End Sub

End Class
