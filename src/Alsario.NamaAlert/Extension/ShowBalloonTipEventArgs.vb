' Event data carrying the BalloonTipContext that a plugin's RequestShowBalloonTip event passes up
' through PluginWrapper.
Namespace Extension
Public Class ShowBalloonTipEventArgs
	Inherits EventArgs

	Public Sub New(ByVal context As Model.BalloonTipContext)
		_BalloonTipContext = context
	End Sub

	Private _BalloonTipContext As Model.BalloonTipContext
	Public ReadOnly Property BalloonTipContext As Model.BalloonTipContext
		Get
			Return _BalloonTipContext
		End Get
	End Property
End Class
End Namespace
