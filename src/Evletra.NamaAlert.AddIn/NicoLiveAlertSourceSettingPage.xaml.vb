' Settings page code-behind that exposes its password box's contents through a string property.
Imports System.Windows.Controls

Partial Public Class NicoLiveAlertSourceSettingPage
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reading and writing go straight to the box, so no separate copy of the value is kept.
    ''' </summary>
    Public Property Password As String
        Set(value As String)
            AccountPasswordBox.Password = value
        End Set
        Get
            Return AccountPasswordBox.Password
        End Get
    End Property
End Class
