' Code-behind class DetailsPage in NamaAlert, declaring no members of its own.
Namespace NamaAlert
Public Class DetailsPage

End Class
End Namespace
