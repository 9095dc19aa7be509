' Code-behind class BasicPage in NamaAlert, declaring no members of its own.
Namespace NamaAlert
Public Class BasicPage

End Class
End Namespace
