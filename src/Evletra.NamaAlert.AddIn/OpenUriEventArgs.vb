''' <summary>
''' Event data that carries one Uri, set in the constructor and exposed to handlers through a
''' read-only property.
''' </summary>
Public Class OpenUriEventArgs
    Inherits EventArgs

    Private _Uri As Uri
    Public ReadOnly Property Uri() As Uri
        Get
            Return _Uri
        End Get
    End Property

    Public Sub New(uri As Uri)
        _Uri = uri
    End Sub
End Class
