' Lists the choices of which live program events produce a notification.
Imports System

Namespace Extension
	Public Enum LiveProgramNotify
		None
		''' <summary>すべての新しい番組</summary>
		All
		''' <summary>お気に入りの生主の新しい番組</summary>
		FavoriteOnly
		''' <summary>番組の開始と終了</summary>
		LiveStartedAndClosed
	End Enum
End Namespace
