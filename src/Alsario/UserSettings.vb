' Root of the user's settings: station and keyword lists plus one object each for general, mail,
' browser, sound and default alert settings, all created with the instance so none starts as
' Nothing.
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Public Class UserSettings
    Inherits SerializableClass
    Private _stations As New ObservableCollection(Of Station)
    Private _keywords As New ObservableCollection(Of Keyword)
    Private _general As New GeneralSettings
    Private _mail As New MailSettings
    Private _browser As New BrowserSettings
    Private _sound As New SoundSettings
    Private _defaultAlert As New DefaultAlertSettings
    ''' <summary>
    ''' Stations and Keywords have no setters, so the same collection instances last for the
    ''' object's lifetime; changes go through their contents, which ObservableCollection reports to
    ''' bindings.
    ''' </summary>
    Public ReadOnly Property Stations() As ObservableCollection(Of Station)
        Get
            Return _stations
        End Get
    End Property
    Public ReadOnly Property Keywords() As ObservableCollection(Of Keyword)
        Get
            Return _keywords
        End Get
    End Property
    ''' <summary>
    ''' Replacing a whole section raises a change notification for it through OnPropertyChanged, so
    ''' bindings to paths such as Mail.Password pick up the new object.
    ''' </summary>
    Public Property General() As GeneralSettings
        Get
            Return _general
        End Get
        Set(ByVal value As GeneralSettings)
            _general = value
            OnPropertyChanged("General")
        End Set
    End Property
    Public Property Mail() As MailSettings
        Get
            Return _mail
        End Get
        Set(ByVal value As MailSettings)
            _mail = value
            OnPropertyChanged("Mail")
        End Set
    End Property
    Public Property Browser() As BrowserSettings
        Get
            Return _browser
        End Get
        Set(ByVal value As BrowserSettings)
            _browser = value
            OnPropertyChanged("Browser")
        End Set
    End Property
    Public Property Sound() As SoundSettings
        Get
            Return _sound
        End Get
        Set(ByVal value As SoundSettings)
            _sound = value
            OnPropertyChanged("Sound")
        End Set
    End Property
    Public Property DefaultAlert() As DefaultAlertSettings
        Get
            Return _defaultAlert
        End Get
        Set(ByVal value As DefaultAlertSettings)
            _defaultAlert = value
            OnPropertyChanged("DefaultAlert")
        End Set
    End Property

End Class
