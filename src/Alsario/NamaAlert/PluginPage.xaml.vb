Namespace NamaAlert
''' <summary>
''' The plug-ins page, bound to the plug-ins' view. Its designer file declares the grid and its
''' columns, so the markup names none of them; they are taken from the page here.
''' </summary>
Public Class PluginPage

    Public Sub New()
        InitializeComponent()
        Me.PluginDataGrid = CType(Me.Content, Xceed.Wpf.DataGrid.DataGridControl)
        Me.IconAndTitleColumn = Me.PluginDataGrid.Columns(0)
        Me.EnabledColumn = Me.PluginDataGrid.Columns(1)
    End Sub

End Class
End Namespace
