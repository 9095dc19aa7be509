' Event data with no payload; the event itself carries the meaning.
Namespace Extension
Public Class ShowAlertWindowEventArgs
	Inherits EventArgs

End Class
End Namespace
