''' <summary>
''' The program's error log. Entries go to My.Log, whose file log lies under the user's
''' application data folder.
''' </summary>
Friend Module ErrorLog

    Public Sub Write(ByVal ex As Exception)
        My.Log.WriteException(ex)
    End Sub

End Module
