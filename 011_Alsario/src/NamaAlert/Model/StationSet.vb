Option Strict On

Imports Engine.LiveSite

Namespace NamaAlert.Model
Partial Public Class StationSet
End Class

End Namespace
