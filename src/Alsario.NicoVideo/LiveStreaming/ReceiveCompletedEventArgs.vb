' Completion data for an asynchronous receive, carrying the received Comment with the standard
' error, cancellation and user-state values.
Imports System.ComponentModel
Namespace LiveStreaming
Public Class ReceiveCompletedEventArgs
    Inherits AsyncCompletedEventArgs

    Private _LiveCommentContext As Comment
    Public ReadOnly Property LiveCommentContext As Comment
        Get
            ' The inherited check throws when the operation failed or was cancelled.
            Me.RaiseExceptionIfNecessary()
            Return _LiveCommentContext
        End Get
    End Property
    Public Sub New(ByVal liveCommentContext As Comment, ByVal [error] As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New([error], cancelled, userState)
        Me._LiveCommentContext = liveCommentContext
    End Sub

End Class
End Namespace
