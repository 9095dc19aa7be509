' Bindable view model for one alert target: its type, name, id, and two flags for window and
' browser alerts. Setters raise PropertyChanged on real changes. TypeFriendlyName is derived from
' Type, so changing Type notifies both properties. NormalizedText is a plain auto-property and
' raises no notification.
Imports GalaSoft.MvvmLight

Namespace ViewModel
Public Class AlertTargetViewModel
    Inherits ViewModelBase

#Region "インスタンスプロパティ"

    Private _Type As AlertTargetType
    Public Property Type() As AlertTargetType
        Get
            Return _Type
        End Get
        Set(value As AlertTargetType)
            ' Enum values compare by their underlying number, so setting the current value again
            ' raises nothing.
            If value <> _Type Then
                _Type = value
                RaisePropertyChanged("Type")
                ' TypeFriendlyName has no setter of its own. It only refreshes in bound views when
                ' Type announces it here.
                RaisePropertyChanged("TypeFriendlyName")
            End If
        End Set
    End Property

    Public ReadOnly Property TypeFriendlyName() As String
        Get
            ' Enum.ToString returns the member name, or the numeric text for a value that matches
            ' no member.
            Return Type.ToString()
        End Get
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            If value <> _Name Then
                _Name = value
                RaisePropertyChanged("Name")
            End If
        End Set
    End Property

    Private _AlertByWindow As Boolean
    Public Property AlertByWindow() As Boolean
        Get
            Return _AlertByWindow
        End Get
        Set(value As Boolean)
            If value <> _AlertByWindow Then
                _AlertByWindow = value
                RaisePropertyChanged("AlertByWindow")
            End If
        End Set
    End Property

    Private _AlertByBrowser As Boolean
    Public Property AlertByBrowser() As Boolean
        Get
            Return _AlertByBrowser
        End Get
        Set(value As Boolean)
            If value <> _AlertByBrowser Then
                _AlertByBrowser = value
                RaisePropertyChanged("AlertByBrowser")
            End If
        End Set
    End Property


    Private _Id As String
    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(value As String)
            If value <> _Id Then
                _Id = value
                RaisePropertyChanged("Id")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Auto-property without change notification, so views bound to it won't update when it is
    ''' reassigned.
    ''' </summary>
    Public Property NormalizedText() As String

#End Region

End Class
End Namespace
