' Code-behind class KeywordPage in NamaAlert, declaring no members of its own.
Namespace NamaAlert
Public Class KeywordPage

End Class
End Namespace
