' Declares a WCF service contract through which another process can query and add favorite
' stations, fetch the alerted or all live programs, register an application id with a path, turn a
' list of percentages into vote counts, and start or stop timers by string id.
Imports System
Imports System.ServiceModel
Imports System.Collections.Generic
Imports Alsario.NamaAlert.Model

Namespace Contract
<ServiceContract()> _
Public Interface IApplicationService

	<OperationContract()> _
	Function IsFavorite(ByVal stationId As String) As Boolean

	<OperationContract()> _
	Sub AddFavorite(ByVal stationId As String)

	<OperationContract()> _
	Sub Register(ByVal applicationId As Guid, ByVal path As String)

	<OperationContract()> _
	Function GetFavoriteStations() As IList(Of Station)

	<OperationContract()> _
	Function GetAlertedLivePrograms() As IList(Of LiveProgram)

	<OperationContract()> _
	Function GetAllLivePrograms() As IList(Of LiveProgram)

	<OperationContract()> _
	Function GetVoteCountCombination(ByVal percentCombination As IList(Of Integer)) As IList(Of Integer)

	''' <summary>
	''' This attribute has no trailing underscore, but implicit line continuation after an attribute
	''' still applies it to StartTimer.
	''' </summary>
	<OperationContract()>
	Sub StartTimer(ByVal id As String, ByVal time As TimeSpan)

	<OperationContract()>
	Sub StopTimer(ByVal id As String)

End Interface

End Namespace
