' Bit flags choosing which program fields a keyword search examines.
Imports System

Namespace Model
	<Flags()> _
	Public Enum SearchTarget
		None = 0
		Title = &H2
		Content = &H4
		Caster = &H8
		StationName = &H10
	End Enum
End Namespace
