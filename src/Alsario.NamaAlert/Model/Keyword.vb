' A search keyword with its text, search options, search target and a list of plugin Guids.
Namespace Model
Public Class Keyword
	Public Sub New()
	End Sub

	Private _Text As String
	Public Property Text As String
		Get
			Return _Text
		End Get
		Set(ByVal value As String)
			_Text = value
		End Set
	End Property

	Private _SearchOptions As SearchOptions
	Public Property SearchOptions As SearchOptions
		Get
			Return _SearchOptions
		End Get
		Set(ByVal value As SearchOptions)
			_SearchOptions = value
		End Set
	End Property

	Private _SearchTarget As SearchTarget
	Public Property SearchTarget As SearchTarget
		Get
			Return _SearchTarget
		End Get
		Set(ByVal value As SearchTarget)
			_SearchTarget = value
		End Set
	End Property

	''' <summary>
	''' The list is created with the object and exposed without a setter, so callers change it in
	''' place; every new Keyword starts with an empty list.
	''' </summary>
	Private _PluginGuids As New List(Of Guid)
	Public ReadOnly Property PluginGuids As IList(Of Guid)
		Get
			Return _PluginGuids
		End Get
	End Property

End Class
End Namespace
