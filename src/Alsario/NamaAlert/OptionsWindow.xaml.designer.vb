Option Strict On
Option Explicit On

Namespace NamaAlert
Partial Public Class OptionsWindow
    Inherits System.Windows.Window
    
    '''<summary>
    '''ListView コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents PageList As System.Windows.Controls.ListView
    
    '''<summary>
    '''Frame コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルから コードッド ファイルに移動します。
    '''</remarks>
    Friend WithEvents ContentFrame As System.Windows.Controls.Frame
End Class
End Namespace
