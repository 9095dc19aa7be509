Imports System.Globalization

Namespace LiveStreaming
''' <summary>
''' The alert server that <see cref="LiveAlertClient"/> reads: Fill asks api/getalertinfo for its
''' address, port and thread.
''' </summary>
Friend Class AlertInfo

    Private Const AlertInfoUrl As String = "http://live.nicovideo.jp/api/getalertinfo"

    Public ReadOnly Property MediaServer As MediaServer

    ''' <summary>
    ''' Any status but ok throws a NicoVideoException with the site's error code and description.
    ''' </summary>
    Public Sub Fill()
        Dim document As XDocument = XDocument.Parse(IdClientBase.GetContent(New Uri(AlertInfoUrl)))
        If document.<getalertstatus>.@status.ToUpperInvariant <> "OK" Then
            Throw New NicoVideoException(document.<getalertstatus>.@status, _
                                         document.<getalertstatus>.<error>.<code>.Value, _
                                         document.<getalertstatus>.<error>.<description>.Value)
        End If
        With document.<getalertstatus>.<ms>
            _MediaServer = New MediaServer(.<addr>.Value, Integer.Parse(.<port>.Value, CultureInfo.InvariantCulture), .<thread>.Value)
        End With
    End Sub

End Class
End Namespace
