' Event data pairing a received Message with the error, cancellation flag and user state of an
' asynchronous receive.
Imports System.ComponentModel

Namespace LiveStreaming

    Public Class ReceiveCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Private _Message As Message

        Public ReadOnly Property Message As Message
            Get
                ' Throws on a stored error or cancellation, so Message is only returned after
                ' success.
                RaiseExceptionIfNecessary()
                Return _Message
            End Get
        End Property

        Public Sub New(ByVal message As Message, ByVal [error] As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New([error], cancelled, userState)
            _Message = message
        End Sub
    End Class
End Namespace
