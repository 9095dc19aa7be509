' Shows a standard message box centred over an owner window. Show records the owner's handle and
' installs a CBT hook for the current thread, then calls MessageBox.Show. On the first window
' activation on that thread, HookProc centres the activated window over the owner and keeps it
' inside the working area of the owner's monitor. It then removes the hook. The owner and hook
' handles live in shared fields that each call overwrites.
Imports System.Windows
Imports System
Imports System.Windows.Interop

''' <summary>
''' Enables popup windows to be centered to their owner.
''' </summary>
Public NotInheritable Class CenterMessageBox

    Private Sub New()
        MyBase.New()
    End Sub

    Private Shared _hookHandle As IntPtr = IntPtr.Zero
    Private Shared _ownerHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Held here so the collector keeps the delegate that the native hook calls.
    ''' </summary>
    Private Shared _hookProc As New NativeMethods.HOOKPROC(AddressOf CenterMessageBox.HookProc)

    Public Shared Function Show(ByVal owner As Window, ByVal messageboxText As String, Optional ByVal caption As String = "", Optional ByVal button As MessageBoxButton = MessageBoxButton.OK, Optional ByVal icon As MessageBoxImage = MessageBoxImage.None, Optional ByVal defaultResult As MessageBoxResult = MessageBoxResult.None, Optional ByVal options As MessageBoxOptions = MessageBoxOptions.None) As MessageBoxResult
        Dim helper As WindowInteropHelper = New WindowInteropHelper(owner)
        _ownerHandle = helper.Handle

        ' The hook uses the owner's module instance and the current thread id, so only windows on
        ' this thread trigger it.
        Dim hInstance As IntPtr = NativeMethods.GetWindowLong(_ownerHandle, NativeMethods.GWL_HINSTANCE)
        Dim threadId As IntPtr = NativeMethods.GetCurrentThreadId()

        ' Set a hook 
        _hookHandle = NativeMethods.SetWindowsHookEx(NativeMethods.WH_CBT, _hookProc, hInstance, threadId)

        ' Blocks until the box closes; the box is positioned inside HookProc while it is being
        ' activated.
        Return MessageBox.Show(messageboxText, caption, button, icon, defaultResult, options)
    End Function

    Private Shared Function HookProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        Dim result As IntPtr
        ' For HCBT_ACTIVATE, wParam is the handle of the window being activated.
        If nCode = NativeMethods.HCBT_ACTIVATE Then
            Dim rectOwner, rectMsgBox As NativeMethods.RECT
            NativeMethods.GetWindowRect(_ownerHandle, rectOwner)
            NativeMethods.GetWindowRect(wParam, rectMsgBox)

            ' Integer division centres the box on the owner. Example: owner Left 100 and Width 800
            ' with box Width 300 gives centerX = 100 + 500 \ 2 = 350.
            Dim centerX As Integer = rectOwner.Left + (rectOwner.Width - rectMsgBox.Width) \ 2
            Dim centerY As Integer = rectOwner.Top + (rectOwner.Height - rectMsgBox.Height) \ 2

            Dim screen As System.Drawing.Rectangle = New System.Drawing.Rectangle(rectOwner.Left, rectOwner.Top, rectOwner.Width, rectOwner.Height)
            ' Screen.GetWorkingArea picks the monitor that holds the largest part of the owner's
            ' rectangle, excluding taskbars.
            Dim workingArea As System.Drawing.Rectangle = System.Windows.Forms.Screen.GetWorkingArea(screen)

            ' Adjust the position so MessageBox is not off screen.
            If workingArea.Bottom < centerY + rectMsgBox.Height Then
                centerY = workingArea.Bottom - rectMsgBox.Height
            End If
            If workingArea.Right < centerX + rectMsgBox.Width Then
                centerX = workingArea.Right - rectMsgBox.Width
            End If

            ' The top and left clamps run after the bottom and right ones, so a box larger than
            ' the working area ends up aligned to its top-left corner.
            If centerY < workingArea.Top Then
                centerY = workingArea.Top
            End If
            If centerX < workingArea.Left Then
                centerX = workingArea.Left
            End If

            ' Moves the box only; its size, Z order and activation stay unchanged.
            NativeMethods.SetWindowPos(wParam, IntPtr.Zero, centerX, centerY, 0, 0, NativeMethods.SWP_NOSIZE Or NativeMethods.SWP_NOZORDER Or NativeMethods.SWP_NOACTIVATE)

            ' The hook is removed in Finally even if the next hook throws, and the handle is
            ' cleared, so later activations are not touched.
            Try
                result = NativeMethods.CallNextHookEx(_hookHandle, nCode, wParam, lParam)
            Finally
                NativeMethods.UnhookWindowsHookEx(_hookHandle)
                _hookHandle = IntPtr.Zero
            End Try
        Else
            result = NativeMethods.CallNextHookEx(_hookHandle, nCode, wParam, lParam)
        End If

        Return result
    End Function

End Class
