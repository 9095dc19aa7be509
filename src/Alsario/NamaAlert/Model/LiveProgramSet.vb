Option Strict On


Namespace NamaAlert.Model
Partial Public Class LiveProgramSet
End Class

End Namespace
