Option Strict On
Option Explicit On

Namespace NamaAlert
Partial Public Class NGSettingsPage
    Inherits System.Windows.Controls.Page
    
    '''<summary>
    '''NGSettingsDataGrid コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents NGSettingsDataGrid As Xceed.Wpf.DataGrid.DataGridControl
    
    '''<summary>
    '''IdColumn コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents IdColumn As Xceed.Wpf.DataGrid.Column
    
    '''<summary>
    '''NameColumn コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents NameColumn As Xceed.Wpf.DataGrid.Column
    
    '''<summary>
    '''IsSelectedColumn コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents IsSelectedColumn As Xceed.Wpf.DataGrid.Column
End Class
End Namespace
