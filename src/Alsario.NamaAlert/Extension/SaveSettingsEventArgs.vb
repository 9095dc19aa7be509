' Event data holding a string copy of plugin settings, so later changes to the plugin's own object
' do not alter what is saved.
Namespace Extension
Public Class SaveSettingsEventArgs
	Inherits EventArgs

	Public Sub New(ByVal settings As IPluginSettings)
		' A Nothing argument leaves Settings as Nothing.
		If settings Is Nothing Then Return

		_Settings = New PluginSettings
		For Each name In settings.Names
			Me._Settings.SetString(name, settings.GetString(name))
		Next
	End Sub

	Private _Settings As IPluginSettings
	Public ReadOnly Property Settings As IPluginSettings
		Get
			Return _Settings
		End Get
	End Property
End Class
End Namespace
