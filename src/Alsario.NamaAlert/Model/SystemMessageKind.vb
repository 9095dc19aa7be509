Imports System

Namespace Model
	''' <summary>
	''' Severity levels numbered in declaration order, from Verbose up to Error. Error is bracketed
	''' because it is a keyword.
	''' </summary>
	Public Enum SystemMessageKind
		None
		Verbose
		Information
		Warning
		[Error]
	End Enum
End Namespace
