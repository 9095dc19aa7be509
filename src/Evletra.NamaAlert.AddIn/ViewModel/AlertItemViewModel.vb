' Bindable view model for one alert entry, holding its text, its link and icon addresses, and
' station details. Each setter raises PropertyChanged with the property's name, so bound views
' refresh when a value changes. OpenUriCommand lets the view ask for a Uri to be opened. The
' command passes that Uri to the shared Helper, so Helper must be assigned before the command
' runs.
Imports GalaSoft.MvvmLight
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.Command

Namespace ViewModel
Public Class AlertItemViewModel
    Inherits ViewModelBase

#Region "静的プロパティ"
    ''' <summary>
    ''' Shared by every alert item instance. OpenUri reads it at call time, so assigning it once
    ''' affects all items, including ones already created.
    ''' </summary>
    Public Shared Property Helper() As IHelper

#End Region

#Region "インスタンスプロパティ"

    Private _Id As String
    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(value As String)
            ' VB string <> treats Nothing and "" as equal. Changing Id from Nothing to ""
            ' therefore raises no notification. The same holds for every String property in this
            ' class.
            If value <> _Id Then
                _Id = value
                RaisePropertyChanged("Id")
            End If
        End Set
    End Property

    Private _Title As String
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(value As String)
            If value <> _Title Then
                _Title = value
                RaisePropertyChanged("Title")
            End If
        End Set
    End Property

    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
            If value <> _Description Then
                _Description = value
                RaisePropertyChanged("Description")
            End If
        End Set
    End Property

    Private _Uri As Uri
    Public Property Uri() As Uri
        Get
            Return _Uri
        End Get
        Set(value As Uri)
            ' Uri overloads <>, so this compares addresses rather than references. A new Uri
            ' instance for the same address leaves the field and bindings untouched.
            If value <> _Uri Then
                _Uri = value
                RaisePropertyChanged("Uri")
            End If
        End Set
    End Property

    Private _IconUri As Uri
    Public Property IconUri() As Uri
        Get
            Return _IconUri
        End Get
        Set(value As Uri)
            If value <> _IconUri Then
                _IconUri = value
                RaisePropertyChanged("IconUri")
            End If
        End Set
    End Property

    Private _StationId As String
    Public Property StationId() As String
        Get
            Return _StationId
        End Get
        Set(value As String)
            If value <> _StationId Then
                _StationId = value
                RaisePropertyChanged("StationId")
            End If
        End Set
    End Property

    Private _StationName As String
    Public Property StationName() As String
        Get
            Return _StationName
        End Get
        Set(value As String)
            If value <> _StationName Then
                _StationName = value
                RaisePropertyChanged("StationName")
            End If
        End Set
    End Property


    Private _StationUri As Uri
    Public Property StationUri() As Uri
        Get
            Return _StationUri
        End Get
        Set(value As Uri)
            If value <> _StationUri Then
                _StationUri = value
                RaisePropertyChanged("StationUri")
            End If
        End Set
    End Property

    Private _OpenUriCommand As ICommand
    Public ReadOnly Property OpenUriCommand As ICommand
        Get
            ' The command is built on first access and cached. Repeated bindings then share one
            ' RelayCommand per item.
            If _OpenUriCommand Is Nothing Then
                _OpenUriCommand = New RelayCommand(Of Object)(AddressOf OpenUri)
            End If
            Return _OpenUriCommand
        End Get
    End Property
#End Region

#Region "インスタンスメソッド"
    Private Sub OpenUri(parameter As Object)
        ' A command fired with no parameter does nothing. Otherwise the parameter must be a Uri,
        ' or CType throws InvalidCastException.
        If parameter Is Nothing Then Return
        ' Exceptions from the cast, or from Helper.OpenUri, are caught and discarded. This
        ' includes an unassigned Helper. A failed open never reaches the caller.
        Try
            Helper.OpenUri(CType(parameter, Uri))
        Catch ex As Exception

        End Try
    End Sub

#End Region
End Class
End Namespace
