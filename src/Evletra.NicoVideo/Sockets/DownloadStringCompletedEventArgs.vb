' Event data for a finished string download, carrying the downloaded text beside the base class's
' error, cancellation and user state.
Imports System.ComponentModel

Namespace Sockets
Public Class DownloadStringCompletedEventArgs : Inherits AsyncCompletedEventArgs

    Public ReadOnly Property Result As String
        Get
            ' Throws instead of returning the text when the download failed or was cancelled.
            RaiseExceptionIfNecessary()
            Return _Result
        End Get
    End Property
    Private _Result As String

    Public Sub New(ByVal result As String, _
                   ByVal [error] As System.Exception, _
                   ByVal cancelled As Boolean, _
                   ByVal userState As Object)
        MyBase.New([error], cancelled, userState)
        Me._Result = result
    End Sub
End Class
End Namespace
