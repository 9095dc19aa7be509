Option Strict On
Option Explicit On

Namespace NamaAlert
Partial Public Class PluginPage
    Inherits System.Windows.Controls.Page
    
    '''<summary>
    '''PluginDataGrid コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents PluginDataGrid As Xceed.Wpf.DataGrid.DataGridControl
    
    '''<summary>
    '''IconAndTitleColumn コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents IconAndTitleColumn As Xceed.Wpf.DataGrid.Column
    
    '''<summary>
    '''EnabledColumn コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents EnabledColumn As Xceed.Wpf.DataGrid.Column
End Class
End Namespace
