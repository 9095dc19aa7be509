Imports System.Windows
Imports System.Windows.Browser

Partial Public Class App
    Inherits Application

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Application-level Startup event. 
    ''' Use this event to create any root application level services.
    ''' The application will not start before this event handler completes. 
    ''' </summary>
    Private Sub Application_Startup(ByVal o As Object, ByVal e As StartupEventArgs) Handles Me.Startup

    End Sub

    ''' <summary>
    ''' Level Exit event 
    ''' Use this event to cleanup any root level services.
    ''' </summary>
    Private Sub Application_Exit(ByVal o As Object, ByVal e As EventArgs) Handles Me.[Exit]

    End Sub

    ''' <summary> 
    ''' Global unhandled exception handler (Application level event)
    ''' </summary>
    Private Sub Application_UnhandledException(ByVal sender As Object, ByVal e As ApplicationUnhandledExceptionEventArgs) Handles Me.UnhandledException

        ' With a debugger attached, the exception stays unhandled so the debugger breaks on it.
        If Not Debugger.IsAttached Then

            ' Prevent default unhandled exception processing
            e.Handled = True

            ' Reporting is queued so that it runs after this handler returns.
            Deployment.Current.Dispatcher.BeginInvoke(New Action(Of ApplicationUnhandledExceptionEventArgs)(AddressOf ReportErrorToDOM), e)
        End If

    End Sub

    Private Sub ReportErrorToDOM(ByVal e As ApplicationUnhandledExceptionEventArgs)
        Try
            Dim errorMsg As String = e.ExceptionObject.Message + e.ExceptionObject.StackTrace
            ' Double quotes become single quotes and CRLF becomes "\n", so the text fits inside
            ' the double-quoted script string below.
            errorMsg = errorMsg.Replace(""""c, "'"c).Replace(vbCrLf, "\n")

            ' Any failure while reporting is swallowed, so reporting cannot raise a second
            ' unhandled exception.
            System.Windows.Browser.HtmlPage.Window.Eval("throw new Error(""Unhandled Error in Silverlight Application " + errorMsg + """);")
        Catch
        End Try
    End Sub

End Class
