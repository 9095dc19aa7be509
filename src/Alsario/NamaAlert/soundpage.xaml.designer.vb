Option Strict On
Option Explicit On

Namespace NamaAlert
Partial Public Class SoundPage
    Inherits System.Windows.Controls.Page
    
    '''<summary>
    '''SoundDataGrid コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents SoundDataGrid As Xceed.Wpf.DataGrid.DataGridControl
    
    '''<summary>
    '''SoundIdColumn コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents SoundIdColumn As Xceed.Wpf.DataGrid.Column
    
    '''<summary>
    '''PathColumn コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents PathColumn As Xceed.Wpf.DataGrid.Column
End Class
End Namespace
