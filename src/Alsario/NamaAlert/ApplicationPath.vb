' Carries two folder paths and a database file name as plain strings.
Namespace NamaAlert
Public Class ApplicationPath
    Public Property UserDataFolder As String
    Public Property CacheFolder As String
    Public Property DatabaseFileName As String
End Class
End Namespace
