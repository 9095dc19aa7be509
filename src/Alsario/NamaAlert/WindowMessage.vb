Namespace NamaAlert
    ''' <summary>
    ''' Window message numbers and the system command that MainWindow's hook compares.
    ''' </summary>
    Friend Module WindowMessage
        Public Const SYSCOMMAND As Integer = &H112
        ''' <summary>
        ''' WM_SYSCOMMAND's wParam (low four bits masked off) for closing: title bar or Alt+F4.
        ''' </summary>
        Public Const SC_CLOSE As Integer = &HF060
    End Module
End Namespace
