' Event data carrying a Uri that the constructor rebuilds from the argument's string form.
Namespace Extension
Public Class OpenUriEventArgs
	Inherits EventArgs

	Public Sub New(uri As Uri)
		_Uri = New Uri(uri.ToString())
	End Sub

	Private _Uri As Uri
	Public ReadOnly Property Uri As Uri
		Get
			Return _Uri
		End Get
	End Property
End Class
End Namespace
