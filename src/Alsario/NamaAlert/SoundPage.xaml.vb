Namespace NamaAlert
''' <summary>
''' The sounds page. Its designer file declares the grid and its columns, so the markup names none
''' of them; they are taken from the page here.
''' </summary>
Public Class SoundPage

    Public Sub New()
        InitializeComponent()
        Me.SoundDataGrid = CType(Me.Content, Xceed.Wpf.DataGrid.DataGridControl)
        Me.SoundIdColumn = Me.SoundDataGrid.Columns(0)
        Me.PathColumn = Me.SoundDataGrid.Columns(1)
    End Sub

End Class
End Namespace
