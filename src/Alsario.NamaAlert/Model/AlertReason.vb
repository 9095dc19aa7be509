' Names why a program was alerted. None comes first, so it equals zero.
Imports System

Namespace Model
	''' <summary>通知する理由を表します。</summary>
	Public Enum AlertReason
		None
		''' <summary>通知対象です。</summary>
		AlertTarget

		''' <summary>キーワードを含みます。</summary>
		Keyword

		''' <summary>プラグインがこの番組を検知しました。</summary>
		Plugin
	End Enum
End Namespace
