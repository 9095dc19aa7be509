Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' ShowWindow commands.
''' </summary>
Public Enum SHOW_WINDOW As Integer
    ''' <summary>
    ''' Passed as ShowWindow's nCmdShow; the Integer base type matches the int the native function
    ''' takes.
    ''' </summary>
    SW_SHOWNORMAL = 1
End Enum

''' <summary>
''' The Windows API functions that the program calls.
''' </summary>
Friend NotInheritable Class NativeMethods

    ''' <summary>
    ''' A private constructor, because the class holds only shared functions and constants and is
    ''' never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Index for GetWindowLong that returns the window's instance handle, the kind of module handle
    ''' SetWindowsHookEx takes as hMod.
    ''' </summary>
    Public Const GWL_HINSTANCE As Integer = -6
    ''' <summary>
    ''' WH_CBT installs a computer-based-training hook, and HCBT_ACTIVATE is the nCode that such a
    ''' hook receives when a window is about to be activated.
    ''' </summary>
    Public Const WH_CBT As Integer = 5
    Public Const HCBT_ACTIVATE As Integer = 5
    ''' <summary>
    ''' SetWindowPos flags, combined with Or: with all three set, cx, cy and hWndInsertAfter are
    ''' ignored and the window is not activated, so only X and Y take effect.
    ''' </summary>
    Public Const SWP_NOSIZE As Integer = &H1
    Public Const SWP_NOZORDER As Integer = &H4
    Public Const SWP_NOACTIVATE As Integer = &H10

    ''' <summary>
    ''' Callback type for SetWindowsHookEx; the caller must keep the delegate referenced for as long
    ''' as the hook is installed, since the garbage collector does not see the native reference.
    ''' </summary>
    Public Delegate Function HOOKPROC(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    ''' <summary>
    ''' Sequential layout keeps the four Integers in Win32 RECT field order, so GetWindowRect can
    ''' fill the structure directly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer

        Public ReadOnly Property Width() As Integer
            Get
                ' Right is an exclusive edge, so a window spanning Left 100 to Right 400 is 300
                ' pixels wide.
                Return Right - Left
            End Get
        End Property

        Public ReadOnly Property Height() As Integer
            Get
                Return Bottom - Top
            End Get
        End Property
    End Structure

    <DllImport("user32.dll")>
    Public Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As SHOW_WINDOW) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>
    ''' The W entry point with Unicode marshaling; lpszReturnString receives the reply, cchReturn
    ''' gives its capacity, and the result is an MCI error code that is zero on success.
    ''' </summary>
    <DllImport("winmm.dll", CharSet:=CharSet.Unicode, EntryPoint:="mciSendStringW")>
    Public Shared Function mciSendString(ByVal lpszCommand As String, ByVal lpszReturnString As StringBuilder, ByVal cchReturn As IntPtr, ByVal hwndCallback As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLongW")>
    Public Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' The native thread id, which SetWindowsHookEx's dwThreadId takes to limit a hook to one
    ''' thread; a managed thread id is a different number.
    ''' </summary>
    <DllImport("kernel32.dll")>
    Public Shared Function GetCurrentThreadId() As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowsHookExW")>
    Public Shared Function SetWindowsHookEx(ByVal idHook As Integer, ByVal lpfn As HOOKPROC, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' A hook procedure hands the call on through CallNextHookEx and returns its result; the hook
    ''' is removed with the handle that SetWindowsHookEx returned.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function CallNextHookEx(ByVal hhk As IntPtr, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function UnhookWindowsHookEx(ByVal hhk As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>
    ''' lpRect is ByRef so the native call fills the structure in place, with coordinates in screen
    ''' pixels.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

End Class
