' Reads the "ServerURL" and "cam" startup parameters and builds the root Page from them. When no
' server URL is given, it falls back to the host and port the application was loaded from. Outside
' a debugger, unhandled exceptions are marked handled so the application keeps running. Their
' message and stack trace are then queued to be thrown as a JavaScript error in the host page.
Imports System.Windows

Partial Public Class App
    Inherits Application
    Public ServerUrl As String
    Public CamNr As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Application_Startup(ByVal o As Object, ByVal e As StartupEventArgs) Handles Me.Startup

        ServerUrl = ""
        CamNr = -1

        If e.InitParams IsNot Nothing AndAlso e.InitParams.Count > 0 Then
            If e.InitParams.ContainsKey("ServerURL") Then
                ServerUrl = e.InitParams("ServerURL")
            End If

            If e.InitParams.ContainsKey("cam") Then
                Try
                    ' The parameter is a string converted implicitly to Integer; a non-numeric
                    ' value throws, and CamNr falls back to -1.
                    CamNr = e.InitParams("cam")
                Catch ex As Exception
                    CamNr = -1
                End Try
            End If

        End If

        If ServerUrl = "" Then
            Dim sourceUri As Uri
            sourceUri = System.Windows.Application.Current.Host.[Source]
            ServerUrl = "http://" & sourceUri.Host & ":" & sourceUri.Port.ToString
        End If
        Me.RootVisual = New Page(ServerUrl, CamNr)

    End Sub

    Private Sub Application_Exit(ByVal o As Object, ByVal e As EventArgs) Handles Me.Exit

    End Sub

    Private Sub Application_UnhandledException(ByVal sender As Object, ByVal e As ApplicationUnhandledExceptionEventArgs) Handles Me.UnhandledException
        If Not System.Diagnostics.Debugger.IsAttached Then

            ' This will allow the application to continue running after an exception has been thrown
            ' but not handled. 
            ' For production applications this error handling should be replaced with something that will 
            ' report the error to the website and stop the application.
            e.Handled = True
            ' Reporting is posted to the dispatcher, so it runs after this handler has returned.
            Deployment.Current.Dispatcher.BeginInvoke(Sub() ReportErrorToDOM(e))
        End If

    End Sub
    Private Sub ReportErrorToDOM(ByVal e As ApplicationUnhandledExceptionEventArgs)

        Try
            Dim errorMsg As String = e.ExceptionObject.Message + e.ExceptionObject.StackTrace
            ' Double quotes become single quotes and CRLF becomes a literal \n, so the text fits
            ' inside the double-quoted JavaScript string built below.
            errorMsg = errorMsg.Replace("""", "'").Replace(vbCrLf, "\n")

            System.Windows.Browser.HtmlPage.Window.Eval("throw new Error(""Unhandled Error in Silverlight 2 Application " + errorMsg + """);")
        Catch

        End Try
    End Sub

End Class
