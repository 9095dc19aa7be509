' Classifies a broadcasting station. None, declared first, is the zero default.
Namespace Model
	Public Enum StationKind
		None
		Community
		Channel
		Official
	End Enum
End Namespace
