''' <summary>
''' Holds a browser Path, an Args template and a Delay as change-notifying properties that
''' SerializableClass writes to and reads from XML by reflection.
''' </summary>
Public Class BrowserSettings
	Inherits SerializableClass

	Public Sub New()
		' These defaults stay in place when stored XML lacks Args or Delay, because Deserialize
		' only overwrites properties that have a matching element.
		_args = "{url}"
		_Delay = 0
	End Sub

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

	Private _args As String
	Public Property Args() As String
		Get
			Return _args
		End Get
		Set(ByVal value As String)
			_args = value
			OnPropertyChanged("Args")
		End Set
	End Property

	Private _Delay As Integer
	Public Property Delay() As Integer
		Get
			Return _Delay
		End Get
		Set(ByVal value As Integer)
			_Delay = value
			OnPropertyChanged("Delay")
		End Set
	End Property

End Class
