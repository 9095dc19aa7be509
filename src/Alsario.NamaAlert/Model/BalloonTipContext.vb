' Read-only title, text and optional Uri for a balloon tip; the two-argument constructor chains to
' the three-argument form with no Uri.
Namespace Model
Public Class BalloonTipContext
	Public Sub New()
	End Sub
	Public Sub New(ByVal title As String, ByVal text As String)
		Me.New(title, text, Nothing)
	End Sub
	Public Sub New(ByVal title As String, ByVal text As String, ByVal uri As Uri)
		Me._Title = title
		Me._Text = text
		Me._Uri = uri
	End Sub

	Private _Title As String
	Public ReadOnly Property Title As String
		Get
			' Title and Text return "" instead of Nothing, even after the parameterless
			' constructor, so callers need no null check; only Uri may be Nothing.
			If _Title Is Nothing Then Return ""
			Return _Title
		End Get
	End Property

	Private _Text As String
	Public ReadOnly Property Text As String
		Get
			If _Text Is Nothing Then Return ""
			Return _Text
		End Get
	End Property

	Private _Uri As Uri
	Public ReadOnly Property Uri As Uri
		Get
			Return _Uri
		End Get
	End Property
End Class
End Namespace
