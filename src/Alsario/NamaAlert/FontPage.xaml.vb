' Code-behind class FontPage in NamaAlert, declaring no members of its own.
Namespace NamaAlert
Public Class FontPage

End Class
End Namespace
