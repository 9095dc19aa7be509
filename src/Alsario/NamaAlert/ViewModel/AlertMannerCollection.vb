' Holds AlertMannerViewModel items in an ObservableCollection that notifies bound views of
' changes, and compares equal to any object.
Imports System.Collections.ObjectModel

Namespace NamaAlert.ViewModel
Public Class AlertMannerCollection

    Inherits ObservableCollection(Of AlertMannerViewModel)
    Implements IComparable


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns 0 for any argument, including Nothing.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return 0
    End Function
End Class
End Namespace
