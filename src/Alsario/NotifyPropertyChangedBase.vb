Imports System.ComponentModel

''' <summary>
''' Base of the program's bindable classes: raises PropertyChanged for the name a setter passes.
''' </summary>
Public MustInherit Class NotifyPropertyChangedBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
