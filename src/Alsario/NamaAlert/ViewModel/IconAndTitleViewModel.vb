' An image and title pair fixed by the constructor. Neither value can change afterward, so it
' raises no change notifications.
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Windows.Media

Namespace NamaAlert.ViewModel
Public Class IconAndTitleViewModel
    Inherits ViewModelBase

    Public Sub New(ByVal icon As ImageSource, ByVal title As String)
        Me._Icon = icon
        Me._Title = title
    End Sub

    Private _Icon As ImageSource
    Public ReadOnly Property Icon() As ImageSource
        Get
            Return _Icon
        End Get
    End Property

    Private _Title As String
    Public ReadOnly Property Title() As String
        Get
            Return _Title
        End Get
    End Property
End Class
End Namespace
