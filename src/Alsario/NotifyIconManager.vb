' Shows the application's tray icon and turns a click on its single exit menu item into the
' ExitMenuItemClicked event. The manager is passed as sender, so the owner decides how to shut
' down.
Imports System.Windows.Forms

Public Class NotifyIconManager

#Region "イベント"

    Public Event ExitMenuItemClicked(ByVal sender As Object, ByVal e As System.EventArgs)

#End Region

#Region "メンバ変数"

    Private _icon As New NotifyIcon() With { _
        .Text = My.Resources.ApplicationName, _
            .Icon = My.Resources.TrayIconNormal _
    }

#End Region

#Region "プライベートメソッド"

    Private Sub ExitMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent ExitMenuItemClicked(Me, New System.EventArgs())
    End Sub

#End Region

#Region "パブリックメソッド"

    Public Sub ShowIcon()
        _icon.Visible = True
        ' Each call builds a fresh menu and replaces the one attached before.
        Dim _contextMenu As New ContextMenu()
        _contextMenu.MenuItems.Add("終了", New System.EventHandler(AddressOf ExitMenuItem_Click))
        _icon.ContextMenu = _contextMenu
    End Sub

#End Region

End Class
