' Shows a live program's station icon for binding, and orders icons by station Id so that sorting
' puts one station's icons side by side.
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Windows.Media

Namespace NamaAlert.ViewModel
Public Class IconViewModel
    Inherits ViewModelBase
    Implements IComparable

    Public Sub New(ByVal viewModel As LiveProgramViewModel)
        Me.ViewModel = viewModel
    End Sub

    Private ViewModel As LiveProgramViewModel

    Public ReadOnly Property Image As ImageSource
        Get
            Return ViewModel.Station.Icon
        End Get
    End Property

    ''' <summary>
    ''' Sorts by ascending station Id. For example, Ids 3 and 7 give -1. An argument that is not an
    ''' IconViewModel compares as equal.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim other As IconViewModel = TryCast(obj, IconViewModel)
        If other Is Nothing Then
            Return 0
        ElseIf other.ViewModel.Station.Id > Me.ViewModel.Station.Id Then
            Return -1
        ElseIf other.ViewModel.Station.Id < Me.ViewModel.Station.Id Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class
End Namespace
