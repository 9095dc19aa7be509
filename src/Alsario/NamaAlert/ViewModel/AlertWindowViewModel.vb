' An empty view model that adds nothing to ViewModelBase.
Option Strict On


Namespace NamaAlert.ViewModel
Public Class AlertWindowViewModel
    Inherits ViewModelBase

    Public Sub New()

    End Sub
End Class
End Namespace
