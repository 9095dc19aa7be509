' Gives HttpWebRequest blocking request-stream and response calls. Each one starts the Begin
' operation without a callback, waits on its handle, then collects the result.
Imports System.Net
Imports System.IO

Friend Module ExtensionModule

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetRequestStream(ByVal request As HttpWebRequest) As Stream
        Dim requestStreamResult As IAsyncResult = request.BeginGetRequestStream(Nothing, Nothing)
        ' Any failure of the asynchronous operation is rethrown by the End call below, not here.
        requestStreamResult.AsyncWaitHandle.WaitOne()
        Return request.EndGetRequestStream(requestStreamResult)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetResponse(ByVal request As HttpWebRequest) As WebResponse
        Dim responseResult As IAsyncResult = request.BeginGetResponse(Nothing, Nothing)
        responseResult.AsyncWaitHandle.WaitOne()
        Return request.EndGetResponse(responseResult)
    End Function

End Module
