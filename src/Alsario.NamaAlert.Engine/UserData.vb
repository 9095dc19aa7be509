' Stores stations and live programs in a local database file and reads them back through a
' DatabaseContext. The constructor first makes sure the file exists by copying a bundled template,
' then builds the connection string and checks the stored schema version. Each load or save call
' opens its own context. Plugin GUIDs are kept as AlertSettings rows that share a station's
' AlertSettingsGuid. Saves replace data rather than update it: they delete the matching rows,
' insert fresh entities and submit once. Save and copy failures are raised through
' SendSystemMessage instead of being thrown.
Imports System.IO
Imports Alsario.NamaAlert.Model

Public Class UserData
  Implements ISystemMessageSender, IDisposable

  ''' <summary>
  ''' Connection string for every DatabaseContext this class opens; it stays unassigned when the
  ''' database file still does not exist after the copy attempt.
  ''' </summary>
  Private Connection As String

  Public Event SendSystemMessage As EventHandler(Of SystemMessageEventArgs) Implements ISystemMessageSender.SendSystemMessage
  ''' <summary>
  ''' Overridable hook that raises SendSystemMessage with this instance as the sender.
  ''' </summary>
  Protected Overridable Sub OnSendSystemMessage(e As SystemMessageEventArgs)
    RaiseEvent SendSystemMessage(Me, e)
  End Sub

  Sub New(ByVal sdfFilePath As String)
    Try
      ' The copy must run before the existence check so that a freshly copied template counts as
      ' present.
      CopyDatabaseFile(sdfFilePath)
      If Not File.Exists(sdfFilePath) Then Return
      Connection = "Data Source=" & sdfFilePath
      MigrateDatabase()

    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Creates the target folder whenever this runs, but copies the template only when no file exists
  ''' yet, so an existing database is never overwritten.
  ''' </summary>
  Private Sub CopyDatabaseFile(ByVal filePath As String)
    Try
      My.Computer.FileSystem.CreateDirectory(Path.GetDirectoryName(filePath))
      ' The template file namaalert.sdf is looked up in the folder of the executing assembly.
      Dim defaultFileDir = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
      If File.Exists(filePath) Then Exit Try
      My.Computer.FileSystem.CopyFile(Path.Combine(defaultFileDir, "namaalert.sdf"), filePath)
    Catch ex As Exception
      OnSendSystemMessage(New SystemMessageEventArgs(SystemMessageKind.Error, "データベースファイルのコピーに失敗しました。" & ex.Message))
    End Try
  End Sub

  ''' <summary>
  ''' Reads the SchemaMajor and SchemaMinor values from SystemInfo and compares them with the
  ''' resource values; it returns early when either row is missing or when both values match.
  ''' </summary>
  Private Sub MigrateDatabase()
    Dim db As New DatabaseContext(Connection)
    db.ObjectTrackingEnabled = False
    Dim major = From i In db.SystemInfo Where i.ParamName = "SchemaMajor" Select i.ParamValue
    Dim minor = From i In db.SystemInfo Where i.ParamName = "SchemaMinor" Select i.ParamValue
    If major.Count = 0 Then Exit Sub
    If minor.Count = 0 Then Exit Sub
    If major.SingleOrDefault() = My.Resources.SchemaMajor AndAlso minor.SingleOrDefault = My.Resources.SchemaMinor Then Exit Sub
  End Sub

#Region "読み込み"
  ''' <summary>
  ''' Returns Nothing when no station has this id or when any query fails; otherwise it converts the
  ''' station together with the plugin GUIDs joined through AlertSettingsGuid.
  ''' </summary>
  Public Function LoadStation(id As String) As Model.Station
    Using db As New DatabaseContext(Connection)
      db.ObjectTrackingEnabled = False
      Dim station = From s In db.Stations Where s.Id = id
      Try
        If station.Count > 0 Then
          Dim stationId = station.SingleOrDefault.Id
          Dim plugins = From s In db.Stations, a In db.AlertSettings
                        Where s.Id = stationId AndAlso s.AlertSettingsGuid = a.AlertSettingsGuid
                        Select a.PluginGuid
          Return station.SingleOrDefault.ToModel(plugins.ToArray)
        Else
          Return Nothing
        End If

      Catch ex As Exception
        Return Nothing
      End Try
    End Using
  End Function

  ''' <summary>
  ''' Collects every program whose station is marked as an alert target, and runs a separate plugin
  ''' query for each joined row.
  ''' </summary>
  Public Function LoadAlertTargetPrograms() As IList(Of Model.LiveProgram)
    Dim programs = New List(Of Model.LiveProgram)

    Using db As New DatabaseContext(Connection)
      db.ObjectTrackingEnabled = False
      Dim q = From p In db.LivePrograms, s In db.Stations
              Where p.StationId = s.Id AndAlso s.IsAlertTarget

      For Each u In q
        Dim stationId = u.s.Id
        Dim plugins = From s In db.Stations, a In db.AlertSettings
                      Where s.Id = stationId AndAlso s.AlertSettingsGuid = a.AlertSettingsGuid
                      Select a.PluginGuid
        Dim p = u.p.ToModel(u.s, plugins.ToArray)

        programs.Add(p)
      Next
    End Using

    Return programs
  End Function
#End Region

#Region "書き込み"
  Public Sub SaveLiveProgram(program As Model.LiveProgram)
    ' Wraps the single item in a list so it goes through the batch path and its one SubmitChanges
    ' call.
    Dim programs As New List(Of Model.LiveProgram) : programs.Add(program)
    SaveLivePrograms(programs)
  End Sub

  Public Sub SaveStation(station As Model.Station)
    Dim stations As New List(Of Model.Station) : stations.Add(station)
    SaveStations(stations)
  End Sub

  ''' <summary>
  ''' Deletes the program with the same id and also every stored program of the same station, so
  ''' each station keeps at most the program saved last; it then replaces the station row and its
  ''' AlertSettings rows.
  ''' </summary>
  Public Sub SaveLivePrograms(programs As IList(Of Model.LiveProgram))
    Dim db As New DatabaseContext(Connection)
    Try
      For Each program In programs
        Dim programId = program.Id
        Dim stationId = program.Station.Id
        Dim pd = From p In db.LivePrograms
                 Where (p.Id = programId) OrElse (p.StationId = stationId)
        For Each o In pd
          db.LivePrograms.DeleteOnSubmit(o)
        Next

        Dim s = From ss In db.Stations Where ss.Id = stationId
        ' Old settings are found through the old station's AlertSettingsGuid, so they are queued
        ' for removal before the new rows are added.
        If Not s.Count = 0 Then
          Dim agid = s.SingleOrDefault.AlertSettingsGuid
          db.Stations.DeleteOnSubmit(s.SingleOrDefault)

          Dim pls = From a In db.AlertSettings
                    Where a.AlertSettingsGuid = agid
          For Each pl In pls
            db.AlertSettings.DeleteOnSubmit(pl)
          Next
        End If

        Dim ns = program.Station.ToEntity

        db.LivePrograms.InsertOnSubmit(program.ToEntity)
        db.Stations.InsertOnSubmit(ns)

        ' Each new AlertSettings row takes the AlertSettingsGuid of the new station entity, which
        ' links it to that station.
        For Each pg In program.Station.PluginGuids
          db.AlertSettings.InsertOnSubmit(New AlertSettings() With {
                                          .AlertSettingsGuid = ns.AlertSettingsGuid,
                                          .PluginGuid = pg
                                          })
        Next

      Next
      ' All queued deletes and inserts for the whole list go out in one call; with
      ' ContinueOnConflict, LINQ to SQL tries every change before it reports conflicts.
      db.SubmitChanges(Data.Linq.ConflictMode.ContinueOnConflict)
    Catch ex As Exception
      OnSendSystemMessage(New SystemMessageEventArgs(SystemMessageKind.Error, "放送の保存に失敗しました。" & ex.Message))
    Finally
      ' The context is created without Using, so it is disposed here on both success and failure.
      db.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' Follows the same replace pattern as SaveLivePrograms for stations only, leaving program rows
  ''' untouched.
  ''' </summary>
  Public Sub SaveStations(stations As IList(Of Model.Station))
    Dim db As New DatabaseContext(Connection)
    Try
      For Each ms As Model.Station In stations
        Dim stationId = ms.Id
        Dim s = From ss In db.Stations Where ss.Id = stationId
        If Not s.Count = 0 Then
          Dim agid = s.SingleOrDefault.AlertSettingsGuid
          db.Stations.DeleteOnSubmit(s.SingleOrDefault)
          Dim pls = From a In db.AlertSettings
                    Where a.AlertSettingsGuid = agid
          For Each pl In pls
            db.AlertSettings.DeleteOnSubmit(pl)
          Next
        End If

        Dim ns = ms.ToEntity

        db.Stations.InsertOnSubmit(ns)

        For Each pg In ms.PluginGuids
          db.AlertSettings.InsertOnSubmit(New AlertSettings() With {
                                          .AlertSettingsGuid = ns.AlertSettingsGuid,
                                          .PluginGuid = pg
                                          })
        Next

      Next
      db.SubmitChanges(Data.Linq.ConflictMode.ContinueOnConflict)
    Catch ex As Exception
      OnSendSystemMessage(New SystemMessageEventArgs(SystemMessageKind.Error, "放送局の保存に失敗しました。" & ex.Message))
    Finally
      db.Dispose()
    End Try

  End Sub
#End Region

#Region "IDisposable Support"
  Private disposedValue As Boolean ' 重複する呼び出しを検出するには

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
    End If
    Me.disposedValue = True
  End Sub

  ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
  Public Sub Dispose() Implements IDisposable.Dispose
    ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
