Namespace Model
''' <summary>
''' Event data for one live program; the constructor stores the reference it is given without
''' checks, so Nothing is accepted.
''' </summary>
Public Class LiveProgramEventArgs
	Inherits EventArgs

	Public Sub New(ByVal liveProgram As LiveProgram)
		Me.LiveProgram = liveProgram
	End Sub

	Public ReadOnly Property LiveProgram As LiveProgram
End Class

Public Class StationEventArgs
	Inherits EventArgs

	Public Sub New(ByVal station As Station)
		Me.Station = station
	End Sub

	Public ReadOnly Property Station As Station
End Class

''' <summary>
''' Pairs a message kind with its text; both are stored as passed and are read-only after
''' construction.
''' </summary>
Public Class SystemMessageEventArgs
	Inherits EventArgs

	Public Sub New(ByVal kind As SystemMessageKind, ByVal message As String)
		Me.Kind = kind
		Me.Message = message
	End Sub

	Public ReadOnly Property Kind As SystemMessageKind
	Public ReadOnly Property Message As String
End Class

''' <summary>One entry of the system message list that the main window's view model keeps.</summary>
Public Class SystemMessage
End Class
End Namespace
