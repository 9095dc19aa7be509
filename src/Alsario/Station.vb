' A station watched for alerts, classed as community or channel by its Id prefix, with
' change-notifying properties for binding. Its icon is read lazily from a shared cache folder as
' Id.jpg. A missing file, or one older than 30 minutes, starts an asynchronous WebClient download;
' its completion loads the new file into the cached icon and raises a change for Icon so bindings
' reload. Nothing is loaded or downloaded until NeedDisplay is set. Dispose cancels and releases a
' download still in flight.
Imports System.IO
Imports System.Net
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.ComponentModel

Public Enum StationType
    Channel
    Community
    None
End Enum

Public Class Station
    Inherits AlertTarget
    Implements IDisposable

    Private _id As String = ""
    Public Property Id() As String
        Get
            Return _id
        End Get
        Set(ByVal value As String)
            _id = value
            OnPropertyChanged("Id")
        End Set
    End Property

    Public ReadOnly Property Type() As StationType
        Get
            ' StartsWith is case-sensitive: "co12" is a community, while "CO12" or an empty Id
            ' falls to None.
            If Id.StartsWith("co") Then
                Return StationType.Community
            End If

            If Id.StartsWith("ch") Then
                Return StationType.Channel
            End If

            Return StationType.None
        End Get
    End Property

    Private _isOnAir As Boolean
    Public Property IsOnAir() As Boolean
        Get
            Return _isOnAir
        End Get
        Set(ByVal value As Boolean)
            _isOnAir = value
            OnPropertyChanged("IsOnAir")
        End Set
    End Property

    Private _recentAirdate As Date
    Public Property RecentAirdate() As Date
        Get
            Return _recentAirdate
        End Get
        Set(ByVal value As Date)
            _recentAirdate = value
            OnPropertyChanged("RecentAirdate")
        End Set
    End Property

    Private _recentTitle As String = ""
    Public Property RecentTitle() As String
        Get
            Return _recentTitle
        End Get
        Set(ByVal value As String)
            _recentTitle = value
            OnPropertyChanged("RecentTitle")
        End Set
    End Property

    Private _name As String = ""
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Public ReadOnly Property Uri() As Uri
        Get
            ' Only channels use the channel format; communities and None both get the community
            ' format, with the Id as {0}.
            Select Case Type
                Case StationType.Channel
                    Return New Uri(String.Format(My.Settings.ChannelUriFormat, Id))
                Case Else
                    Return New Uri(String.Format(My.Settings.CommunityUriFormat, Id))
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Set without a change notice, so bindings see a new value only when they next read it.
    ''' </summary>
    Private _IconUri As Uri
    Public Property IconUri() As Uri
        Get
            Return _IconUri
        End Get
        Set(ByVal value As Uri)
            _IconUri = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the folder of the entry executable.
    ''' </summary>
    Private Shared _cachePath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location)
    ' キャッシュの保存先フォルダ
    Public Shared ReadOnly Property CachePath() As String
        Get
            Return _cachePath
        End Get
    End Property

    ' キャッシュの保存先フォルダを変更します。
    Public Shared Sub SetCachePath(ByVal path As String)
        ' An IOException while creating the folder keeps the old path, and other exceptions
        ' propagate to the caller. An existing folder is accepted.
        Try
            My.Computer.FileSystem.CreateDirectory(path)
        Catch ex As IOException
            Return
        End Try
        _cachePath = path
    End Sub

    ' キャッシュの保存先
    Private ReadOnly Property CachedIconPath() As String
        Get
            ' Stations with the same Id share one cache file.
            Return Path.Combine(CachePath, Id & ".jpg")
        End Get
    End Property

    ' WebClientのインスタンス
    Private WithEvents WebClient As WebClient
    Public Property NeedDisplay() As Boolean
        Get
            Return _NeedDisplay
        End Get
        Set(ByVal value As Boolean)
            _NeedDisplay = value
            ' Raises Icon rather than NeedDisplay, so bindings re-read the icon once it is allowed
            ' to load.
            OnPropertyChanged("Icon")
        End Set
    End Property
    Private _NeedDisplay As Boolean

    Private ReadOnly Property CachedIcon() As BitmapImage
        Get
            ' Until NeedDisplay is set, nothing is read or fetched, so stations that are never
            ' shown cause no downloads.
            If (Not NeedDisplay) Then
                Return Nothing
            End If
            Dim ico As BitmapImage = Nothing
            ' キャッシュから読み込まれるアイコンをセット
            If File.Exists(CachedIconPath) Then
                Dim fileInfo As New FileInfo(CachedIconPath)
                Try
                    ico = New BitmapImage(New Uri(CachedIconPath))

                    ' ちょっと古いなら更新
                    If (fileInfo.LastWriteTime.AddMinutes(30) < Now) Then
                        DownloadIconAsync()
                    End If
                Catch ex As FileNotFoundException
                    ' BitmapImageの読み込み中にキャッシュが上書きされると例外が発生するが握り潰す
                Catch ex As Exception
                    ' BitmapImageの読み込みで例外が発生した場合、キャッシュから読み込めなければ例外も握りつぶす
                End Try
            Else
                ' With no cached file, the download starts and the code falls through to the
                ' placeholder.
                DownloadIconAsync()
            End If

            ' アイコンが読み込めなければデフォルトが設定済み
            If ico Is Nothing Then Return NoImageIcon

            Return ico
        End Get
    End Property

    ' 非同期でアイコンを取得します。
    Private Sub DownloadIconAsync()
        Dim downloadUri As Uri
        Select Case Type
            Case StationType.Channel
                ' Invariant culture keeps the Id formatting independent of the user's locale.
                downloadUri = New Uri(String.Format(Globalization.CultureInfo.InvariantCulture, My.Settings.ChannelIconUriFormat, Id))
            Case Else
                downloadUri = New Uri(String.Format(Globalization.CultureInfo.InvariantCulture, My.Settings.CommunityIconUriFormat, Id))
        End Select
        WebClient = New WebClient()
        WebClient.DownloadFileAsync(downloadUri, CachedIconPath)
    End Sub

    ' キャッシュから読み込まれるアイコン
    Public ReadOnly Property Icon() As ImageSource
        Get
            ' Caches the first non-Nothing result, including the placeholder, so a missing icon
            ' does not retry on every read; the download handler later replaces _icon. A Nothing
            ' result while NeedDisplay is False is not cached, so the icon loads once NeedDisplay
            ' is set.
            If _icon Is Nothing Then
                _icon = CachedIcon
            End If
            Return _icon
        End Get
    End Property
    Private _icon As BitmapImage

    ' 表示するアイコンが存在しない場合に表示するアイコン
    Private Shared ReadOnly Property NoImageIcon() As BitmapImage
        Get
            If _noImageIcon Is Nothing Then
                ' Pack URI to the noimage.jpg resource in the NamaAlert assembly, loaded once and
                ' shared by all stations.
                Dim noImageUri As New Uri("pack://application:,,,/NamaAlert;component/noimage.jpg")
                _noImageIcon = New BitmapImage(noImageUri)
            End If
            Return _noImageIcon
        End Get
    End Property
    Private Shared _noImageIcon As BitmapImage

    ' 非同期アイコン取得終了イベント
    Private Sub WebClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs) Handles WebClient.DownloadFileCompleted
        ' The client is released before the cancellation check, so every completion frees it.
        WebClient.Dispose()
        WebClient = Nothing

        If e.Cancelled Then Return

        Try
            If File.Exists(CachedIconPath) Then
                Dim fileInfo As New FileInfo(CachedIconPath)

                ' エラーで保存したファイルを消す
                If fileInfo.Length = 0 Then
                    Try
                        File.Delete(CachedIconPath)
                    Catch ex As DirectoryNotFoundException
                    Catch ex As IOException
                    Catch ex As UnauthorizedAccessException
                    End Try
                Else
                    Try
                        _icon = New BitmapImage(New Uri(CachedIconPath))
                        ' Replaces the cached icon and raises the change, so bound images switch
                        ' from the placeholder to the downloaded file.
                        OnPropertyChanged("Icon")
                    Catch ex As FileNotFoundException
                        ' BitmapImageの読み込み中にキャッシュが上書きされると例外が発生するが握り潰す
                    Catch ex As Exception
                        ' BitmapImageの読み込みで例外が発生した場合、キャッシュから読み込めなければ例外も握りつぶす
                    End Try
                End If

            End If
        Catch ex As Exception
            ' ごちゃごちゃしたので例外握りつぶす
        End Try
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Cancels a running download before disposing the client; once disposedValue is set, later
        ' calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    If WebClient IsNot Nothing Then
                        If WebClient.IsBusy Then
                            WebClient.CancelAsync()
                        End If

                        WebClient.Dispose()
                    End If
                Catch ex As Exception
                    ' 握りつぶす
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に入力します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
