' Starts the process by handing a new service instance to the service control manager, after
' hooking a last-chance handler for exceptions that escape any thread. The handler writes the
' exception to a file log and adds an Error entry to the Application event log that names the log
' file, or carries the message when no file path comes back.
Imports System.ServiceProcess
Imports Info_Rennevan_1

Module Program
    Public Sub Main()
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
        ServiceBase.Run(New InfoRennevanBackgroundService())
    End Sub

    ''' <summary>
    ''' Every step is wrapped so the handler never throws itself; an exception object that is not an
    ''' Exception is ignored.
    ''' </summary>
    Private Sub UnhandledExceptionHandler(sender As Object, e As UnhandledExceptionEventArgs)
        Try
            Dim ex = TryCast(e.ExceptionObject, Exception)
            If ex IsNot Nothing Then
                Dim logFile = ErrorLogger.ErrorLogger.LogError(ex, "Unhandled Service Exception", "")
                If Not String.IsNullOrEmpty(logFile) Then
                    LogToEventLog($"Critical unhandled exception. Log file: {logFile}")
                Else
                    LogToEventLog($"Critical unhandled exception (file logging failed): {ex.Message}")
                End If
            End If
        Catch handlerEx As Exception
            Try
                LogToEventLog($"Error handler failed: {handlerEx.Message}")
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Uses the service's own source name, so these entries sit beside those from the service.
    ''' </summary>
    Private Sub LogToEventLog(message As String)
        Try
            Dim source = "InfoRennevanBackgroundService"
            If Not System.Diagnostics.EventLog.SourceExists(source) Then
                System.Diagnostics.EventLog.CreateEventSource(source, "Application")
            End If
            System.Diagnostics.EventLog.WriteEntry(source, message, System.Diagnostics.EventLogEntryType.Error)
        Catch
        End Try
    End Sub
End Module
