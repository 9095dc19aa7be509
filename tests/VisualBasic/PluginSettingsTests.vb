Imports Alsario.NamaAlert.Extension

Public Class PluginSettingsTests

    ''' <summary>The plug-in settings job: typed values set by a plug-in come back after a save and a load.</summary>
    <Fact>
    Public Sub TypedValuesSurviveSerializeAndDeserialize()
        Dim saved As New PluginSettings()
        saved.SetInteger("SmtpPort", 587)
        saved.SetBoolean("SmtpUseSsl", True)
        saved.SetString("SmtpServer", "127.0.0.1")

        Dim loaded As New PluginSettings()
        loaded.Deserialize(XElement.Parse(saved.Serialize().ToString()))

        Assert.Equal(587, loaded.GetInteger("SmtpPort"))
        Assert.Equal(True, loaded.GetBoolean("SmtpUseSsl"))
        Assert.Equal("127.0.0.1", loaded.GetString("SmtpServer"))
        Assert.Equal(3, loaded.Names.Count)
    End Sub

    <Fact>
    Public Sub AbsentNameGivesDefaultOrNothing()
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
        settings.SetString("port", "twenty")
        Assert.Null(settings.GetInteger("port"))
        Assert.Equal(25, settings.GetInteger("port", 25))
        Assert.True(settings.GetBoolean("port", True))
    End Sub

    <Fact>
    Public Sub RemoveAndClearDropValues()
        Dim settings As New PluginSettings()
        settings.SetString("a", "1")
        settings.SetString("b", "2")
        Assert.True(settings.Remove("a"))
        Assert.False(settings.Remove("a"))
        Assert.False(settings.Contains("a"))
        Assert.True(settings.Contains("b"))
        settings.Clear()
        Assert.Empty(settings.Names)
    End Sub

    <Fact>
    Public Sub DeserializeReplacesWhatWasHeld()
        Dim settings As New PluginSettings()
        settings.SetString("old", "x")
        settings.Deserialize(<PluginSettings><new>y</new></PluginSettings>)
        Assert.False(settings.Contains("old"))
        Assert.Equal("y", settings("new"))
    End Sub
End Class
