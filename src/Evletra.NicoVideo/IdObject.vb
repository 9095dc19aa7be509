Imports System.Runtime.Serialization

''' <summary>
''' Base of the site's objects that an <see cref="Id"/> names (programs, users, stations, videos).
''' </summary>
<DataContract()>
Public MustInherit Class IdObject

    <DataMember()>
    Private _Id As Id

    Protected Sub New()
    End Sub

    Protected Sub New(ByVal id As Id)
        _Id = id
    End Sub

    Protected Sub New(ByVal id As String)
        Me.New(New Id(id))
    End Sub

    Public ReadOnly Property Id As Id
        Get
            Return _Id
        End Get
    End Property

End Class
