''' <summary>
''' Carries a failure from the video service, optionally with the status, error code and error
''' description taken from its reply. The overloads that take those three strings forward to the
''' five-argument constructor, the only one that stores them.
''' </summary>
Public Class NicoVideoException : Inherits Exception

    Public ReadOnly Property Status As String
    Public ReadOnly Property ErrorCode As String
    Public ReadOnly Property ErrorDescription As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(ByVal status As String, ByVal errorCode As String, ByVal errorDescription As String)
        ' Passes Nothing as the message, so the base Exception falls back to its default message
        ' text.
        Me.New(status, errorCode, errorDescription, Nothing, Nothing)
    End Sub

    Public Sub New(ByVal status As String, ByVal errorCode As String, ByVal errorDescription As String, ByVal innerException As Exception)
        Me.New(status, errorCode, errorDescription, Nothing, innerException)
    End Sub

    Public Sub New(ByVal status As String, ByVal errorCode As String, ByVal errorDescription As String, ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        _Status = status
        _ErrorCode = errorCode
        _ErrorDescription = errorDescription
    End Sub

End Class
