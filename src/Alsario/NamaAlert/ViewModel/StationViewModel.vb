' Wraps a Model.Station for WPF binding, passing its fields through and tracking user edits in
' IsChanged. RefreshAlertManners builds one AlertMannerViewModel per enabled alert-capable plugin,
' and the collection's CollectionChanged handler subscribes to each entry so that any entry change
' sets IsChanged. ToModel then writes the enabled plugin GUIDs back into the model. Icon lazily
' loads a JPEG cached under the shared CachePath, named after the station Id, and starts a
' background WebClient download when that file is missing or stale. The download's completion
' handler swaps in the new image, and Dispose cancels a pending download.
Imports Alsario.NamaAlert.Extension
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net
Imports System.ComponentModel

Namespace NamaAlert.ViewModel
    Public Class StationViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' The model is kept by reference, so property setters change the caller's Station object
        ''' immediately, not only when ToModel is called.
        ''' </summary>
        Public Sub New(ByVal model As Model.Station)
            Me.Model = model
        End Sub

        Public Function ToModel() As Model.Station
            ' PluginGuids is rebuilt from scratch on each call, which needs RefreshAlertManners to
            ' have created AlertManners first; a For Each over Nothing throws.
            Model.PluginGuids.Clear()

            For Each am In AlertManners
                If am.IsEnabled Then Model.PluginGuids.Add(am.Plugin.Guid)
            Next

            Return Me.Model
        End Function


#Region "Binding Properties"
        Public ReadOnly Property Id As String
            Get
                Return Model.Id
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Model.Name
            End Get
        End Property

        Public ReadOnly Property UpdateDateTime As DateTime
            Get
                Return Model.UpdateDateTime
            End Get
        End Property

        Public ReadOnly Property Uri As Uri
            Get
                Return Model.Uri
            End Get
        End Property

        Public ReadOnly Property Kind As Model.StationKind
            Get
                Return Model.Kind
            End Get
        End Property

        Public Property Level As Integer
            Get
                Return Model.Level
            End Get

            Set(ByVal value As Integer)
                Model.Level = value
                OnPropertyChanged("Level")
            End Set
        End Property

        Public Property MemberCount As Integer
            Get
                Return Model.MemberCount
            End Get

            Set(ByVal value As Integer)
                Model.MemberCount = value
                OnPropertyChanged("MemberCount")
            End Set
        End Property

        Public Property Rating As Integer
            Get
                Return Model.Rating
            End Get
            Set(ByVal value As Integer)

                ' Clamps into 0..5, so for example 7 is stored as 5 and -2 as 0.
                If value < 0 Then
                    Model.Rating = 0
                ElseIf value > 5 Then
                    Model.Rating = 5
                Else
                    Model.Rating = value
                End If

                ' Rating and IsAlertTarget mark the view model changed, while Level and
                ' MemberCount only notify.
                IsChanged = True
                OnPropertyChanged("Rating")
            End Set
        End Property

        Public Property IsAlertTarget As Boolean
            Get
                Return Model.IsAlertTarget
            End Get
            Set(value As Boolean)
                Model.IsAlertTarget = value
                IsChanged = True
                OnPropertyChanged("IsAlertTarget")
            End Set
        End Property

        Public Property Note As String
            Get
                Return Model.Note
            End Get
            Set(ByVal value As String)
                ' do nothing
            End Set
        End Property

        ''' <summary>
        ''' Set True by Rating, IsAlertTarget and any alert manner property change; nothing in this
        ''' class resets it to False.
        ''' </summary>
        Public Property IsChanged As Boolean
            Get
                Return _IsChanged
            End Get
            Set(ByVal value As Boolean)
                _IsChanged = value
                OnPropertyChanged("IsChanged")
            End Set
        End Property
        Private _IsChanged As Boolean

#End Region

#Region "AlertManner Options on SettingView"

        Public Sub RefreshAlertManners(ByVal plugins As IList(Of PluginViewModel), ByVal enabledGuids As IList(Of Guid))

            ' The first call creates the collection through the WithEvents field so that
            ' CollectionChanged is handled; later calls clear and refill the same instance.
            If _AlertManners Is Nothing Then
                _AlertManners = New ObservableCollection(Of AlertMannerViewModel)
            Else
                AlertManners.Clear()
            End If

            ' Deferred query, evaluated by the loop below; it keeps only plugins that both have an
            ' alert function and are enabled.
            Dim alertPlugins = From plugin As PluginViewModel In plugins Where plugin.HasAlertFunction AndAlso
                plugin.IsEnabled


            For Each plugin In alertPlugins
                Dim am As New AlertMannerViewModel With {
                    .Plugin = plugin
                }

                ' IsEnabled is set before Add, while the entry is not yet subscribed, so restoring
                ' saved state does not set IsChanged.
                If enabledGuids.Contains(plugin.Guid) Then
                    am.IsEnabled = True
                End If

                AlertManners.Add(am)
            Next

            ' The AlertManners setter raises no notification, so bindings are refreshed here.
            OnPropertyChanged("AlertManners")
        End Sub


        Public Sub EnablePlugin(ByVal pluginGuid As Guid)
            ' The deferred query runs twice, once for Count and once for SingleOrDefault; an
            ' unknown GUID is ignored, and two manners with the same GUID make SingleOrDefault
            ' throw.
            Dim manners = (From alertManner In AlertManners Where alertManner.Plugin.Guid = pluginGuid)

            If manners.Count > 0 Then
                manners.SingleOrDefault.IsEnabled = True
            End If
        End Sub


        ''' <summary>
        ''' Because the field is WithEvents, assigning a new collection through the setter moves the
        ''' CollectionChanged handler to that collection.
        ''' </summary>
        Private WithEvents _AlertManners As ObservableCollection(Of AlertMannerViewModel)
        Public Property AlertManners As ObservableCollection(Of AlertMannerViewModel)
            Get
                Return _AlertManners
            End Get
            Set(value As ObservableCollection(Of AlertMannerViewModel))
                _AlertManners = value
            End Set
        End Property

        Private Sub _AlertManners_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _AlertManners.CollectionChanged
            If e.NewItems IsNot Nothing Then
                For Each item In e.NewItems
                    AddHandler DirectCast(item, AlertMannerViewModel).PropertyChanged, AddressOf AlertManner_PropertyChanged
                Next
            End If

            If e.OldItems IsNot Nothing Then
                For Each item In e.OldItems
                    RemoveHandler DirectCast(item, AlertMannerViewModel).PropertyChanged, AddressOf AlertManner_PropertyChanged
                Next
            End If
        End Sub

        ''' <summary>
        ''' Any property change on any subscribed manner counts as an edit of this station.
        ''' </summary>
        Private Sub AlertManner_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            IsChanged = True
        End Sub

        Private Model As Model.Station

#End Region

        Public Property ForceIcon As Boolean
            Get
                Return _ForceIcon
            End Get
            Set(value As Boolean)
                _ForceIcon = value
                OnPropertyChanged("ForceIcon")
            End Set
        End Property
        Private _ForceIcon As Boolean

        ''' <summary>
        ''' Shared by every station; the setter creates the directory first and ignores IOException
        ''' from that attempt.
        ''' </summary>
        Public Shared Property CachePath As String
            Get
                Return _CachePath
            End Get
            Set(value As String)

                Try
                    Global.Alsario.My.Computer.FileSystem.CreateDirectory(value)
                Catch ex As IO.IOException
                End Try

                _CachePath = value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to the folder holding the entry assembly.
        ''' </summary>
        Private Shared _CachePath As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location)


        Private ReadOnly Property CachedIconPath As String
            Get
                ' For example, an Id of "123" gives CachePath\123.jpg.
                Return IO.Path.Combine(CachePath, Id & ".jpg")
            End Get
        End Property

        Private WithEvents WebClient As WebClient

        Private ReadOnly Property CachedIcon As System.Windows.Media.Imaging.BitmapImage
            Get
                ' With ForceIcon on, this returns Nothing, so Icon leaves _Icon unset and calls
                ' this getter again on each read.
                If ForceIcon Then Return Nothing

                Dim bm As System.Windows.Media.Imaging.BitmapImage = Nothing

                If IO.File.Exists(CachedIconPath) Then
                    Dim fi As New IO.FileInfo(CachedIconPath)

                    Try
                        bm = New System.Windows.Media.Imaging.BitmapImage(New Uri(CachedIconPath))
                        ' A stale file is still shown while a refresh runs; a file written at
                        ' 09:00 and read at 12:30 has 12:00 < 12:30, so a download starts.
                        If fi.LastWriteTime.AddHours(3) < Now Then
                            DownloadIconAsync()
                        End If

                    Catch ex As IO.FileNotFoundException

                    Catch ex As Exception

                    End Try
                Else
                    ' With no cached file, the download starts and the placeholder is returned
                    ' until the completion handler replaces it.
                    DownloadIconAsync()
                End If

                ' Covers both a missing file and a file that failed to load.
                If bm Is Nothing Then Return NoImageIcon

                Return bm
            End Get
        End Property

        Private Sub DownloadIconAsync()
            ' Each call replaces the field with a new client; WithEvents reattaches
            ' DownloadFileCompleted to it.
            WebClient = New WebClient
            WebClient.DownloadFileAsync(Model.IconUri, CachedIconPath)
        End Sub

        Public ReadOnly Property Icon As System.Windows.Media.ImageSource
            Get
                ' Caches the first result, so the file age is checked only on the first read;
                ' later updates come from the completion handler writing _Icon.
                If _Icon Is Nothing Then
                    _Icon = CachedIcon
                End If
                Return _Icon
            End Get
        End Property
        Private _Icon As System.Windows.Media.Imaging.BitmapImage

        Private Shared ReadOnly Property NoImageIcon As System.Windows.Media.Imaging.BitmapImage
            Get
                ' Loaded once from the application's pack resource and shared by all instances.
                If _NoImageIcon Is Nothing Then
                    Dim uri As New Uri("pack://application:,,,/NamaAlert;component/Images/noimage.jpg")
                    _NoImageIcon = New System.Windows.Media.Imaging.BitmapImage(uri)
                End If
                Return _NoImageIcon
            End Get
        End Property
        Private Shared _NoImageIcon As System.Windows.Media.Imaging.BitmapImage


        Private Sub WebClient_DownloadFileCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles WebClient.DownloadFileCompleted
            ' Icon をダウンロードしにいったが、なんらかの理由で既に画面が閉じられているときとか
            WebClient.Dispose()
            ' Cleared before the result is examined, so a later DownloadIconAsync always starts
            ' with a fresh client.
            WebClient = Nothing

            ' A cancel issued by Dispose ends here without touching the cache file or Icon.
            If e.Cancelled Then Return

            Try
                If IO.File.Exists(CachedIconPath) Then
                    Dim fi As New IO.FileInfo(CachedIconPath)

                    If fi.Length = 0 Then
                        ' 画像が取れなかったことを記録するために 0byte でファイルを作っていため、サイズが 0byte だったらファイルを削除する

                        Try
                            IO.File.Delete(CachedIconPath)
                        Catch ex As DirectoryNotFoundException

                        Catch ex As IOException

                        Catch ex As UnauthorizedAccessException

                        End Try

                    Else

                        Try
                            ' Replacing _Icon and raising "Icon" makes bound views read the getter
                            ' again, which now returns this image without reloading.
                            _Icon = New System.Windows.Media.Imaging.BitmapImage(New Uri(CachedIconPath))
                            OnPropertyChanged("Icon")
                        Catch ex As IO.FileNotFoundException

                        Catch ex As Exception

                        End Try

                    End If

                End If

            Catch ex As Exception

            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If WebClient IsNot Nothing Then
                    ' CancelAsync causes the completion handler to see e.Cancelled and return
                    ' before loading anything.
                    If WebClient.IsBusy Then
                        WebClient.CancelAsync()
                    End If
                    WebClient.Dispose()
                End If
            Catch ex As Exception

            End Try

            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
