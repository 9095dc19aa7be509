Imports Alsario.NamaAlert.Extension

Public Class PluginSettingsTests

    <Fact>
    Public Sub AbsentNameGivesDefaultOrNothing()
        ' Without a default the getters give Nothing for an absent name; with one they give that
        ' default.
        Dim settings As New PluginSettings()
        Assert.Null(settings.GetInteger("port"))
        Assert.Null(settings.GetBoolean("ssl"))
        Assert.Null(settings.GetString("server"))
        Assert.Equal(25, settings.GetInteger("port", 25))
        Assert.False(settings.GetBoolean("ssl", False))
        Assert.Equal("none", settings.GetString("server", "none"))
    End Sub

    <Fact>
    Public Sub TextThatIsNotOfTheTypeGivesDefaultOrNothing()
        Dim settings As New PluginSettings()
        ' Only the getters convert the text; "twenty" parses as neither Integer nor Boolean, so
        ' each getter falls back to Nothing or its default.
        settings.SetString("port", "twenty")
        Assert.Null(settings.GetInteger("port"))
        Assert.Equal(25, settings.GetInteger("port", 25))
        Assert.True(settings.GetBoolean("port", True))
    End Sub

    <Fact>
    Public Sub DeserializeReplacesWhatWasHeld()
        Dim settings As New PluginSettings()
        settings.SetString("old", "x")
        ' An XML literal whose child element new becomes the setting new; the earlier old is gone
        ' afterwards.
        settings.Deserialize(<PluginSettings><new>y</new></PluginSettings>)
        Assert.False(settings.Contains("old"))
        Assert.Equal("y", settings("new"))
    End Sub
End Class
