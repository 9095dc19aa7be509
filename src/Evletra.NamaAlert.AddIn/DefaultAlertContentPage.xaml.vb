' Code-behind that only loads the page's XAML-defined content when constructed.
Imports System.Windows.Controls

Partial Public Class DefaultAlertContentPage
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
