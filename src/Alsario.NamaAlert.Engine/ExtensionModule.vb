' Extension methods convert in both directions between the Stations and LivePrograms entities and
' the Station and LiveProgram model objects. The entities carry no plugin GUIDs, so the
' entity-to-model methods take that list from the caller. Converting a program also needs its
' station entity passed in separately. Going back to entities, a program keeps only its station's
' Id.
Option Strict On
Imports Alsario.NamaAlert.Model

Module ExtensionModule

  ''' <summary>
  ''' Stationsエンティティ→モデルに変換します
  ''' </summary>
  <System.Runtime.CompilerServices.Extension()> _
  Public Function ToModel(ByVal station As Stations, ByVal pluginGuids As IList(Of Guid)) As Station
    ' The caller's GUIDs are appended one by one to the PluginGuids collection the new Station
    ' already holds.
    Dim ret As New Station With {.Id = station.Id, _
                                  .IsAlertTarget = station.IsAlertTarget, _
                                  .Name = station.Name, _
                                  .Rating = station.Rating, _
                                  .Note = station.Note}
    For Each g As Guid In pluginGuids
      ret.PluginGuids.Add(g)
    Next
    Return ret
  End Function

  ''' <summary>
  ''' LiveProgramsエンティティ→モデルに変換します
  ''' </summary>
  <System.Runtime.CompilerServices.Extension()> _
  Public Function ToModel(ByVal program As LivePrograms, ByVal station As Stations, ByVal pluginGuids As IList(Of Guid)) As LiveProgram
    ' ShortContent and Content both receive program.Content, so the short form is the full text
    ' unchanged.
    Dim ret As New LiveProgram With {.Id = program.Id, _
                                     .Title = program.Title, _
                                     .ShortContent = program.Content, _
                                     .Content = program.Content, _
                                     .CasterName = program.Caster, _
                                     .CommentCount = program.CommentCount, _
                                     .VisitorCount = program.VisitorCount, _
                                     .StartDateTime = program.StartDateTime, _
                                     .OfficialTag = program.OfficialTag, _
                                     .IsFace = program.IsFace, _
                                     .IsMemberOnly = program.IsMemberOnly, _
                                     .CrawlingDateTime = program.CrawlingDateTime}

    ' Writes into the Station instance the new LiveProgram already holds, so it relies on that
    ' object existing after construction; the caller must pass the station entity that matches
    ' this program.
    With ret.Station
      .Id = station.Id
      .IsAlertTarget = station.IsAlertTarget
      .Name = station.Name
      .Rating = station.Rating
      .Note = station.Note
    End With

    For Each g As Guid In pluginGuids
      ret.Station.PluginGuids.Add(g)
    Next

    Return ret
  End Function

  ''' <summary>
  ''' Stationモデルから、Stationsエンティティに変換します
  ''' </summary>
  <System.Runtime.CompilerServices.Extension()> _
  Public Function ToEntity(ByVal station As Model.Station) As Stations
    ' CByte raises an OverflowException for a Rating outside 0 to 255. AlertSettingsGuid is
    ' freshly generated on every call, so converting the same station twice yields two different
    ' GUIDs. PluginGuids are not carried over.
    Return New Stations With {.Id = station.Id, _
                              .IsAlertTarget = station.IsAlertTarget, _
                              .Name = station.Name, _
                              .Rating = CByte(station.Rating), _
                              .AlertSettingsGuid = Guid.NewGuid, _
                              .Note = station.Note}
  End Function

  ''' <summary>
  ''' LiveProgramモデルから、LiveProgramsエンティティへ変換します
  ''' </summary>
  <System.Runtime.CompilerServices.Extension()> _
  Public Function ToEntity(ByVal program As Model.LiveProgram) As LivePrograms
    ' A Nothing CasterName becomes an empty string. ShortContent is not stored, and the station is
    ' reduced to StationId, which requires program.Station to be set.
    Return New LivePrograms With {.Id = program.Id, _
                                  .Title = program.Title, _
                                  .Content = program.Content, _
                                  .Caster = If(program.CasterName, ""), _
                                  .CommentCount = program.CommentCount, _
                                  .VisitorCount = program.VisitorCount, _
                                  .StartDateTime = program.StartDateTime, _
                                  .OfficialTag = program.OfficialTag, _
                                  .IsFace = program.IsFace, _
                                  .IsMemberOnly = program.IsMemberOnly, _
                                  .CrawlingDateTime = program.CrawlingDateTime, _
                                  .StationId = program.Station.Id}
  End Function

End Module
