' Pairs a description with an ordered list of grouping descriptions and tells whether another list
' describes the same grouping. Equals walks both lists by position, so the same entries in a
' different order do not match.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data
Imports Alsario.NamaAlert.ViewModel
Imports Xceed.Wpf.DataGrid

Namespace NamaAlert.Grouping

    Public Class GroupingItem
        Public Property Description As String

        ''' <summary>
        ''' The list is created once and exposed only through a read-only property, so callers
        ''' change its contents rather than replace it.
        ''' </summary>
        Private _groupDescriptions As New ObservableCollection(Of GroupDescription)

        Public ReadOnly Property GroupDescriptions As ObservableCollection(Of GroupDescription)
            Get
                Return _groupDescriptions
            End Get
        End Property

        ''' <summary>
        ''' グルーピング項目のリストが一致するか判定します。
        ''' </summary>
        ''' <param name="groupDescriptions"></param>
        Public Function Equals(groupDescriptions As ObservableCollection(Of GroupDescription)) As Boolean
            ' Nothing, or a list of a different length, never matches; two empty lists match.
            If (groupDescriptions Is Nothing)
                Return False
            End If
            If (groupDescriptions.Count = _groupDescriptions.Count)
                Dim i = 0
                For i = 0 To _groupDescriptions.Count - 1
                    ' A position matches if it holds the same instance, or two
                    ' PropertyGroupDescription or two DataGridGroupDescription objects with equal
                    ' PropertyName; a mix of types fails.
                    If (_groupDescriptions(i) Is groupDescriptions(i))
                        Continue For
                    End If
                    Dim lGroupDescription = TryCast(_groupDescriptions(i), PropertyGroupDescription)
                    Dim rGroupDescription = TryCast(groupDescriptions(i), PropertyGroupDescription)
                    If (lGroupDescription IsNot Nothing AndAlso rGroupDescription IsNot Nothing)
                        If (lGroupDescription.PropertyName <> rGroupDescription.PropertyName)
                            Return False
                        End If
                    Else
                        ' Only PropertyName is compared, so two ProgramGroupDescription instances
                        ' named Group count as equal whatever their flags or ProgramGroup.
                        Dim lGrid = TryCast(_groupDescriptions(i), DataGridGroupDescription)
                        Dim rGrid = TryCast(groupDescriptions(i), DataGridGroupDescription)
                        If (lGrid IsNot Nothing AndAlso rGrid IsNot Nothing)
                            If (lGrid.PropertyName <> rGrid.PropertyName)
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    End If
                Next
                Return True
            End If
            Return False
        End Function
    End Class
End Namespace
