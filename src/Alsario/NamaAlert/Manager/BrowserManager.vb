' Opens a URI with a configured program or with the system's default handler, swallowing any
' failure.
Namespace NamaAlert.Manager
    Public NotInheritable Class BrowserManager
        Implements Model.ISystemMessageSender

        Public Event SendSystemMessage As EventHandler(Of Model.SystemMessageEventArgs) Implements Model.ISystemMessageSender.SendSystemMessage

        Protected Sub OnSendSystemMessage(ByVal e As Model.SystemMessageEventArgs)
            RaiseEvent SendSystemMessage(Me, e)
        End Sub

        Public Shared Sub OpenUri(ByVal uri As Uri, ByVal options As ViewModel.UISettings.BrowserOptionsViewModel)
            Try
                ' A Nothing or whitespace-only path falls through to the default handler.
                If options.Path IsNot Nothing AndAlso options.Path.Trim() <> "" Then
                    ' {url} is replaced by the URI text, then String.Format runs with no
                    ' arguments, so a leftover brace throws FormatException, caught below.
                    Process.Start(options.Path, String.Format(Globalization.CultureInfo.CurrentCulture, options.Args.Replace("{url}", uri.ToString())))
                    Return
                End If

                Process.Start(uri.ToString())
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
