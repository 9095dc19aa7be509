' Base class for live-streaming clients: keeps the live Id, which must not be Nothing, passes the
' cookie on to ClientBase, and exposes the Id as read-only.
Imports System.Net

Namespace LiveStreaming
Public MustInherit Class LiveClientBase
    Inherits ClientBase

#Region "Fields"

    Private _LiveId As Id

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The parameterless constructor leaves LiveId as Nothing.
    ''' </summary>
    Protected Sub New()

    End Sub

    Protected Sub New(ByVal id As Id, ByVal cookie As Cookie)

        MyBase.New(cookie)
        If id Is Nothing Then

            Throw New ArgumentNullException("id")

        End If
        Me._LiveId = id

    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property LiveId As Id
        Get
            Return Me._LiveId
        End Get
    End Property

#End Region


End Class
End Namespace
