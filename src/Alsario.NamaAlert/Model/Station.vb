Imports System.Globalization

Namespace Model
''' <summary>
''' A broadcasting station: a community (co…) or a channel (ch…). Its kind and page follow from
''' the Id's prefix.
''' </summary>
<Serializable()>
Public Class Station
	Public Property Id As String
	Public Property Name As String
	Public Property IconUri As Uri
	Public Property Level As Integer
	Public Property MemberCount As Integer
	Public Property Rating As Integer
	Public Property Note As String
	Public Property IsAlertTarget As Boolean
	Public Property UpdateDateTime As DateTime

	Private _PluginGuids As New List(Of Guid)
	Public ReadOnly Property PluginGuids As IList(Of Guid)
		Get
			Return _PluginGuids
		End Get
	End Property

	''' <summary>Only the prefixes co and ch are known; any other Id, or none, gives None.</summary>
	Public ReadOnly Property Kind As StationKind
		Get
			If Id Is Nothing Then Return StationKind.None
			If Id.StartsWith("co", StringComparison.Ordinal) Then Return StationKind.Community
			If Id.StartsWith("ch", StringComparison.Ordinal) Then Return StationKind.Channel
			Return StationKind.None
		End Get
	End Property

	''' <summary>The station's page; Nothing for a station of no known kind.</summary>
	Public ReadOnly Property Uri As Uri
		Get
			Select Case Kind
				Case StationKind.Community
					Return New Uri(String.Format(CultureInfo.InvariantCulture, "http://com.nicovideo.jp/community/{0}", Id))
				Case StationKind.Channel
					Return New Uri(String.Format(CultureInfo.InvariantCulture, "http://ch.nicovideo.jp/channel/{0}", Id))
			End Select
			Return Nothing
		End Get
	End Property

	Public Function Clone() As Station
		Dim ret = DirectCast(MemberwiseClone(), Station)
		ret._PluginGuids = New List(Of Guid)(_PluginGuids)
		Return ret
	End Function
End Class
End Namespace
