' Defines what a plugin exposes to its host. The host passes it a settings store, calls it for
' alerted, acted-on or newly started live programs, and opens its options under an owner window.
' The plugin raises events to ask the host to show balloons or alert windows, open a URI, save
' settings or log messages.
Imports System
Imports System.Windows
Imports Alsario.NamaAlert.Model

Namespace Extension
	Public Interface IPlugin

		'' Event

		Event RequestShowBalloonTip As EventHandler(Of ShowBalloonTipEventArgs)

		Event RequestShowAlertWindow As EventHandler(Of ShowAlertWindowEventArgs)

		Event RequestOpenUri As EventHandler(Of OpenUriEventArgs)

		Event RequestSaveSettings As EventHandler(Of SaveSettingsEventArgs)

		Event SendSystemMessage As EventHandler(Of SystemMessageEventArgs)

		'' Method

		Sub Initialize(ByVal settings As IPluginSettings)

		Sub ExecuteAlert(ByVal program As LiveProgram)

		Sub ExecuteAction(ByVal program As LiveProgram)

		Sub ExecuteWhenLiveProgramStarted(ByVal liveProgram As LiveProgram)

		Sub EditOptions(ByVal dialogOwner As Window)

	End Interface
End Namespace
