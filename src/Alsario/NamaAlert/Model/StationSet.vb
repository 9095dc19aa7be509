Option Strict On


Namespace NamaAlert.Model
Partial Public Class StationSet
End Class

End Namespace
