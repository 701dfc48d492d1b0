Namespace Helpers.MessageLogger
    Public Class LogApplicationMessages

#Region "Fields"

        ' Unique source name to identify the service
        Private Shared ReadOnly ServiceName As String = "InfoRennevanBackgroundService"

#End Region

#Region "Methods"

        ''' <summary>
        ''' Logs a message to the application's event log.
        ''' If the event source does not exist, it creates the source.
        ''' </summary>
        ''' <param name="message">The message to log.</param>
        Public Shared Sub LogMessage(message As String)
            Try
                ' Check if the source exists; if not, create it
                If Not EventLog.SourceExists(ServiceName) Then
                    EventLog.CreateEventSource(ServiceName, "Application")
                End If

                ' Log the message to the Application log
                EventLog.WriteEntry(ServiceName, message, EventLogEntryType.Information)
            Catch ex As Exception
                ' Suppress logging errors to avoid disrupting the service
            End Try
        End Sub

#End Region

    End Class
End Namespace
