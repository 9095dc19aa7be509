Imports System.Windows

''' <summary>
''' The five alert channels of its data context. The boxes are three-state while several targets
''' are edited at once (a SelectAlertDataContext).
''' </summary>
Partial Public Class DefaultAlertSettingsControl

    Private Sub DefaultAlertSettingsControl_DataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim isThreeState As Boolean = TypeOf DataContext Is SelectAlertDataContext
        For Each box In {WindowCheckBox, BalloonCheckBox, BrowserCheckBox, MailCheckBox, SoundCheckBox}
            box.IsThreeState = isThreeState
        Next
    End Sub

End Class
