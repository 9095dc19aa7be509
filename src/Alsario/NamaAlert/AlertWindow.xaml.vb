' Code-behind for the AlertWindow window, declaring no members of its own.
Namespace NamaAlert
Public Class AlertWindow

End Class
End Namespace
