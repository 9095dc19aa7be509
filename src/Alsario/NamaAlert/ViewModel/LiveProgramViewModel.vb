' Wraps a LiveProgram for binding. Most properties read and write the model directly and raise a
' change notification on set. IsAlerted, HasRecentInformation and Group live only here. The
' Station and Icon view models are built on first read and then reused. Station change
' notifications are forwarded under this class's own property names, so bindings to Level,
' StationName and the like refresh. ToModel writes the alert-manner choices back into the model's
' station and returns the same model instance.
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace NamaAlert.ViewModel
Public Class LiveProgramViewModel
    Inherits ViewModelBase

    Private Model As Model.LiveProgram

    Sub New(ByVal model As Model.LiveProgram)
        Me.Model = model
    End Sub

    ''' <summary>
    ''' Rebuilds PluginGuids from scratch in AlertManners order. For example, with three manners and
    ''' the second one disabled, the list holds two Guids. Reading Station here creates the station
    ''' view model if it does not exist yet.
    ''' </summary>
    Public Function ToModel() As Model.LiveProgram
        Model.Station.PluginGuids.Clear()
        For Each alertManner As AlertMannerViewModel In Me.Station.AlertManners
            If alertManner.IsEnabled = True Then
                Model.Station.PluginGuids.Add(alertManner.Plugin.Guid)
            End If
        Next alertManner
        Return Model
    End Function

    Public ReadOnly Property Id() As Integer
        Get
            Return Model.Id
        End Get
    End Property

    Public Property Caster() As String
        Get
            ' A missing caster name is shown as an empty string, but the setter stores whatever it
            ' is given.
            Return If(Model.CasterName, "")
        End Get
        Set(ByVal value As String)
            Model.CasterName = value
            OnPropertyChanged("Caster")
        End Set
    End Property

    Public Property Title() As String
        Get
            Return Model.Title
        End Get
        Set(ByVal value As String)
            Model.Title = value
            OnPropertyChanged("Title")
            ' A TitleSubset notification is also raised, so bindings under that name refresh when
            ' the title changes.
            OnPropertyChanged("TitleSubset")
        End Set
    End Property

    Public Property Content() As String
        Get
            Return Model.Content
        End Get
        Set(ByVal value As String)
            Model.Content = value
            OnPropertyChanged("Content")
        End Set
    End Property

    Public Property ShortContent() As String
        Get
            ' CR and LF are removed without adding a space, so "a" CR LF "b" becomes "ab". The
            ' setter stores the raw text.
            Return Model.ShortContent.Replace(ControlChars.Cr, "").Replace(ControlChars.Lf, "")
        End Get
        Set(ByVal value As String)
            Model.ShortContent = value
            OnPropertyChanged("ShortContent")
        End Set
    End Property

    Public Property VisitorCount() As Integer
        Get
            Return Model.VisitorCount
        End Get
        Set(ByVal value As Integer)
            Model.VisitorCount = value
            OnPropertyChanged("VisitorCount")
        End Set
    End Property

    Public Property CommentCount() As Integer
        Get
            Return Model.CommentCount
        End Get
        Set(ByVal value As Integer)
            Model.CommentCount = value
            OnPropertyChanged("CommentCount")
        End Set
    End Property

    Public ReadOnly Property IsMemberOnly() As Boolean
        Get
            Return Model.IsMemberOnly
        End Get
    End Property

    Public ReadOnly Property StartDateTime() As Date
        Get
            Return Model.StartDateTime
        End Get
    End Property

    ''' <summary>
    ''' WithEvents attaches _Station_PropertyChanged as soon as this field is assigned.
    ''' </summary>
    Private WithEvents _Station As StationViewModel
    Public ReadOnly Property Station() As StationViewModel
        Get
            ' The station view model is created once and cached, so every caller shares one
            ' StationViewModel and its AlertManners state.
            If _Station Is Nothing Then
                _Station = New StationViewModel(Model.Station)
            End If
            Return _Station
        End Get
    End Property

    Public ReadOnly Property OfficialTag() As String
        Get
            Return Model.OfficialTag
        End Get
    End Property

    Public ReadOnly Property IsFace() As Boolean
        Get
            Return Model.IsFace
        End Get
    End Property

    Public ReadOnly Property CrawlingDateTime() As Date
        Get
            Return Model.CrawlingDateTime
        End Get
    End Property

    Public ReadOnly Property Uri As Uri
        Get
            Return Model.Uri
        End Get
    End Property

    Public Property IsReserved() As Boolean
        Get
            Return Model.IsReserved
        End Get
        Set(ByVal value As Boolean)
            Model.IsReserved = value
            OnPropertyChanged("IsReserved")
        End Set
    End Property

    Public Property IsOnAir() As Boolean
        Get
            Return Model.IsOnAir
        End Get
        Set(ByVal value As Boolean)
            Model.IsOnAir = value
            OnPropertyChanged("IsOnAir")
        End Set
    End Property

    ''' <summary>
    ''' This flag is not kept in the model, so ToModel does not carry it.
    ''' </summary>
    Private _IsAlerted As Boolean
    Public Property IsAlerted() As Boolean
        Get
            Return _IsAlerted
        End Get
        Set(ByVal value As Boolean)
            _IsAlerted = value
            OnPropertyChanged("IsAlerted")
        End Set
    End Property

    Private _hasRecentInformation As Boolean
    Public Property HasRecentInformation() As Boolean
        Get
            Return _hasRecentInformation
        End Get
        Set(ByVal value As Boolean)
            _hasRecentInformation = value
            OnPropertyChanged("HasRecentInformation")
        End Set
    End Property

    ''' <summary>
    ''' Lets a binding path reach this view model itself.
    ''' </summary>
    Public ReadOnly Property Self() As LiveProgramViewModel
        Get
            Return Me
        End Get
    End Property

#Region "GroupNameable Member"

    Private _Group As String = ""
    ''' <summary>
    ''' The setter raises no change notification, so bound views do not refresh when the group
    ''' changes.
    ''' </summary>
    Public Property Group() As String
        Get
            Return _Group
        End Get
        Set(ByVal value As String)
            _Group = value
        End Set
    End Property

#End Region

#Region "AlertMannerConfigurable Member"

    ''' <summary>
    ''' Gets the station's alert-manner count.
    ''' </summary>
    Public Property AlertManners() As Integer
        Get
            Return Station.AlertManners.Count
        End Get
        Set(ByVal value As Integer)
            'Dummy
        End Set
    End Property

#End Region

    Private _Icon As IconViewModel
    Public ReadOnly Property Icon() As IconViewModel
        Get
            ' Built once, and it reads the station icon on every access.
            If _Icon Is Nothing Then
                _Icon = New IconViewModel(Me)
            End If
            Return _Icon
        End Get
    End Property

    ''' <summary>
    ''' Relaying starts only after Station has first been read and created. "Name" is renamed to
    ''' StationName, and names not listed here are dropped.
    ''' </summary>
    Private Sub _Station_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _Station.PropertyChanged
        Select Case e.PropertyName
            Case "Icon"
                OnPropertyChanged("Icon")
            Case "Level"
                OnPropertyChanged("Level")
            Case "MemberCount"
                OnPropertyChanged("MemberCount")
            Case "Name"
                OnPropertyChanged("StationName")
            Case "UpdateDateTime"
                OnPropertyChanged("UpdateDateTime")
        End Select
    End Sub
    ''' <summary>
    ''' These pass-through properties make Station build the station view model on first read.
    ''' </summary>
    Public ReadOnly Property Level() As Integer
        Get
            Return Station.Level
        End Get
    End Property

    Public ReadOnly Property MemberCount() As Integer
        Get
            Return Station.MemberCount
        End Get
    End Property

    Public ReadOnly Property StationName() As String
        Get
            Return Station.Name
        End Get
    End Property

    Public ReadOnly Property UpdateDateTime() As Date
        Get
            Return Station.UpdateDateTime
        End Get
    End Property
End Class
End Namespace
