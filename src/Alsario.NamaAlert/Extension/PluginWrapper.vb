' Loads a plugin library from a path and finds its first public concrete class that implements
' IPlugin and carries PluginAttribute. It exposes that attribute's flags along with a name,
' description and icons read from the library's Resources.xaml. The constructor only inspects the
' type; CreateInstance must run before Initialize or any Execute call does anything, because each
' of them returns early while the instance is Nothing. The capability flags also gate forwarding,
' so a call for a feature the attribute does not declare is ignored. Events raised by the plugin
' instance are re-raised with the wrapper as sender.
Imports System.IO
Imports System.Reflection
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Alsario.NamaAlert.Model

Namespace Extension
Public Class PluginWrapper
	''' <summary>
	''' Full type name found at construction, which CreateInstance later uses to build the instance.
	''' </summary>
	Private FullName As String
	''' <summary>
	''' WithEvents connects the Handles methods below to whichever plugin object is assigned here.
	''' </summary>
	Private WithEvents Instance As IPlugin
	''' <summary>
	''' Stays Nothing when the file is missing or holds no qualifying class, and every property
	''' below then returns its neutral default.
	''' </summary>
	Private Attribute As PluginAttribute

	Public ReadOnly Property Path As String
	Public Sub New(ByVal path As String)
		Me.Path = path
		If Not System.IO.File.Exists(Path) Then
			OnSendSystemMessage(New SystemMessageEventArgs(SystemMessageKind.Error, "ファイルが見つかりません。" & Path))
			Return
		End If

		' GetTypes throws if any type in the library cannot be loaded, and nothing here catches
		' that.
		Dim asm = Assembly.LoadFrom(path)
		Dim ptype As Type = Nothing
		For Each candidateType In asm.GetTypes()
			If candidateType.IsClass AndAlso candidateType.IsPublic AndAlso Not candidateType.IsAbstract Then
				' GetInterface matches by simple name, so any interface named IPlugin qualifies.
				If candidateType.GetInterface("IPlugin") IsNot Nothing Then
					If candidateType.GetCustomAttributes(GetType(PluginAttribute), True).Count > 0 Then
						FullName = candidateType.FullName
						ptype = candidateType
						' Only the first match in GetTypes order is used; other plugin classes in
						' the same library are ignored.
						Exit For
					End If
				End If
			End If
		Next
		' A library without such a class is left like a missing file: Attribute stays Nothing.
		If ptype Is Nothing Then Return
		' First cannot fail here, because the loop already found at least one such attribute on
		' this type.
		Attribute = CType(ptype.GetCustomAttributes(GetType(PluginAttribute), True).First(), PluginAttribute)

		ConstructProperties()
	End Sub

	Private Sub ConstructProperties()
		Try
			Dim dic As New ResourceDictionary()
			Dim asmname = System.IO.Path.GetFileNameWithoutExtension(Path)
			' Setting Source loads the dictionary at once; if the resource is missing it throws,
			' and the catch below leaves the remaining display properties unset.
			dic.Source = New Uri(String.Format(CultureInfo.InvariantCulture, "pack://application:,,,/{0};component/{1}", asmname, "Resources.xaml"))

			_Name = TryConvert(dic, "Name")
			' Under VB string comparison, Nothing equals "", so a missing Name key is reported as
			' an error too.
			If Name = "" Then
				OnSendSystemMessage(New SystemMessageEventArgs(SystemMessageKind.Error, "プラグイン" & asmname & "に適切なリソースが含まれていません。"))
			End If
			_Description = TryConvert(dic, "Description")
			_ContextMenuHeader = TryConvert(dic, "ContextMenuHeader")
			Dim iconPath As String
			iconPath = TryConvert(dic, "SmallIconPath")
			If iconPath IsNot Nothing Then
				' Icon paths are resolved relative to the plugin's own assembly, not the
				' application's.
				_SmallIcon = New BitmapImage(New Uri(String.Format(CultureInfo.InvariantCulture, "pack://application:,,,/{0};component/{1}", asmname, iconPath)))
			End If
			iconPath = TryConvert(dic, "LargeIconPath")
			If iconPath IsNot Nothing Then
				_LargeIcon = New BitmapImage(New Uri(String.Format(CultureInfo.InvariantCulture, "pack://application:,,,/{0};component/{1}", asmname, iconPath)))
			End If

		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Returns the trimmed string for key, or Nothing when the key is absent, its value is Nothing,
	''' or reading it raises a XAML parse error.
	''' </summary>
	Private Shared Function TryConvert(dic As ResourceDictionary, key As String) As String
		Try
			If dic.Contains(key) AndAlso dic(key) IsNot Nothing Then
				Return CStr(dic(key)).Trim()
			End If
		Catch ex As System.Windows.Markup.XamlParseException
		End Try
		Return Nothing
	End Function

	Public Sub CreateInstance()
		' Repeated calls keep the first instance, so its state and event wiring persist.
		If Instance IsNot Nothing Then Return
		If Not System.IO.File.Exists(Path) Then
			OnSendSystemMessage(New SystemMessageEventArgs(SystemMessageKind.Error, "ファイルが見つかりません。" & Path))
			Return
		End If

		Try
			Dim asm = Assembly.LoadFrom(Path)
			' Any failure is swallowed and leaves Instance Nothing, which makes every forwarding
			' method do nothing.
			Instance = CType(asm.CreateInstance(FullName), IPlugin)
		Catch ex As Exception
		End Try
	End Sub

	Public Sub Initialize(settings As IPluginSettings)
		If Instance Is Nothing Then Return
		Instance.Initialize(settings)
	End Sub

	Public Sub EditOptions(dialogOwner As Window)
		If Instance Is Nothing Then Return
		If Not HasEditableOptions Then Return
		Instance.EditOptions(dialogOwner)
	End Sub

	Public Sub ExecuteAlert(program As LiveProgram)
		If Instance Is Nothing Then Return
		If Not HasAlertFunction Then Return
		Instance.ExecuteAlert(program)
	End Sub

	Public Sub ExecuteAction(program As LiveProgram)
		If Instance Is Nothing Then Return
		If Not HasProgramAction Then Return
		Instance.ExecuteAction(program)
	End Sub

	Public Sub ExecuteWhenLiveProgramStarted(liveProgram As LiveProgram)
		If Instance Is Nothing Then Return
		' Any notify mode other than None passes the call through; the wrapper does not tell the
		' other modes apart.
		If RequireLiveProgramNotify = Extension.LiveProgramNotify.None Then Return
		Instance.ExecuteWhenLiveProgramStarted(liveProgram)
	End Sub

	Public ReadOnly Property Guid As Guid
		Get
			' Nothing converts to Guid.Empty here.
			If Attribute Is Nothing Then Return Nothing
			Return Attribute.Guid
		End Get
	End Property

	Public ReadOnly Property RequireLiveProgramNotify As LiveProgramNotify
		Get
			If Attribute Is Nothing Then Return Extension.LiveProgramNotify.None
			Return Attribute.RequireLiveProgramNotify
		End Get
	End Property

	Public ReadOnly Property HasProgramAction As Boolean
		Get
			If Attribute Is Nothing Then Return False
			Return Attribute.HasProgramAction
		End Get
	End Property

	Public ReadOnly Property HasAlertFunction As Boolean
		Get
			If Attribute Is Nothing Then Return False
			Return Attribute.HasAlertFunction
		End Get
	End Property

	Public ReadOnly Property HasEditableOptions As Boolean
		Get
			If Attribute Is Nothing Then Return False
			Return Attribute.HasEditableOptions
		End Get
	End Property

	Public ReadOnly Property PublisherUrl As String
		Get
			If Attribute Is Nothing Then Return Nothing
			Return Attribute.PublisherUrl
		End Get
	End Property

	''' <summary>
	''' Name through LargeIcon are set only by ConstructProperties and stay Nothing when resources
	''' are missing.
	''' </summary>
	Public ReadOnly Property Name As String

	Public ReadOnly Property Description As String

	Public ReadOnly Property ContextMenuHeader As String

	Public ReadOnly Property SmallIcon As ImageSource

	Public ReadOnly Property LargeIcon As ImageSource

	Public Event RequestShowBalloonTip As EventHandler(Of ShowBalloonTipEventArgs)
	Protected Overridable Sub OnRequestShowBalloonTip(e As ShowBalloonTipEventArgs)
		RaiseEvent RequestShowBalloonTip(Me, e)
	End Sub

	Public Event RequestShowAlertWindow As EventHandler(Of ShowAlertWindowEventArgs)
	Protected Overridable Sub OnRequestShowAlertWindow(e As ShowAlertWindowEventArgs)
		RaiseEvent RequestShowAlertWindow(Me, e)
	End Sub

	Public Event RequestOpenUri As EventHandler(Of OpenUriEventArgs)
	Protected Overridable Sub OnRequestOpenUri(e As OpenUriEventArgs)
		RaiseEvent RequestOpenUri(Me, e)
	End Sub

	Public Event SendSystemMessage As EventHandler(Of Model.SystemMessageEventArgs)
	Protected Overridable Sub OnSendSystemMessage(e As Model.SystemMessageEventArgs)
		RaiseEvent SendSystemMessage(Me, e)
	End Sub

	Public Event RequestSaveSettings As EventHandler(Of SaveSettingsEventArgs)
	Protected Overridable Sub OnRequestSaveSettings(e As SaveSettingsEventArgs)
		RaiseEvent RequestSaveSettings(Me, e)
	End Sub

	''' <summary>
	''' Each handler re-raises the plugin's event with the same arguments, so listeners subscribe
	''' once to the wrapper rather than to the plugin.
	''' </summary>
	Private Sub Instance_RequestOpenUri(sender As Object, e As OpenUriEventArgs) Handles Instance.RequestOpenUri
		OnRequestOpenUri(e)
	End Sub

	Private Sub Instance_RequestShowAlertWindow(sender As Object, e As ShowAlertWindowEventArgs) Handles Instance.RequestShowAlertWindow
		OnRequestShowAlertWindow(e)
	End Sub

	Private Sub Instance_RequestShowBalloonTip(sender As Object, e As ShowBalloonTipEventArgs) Handles Instance.RequestShowBalloonTip
		OnRequestShowBalloonTip(e)
	End Sub

	Private Sub Instance_SendSystemMessage(sender As Object, e As Model.SystemMessageEventArgs) Handles Instance.SendSystemMessage
		OnSendSystemMessage(e)
	End Sub

	Private Sub Instance_RequestSaveSettings(sender As Object, e As SaveSettingsEventArgs) Handles Instance.RequestSaveSettings
		OnRequestSaveSettings(e)
	End Sub
End Class
End Namespace
