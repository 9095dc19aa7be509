' Marks a plugin class with its identity Guid and capability flags, which PluginWrapper reads to
' decide which calls it forwards to the plugin.
Namespace Extension
<AttributeUsage(AttributeTargets.Class)>
Public NotInheritable Class PluginAttribute
	Inherits Attribute

	Public Sub New(ByVal guid As String)
		Me.Guid = New Guid(guid)
	End Sub

	Public ReadOnly Property Guid As Guid

	Public Property RequireLiveProgramNotify As LiveProgramNotify
	Public Property HasProgramAction As Boolean
	Public Property HasAlertFunction As Boolean
	Public Property HasEditableOptions As Boolean
	Public Property PublisherUrl As String

End Class
End Namespace
