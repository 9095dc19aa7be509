Imports Alsario.NamaAlert.Contract

''' <summary>
''' The named-pipe API's start (MainWindow.Start calls ApplicationServer.Open with itself): a host
''' that cannot be opened is reported to the caller. Mono opens no pipe a client could use, so only
''' the failure is run here.
''' </summary>
Public Class ApplicationServerTests

    ''' <summary>A service object that is not marked as a single instance can't be hosted.</summary>
    <Fact>
    Public Sub OpenThrowsWhenTheHostCannotBeOpened()
        Assert.Throws(Of InvalidOperationException)(Sub() ApplicationServer.Open(New Object()))
    End Sub

End Class
