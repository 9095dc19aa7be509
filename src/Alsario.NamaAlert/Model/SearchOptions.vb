' Bit flags that tune keyword matching. The values start at &H2, so bit &H1 is unused.
Imports System

Namespace Model
	<Flags()> _
	Public Enum SearchOptions
		None = 0
		IgnoreCase = &H2
		IgnoreHalfwidth = &H4
		IgnoreKana = &H8
		UseRegEx = &H10
	End Enum
End Namespace
