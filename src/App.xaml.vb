' Starts the Silverlight application with MainPage as its root visual. When no debugger is
' attached, unhandled exceptions are reported to the hosting page as a JavaScript error instead of
' ending the application.
Imports System.Windows

Public Partial Class App
    Inherits Application

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Standard Code"
    Private Sub Application_Startup(ByVal o As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        Me.RootVisual = New MainPage()
    End Sub

    Private Sub Application_Exit(ByVal o As Object, ByVal e As EventArgs) Handles Me.[Exit]
    End Sub

    Private Sub Application_UnhandledException(ByVal sender As Object, ByVal e As ApplicationUnhandledExceptionEventArgs) Handles Me.UnhandledException
        If System.Diagnostics.Debugger.IsAttached = False Then
            e.Handled = True
            ' Marking the exception handled keeps the application running, and the report is
            ' queued on the dispatcher rather than run inside the handler.
            Deployment.Current.Dispatcher.BeginInvoke(New Action(Of ApplicationUnhandledExceptionEventArgs)(AddressOf ReportErrorToDOM), e)
        End If
    End Sub

    Private Sub ReportErrorToDOM(ByVal e As ApplicationUnhandledExceptionEventArgs)
        Try
            Dim errorMsg As String = e.ExceptionObject.Message + e.ExceptionObject.StackTrace
            ' Double quotes become single quotes and CRLF becomes a literal \n, so the message
            ' stays inside the JavaScript string literal built below; any failure while reporting
            ' is ignored.
            errorMsg = errorMsg.Replace(""""c, "'"c).Replace(vbCrLf, "\n")
            System.Windows.Browser.HtmlPage.Window.Eval("throw new Error(""Unhandled Error in Silverlight Application " + errorMsg + """);")
        Catch
        End Try
    End Sub

#End Region


End Class
