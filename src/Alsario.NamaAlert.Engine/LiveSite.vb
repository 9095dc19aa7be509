' Looks up stations on the live site and keeps a table of each community's level and member count,
' filled both from scraped pages and from a compressed offline archive. GetStationAsync and
' DownloadArchiveAsync each start a BackgroundWorker. The station worker runs GetStation, which
' scrapes the page through GetContent and stores the community's values, then raises
' StationRetrieved. The download worker retries the archive download, loads it through
' DecomposeArchive and then raises DownloadCompleted. GetCommunityLevelAndMemberCount answers from
' the table without network access, and failures surface as SendSystemMessage errors or as a
' Nothing result.
Imports System.IO
Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Web
Imports Ionic.Zlib


Public Class LiveSite
  Implements Model.ISystemMessageSender


#Region "public events"
  Public Event StationRetrieved As EventHandler(Of Model.StationEventArgs)
  Protected Overridable Sub OnStationRetrieved(ByVal e As Model.StationEventArgs)
    RaiseEvent StationRetrieved(Me, e)
  End Sub


  Public Event SendSystemMessage As EventHandler(Of Model.SystemMessageEventArgs) _
      Implements Model.ISystemMessageSender.SendSystemMessage
  Protected Overridable Sub OnSendSystemMessage(ByVal e As Model.SystemMessageEventArgs)
    RaiseEvent SendSystemMessage(Me, e)
  End Sub

  Public Event DownloadCompleted As EventHandler(Of EventArgs)
  Protected Overridable Sub OnDownloadCompleted()
    RaiseEvent DownloadCompleted(Me, New EventArgs)
  End Sub

#End Region



#Region "properties"

  ''' <summary>
  ''' Keyed by the id with its first two characters removed, converted to Integer. It stays Nothing
  ''' until GetStation or DecomposeArchive creates it, and GetCommunityLevelAndMemberCount reads
  ''' Nothing as having no data.
  ''' </summary>
  Private CommunitiesTable As Dictionary(Of Integer, LevelAndMemberCount)
  ''' <summary>
  ''' Held while CommunitiesTable is made, read or written: the station and archive workers and
  ''' the caller's thread all reach it.
  ''' </summary>
  Private ReadOnly CommunitiesTableLock As New Object

  Private _UserDataFolder As String
  Private ReadOnly Property UserDataFolder() As String
    Get
      Return Me._UserDataFolder
    End Get
  End Property

  ''' <summary>
  ''' When False, GetStation still scrapes level and member count but doesn't store them; archive
  ''' loading ignores this flag.
  ''' </summary>
  Private _IsCommunitiesTableEnabled As Boolean = True
  Public Property IsCommunitiesTableEnabled() As Boolean
    Get
      Return _IsCommunitiesTableEnabled
    End Get
    Set(ByVal value As Boolean)
      _IsCommunitiesTableEnabled = value
    End Set
  End Property

#End Region


  ''' <summary>
  ''' One archive record or one scraped community page, unpacked.
  ''' </summary>
  Private Structure LevelAndMemberCount
    Public Level, MemberCount As Integer
  End Structure


  ''' <summary>
  ''' Loads an archive saved by an earlier run synchronously, so lookups work before any download;
  ''' without the file the table stays Nothing.
  ''' </summary>
  Public Sub New(ByVal userDataFolder As String)
    _UserDataFolder = userDataFolder

    Dim archivePath = Path.Combine(Me.UserDataFolder, My.Resources.StationArchiveOfflineFileName)
    If File.Exists(archivePath) Then
      DecomposeArchive()
    End If
  End Sub

#Region "GetStation()"

  Private WithEvents StationWorker As BackgroundWorker

  ''' <summary>
  ''' Reassigning the WithEvents field moves the handlers to the new worker, so only the latest
  ''' call's outcome is reported.
  ''' </summary>
  Public Sub GetStationAsync(ByVal id As String)
    StationWorker = New BackgroundWorker
    StationWorker.RunWorkerAsync(id)
  End Sub

  ''' <summary>
  ''' Synchronous, so it may be called directly as well as from the worker thread; the station's
  ''' Kind is derived from the id.
  ''' </summary>
  Public Function GetStation(ByVal id As String) As Model.Station
    Dim htmlText As String
    Dim m As Match
    Dim station As Model.Station = New Model.Station With {.Id = id}

    ' Only channels and communities are fetched; any other kind, and a page that can't be
    ' fetched, returns Nothing, so no StationRetrieved is raised and the cache keeps its entry.
    Select Case station.Kind
      Case Model.StationKind.Channel
      Case Model.StationKind.Community
      Case Else
        Return Nothing
    End Select

    '放送局名の取得
    htmlText = GetContent(New Uri(String.Format(CultureInfo.InvariantCulture, _
        If(station.Kind = Model.StationKind.Channel, My.Resources.ChannelUriFormatForRetrieving, _
        My.Resources.CommunityUriFormatForRetrieving), station.Id)))
    ' Empty text means GetContent hit a WebException or the page had no body.
    If htmlText.Length = 0 Then Return Nothing
    ' The name pattern depends on the kind, and the captured "name" group is URL-decoded.
    m = Regex.Match(htmlText, If(station.Kind = Model.StationKind.Channel, My.Resources.ChannelNameRegEx, _
        My.Resources.CommunityNameRegExOnThumbPage), RegexOptions.Singleline)
    If (m.Success) Then
      station.Name = HttpUtility.UrlDecode(m.Groups("name").Value)
    End If
    ' Channels get no level or member count.
    If station.Kind = Model.StationKind.Channel Then Return station

    'レベル、メンバー数の取得
    m = Regex.Match(htmlText, My.Resources.CommunityLevelRegExOnThumbPage, RegexOptions.Singleline)
    Dim level As Integer
    ' A missing or non-numeric match leaves the property at its default.
    If m.Success AndAlso Integer.TryParse(m.Groups("level").Value, level) Then
      station.Level = level
    End If
    m = Regex.Match(htmlText, My.Resources.CommunityMemberCountRegExOnThumbPage, RegexOptions.Singleline)
    Dim memCount As Integer
    If m.Success AndAlso Integer.TryParse(m.Groups("member_count").Value, memCount) Then
      station.MemberCount = memCount
    End If

    If IsCommunitiesTableEnabled Then
      SyncLock CommunitiesTableLock
        If CommunitiesTable Is Nothing Then
          CommunitiesTable = New Dictionary(Of Integer, LevelAndMemberCount)
        End If
        Dim key As Integer
        Try
          ' For an id of two letters followed by 12345 the key is 12345. If the rest doesn't
          ' convert, CInt throws and the empty Catch skips only the table update; the station is
          ' still returned.
          key = CInt(id.Substring(2))
          Dim val As LevelAndMemberCount = New LevelAndMemberCount With {.Level = station.Level, .MemberCount = station.MemberCount}
          ' Overwrites any archive value, so the latest scrape wins.
          If CommunitiesTable.ContainsKey(key) Then
            CommunitiesTable(key) = val
          Else
            CommunitiesTable.Add(key, val)
          End If
        Catch ex As Exception

        End Try
      End SyncLock

    End If

    Return station
  End Function

  Private Sub StationWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles StationWorker.DoWork
    Dim id As String = DirectCast(e.Argument, String).ToLower

    e.Result = GetStation(id)
  End Sub

  Private Sub StationWorker_Completed(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles StationWorker.RunWorkerCompleted
    If e.Cancelled Then Return

    ' A look-up that threw is reported as an error message, as a failed archive download is.
    If e.Error IsNot Nothing Then
      OnSendSystemMessage(New Model.SystemMessageEventArgs(Model.SystemMessageKind.Error, _
      "放送局情報の取得に失敗しました。詳細: " & e.Error.Message))
      Return
    End If

    ' Nothing means an unsupported kind or a failed fetch, so no event is raised.
    If e.Result Is Nothing Then Return

    Me.OnStationRetrieved(New Model.StationEventArgs(CType(e.Result, Model.Station)))
    StationWorker.Dispose()
  End Sub

#End Region

#Region "Download()"

  Private WithEvents DownloadWorker As BackgroundWorker

  Public Sub DownloadArchiveAsync()
    DownloadWorker = New BackgroundWorker
    DownloadWorker.RunWorkerAsync()
  End Sub

  Private Sub DownloadWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles DownloadWorker.DoWork
    Dim archivePath = Path.Combine(UserDataFolder, My.Resources.StationArchiveOfflineFileName)
    ' Up to five attempts with a 30-second pause after every failure except the last, so total
    ' failure blocks the worker for about two minutes. Each failure raises an error message from
    ' the worker thread.
    For i As Integer = 0 To 4
      Try
        ' Uses no credentials and no UI, a 100000 ms connection timeout, and overwrites any
        ' existing file.
        My.Computer.Network.DownloadFile( _
            String.Format(CultureInfo.InvariantCulture, My.Resources.StationArchiveUriFormat, My.Resources.StationArchiveOnlineFileName), archivePath, _
            "", "", False, 100000, True)
        Exit For
      Catch ex As Exception
        OnSendSystemMessage(New Model.SystemMessageEventArgs(Model.SystemMessageKind.Error, _
        "ニコ生アラートサーバーから放送局データの取得または保存に失敗しました。詳細: " & ex.Message))
        If i < 4 Then
          Dim waitDuration As New TimeSpan(0, 0, 30)
          Threading.Thread.Sleep(waitDuration)
        End If
      End Try
    Next

    ' Checks only that the file exists. If every attempt failed, an archive left by an earlier run
    ' is still loaded and reported as completed.
    If File.Exists(archivePath) Then
      DecomposeArchive()
      e.Result = True
    End If
  End Sub

  Private Sub DownloadWorker_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles DownloadWorker.RunWorkerCompleted
    If e.Cancelled Then Return

    ' Result is set only when an archive file was found.
    If e.Result Is Nothing Then Return

    OnDownloadCompleted()
    DownloadWorker.Dispose()
  End Sub

  ''' <summary>
  ''' Runs on the constructor's thread and on the download worker thread.
  ''' </summary>
  Private Sub DecomposeArchive()
    Dim archivePath = Path.Combine(UserDataFolder, My.Resources.StationArchiveOfflineFileName)

    ' Creation is locked because GetStation may create the table at the same time.
    SyncLock CommunitiesTableLock
      If CommunitiesTable Is Nothing Then
        CommunitiesTable = New Dictionary(Of Integer, LevelAndMemberCount)
      End If
    End SyncLock

    ' A missing or corrupt file ends loading silently, and records already added are kept.
    Try
      Using fs As New FileStream(archivePath, FileMode.Open, FileAccess.Read), _
          zs As New ZlibStream(fs, Ionic.Zlib.CompressionMode.Decompress), _
          ms As New MemoryStream(), _
          br As New BinaryReader(ms)

        ' The whole file is decompressed into memory first, so the record count can come from its
        ' length.
        Dim buffer = New Byte(1023) {}, bytesRead As Integer
        Do
          bytesRead = zs.Read(buffer, 0, buffer.Length)
          If bytesRead <= 0 Then Exit Do

          ms.Write(buffer, 0, bytesRead)
        Loop

        ms.Position = 0

        Dim id As Integer
        Dim packedValue As Integer
        Dim levelAndMemberCountStruct As LevelAndMemberCount

        ' Each record is 8 bytes: two little-endian Int32 values, the id and a packed value. A
        ' 20-byte stream gives 2 records, and the trailing 4 bytes are ignored.
        For i As Long = 0 To (ms.Length \ 8) - 1
          id = br.ReadInt32()
          packedValue = br.ReadInt32()
          ' The top byte is the level and the low 24 bits are the member count, so &H05000064
          ' gives level 5 and 100 members.
          levelAndMemberCountStruct = New LevelAndMemberCount With { _
              .Level = packedValue >> 24, _
              .MemberCount = packedValue And &HFFFFFF}

          ' Locking per record lets lookups interleave with a long load.
          SyncLock CommunitiesTableLock
            If CommunitiesTable.ContainsKey(id) Then
              CommunitiesTable(id) = levelAndMemberCountStruct
            Else
              CommunitiesTable.Add(id, levelAndMemberCountStruct)
            End If
          End SyncLock

        Next

      End Using
    Catch ex As Exception

    End Try

  End Sub

#End Region

#Region "GetCommunityLevelAndMemberCount()"
  ''' <summary>
  ''' Returns Nothing when the table hasn't been created, the id isn't a community, the id doesn't
  ''' convert, or the key is absent. The values come from whichever of the archive or a scrape wrote
  ''' last.
  ''' </summary>
  Public Function GetCommunityLevelAndMemberCount(ByVal id As String) As Model.Station
    If CommunitiesTable Is Nothing Then Return Nothing
    Dim station As New Model.Station With {.Id = id}
    If station.Kind <> Model.StationKind.Community Then Return Nothing

    SyncLock CommunitiesTableLock
      Try
        Dim key As Integer = CInt(id.Substring(2))
        If CommunitiesTable.ContainsKey(key) Then
          station.Level = CommunitiesTable(key).Level
          station.MemberCount = CommunitiesTable(key).MemberCount
          Return station
        End If
      Catch ex As Exception

      End Try
    End SyncLock

    Return Nothing
  End Function

#End Region

#Region "Utility functions"
  ''' <summary>
  ''' Returns an empty string on a WebException, so GetStation returns Nothing.
  ''' </summary>
  Private Shared Function GetContent(ByVal uri As Uri) As String
    Dim req = DirectCast(HttpWebRequest.Create(uri), HttpWebRequest)
    ' Lets the server send gzip or deflate bodies, which are decompressed transparently.
    req.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
    Dim result As String = ""

    Try
      ' Only a WebException is caught. Other exceptions propagate, and in the station worker they
      ' arrive at StationWorker_Completed as e.Error.
      Dim res = req.GetResponse()
      ' The body is always decoded as UTF-8, whatever charset the response declares.
      Using st = res.GetResponseStream(), sr = New StreamReader(st, Encoding.UTF8)
        result = sr.ReadToEnd()
      End Using
    Catch ex As System.Net.WebException

    End Try
    Return result
  End Function
#End Region

End Class
