' WPF application class whose constructor loads its XAML-defined content through
' InitializeComponent.
Imports System.Windows
Imports GalaSoft.MvvmLight.Threading

Namespace AddIn.Default
Partial Public Class App
    Inherits Application

#Region "コンストラクタ"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

End Class


End Namespace
