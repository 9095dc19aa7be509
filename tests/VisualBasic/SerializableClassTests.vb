Imports Alsario

''' <summary>
''' The settings file's sections, which MainWindow.Save writes and MainWindow.Load / App.LoadSettings
''' read back through SerializableClass: each nested section under its property name, each keyword
''' under its type name. (UserSettings itself holds the stations, whose class needs WPF.)
''' </summary>
Public Class SerializableClassTests

    Private Shared Function ReadBack(Of T As {SerializableClass, New})(ByVal saved As T, ByVal name As String) As T
        Dim read As New T()
        read.Deserialize(XElement.Parse(saved.Serialize(name).ToString()))
        Return read
    End Function

    <Fact>
    Public Sub SavedSectionsReadBackTheSame()
        Dim general As New GeneralSettings With {.LaunchOnStartup = True, .IsInTray = True, .NiconamaCommentViewerPath = "C:\viewer.exe", .DetailsGettingEnabled = False}
        Dim mail As New MailSettings With {.ToAddress = "user@example.com", .FromAddress = "alert@example.com", .SmtpServer = "smtp.example.com", .Port = 587, .Encoding = "ISO-2022-JP", .UserName = "user", .Password = "secret".Encrypt(), .EnableSsl = True}
        Dim browser As New BrowserSettings With {.Path = "C:\browser.exe", .Args = "-new-tab {url}", .Delay = 1500}
        Dim sound As New SoundSettings With {.Path = "C:\alert.wav"}
        Dim defaultAlert As New DefaultAlertSettings With {.AlertByWindow = False, .AlertByBalloon = True, .AlertByMail = True}
        Dim keyword As New Keyword With {.Title = "雑談", .Station = "夜", .Content = "", .Caster = "someone", .AlertByBrowser = True, .AlertBySound = True}

        Dim readGeneral = ReadBack(general, "General")
        Assert.True(readGeneral.IsInTray)
        Assert.False(readGeneral.DetailsGettingEnabled)
        Assert.Equal(general.Serialize("General").ToString(), readGeneral.Serialize("General").ToString())
        Dim readMail = ReadBack(mail, "Mail")
        Assert.Equal(587, readMail.Port)
        Assert.Equal("secret", readMail.Password.Decrypt())
        Assert.Equal(mail.Serialize("Mail").ToString(), readMail.Serialize("Mail").ToString())
        Assert.Equal(browser.Serialize("Browser").ToString(), ReadBack(browser, "Browser").Serialize("Browser").ToString())
        Assert.Equal("C:\alert.wav", ReadBack(sound, "Sound").Path)
        Assert.Equal(defaultAlert.Serialize("DefaultAlert").ToString(), ReadBack(defaultAlert, "DefaultAlert").Serialize("DefaultAlert").ToString())
        Dim readKeyword = ReadBack(keyword, "")
        Assert.Equal("Keyword", keyword.Serialize("").Name.LocalName)
        Assert.Equal("雑談", readKeyword.Title)
        Assert.True(readKeyword.AlertBySound)
        Assert.Equal(keyword.Serialize("").ToString(), readKeyword.Serialize("").ToString())
    End Sub

    ''' <summary>
    ''' A file from before a setting existed keeps that setting's default; a value that can't be
    ''' read stops the reading with an exception, which the loaders catch.
    ''' </summary>
    <Fact>
    Public Sub MissingElementsKeepTheDefaultsAndAMalformedValueThrows()
        Dim browser As New BrowserSettings()
        browser.Deserialize(<Browser><Path>C:\browser.exe</Path></Browser>)
        Assert.Equal("C:\browser.exe", browser.Path)
        Assert.Equal("{url}", browser.Args)
        Dim defaultAlert As New DefaultAlertSettings()
        defaultAlert.Deserialize(<DefaultAlert><AlertByMail>true</AlertByMail></DefaultAlert>)
        Assert.True(defaultAlert.AlertByWindow)
        Assert.True(defaultAlert.AlertByMail)

        Dim general As New GeneralSettings()
        Assert.Throws(Of InvalidCastException)(Sub() general.Deserialize(<General><IsInTray>yes</IsInTray></General>))
    End Sub

End Class
