' Scans a folder for plugin assemblies on a background thread and reports each match through
' PluginFound. FindPluginsAsync starts a fresh worker with the folder path. DoWork loads each DLL
' and raises PluginFound for every qualifying class. A file that fails to load or inspect produces
' an error system message, and the scan moves on to the next file.
Imports Alsario.NamaAlert.Model
Public Class PluginManager : Implements ISystemMessageSender
#Region "Event"
    Public Event PluginFound As EventHandler(Of PluginEventArgs)
    Protected Overridable Sub OnPluginFound(ByVal e As PluginEventArgs)
        RaiseEvent PluginFound(Me, e)
    End Sub
    Public Event SendSystemMessage As EventHandler(Of SystemMessageEventArgs) Implements ISystemMessageSender.SendSystemMessage
    Protected Overridable Sub OnSendSystemMessage(ByVal e As SystemMessageEventArgs)
        RaiseEvent SendSystemMessage(Me, e)
    End Sub
#End Region

#Region "Search Plugins"
    Private WithEvents FindWorker As ComponentModel.BackgroundWorker
    Private Sub FindWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles FindWorker.DoWork
        Dim path As String = DirectCast(e.Argument, String)
        ' A missing folder ends the scan without any message.
        If Not IO.Directory.Exists(path) Then Exit Sub

        ' Only the folder itself is searched, not its subfolders.
        Dim modules As String() = IO.Directory.GetFiles(path, "*.dll")
        For Each m As String In modules
            Try
                Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(m)
                ' If GetTypes throws, the Catch below skips the rest of that file only.
                For Each t As Type In asm.GetTypes
                    ' A class counts as a plugin only if it is public and concrete, has an
                    ' interface named IPlugin, and carries PluginAttribute, including one
                    ' inherited from a base class.
                    If t.IsClass AndAlso _
                        t.IsPublic AndAlso _
                        Not t.IsAbstract AndAlso _
                        t.GetInterface("IPlugin") IsNot Nothing AndAlso _
                        t.GetCustomAttributes(GetType(Extension.PluginAttribute), True).Count > 0 Then
                        Dim att As Extension.PluginAttribute = t.GetCustomAttributes(GetType(Extension.PluginAttribute), True).First
                        ' This runs on the worker thread, so PluginFound handlers are called there
                        ' too.
                        OnPluginFound(New PluginEventArgs(m, att.Guid))
                    End If
                Next
            Catch ex As Exception
                OnSendSystemMessage(New SystemMessageEventArgs(SystemMessageKind.Error, "FindWorker: " & ex.Message))
            End Try
        Next

    End Sub

    Private Sub FindWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles FindWorker.RunWorkerCompleted
        If e.Cancelled Then Exit Sub
        ' A folder that can't be listed ends the scan with an error message.
        If e.Error IsNot Nothing Then
            OnSendSystemMessage(New SystemMessageEventArgs(SystemMessageKind.Error, "FindWorker: " & e.Error.Message))
            Exit Sub
        End If
        If e.Result Is Nothing Then Exit Sub
        FindWorker.Dispose()
    End Sub

    Public Sub FindPluginsAsync(ByVal path As String)
        ' Each call assigns a new worker to the WithEvents field, so the handlers attach to the
        ' new worker.
        FindWorker = New ComponentModel.BackgroundWorker
        FindWorker.RunWorkerAsync(path)
    End Sub
#End Region

End Class
