' Holds a browser executable path and its argument template as bindable settings, each raising
' PropertyChanged when set.
Namespace NamaAlert.ViewModel.UISettings
    Public Class BrowserOptionsViewModel
        Inherits ViewModelBase

        Public Property Path As String
            Get
                Return _Path
            End Get
            Set(value As String)
                _Path = value
                OnPropertyChanged("Path")
            End Set
        End Property
        Private _Path As String

        Public Property Args As String
            Get
                Return _Args
            End Get
            Set(value As String)
                _Args = value
                OnPropertyChanged("Args")
            End Set
        End Property
        ''' <summary>
        ''' Args starts as the literal template "{url}", while Path starts as Nothing.
        ''' </summary>
        Private _Args As String = "{url}"
    End Class
End Namespace
