' A read-only view of a live program's title and its member-only and face flags, made sortable by
' title. Each property reads the model live, so it reflects later changes to the model.
Option Strict On

Imports System
Imports System.ComponentModel

Namespace NamaAlert.ViewModel
Public Class LiveProgramTitleSubsetViewModel
    Inherits ViewModelBase
    Implements IComparable

    Public Sub New(ByVal model As Model.LiveProgram)
        Me.Model = model
    End Sub

    Private Model As Model.LiveProgram

    Public ReadOnly Property Title() As String
        Get
            Return Model.Title
        End Get
    End Property

    Public ReadOnly Property IsMemberOnly() As Boolean
        Get
            Return Model.IsMemberOnly
        End Get
    End Property

    Public ReadOnly Property IsFace() As Boolean
        Get
            Return Model.IsFace
        End Get
    End Property

    ''' <summary>
    ''' The string comparisons follow the Option Compare setting in effect. For example, with a
    ''' title of "A" and another of "B", the other is greater, so the result is -1 and "A" sorts
    ''' first. An argument that is not this type compares as 0.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim other As LiveProgramTitleSubsetViewModel = TryCast(obj, LiveProgramTitleSubsetViewModel)
        If other Is Nothing Then
            Return 0
        ElseIf other.Title > Title Then
            Return -1
        ElseIf other.Title < Title Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class
End Namespace
