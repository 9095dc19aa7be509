Imports System.ServiceModel
Imports System.Threading.Tasks
Imports Alsario.ServiceReference
Imports Stubs.LiveService

''' <summary>
''' The remote config job: ConfigSoapClient asks the config service at the address that
''' My.Settings.ConfigSoapUri names, here the stand-in's.
''' </summary>
Public Class ConfigSoapClientTests

    ''' <summary>As MainWindow.Start calls it: GetSettingsAsync, answered by GetSettingsCompleted.</summary>
    <Fact>
    Public Async Function GetSettingsAsyncRaisesGetSettingsCompletedWithTheServicePairs() As Task
        ' Using disposes the server when the test ends, even after a failed assertion.
        Using server As New LiveServer()
            server.Config.Add("LatestVersion", "11-02-03")
            server.Config.Add("UserAgent", "NamaAlert/2")
            server.Start()
            ' The endpoint is built from the server's own port, so the SOAP call goes to this
            ' local server instead of a configured address.
            Dim client As New ConfigSoapClient(New BasicHttpBinding(), New EndpointAddress("http://127.0.0.1:" & server.Port & "/config.asmx"))
            Dim completed As New TaskCompletionSource(Of KeyValuePair())
            AddHandler client.GetSettingsCompleted, Sub(sender, e)
                                                        ' This turns the event-based call into a task. An
                                                        ' error faults the task, so reading Result later
                                                        ' rethrows the error instead of yielding Nothing.
                                                        If e.Error IsNot Nothing Then completed.TrySetException(e.Error) Else completed.TrySetResult(e.Result)
                                                    End Sub
            client.GetSettingsAsync("10-12-12")
            Dim pending = completed.Task
            ' If the 60 second delay finishes first, Assert.Same fails instead of leaving the test
            ' hanging.
            Assert.Same(pending, Await Task.WhenAny(pending, Task.Delay(TimeSpan.FromSeconds(60))))
            client.Close()

            Dim pairs = pending.Result.ToDictionary(Function(p) p.Key, Function(p) p.Value)
            ' A count of exactly 2 shows that no pairs beyond the two configured ones came back.
            Assert.Equal(2, pairs.Count)
            Assert.Equal("11-02-03", pairs("LatestVersion"))
            Assert.Equal("NamaAlert/2", pairs("UserAgent"))
        End Using
    End Function

End Class
