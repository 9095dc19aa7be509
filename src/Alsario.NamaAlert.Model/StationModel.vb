''' <summary>
''' Holds a station Id and Name; Kind follows the Id prefix: "ch1" gives Channel, "co1" gives
''' Community, others None, and a Nothing Id throws.
''' </summary>
Public Class StationModel
    Public Property Id As String
    Public ReadOnly Property Kind As StationKind
        Get
            If Id.StartsWith("ch") Then
                Return StationKind.Channel
            ElseIf Id.StartsWith("co") Then
                Return StationKind.Community
            Else
                Return StationKind.None
            End If
        End Get
    End Property
    Public Property Name As String
End Class
