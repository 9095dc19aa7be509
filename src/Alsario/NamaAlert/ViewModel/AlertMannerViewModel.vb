' Pairs a plugin with an on/off flag and raises a change notification on each set.
' LiveProgramViewModel.ToModel collects the Guid of the plugin of each enabled pairing.
Option Strict On

Imports System

Namespace NamaAlert.ViewModel
Public Class AlertMannerViewModel
    Inherits ViewModelBase

    Public Sub New()

    End Sub

    Private _IsEnabled As Boolean
    Public Property IsEnabled() As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(ByVal value As Boolean)
            _IsEnabled = value
            OnPropertyChanged("IsEnabled")
        End Set
    End Property

    Private _Plugin As PluginViewModel
    Public Property Plugin() As PluginViewModel
        Get
            Return _Plugin
        End Get
        Set(ByVal value As PluginViewModel)
            _Plugin = value
            OnPropertyChanged("Plugin")
        End Set
    End Property
End Class
End Namespace
