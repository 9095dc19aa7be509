' Bindable settings for a mail and password pair. Each setter raises PropertyChanged only when the
' value changes.
Imports GalaSoft.MvvmLight

Namespace ViewModel
Public Class NicoLiveAlertSourceSettingViewModel
    Inherits ViewModelBase

#Region "インスタンスプロパティ"

    Private _Mail As String
    Public Property Mail() As String
        Get
            Return _Mail
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so clearing an unset Mail
            ' raises no notification.
            If value <> _Mail Then
                _Mail = value
                RaisePropertyChanged("Mail")
            End If
        End Set
    End Property

    Private _Password As String
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(value As String)
            If value <> _Password Then
                _Password = value
                RaisePropertyChanged("Password")
            End If
        End Set
    End Property
#End Region


End Class
End Namespace
