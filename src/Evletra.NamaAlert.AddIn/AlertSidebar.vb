' Shows live-program alerts from source add-ins as a newest-first list in a sidebar. Initialize
' keeps the host's settings and helper and hands the helper to AlertItemViewModel's shared Helper,
' so it has to run before any items are built. ReceiveMessage copies program fields into a new
' item and queues its insertion on the helper's dispatcher. GetSidebarControl binds each new page
' to the one view model field, so every page it returns shows the same list.
Imports System.ComponentModel.Composition
Imports Evletra.NicoVideo.LiveStreaming

<AddInExport("{52A5365B-C710-4C20-AD50-48DCA72EDF5D}", "Alert Sidebar", Description:="", HasSetting:=False, HasContent:=False, HasSidebar:=True)>
<Export(GetType(IDestinationAddIn))>
Public Class AlertSidebar
    Implements IDestinationAddIn

    Dim Activated As Boolean

    ''' <summary>
    ''' One view model lives as long as the add-in, and every sidebar page binds to it.
    ''' </summary>
    Dim WithEvents ViewModel As New Evletra.NamaAlert.AddIn.ViewModel.AlertSidebarViewModel

    Dim Settings As ISettings
    Dim Helper As IHelper


    Property PostMessage As PostMessageCallback Implements IDestinationAddIn.PostMessage
    Event Deactivated As EventHandler(Of EventArgs) Implements IAddIn.Deactivated

    Protected Sub OnDeactivated(e As EventArgs)
        RaiseEvent Deactivated(Me, e)
    End Sub


    Public Sub Initialize(settings As ISettings, helper As IHelper) Implements IAddIn.Initialize
        Me.Settings = settings
        Me.Helper = helper

        ' The property is set through the type name, so the value is shared and the last
        ' Initialize call wins.
        Evletra.NamaAlert.AddIn.ViewModel.AlertItemViewModel.Helper = Me.Helper
    End Sub

    Public Sub Activate() Implements IAddIn.Activate
        Activated = True
    End Sub

    Public Sub Deactivate() Implements IAddIn.Deactivate
        Activated = False
    End Sub

    Public Function GetContentControl(message As Message) As System.Windows.Controls.Control Implements IAddIn.GetContentControl
        Throw New NotSupportedException
    End Function

    Public Function GetSettingControl() As System.Windows.Controls.Control Implements IAddIn.GetSettingControl
        Throw New NotSupportedException
    End Function

    Public Function GetSidebarControl() As System.Windows.Controls.Control Implements IDestinationAddIn.GetSidebarControl
        Dim page As New AlertSidebarPage

        page.DataContext = ViewModel

        Return page
    End Function

    Public Sub ReceiveMessage(sourceAddIn As IAddIn, message As Message) Implements IDestinationAddIn.ReceiveMessage
        ' A message that carries no live program makes no item.
        If message.LiveProgram Is Nothing Then
            Return
        End If

        Dim item As New ViewModel.AlertItemViewModel

        With message.LiveProgram
            item.Title = .Title
            item.Description = .Description
            item.Uri = .Uri
            ' When the program has no channel or community, the station name, icon and station URI
            ' keep their defaults.
            If Not .ChannelCommunity Is Nothing Then
                item.StationName = .ChannelCommunity.Name
                item.IconUri = .ChannelCommunity.IconUri
                item.StationUri = .ChannelCommunity.Uri
            End If
        End With

        ' Index 0 puts the newest alert at the top. The change goes through the dispatcher so the
        ' bound collection is changed on the UI thread, not on the caller's.
        Helper.Dispatcher.BeginInvoke(Sub() ViewModel.AlertItems.Insert(0, item))
    End Sub

    Public Sub WriteLog(sourceAddIn As IAddIn, log As Log) Implements IDestinationAddIn.WriteLog

    End Sub


    Private Function GetMetadata(sourceAddIn As IAddIn) As AddInExportAttribute
        ' Attributes are looked up on the runtime type, inherited ones included. No match gives
        ' Nothing; otherwise the first match is returned.
        Dim items = sourceAddIn.GetType.GetCustomAttributes(GetType(AddInExportAttribute), True)

        If items.Count = 0 Then
            Return Nothing
        End If

        Return DirectCast(items.First, AddInExportAttribute)
    End Function
End Class
