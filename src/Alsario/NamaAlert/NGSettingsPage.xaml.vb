Namespace NamaAlert
''' <summary>
''' The NG stations page. Its designer file declares the grid and its columns, so the markup names
''' none of them; they are taken from the page here.
''' </summary>
Public Class NGSettingsPage

    Public Sub New()
        InitializeComponent()
        Me.NGSettingsDataGrid = CType(Me.Content, Xceed.Wpf.DataGrid.DataGridControl)
        Me.IdColumn = Me.NGSettingsDataGrid.Columns(0)
        Me.NameColumn = Me.NGSettingsDataGrid.Columns(1)
        Me.IsSelectedColumn = Me.NGSettingsDataGrid.Columns(2)
    End Sub

End Class
End Namespace
