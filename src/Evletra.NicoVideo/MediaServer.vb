''' <summary>
''' Holds the address, port and thread of a media server exactly as passed to the constructor, with
''' no validation and no setters; PlayerStatus builds one from its ms element.
''' </summary>
Public Class MediaServer
    Private _Address As String
    Private _Port As Integer
    Private _Thread As String

    Public ReadOnly Property Address As String
        Get
            Return _Address
        End Get
    End Property
    Public ReadOnly Property Port As Integer
        Get
            Return _Port
        End Get
    End Property
    Public ReadOnly Property [Thread] As String
        Get
            Return _Thread
        End Get
    End Property

    Public Sub New(ByVal address As String, ByVal port As Integer, ByVal [thread] As String)
        _Address = address
        _Port = port
        _Thread = [thread]
    End Sub

End Class
