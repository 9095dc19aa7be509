Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Alsario.NamaAlert.Engine.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property StationArchiveOfflineFileName() As String
            Get
                Return ResourceManager.GetString("StationArchiveOfflineFileName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property StationArchiveOnlineFileName() As String
            Get
                Return ResourceManager.GetString("StationArchiveOnlineFileName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property StationArchiveUriFormat() As String
            Get
                Return ResourceManager.GetString("StationArchiveUriFormat", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CommunityUriFormatForRetrieving() As String
            Get
                Return ResourceManager.GetString("CommunityUriFormatForRetrieving", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChannelUriFormatForRetrieving() As String
            Get
                Return ResourceManager.GetString("ChannelUriFormatForRetrieving", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChannelNameRegEx() As String
            Get
                Return ResourceManager.GetString("ChannelNameRegEx", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CommunityNameRegExOnThumbPage() As String
            Get
                Return ResourceManager.GetString("CommunityNameRegExOnThumbPage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CommunityLevelRegExOnThumbPage() As String
            Get
                Return ResourceManager.GetString("CommunityLevelRegExOnThumbPage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CommunityMemberCountRegExOnThumbPage() As String
            Get
                Return ResourceManager.GetString("CommunityMemberCountRegExOnThumbPage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SchemaMajor() As String
            Get
                Return ResourceManager.GetString("SchemaMajor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SchemaMinor() As String
            Get
                Return ResourceManager.GetString("SchemaMinor", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
