' Destination add-in whose only working feature is a content page that lists alert targets.
' GetContentControl adds generated targets to the instance's collection and binds a new page to
' it. Received messages and log writes are ignored, and the setting and sidebar controls throw
' NotSupportedException.
Imports System.Collections.ObjectModel
Imports System.ComponentModel.Composition

<AddInExport("{47A0ED3F-E579-460D-87FE-C852C989ED48}", "Dfault Alert", Description:="", HasSetting:=False, HasContent:=True)>
<Export(GetType(IDestinationAddIn))>
Public Class DefaultAlert
    Implements IDestinationAddIn

    Dim Activated As Boolean

    ''' <summary>
    ''' The collection outlives each call, so pages bound to it see later additions through its
    ''' change notifications.
    ''' </summary>
    Dim AlertTargets As New ObservableCollection(Of ViewModel.AlertTargetViewModel)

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
    End Sub

    Public Sub Activate() Implements IAddIn.Activate
        Activated = True
    End Sub

    Public Sub Deactivate() Implements IAddIn.Deactivate
        Activated = False
    End Sub

    Public Function GetContentControl(message As Message) As System.Windows.Controls.Control Implements IAddIn.GetContentControl
        ' Each call adds 50 targets with Ids "0" through "49" to what is already there. A second
        ' call leaves 100 entries, each Id appearing twice.
        For i = 0 To 49
            Dim target As New ViewModel.AlertTargetViewModel
            target.Name = "あいうえお"
            target.Id = i.ToString
            AlertTargets.Add(target)
        Next


        Dim page As New DefaultAlertContentPage
        ' The page binds straight to the collection, not to a wrapping view model.
        page.DataContext = AlertTargets

        Return page
    End Function

    Public Function GetSettingControl() As System.Windows.Controls.Control Implements IAddIn.GetSettingControl
        Throw New NotSupportedException()
    End Function

    Public Function GetSidebarControl() As System.Windows.Controls.Control Implements IDestinationAddIn.GetSidebarControl
        Throw New NotSupportedException()
    End Function

    Public Sub ReceiveMessage(sourceAddIn As IAddIn, message As Message) Implements IDestinationAddIn.ReceiveMessage

    End Sub

    Public Sub WriteLog(sourceAddIn As IAddIn, log As Log) Implements IDestinationAddIn.WriteLog

    End Sub


    ''' <summary>
    ''' Reads the export attribute from the source's runtime type, inherited ones included. Returns
    ''' Nothing when there is none, otherwise the first one found.
    ''' </summary>
    Private Function GetMetadata(sourceAddIn As IAddIn) As AddInExportAttribute
        Dim items = sourceAddIn.GetType.GetCustomAttributes(GetType(AddInExportAttribute), True)

        If items.Count = 0 Then
            Return Nothing
        End If

        Return DirectCast(items.First, AddInExportAttribute)
    End Function
End Class
