''' <summary>
''' Opens program pages in a browser. With no configured path, the URL goes to Process.Start for the
''' system handler; otherwise the configured executable runs with its argument template filled in.
''' The Uri overload blanks the program placeholders, while the LiveProgram overload fills them with
''' quotes removed. Any failure to launch is swallowed.
''' </summary>
Public NotInheritable Class BrowserManager
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Used until AlertManager's constructor supplies the user's browser settings.
    ''' </summary>
    Private Shared _settings As New BrowserSettings

    Public Shared Sub SetSettings(ByVal settings As BrowserSettings)
        _settings = settings

    End Sub

    Public Shared Sub OpenUri(ByVal uri As Uri)
        Try
            If _settings.Path Is Nothing OrElse _settings.Path.Trim = "" Then
                System.Diagnostics.Process.Start(uri.ToString)
            Else
                ' There is no program data here, so a template "{url} {title}" becomes the URL
                ' followed by a space.
                Dim args As String = _settings.Args.Replace("{url}", uri.ToString)
                args = args.Replace("{live_id}", "")
                args = args.Replace("{station_id}", "")
                args = args.Replace("{title}", "")
                args = args.Replace("{station_name}", "")

                System.Diagnostics.Process.Start(_settings.Path, args)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub OpenUri(ByVal program As LiveProgram)
        Try
            If _settings.Path Is Nothing OrElse _settings.Path.Trim = "" Then
                System.Diagnostics.Process.Start(program.Uri.ToString)
            Else
                ' Only {url} goes in unchanged; the other values pass through RemoveQuotes.
                Dim args As String = _settings.Args.Replace("{url}", program.Uri.ToString)
                args = args.Replace("{live_id}", RemoveQuotes(program.Id))
                args = args.Replace("{station_id}", RemoveQuotes(program.Station.Id))
                args = args.Replace("{title}", RemoveQuotes(program.Title))
                args = args.Replace("{station_name}", RemoveQuotes(program.Station.Name))

                System.Diagnostics.Process.Start(_settings.Path, args)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' 引数に埋め込む値から引用符を取り除きます。
    Private Shared Function RemoveQuotes(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("""", "")
    End Function
End Class
