Imports System.Globalization

Namespace Model
''' <summary>
''' One live program as the engine reads it from the feed, the reserve schedule or the alert
''' stream. The Station is created with the program, so readers fill it in place.
''' </summary>
<Serializable()>
Public Class LiveProgram
	Implements ICloneable

	Public Property Id As Integer
	Public Property CasterId As Integer
	Public Property Title As String
	Public Property Content As String
	Public Property ShortContent As String
	Public Property CasterName As String
	Public Property Station As New Station
	Public Property IsOnAir As Boolean
	Public Property IsAlerted As Boolean
	Public Property StartDateTime As DateTime
	Public Property CrawlingDateTime As DateTime
	Public Property IsFace As Boolean
	Public Property IsTotsu As Boolean
	Public Property IsMemberOnly As Boolean
	Public Property IsReserved As Boolean
	Public Property OfficialTag As String
	Public Property CommentCount As Integer
	Public Property VisitorCount As Integer

	''' <summary>The program's watch page, lv followed by the Id.</summary>
	Public ReadOnly Property Uri As Uri
		Get
			Return New Uri(String.Format(CultureInfo.InvariantCulture, "http://live.nicovideo.jp/watch/lv{0}", Id))
		End Get
	End Property

	''' <summary>The program's station name, the last line of an alert mail.</summary>
	Public Overrides Function ToString() As String
		Return Station.Name
	End Function

	''' <summary>A copy whose Station is a copy too.</summary>
	Public Function Clone() As Object Implements ICloneable.Clone
		Dim ret = DirectCast(MemberwiseClone(), LiveProgram)
		If Station IsNot Nothing Then ret.Station = Station.Clone()
		Return ret
	End Function
End Class
End Namespace
