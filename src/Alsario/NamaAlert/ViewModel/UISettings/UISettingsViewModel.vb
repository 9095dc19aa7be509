Namespace NamaAlert.ViewModel.UISettings
    ''' <summary>
    ''' The main window's settings: the grid, the browser, the details download, the NG list, the
    ''' search and whether the window stays on top.
    ''' </summary>
    Public Class UISettingsViewModel
        Inherits ViewModelBase

        Public ReadOnly Property DataGrid As New DataGridOptionsViewModel()
        Public ReadOnly Property BrowserOptions As New BrowserOptionsViewModel()
        Public ReadOnly Property DetailsOptions As New DetailsOptionsViewModel()
        Public ReadOnly Property NGOptions As New NGOptionsViewModel()
        Public ReadOnly Property SearchOptions As New SearchOptionsViewModel()

        Public Property Topmost As Boolean
            Get
                Return _Topmost
            End Get
            Set(value As Boolean)
                _Topmost = value
                OnPropertyChanged("Topmost")
            End Set
        End Property
        Private _Topmost As Boolean
    End Class
End Namespace
