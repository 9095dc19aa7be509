''' <summary>
''' Holds a single Path as a notifying property, written and read by SerializableClass.
''' </summary>
Public Class SoundSettings
	Inherits SerializableClass

	Private _path As String
	Public Property Path() As String
		Get
			Return _path
		End Get
		Set(ByVal value As String)
			_path = value
			OnPropertyChanged("Path")
		End Set
	End Property

End Class
