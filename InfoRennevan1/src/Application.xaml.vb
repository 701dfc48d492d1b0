Imports System.Windows


Partial Public Class Application
''' <summary>
''' Cleanup runs on a background thread so startup does not wait for it, and any failure is
''' swallowed.
''' </summary>
Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
    ' Cleanup legacy log files on startup
    Task.Run(Sub()
                 Try
                     ErrorLogger.ErrorLogger.CleanupLegacyLogFiles()
                 Catch
                     ' Non-critical, ignore failures
                 End Try
             End Sub)
End Sub

Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
    Try
        ' Try to get MachineName for error logging
        Dim machineName As String = String.Empty
        Try
            ' The machine name the configuration tool saved in the shared settings. If reading it
            ' throws, the name stays empty and the error is shown but not logged.
            machineName = SharedSettings.Load().MachineName
        Catch
            ' If MachineName is not set, use a default
        End Try

        Dim errorMessage As String
        ' Log the error if MachineName is available
        If Not String.IsNullOrWhiteSpace(machineName) Then
            ' Logging is started and not awaited, so the message box appears at once; upload
            ' failures are discarded.
            Task.Run(Async Function()
                         Try
                             Await ErrorLogger.ErrorLogger.LogAndUploadError(e.Exception, machineName, "Unhandled Application Exception")
                         Catch
                         End Try
                     End Function)

            errorMessage = $"An unexpected error occurred:{vbCrLf}{vbCrLf}{e.Exception.Message}{vbCrLf}{vbCrLf}" +
                           $"The error has been logged."
        Else
            errorMessage = $"An unexpected error occurred:{vbCrLf}{vbCrLf}{e.Exception.Message}"
        End If

        MessageBox.Show(errorMessage, "Application Error", MessageBoxButton.OK, MessageBoxImage.Error)
        ' Marking the exception handled keeps the application running after the message box
        ' closes.
        e.Handled = True
    Catch ex As Exception
        ' If the error logging machinery fails, show a simple message
        MessageBox.Show($"An unexpected error occurred:{vbCrLf}{vbCrLf}{e.Exception.Message}", "Application Error", MessageBoxButton.OK, MessageBoxImage.Error)
    End Try
End Sub
End Class
