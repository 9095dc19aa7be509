' Holds the alert window's opacity and display duration as bindable settings. Each setter stores
' the value and raises PropertyChanged with the property name, and applies no range check, so any
' Double or TimeSpan is kept as given.
Namespace NamaAlert.ViewModel.UISettings
    Public Class BasicOptions
        Inherits ViewModelBase

        Public Property AlertWindowOpacity As Double
            Get
                Return _AlertWindowOpacity
            End Get
            Set(value As Double)
                _AlertWindowOpacity = value
                OnPropertyChanged("AlertWindowOpacity")
            End Set
        End Property
        Private _AlertWindowOpacity As Double

        Public Property AlertWindowDisplayTime As TimeSpan
            Get
                Return _AlertWindowDisplayTime
            End Get
            Set(value As TimeSpan)
                _AlertWindowDisplayTime = value
                OnPropertyChanged("AlertWindowDisplayTime")
            End Set
        End Property
        Private _AlertWindowDisplayTime As TimeSpan

    End Class
End Namespace
