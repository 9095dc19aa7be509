''' <summary>
''' Carries one plugin's assembly file path and the Guid read from its plugin attribute, both set in
''' the constructor and exposed read-only.
''' </summary>
Public Class PluginEventArgs : Inherits EventArgs

    Sub New(ByVal pluginPath As String, ByVal guid As Guid)
        _Path = pluginPath
        _Guid = guid
    End Sub

    Private _Path As String
    Public ReadOnly Property Path() As String
        Get
            Return _Path
        End Get
    End Property

    Private _Guid As Guid
    Public ReadOnly Property Guid() As Guid
        Get
            Return _Guid
        End Get
    End Property
End Class
