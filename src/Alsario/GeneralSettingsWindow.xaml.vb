' Edits a GeneralSettings object through data binding. On OK it applies the startup choice by
' writing or removing the current user's Run registry entry; Cancel closes without calling
' CommitEdit.
Imports System.Windows

Partial Public Class GeneralSettingsWindow

#Region "Properties"

    Private ReadOnly Property Context() As GeneralSettings
        Get
            Return CType(DataContext, GeneralSettings)
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New(ByVal settings As GeneralSettings)
        InitializeComponent()

        DataContext = settings
    End Sub

#End Region

#Region "StartupRegistry"

    Private Sub SetCurrentVersionRun()
        ' The value name is the product name and the data is the entry assembly's path, so Windows
        ' starts that executable when the user signs in.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Run", _
            My.Application.Info.ProductName, _
            System.Reflection.Assembly.GetEntryAssembly().Location)
    End Sub

    Private Sub DeleteCurrentVersionRun()
        Using key = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
            ' Nothing happens if the Run key is missing, and DeleteValue with False raises no
            ' error when the value is absent.
            If key IsNot Nothing Then key.DeleteValue(My.Application.Info.ProductName, False)
        End Using
    End Sub

#End Region

#Region "ButtonClick"

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Commits the bound edits first so that LaunchOnStartup below reads the committed value.
        BindingGroup.CommitEdit()

        If Context.LaunchOnStartup Then
            SetCurrentVersionRun()
        Else
            DeleteCurrentVersionRun()
        End If

        Me.Close()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub

#End Region

End Class
