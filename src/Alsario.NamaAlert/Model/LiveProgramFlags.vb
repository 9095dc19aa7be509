' Bit flags for live program attributes, meant to be combined with Or.
Imports System

Namespace Model
	<Flags()> _
    Public Enum LiveProgramFlags
        None = 0
		Reserved = &H1
		MemberOnly = &H2
        Face = &H4
		''' <summary>トーーツッ！</summary>
		Totsu = &H8
    End Enum
End Namespace
