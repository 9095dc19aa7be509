' Turns a batch of live programs into notifications. Each program is matched first to a registered
' station by Id, then to keyword filters, and the matched target's flags choose browser, window,
' mail and balloon alerts. Sound is collected over the batch and played at most once per call.
' Repeats are blocked by each program object's IsAlerted flag and by AlertedIds, which persists
' across calls. The constructor passes the browser, sound and mail sub-settings to those managers'
' SetSettings.
Imports Alsario.NamaAlert.Engine.LiveNotification

Public Class AlertManager
    Private _settings As UserSettings

    ''' <summary>
    ''' Program Ids already alerted, so a program fetched again as a new object is not repeated; the
    ''' station pass trims it to 10000 entries.
    ''' </summary>
    Public AlertedIds As New List(Of String)

    Public Sub New(ByVal settings As UserSettings)
        _settings = settings
        BrowserManager.SetSettings(settings.Browser)
        SoundManager.SetSettings(settings.Sound)
        MailManager.SetSettings(settings.Mail)
    End Sub

    ''' <summary>
    ''' Thread entry for browser alerts. State must be a LiveProgram, and the delay is slept here so
    ''' Alert does not wait.
    ''' </summary>
    Private Sub OpenUri(ByVal state As Object)
        Dim p As LiveProgram = DirectCast(state, LiveProgram)

        System.Threading.Thread.Sleep(_settings.Browser.Delay)
        BrowserManager.OpenUri(p)
    End Sub

    ''' <summary>
    ''' The label of the minutes left of a program that started at startDateTime, for the alert
    ''' window and the balloon.
    ''' </summary>
    Friend Shared Function RemainingMinutesText(ByVal startDateTime As DateTime) As String
        Dim remainTime As Integer

        ' The span's whole minutes, rounded toward zero. Past the end, whole AirMinutes blocks
        ' are added; with 30, ended 10 minutes ago gives -10+30=20.
        ' AirMinutes must be positive or the loop never ends.
        remainTime = CInt(Fix((startDateTime.AddMinutes(My.Settings.AirMinutes) - Now).TotalMinutes))
        If remainTime < 0 Then
            While remainTime < 0
                remainTime += My.Settings.AirMinutes
            End While

            ' After wrapping, more than 28 minutes left gets the question-marked label: with
            ' AirMinutes 30, a program that ended 1 minute ago gives 29.
            If (remainTime > 28) Then
                Return "(延長？ 残り" + remainTime.ToString + "分)"
            Else
                Return "(延長 残り" + remainTime.ToString + "分)"
            End If
        End If
        Return "(残り" + remainTime.ToString + "分)"
    End Function

    Private Sub Alert(ByVal program As LiveProgram, ByVal target As AlertTarget)
        program.IsAlerted = True

        If target.AlertByBrowser Then
            Dim thread As New Threading.Thread(AddressOf OpenUri)
            thread.Start(program)
        End If

        If target.AlertByWindow Then
            Dim remainMinutes As String = RemainingMinutesText(program.StartDateTime)

            ' Lets the station's Icon property load or fetch its image instead of returning
            ' nothing, and raises a change for Icon.
            program.Station.NeedDisplay = True

            Dim context As New AlertWindowDataContext
            context.Title = program.Title
            context.IconUri = program.Station.IconUri
            context.Content = program.Content & vbCrLf & program.Station.Name
            context.FooterLeft = If(program.IsMemberOnly, "限定", "")
            context.FooterRight = remainMinutes
            context.Uri = New Uri(program.Uri.ToString)
            Dim alertWindow As New AlertWindow(context)

            alertWindow.Show()

        End If

        If target.AlertByMail Then
            MailManager.Send(program.Title, program.Uri.ToString & vbCrLf & program.Content & vbCrLf & program.Station.Name)
        End If

        If target.AlertByBalloon Then
            BalloonManager.ShowBalloon(program)
        End If
    End Sub

    ''' <summary>
    ''' Returns True if any program was alerted in this call.
    ''' </summary>
    Public Function Alert(ByVal programs As IList(Of LiveProgram)) As Boolean
        Dim isChanged As Boolean
        Dim playSoundFlag As Boolean

        For Each program In programs
            If program.IsAlerted Then Continue For

            Dim stationId As String = program.Station.Id
            ' Deferred query, re-run by both Count and First; with duplicate Ids, the first
            ' matching station's flags decide.
            Dim targetStations = From s As Station In _settings.Stations Where s.Id = stationId

            If targetStations.Count <> 0 Then
                If AlertedIds.Contains(program.Id) Then
                    Continue For
                End If

                AlertedIds.Add(program.Id)
                ' Past 10000 entries the oldest Id is dropped, and that program could then alert
                ' again.
                If AlertedIds.Count > 10000 Then
                    AlertedIds.RemoveAt(0)
                End If

                Alert(program, targetStations.First)
                isChanged = True

                If targetStations.First.AlertBySound Then
                    playSoundFlag = True
                End If
            End If
        Next

        If _settings.Keywords.Count > 0 Then
            For Each program In programs
                If program.IsAlerted Then Continue For
                If AlertedIds.Contains(program.Id) Then Continue For

                For Each targetKeyword In _settings.Keywords
                    ' IsContains treats blank fields as wildcards, so an all-blank keyword would
                    ' match every program.
                    If targetKeyword.Title.Trim = "" AndAlso targetKeyword.Content.Trim = "" AndAlso targetKeyword.Station.Trim = "" AndAlso targetKeyword.Caster.Trim = "" Then
                        Continue For
                    End If

                    ' All non-blank fields must match as case-insensitive substrings: Title "live"
                    ' alone matches "Friday LIVE" on any station. A program whose Caster is
                    ' Nothing fails every keyword.
                    If IsContains(program.Title, targetKeyword.Title) AndAlso IsContains(program.Content, targetKeyword.Content) AndAlso IsContains(program.Station.Name, targetKeyword.Station) AndAlso IsContains(program.Caster, targetKeyword.Caster) Then
                        Alert(program, targetKeyword)
                        AlertedIds.Add(program.Id)
                        isChanged = True

                        ' Either way, the first matching keyword ends the search, so each program
                        ' gets one alert.
                        If targetKeyword.AlertBySound = False Then
                            Exit For
                        Else
                            playSoundFlag = True
                            Exit For
                        End If
                    End If
                Next

            Next
        End If

        ' 通知音を鳴らす
        If playSoundFlag Then
            SoundManager.PlaySound()
        End If

        Return isChanged
    End Function

    ''' <summary>
    ''' Nothing text returns False before the word is checked, even when the word is blank.
    ''' </summary>
    Private Shared Function IsContains(ByVal text As String, ByVal word As String) As Boolean
        If text Is Nothing Then Return False
        If word Is Nothing OrElse word.Trim = "" Then Return True

        Return text.ToLower.Trim.Contains(word.ToLower.Trim)
    End Function
End Class
