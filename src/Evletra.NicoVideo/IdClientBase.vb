Imports System.Net
Imports System.Text

''' <summary>
''' Base of the clients that fetch the site's data for one <see cref="Id"/>. The requests go
''' through WebRequest.DefaultWebProxy, as every WebClient's do.
''' </summary>
Public MustInherit Class IdClientBase
    Inherits IdObject

    Protected Sub New(ByVal id As Id)
        MyBase.New(id)
    End Sub

    ''' <summary>
    ''' Downloads the page at <paramref name="uri"/> as UTF-8 text; a failed request throws its
    ''' WebException.
    ''' </summary>
    Protected Friend Shared Function GetContent(ByVal uri As Uri) As String
        Using client As New WebClient
            client.Encoding = Encoding.UTF8
            Return client.DownloadString(uri)
        End Using
    End Function

End Class
