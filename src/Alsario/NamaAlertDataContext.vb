' View model for the main window. The counts, status text and timer flag raise PropertyChanged
' through ViewModelBase on every set so bindings refresh, while Stations, Keywords and Settings
' read through to the current UserSettings.
Imports Alsario.NamaAlert.ViewModel
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class NamaAlertDataContext
    Inherits ViewModelBase

    Private _AlertedProgramsCount As Integer
    Public Property AlertedProgramsCount() As Integer
        Get
            Return _AlertedProgramsCount
        End Get
        Set(ByVal value As Integer)
            _AlertedProgramsCount = value
            OnPropertyChanged("AlertedProgramsCount")
        End Set
    End Property

    Private _AlertedStationsCount As Integer
    Public Property AlertedStationsCount() As Integer
        Get
            Return _AlertedStationsCount
        End Get
        Set(ByVal value As Integer)
            _AlertedStationsCount = value
            OnPropertyChanged("AlertedStationsCount")
        End Set
    End Property

    ''' <summary>
    ''' Created once and only mutated, so bound views keep the same instance.
    ''' </summary>
    Private _LivePrograms As New ObservableCollection(Of LiveProgram)
    Public ReadOnly Property LivePrograms() As ObservableCollection(Of LiveProgram)
        Get
            Return _LivePrograms
        End Get
    End Property

    ''' <summary>
    ''' Read from _userSettings on each get. SetUserSettings raises no change notice, so bindings
    ''' that have already read it keep the old collections until they read again.
    ''' </summary>
    Public ReadOnly Property [Stations]() As ObservableCollection(Of Station)
        Get
            Return _userSettings.Stations
        End Get
    End Property

    Public ReadOnly Property [Keywords]() As ObservableCollection(Of Keyword)
        Get
            Return _userSettings.Keywords
        End Get
    End Property

    ''' <summary>
    ''' Starts as a new UserSettings so the pass-through properties work before SetUserSettings is
    ''' called.
    ''' </summary>
    Private _userSettings As New UserSettings
    Public Sub SetUserSettings(ByVal settings As UserSettings)
        _userSettings = settings
    End Sub

    Public ReadOnly Property Settings() As UserSettings
        Get
            Return _userSettings
        End Get
    End Property

    Private _statusBarText As String = ""
    ''' <summary>
    ''' Starts empty rather than Nothing, so a bound text shows blank.
    ''' </summary>
    Public Property StatusBarText() As String
        Get
            Return _statusBarText
        End Get
        Set(ByVal value As String)
            _statusBarText = value
            OnPropertyChanged("StatusBarText")
        End Set
    End Property

    Private _runningTimer As Boolean
    Public Property RunningTimer() As Boolean
        Get
            Return _runningTimer
        End Get
        Set(ByVal value As Boolean)
            _runningTimer = value
            OnPropertyChanged("RunningTimer")
        End Set
    End Property

    Public ReadOnly Property Version() As String
        Get
            ' Taken from the assembly version on each read.
            Return My.Application.Info.Version.ToString
        End Get
    End Property
End Class
