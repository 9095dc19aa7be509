Option Strict On

Imports Engine.LiveSite

Namespace NamaAlert.Model
Partial Public Class LiveProgramSet
End Class

End Namespace
