''' <summary>
''' Per-channel on/off flags for an alert.
''' </summary>
Public Class DefaultAlertSettings
	Inherits SerializableClass

	Public Sub New()
		' Only the window channel is on by default. Deserialize keeps this value when the element
		' is missing.
		_alertByWindow = True
	End Sub

	''' <summary>
	''' Backing fields are private, so only the public properties reach the reflection-based XML.
	''' </summary>
	Private _alertByWindow As Boolean
	''' <summary>
	''' Serialize writes each flag as an element named after its property, such as
	''' &lt;AlertByWindow&gt;true&lt;/AlertByWindow&gt;, and Deserialize sets it only when exactly
	''' one such element exists, so renaming a property makes saved files fall back to the default.
	''' </summary>
	Public Property AlertByWindow() As Boolean
		Get
			Return _alertByWindow
		End Get
		Set(ByVal value As Boolean)
			_alertByWindow = value
			OnPropertyChanged("AlertByWindow")
		End Set
	End Property

	''' <summary>
	''' Balloon, browser, mail and sound start False, the Boolean default, since the constructor
	''' sets only the window flag.
	''' </summary>
	Private _alertByBalloon As Boolean
	Public Property AlertByBalloon() As Boolean
		Get
			Return _alertByBalloon
		End Get
		Set(ByVal value As Boolean)
			_alertByBalloon = value
			OnPropertyChanged("AlertByBalloon")
		End Set
	End Property

	Private _alertByBrowser As Boolean
	Public Property AlertByBrowser() As Boolean
		Get
			Return _alertByBrowser
		End Get
		Set(ByVal value As Boolean)
			_alertByBrowser = value
			OnPropertyChanged("AlertByBrowser")
		End Set
	End Property

	Private _alertByMail As Boolean
	Public Property AlertByMail() As Boolean
		Get
			Return _alertByMail
		End Get
		Set(ByVal value As Boolean)
			_alertByMail = value
			OnPropertyChanged("AlertByMail")
		End Set
	End Property

	Private _alertBySound As Boolean
	Public Property AlertBySound() As Boolean
		Get
			Return _alertBySound
		End Get
		Set(ByVal value As Boolean)
			_alertBySound = value
			OnPropertyChanged("AlertBySound")
		End Set
	End Property
End Class
