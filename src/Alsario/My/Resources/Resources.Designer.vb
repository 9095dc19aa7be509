Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Public Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        ''' <summary>
        '''   Returns the cached ResourceManager instance used by this class.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Alsario.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        '''   Overrides the current thread's CurrentUICulture property for all
        '''   resource lookups using this strongly typed resource class.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        '''   The application's name: window titles, the tray icon and the single-instance mutex.
        ''' </summary>
        Public ReadOnly Property ApplicationName() As String
            Get
                Return ResourceManager.GetString("ApplicationName", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   The user settings file's name in the user's data folder.
        ''' </summary>
        Public ReadOnly Property UserSettingsFile() As String
            Get
                Return ResourceManager.GetString("UserSettingsFile", resourceCulture)
            End Get
        End Property

        ''' <summary>
        '''   The version, as yy-MM-dd with an optional .n.
        ''' </summary>
        Public ReadOnly Property Version() As String
            Get
                Return ResourceManager.GetString("Version", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TrayIconNormal() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("TrayIconNormal", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Public ReadOnly Property TrayIconAlerted() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("TrayIconAlerted", resourceCulture), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
