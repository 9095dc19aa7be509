Namespace NamaAlert

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("NamaAlert")>  _
        Public Property UserAgent() As String
            Get
                Return CType(Me("UserAgent"),String)
            End Get
            Set
                Me("UserAgent") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://live.nicovideo.jp/recent/rss?tab=&sort=&p={0}")>  _
        Public Property LiveProgramsFeedUriFormat() As String
            Get
                Return CType(Me("LiveProgramsFeedUriFormat"),String)
            End Get
            Set
                Me("LiveProgramsFeedUriFormat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://live.nicovideo.jp/watch/{0}")>  _
        Public Property LiveProgramUriFormat() As String
            Get
                Return CType(Me("LiveProgramUriFormat"),String)
            End Get
            Set
                Me("LiveProgramUriFormat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://com.nicovideo.jp/community/{0}")>  _
        Public Property CommunityUriFormat() As String
            Get
                Return CType(Me("CommunityUriFormat"),String)
            End Get
            Set
                Me("CommunityUriFormat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://ch.nicovideo.jp/channel/{0}")>  _
        Public Property ChannelUriFormat() As String
            Get
                Return CType(Me("ChannelUriFormat"),String)
            End Get
            Set
                Me("ChannelUriFormat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://ext.nicovideo.jp/thumb_community/{0}")>  _
        Public Property CommunityUriFormatForRetrieving() As String
            Get
                Return CType(Me("CommunityUriFormatForRetrieving"),String)
            End Get
            Set
                Me("CommunityUriFormatForRetrieving") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://ext.nicovideo.jp/thumb_channel/{0}")>  _
        Public Property ChannelUriFormatForRetrieving() As String
            Get
                Return CType(Me("ChannelUriFormatForRetrieving"),String)
            End Get
            Set
                Me("ChannelUriFormatForRetrieving") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://icon.nicovideo.jp/community/{0}.jpg")>  _
        Public Property CommunityIconUriFormat() As String
            Get
                Return CType(Me("CommunityIconUriFormat"),String)
            End Get
            Set
                Me("CommunityIconUriFormat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://icon.nicovideo.jp/channel/{0}.jpg")>  _
        Public Property ChannelIconUriFormat() As String
            Get
                Return CType(Me("ChannelIconUriFormat"),String)
            End Get
            Set
                Me("ChannelIconUriFormat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("class=""community_name""[^>]*>\s*<a [^>]*>(?<name>[^<]*)</a>")>  _
        Public Property CommunityPageRegEx() As String
            Get
                Return CType(Me("CommunityPageRegEx"),String)
            End Get
            Set
                Me("CommunityPageRegEx") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("class=""channel_name""[^>]*>\s*<a [^>]*>(?<name>[^<]*)</a>")>  _
        Public Property ChannelPageRegEx() As String
            Get
                Return CType(Me("ChannelPageRegEx"),String)
            End Get
            Set
                Me("ChannelPageRegEx") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LiveProgramPage_ProgramRegEx() As String
            Get
                Return CType(Me("LiveProgramPage_ProgramRegEx"),String)
            End Get
            Set
                Me("LiveProgramPage_ProgramRegEx") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<meta property=""og:title"" content=""(?<title>[^""]*)""")>  _
        Public Property LiveProgramPage_TitleRegEx() As String
            Get
                Return CType(Me("LiveProgramPage_TitleRegEx"),String)
            End Get
            Set
                Me("LiveProgramPage_TitleRegEx") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<meta property=""og:description"" content=""(?<content>[^""]*)""")>  _
        Public Property LiveProgramPage_ContentRegEx() As String
            Get
                Return CType(Me("LiveProgramPage_ContentRegEx"),String)
            End Get
            Set
                Me("LiveProgramPage_ContentRegEx") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<meta name=""author"" content=""(?<caster>[^""]*)""")>  _
        Public Property LiveProgramPage_CasterRegEx() As String
            Get
                Return CType(Me("LiveProgramPage_CasterRegEx"),String)
            End Get
            Set
                Me("LiveProgramPage_CasterRegEx") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ProxyUserName() As String
            Get
                Return CType(Me("ProxyUserName"),String)
            End Get
            Set
                Me("ProxyUserName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ProxyPassword() As String
            Get
                Return CType(Me("ProxyPassword"),String)
            End Get
            Set
                Me("ProxyPassword") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("30")>  _
        Public Property AirMinutes() As Integer
            Get
                Return CType(Me("AirMinutes"),Integer)
            End Get
            Set
                Me("AirMinutes") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ReadConfig() As Boolean
            Get
                Return CType(Me("ReadConfig"),Boolean)
            End Get
            Set
                Me("ReadConfig") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://namaalert.example/config.asmx")>  _
        Public Property ConfigSoapUri() As String
            Get
                Return CType(Me("ConfigSoapUri"),String)
            End Get
            Set
                Me("ConfigSoapUri") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.Alsario.NamaAlert.MySettings
            Get
                Return Global.Alsario.NamaAlert.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
