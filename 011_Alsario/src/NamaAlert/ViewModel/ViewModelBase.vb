Namespace NamaAlert.ViewModel
    ''' <summary>
    ''' Base of the view models; change notification comes from NotifyPropertyChangedBase.
    ''' </summary>
    Public MustInherit Class ViewModelBase
        Inherits NotifyPropertyChangedBase
    End Class
End Namespace
