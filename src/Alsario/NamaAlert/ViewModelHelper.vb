Namespace NamaAlert
    ''' <summary>
    ''' Helpers for the views and view models of this window.
    ''' </summary>
    Public NotInheritable Class ViewModelHelper
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The window to own a dialog: the application's active window, else its main window.
        ''' </summary>
        Public Shared ReadOnly Property OwnerWindow As System.Windows.Window
            Get
                Dim windows = System.Windows.Application.Current.Windows.OfType(Of System.Windows.Window)()
                Return If(windows.FirstOrDefault(Function(w) w.IsActive), System.Windows.Application.Current.MainWindow)
            End Get
        End Property
    End Class
End Namespace
