' Holds a live broadcast program's details as a serializable data contract, keyed by the
' identifier kept in IdObject. The constructors that take an identifier also derive the program's
' watch-page Uri from it.
Imports System.Runtime.Serialization

Namespace LiveStreaming
	<DataContract()>
	Public Class LiveProgram
		Inherits IdObject

		Private Const LiveProgramUrlFormat As String = "http://live.nicovideo.jp/watch/{0}"

		''' <summary>
		''' Leaves Uri as Nothing; it is filled only by assignment or from serialized data.
		''' </summary>
		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(ByVal liveId As Id)
			MyBase.New(liveId)
			' Runs after MyBase.New so that Id is already set; the Id's string form fills the {0}
			' placeholder.
			Uri = New Uri(String.Format(LiveProgramUrlFormat, Id))
		End Sub

		Public Sub New(ByVal liveId As String)
			MyBase.New(liveId)
			Uri = New Uri(String.Format(LiveProgramUrlFormat, Id))
		End Sub

		<DataMember()> _
		Public Property Title() As String
		<DataMember()> _
		Public Property Description() As String
		<DataMember()> _
		Public Property Caster() As User
		<DataMember()> _
		Public Property VisitorCount() As Integer
		<DataMember()> _
		Public Property CommentCount() As Integer
		<DataMember()> _
		Public Property StartDateTime() As DateTime
		<DataMember()> _
		Public Property OfficialTag() As String
		<DataMember()> _
		Public Property IsMemberOnly() As Boolean
		<DataMember()> _
		Public Property IsForFace() As Boolean
		<DataMember()> _
		Public Property IsForTotsu() As Boolean
		<DataMember()> _
		Public Property IsForPark() As Boolean
		<DataMember()> _
		Public Property IsReserved() As Boolean
		<DataMember()> _
		Public Property IsOnAir() As Boolean
		''' <summary>
		''' Serialized with the other members, so a restored object keeps its stored Uri rather than
		''' rebuilding it from Id.
		''' </summary>
		<DataMember()> _
		Public Property Uri() As Uri
		<DataMember()> _
		Public Property ChannelCommunity() As ChannelCommunity
		<DataMember()> _
		Public Property IsOfficial() As Boolean

	End Class
End Namespace
