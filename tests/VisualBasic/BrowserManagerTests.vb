Imports System.IO
Imports System.Threading

''' <summary>
''' The browser channel with a configured browser: BrowserManager starts the program of
''' BrowserSettings.Path with Args, its placeholders filled. The "browser" here is /bin/sh running a
''' script that writes down the arguments it was given.
''' </summary>
Public Class BrowserManagerTests

    ''' <summary>
    ''' A link opened by its URL alone (alert window, balloon click, station page): {url} is the
    ''' link, and the placeholders only a program can fill are left out.
    ''' </summary>
    <Fact>
    Public Sub OpenUriFillsTheUrlAndBlanksTheProgramPlaceholders()
        Dim folder = Path.Combine(Path.GetTempPath(), "BrowserManagerTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim script = Path.Combine(folder, "browser.sh")
            Dim written = script & ".args"
            File.WriteAllText(script, "printf '%s\n' ""$@"" > """ & written & ".tmp"" && mv """ & written & ".tmp"" """ & written & """" & vbLf)
            Alsario.BrowserManager.SetSettings(New Alsario.BrowserSettings With {
                .Path = "/bin/sh",
                .Args = """" & script & """ --new-tab ""{url}"" ""{live_id}|{station_id}|{title}|{station_name}"""})

            Alsario.BrowserManager.OpenUri(New Uri("http://live.nicovideo.jp/watch/lv123"))

            Assert.True(SpinWait.SpinUntil(Function() File.Exists(written), TimeSpan.FromSeconds(30)), "the browser was not started")
            Assert.Equal({"--new-tab", "http://live.nicovideo.jp/watch/lv123", "|||"}, File.ReadAllLines(written))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
