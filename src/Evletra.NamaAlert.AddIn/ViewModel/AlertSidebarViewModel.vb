' Sidebar view model that exposes the alert items as an observable collection. Views bind to it
' and see add and remove notifications.
Imports GalaSoft.MvvmLight
Imports System.Collections.ObjectModel

Namespace ViewModel
Public Class AlertSidebarViewModel
    Inherits ViewModelBase

#Region "インスタンスプロパティ"
    ''' <summary>
    ''' Created with the instance and never replaced, so no PropertyChanged is needed for AlertItems
    ''' itself.
    ''' </summary>
    Private _AlertItems As New ObservableCollection(Of AlertItemViewModel)
    Public ReadOnly Property AlertItems() As ObservableCollection(Of AlertItemViewModel)
        Get
            Return _AlertItems
        End Get
    End Property
#End Region

End Class
End Namespace
