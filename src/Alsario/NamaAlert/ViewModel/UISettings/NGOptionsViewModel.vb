Imports System.Collections.ObjectModel

Namespace NamaAlert.ViewModel.UISettings
    ''' <summary>
    ''' The NG list: while IsEnabled, programs of these stations are dropped as they start.
    ''' </summary>
    Public Class NGOptionsViewModel
        Inherits ViewModelBase

        Public Property IsEnabled As Boolean
            Get
                Return _IsEnabled
            End Get
            Set(value As Boolean)
                _IsEnabled = value
                OnPropertyChanged("IsEnabled")
            End Set
        End Property
        Private _IsEnabled As Boolean

        Public ReadOnly Property Stations As New ObservableCollection(Of Model.Station)()
    End Class
End Namespace
