Imports System.Windows.Controls

Partial Public Class AlertSidebarPage
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent loads the XAML and must run before the page is used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
