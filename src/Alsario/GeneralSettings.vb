' Keeps the general application options as notifying properties for SerializableClass to persist.
' The only derived value, EnableNiconamaCommentViewer, checks the configured path against the file
' system on each read, which is why System.IO is imported.
Imports System.IO

Public Class GeneralSettings
	Inherits SerializableClass

	Public Sub New()
		' These defaults survive loading when the XML lacks these elements. Interval starts at
		' Normal, the enum's only member.
		_detailsGettingEnabled = True
		_interval = CrawlingInterval.Normal
	End Sub

	Private _launchOnStartUp As Boolean
	Public Property LaunchOnStartup() As Boolean
		Get
			Return _launchOnStartUp
		End Get
		Set(ByVal value As Boolean)
			_launchOnStartUp = value
			OnPropertyChanged("LaunchOnStartup")
		End Set
	End Property

	Private _isInTray As Boolean
	Public Property IsInTray() As Boolean
		Get
			Return _isInTray
		End Get
		Set(ByVal value As Boolean)
			_isInTray = value
			OnPropertyChanged("IsInTray")
		End Set
	End Property

	''' <summary>
	''' Being read-only, this is skipped by SerializableClass. It is recomputed on every get and
	''' returns False for a Nothing or empty path (in VB, Nothing = "" is True) or for a path to a
	''' file that does not exist.
	''' </summary>
	Public ReadOnly Property EnableNiconamaCommentViewer() As Boolean
		Get
			If Not Me.NiconamaCommentViewerPath = "" AndAlso _
			   File.Exists(NiconamaCommentViewerPath) Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	Private _NiconamaCommentViewerPath As String
	Public Property NiconamaCommentViewerPath() As String
		Get
			Return _NiconamaCommentViewerPath
		End Get
		Set(ByVal value As String)
			_NiconamaCommentViewerPath = value
			OnPropertyChanged("NiconamaCommentViewerPath")
			' This is raised as well because EnableNiconamaCommentViewer has no setter of its own
			' and is derived from this path.
			OnPropertyChanged("EnableNiconamaCommentViewer")
		End Set
	End Property

	Private _detailsGettingEnabled As Boolean
	Public Property DetailsGettingEnabled() As Boolean
		Get
			Return _detailsGettingEnabled
		End Get
		Set(ByVal value As Boolean)
			_detailsGettingEnabled = value
		End Set
	End Property

	Private _interval As CrawlingInterval
	Public Property Interval() As CrawlingInterval
		Get
			Return _interval
		End Get
		Set(ByVal value As CrawlingInterval)
			_interval = value
			OnPropertyChanged("Interval")
		End Set
	End Property

End Class

''' <summary>
''' How often the live programs are crawled.
''' </summary>
Public Enum CrawlingInterval
	Normal
End Enum
