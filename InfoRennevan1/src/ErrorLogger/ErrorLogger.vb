Imports System.IO
Imports System.Text
Imports System.Threading.Tasks
Imports Info_Rennevan_1.FTP
Imports Info_Rennevan_1.Helpers

Namespace ErrorLogger
Public Class ErrorLogger
    ' Configuration constants
    Private Const LOG_FOLDER_NAME As String = "Logs"
    Private Const LOG_FILE_NAME As String = "error.log"
    Private Const MAX_LOG_FILE_SIZE_MB As Integer = 5
    Private Const BYTES_PER_MB As Long = 1048576
    ''' <summary>
    ''' Evaluates to 5 * 1,048,576 = 5,242,880 bytes; the Long operand keeps the product in Long.
    ''' </summary>
    Private Shared ReadOnly MAX_LOG_FILE_SIZE_BYTES As Long = MAX_LOG_FILE_SIZE_MB * BYTES_PER_MB
    ''' <summary>
    ''' Set while this thread writes an entry. SharedSettings.Load logs its own failures here, and
    ''' LogError loads those settings, so a failure there must not be logged again from within.
    ''' </summary>
    <ThreadStatic> Private Shared _writingEntry As Boolean
    ''' <summary>
    ''' Taken for each append, so entries logged at the same time from several threads are written
    ''' one after the other instead of failing on the shared file.
    ''' </summary>
    Private Shared ReadOnly _appendLock As New Object()

    ' Returns the path of the log file, or Nothing if an error occurred

    ' Enhanced error logging with context information
    ''' <summary>
    ''' Logs an error message to a file in the application's Logs directory.
    ''' </summary>
    ''' <param name="ex">The exception to log.</param>
    ''' <param name="context">Additional context information about where/why the error occurred.</param>
    ''' <param name="machineName">The machine name associated with the error.</param>
    Public Shared Function LogError(ex As Exception, Optional context As String = "",
                                    Optional machineName As String = "") As String
        If _writingEntry Then Return Nothing
        _writingEntry = True
        Try
            ' Get the application's base directory and create Logs folder
            Dim logFolderPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, LOG_FOLDER_NAME)
            Directory.CreateDirectory(logFolderPath)

            ' Use a single fixed log file name instead of timestamp
            Dim logFilePath As String = Path.Combine(logFolderPath, LOG_FILE_NAME)

            ' Get client name for logging context
            Dim settings As SharedSettings = SharedSettings.Load()
            ' Runs inside the Try, so a failure loading settings or the client name means no entry
            ' is written and Nothing is returned.
            Dim clientName As String = VALVOBEXClientConfigManager.GetClientNameFromPwdFile(settings.PwdFilePath)

            ' Check and clear log file if it exceeds size limit
            CheckAndClearLogFileIfNeeded(logFilePath)

            ' Build comprehensive log content
            Dim logContent As New StringBuilder()
            logContent.AppendLine("================================================================================")
            logContent.AppendLine("=== ERROR LOG ===")
            ' Local time with no zone offset.
            logContent.AppendLine($"Timestamp: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
            ' Comes from the loaded settings, not from the machineName parameter, which only
            ' controls uploading.
            logContent.AppendLine($"Machine: {settings.MachineName}")
            logContent.AppendLine($"User: {clientName}") ' Using clientName for user
            logContent.AppendLine($"OS: {Environment.OSVersion}")
            logContent.AppendLine()

            ' Add context if provided
            If Not String.IsNullOrWhiteSpace(context) Then
                logContent.AppendLine($"Context: {context}")
                logContent.AppendLine()
            End If

            logContent.AppendLine("=== EXCEPTION DETAILS ===")
            logContent.AppendLine($"Type: {ex.GetType().FullName}")
            logContent.AppendLine($"Message: {ex.Message}")
            logContent.AppendLine()
            logContent.AppendLine("Stack Trace:")
            ' An exception that was never thrown has no stack trace, and this then writes an empty
            ' line.
            logContent.AppendLine(ex.StackTrace)

            ' Add inner exception details if applicable
            If ex.InnerException IsNot Nothing Then
                logContent.AppendLine()
                logContent.AppendLine("=== INNER EXCEPTION ===")
                LogInnerException(ex.InnerException, logContent)
            End If

            logContent.AppendLine()
            logContent.AppendLine("=== END OF LOG ===")
            logContent.AppendLine()

            ' Write to log file (append mode since we're using a fixed filename)
            SyncLock _appendLock
                File.AppendAllText(logFilePath, logContent.ToString(), Encoding.UTF8)
            End SyncLock

            ' Auto-upload to cloud if machine name is provided
            If Not String.IsNullOrWhiteSpace(machineName) Then
                ' Fire-and-forget: the path is returned before the upload finishes, and upload
                ' failures never reach the caller. The whole log file is sent, not just this
                ' entry.
                Task.Run(Async Function()
                             Try
                                 Await UploadLogToCloud(logFilePath, machineName)
                             Catch
                             End Try
                         End Function)
            End If

            ' Callers treat Nothing as "not logged"; any non-Nothing value means the entry was
            ' appended.
            Return logFilePath

        Catch logEx As Exception
            ' Ensure the error logging mechanism itself doesn't cause application termination.
            ' Swallow the exception to prevent further crashes.
            Return Nothing
        Finally
            _writingEntry = False
        End Try
    End Function

    ''' <summary>
    ''' Checks the size of the log file and clears it if it exceeds the maximum allowed size.
    ''' </summary>
    ''' <param name="logFilePath">The path to the log file to check.</param>
    Private Shared Sub CheckAndClearLogFileIfNeeded(logFilePath As String)
        Try
            ' A missing file needs no check; the append in LogError creates it.
            If Not File.Exists(logFilePath) Then
                ' File doesn't exist yet, nothing to check
                Return
            End If

            Dim logFileInfo As New System.IO.FileInfo(logFilePath)

            ' Checked before this entry is appended, so the new entry always survives a clear and
            ' the file can grow past the limit by at most one entry.
            If logFileInfo.Length >= MAX_LOG_FILE_SIZE_BYTES Then
                ' File has exceeded the size limit, clear it by writing an empty string
                File.WriteAllText(logFilePath, String.Empty, Encoding.UTF8)
            End If

        Catch
            ' If we can't check or clear the file, continue with logging
            ' This ensures the error logging mechanism itself doesn't cause issues
        End Try
    End Sub

    ''' <summary>
    ''' Helper method to log inner exceptions recursively.
    ''' </summary>
    ''' <param name="innerEx">The inner exception to log.</param>
    ''' <param name="logContent">The log content being built.</param>
    Private Shared Sub LogInnerException(innerEx As Exception, logContent As StringBuilder)
        logContent.AppendLine($"Type: {innerEx.GetType().FullName}")
        logContent.AppendLine($"Message: {innerEx.Message}")
        logContent.AppendLine()
        logContent.AppendLine("Stack Trace:")
        logContent.AppendLine(innerEx.StackTrace)

        If innerEx.InnerException IsNot Nothing Then
            logContent.AppendLine()
            logContent.AppendLine("=== NESTED INNER EXCEPTION ===")
            ' One level per chained cause; the first cause gets its header from LogError, deeper
            ' ones get this one.
            LogInnerException(innerEx.InnerException, logContent) ' Recursive call for nested inner exceptions
        End If
    End Sub

    ''' <summary>
    ''' Removes legacy timestamped log files that are no longer used.
    ''' </summary>
    ''' <param name="logsDirectory">The Logs directory path</param>
    Private Shared Sub CleanupLegacyTimestampedLogs(logsDirectory As String)
        Try
            If Not Directory.Exists(logsDirectory) Then
                Return
            End If

            ' Get all files matching the old timestamped pattern
            Dim legacyFiles() As String = Directory.GetFiles(logsDirectory, "error_*.log")

            For Each legacyFile As String In legacyFiles
                ' Per-file Try so one locked or undeletable file does not stop the rest.
                Try
                    ' Use Regex to verify the 19-character timestamp in error_YYYY-MM-DD_HH-mm-ss.log
                    ' This is more reliable than just checking length and prefix
                    Dim fileName As String = Path.GetFileName(legacyFile)

                    ' 29 = 6 for "error_" + 19 for the timestamp + 4 for ".log"; AndAlso checks
                    ' the length first, so Substring(6, 19) cannot run past the end.
                    If fileName.Length = 29 AndAlso
                       fileName.StartsWith("error_") AndAlso
                       fileName.EndsWith(".log") AndAlso
                       System.Text.RegularExpressions.Regex.IsMatch(fileName.Substring(6, 19), "^\d{4}-\d{2}-\d{2}_\d{2}-\d{2}-\d{2}$") Then
                        ' Delete the legacy timestamped log file
                        File.Delete(legacyFile)
                    End If
                Catch
                    ' Skip individual files that can't be deleted
                End Try
            Next

            ' Also clean up .uploaded marker files from the old system
            Dim uploadedFiles() As String = Directory.GetFiles(logsDirectory, "*.uploaded")
            ' Deletes every .uploaded file in the Logs folder, whatever its name.
            For Each uploadedFile As String In uploadedFiles
                Try
                    File.Delete(uploadedFile)
                Catch
                    ' Skip files that can't be deleted
                End Try
            Next

        Catch
            ' Don't let cleanup failures prevent error logging
        End Try
    End Sub

    ''' <summary>
    ''' Public method to manually trigger cleanup of legacy timestamped log files.
    ''' Useful for one-time migration to the single log file system.
    ''' </summary>
    Public Shared Sub CleanupLegacyLogFiles()
        Try
            CleanupLegacyTimestampedLogs(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, LOG_FOLDER_NAME))
        Catch
            ' Silently handle cleanup failures
        End Try
    End Sub

    ''' <summary>
    ''' Uploads an error log file to the cloud storage in the machine's logs subfolder.
    ''' </summary>
    ''' <param name="logFilePath">The full path to the log file to upload.</param>
    ''' <param name="machineName">The name of the machine to organize the file under.</param>
    ''' <returns>True if the upload was successful, False otherwise.</returns>
    Public Shared Async Function UploadLogToCloud(logFilePath As String, machineName As String) As Task(Of Boolean)
        ' Validate input
        If String.IsNullOrWhiteSpace(machineName) Then
            ' Reports failure through the return value; this check and those below it sit outside
            ' the Try.
            Return False
        End If

        ' Sanitize machine name
        Dim sanitizedMachineName As String = Info_Rennevan_1.Helpers.InputSanitizer.SanitizeMachineName(machineName)
        If String.IsNullOrWhiteSpace(sanitizedMachineName) Then
            Return False
        End If

        ' Check if log file exists
        If Not File.Exists(logFilePath) Then
            ' Cannot assume LogError created the file, because this method is public and takes any
            ' path.
            Return False
        End If

        Try
            ' Define the upload path for error logs under the logs subfolder
            Dim uploadPath As String = $"{REMOTE_HPR_FOLDER}/{sanitizedMachineName}/{LOGS_SUBFOLDER}"

            ' Upload the log file to cloud storage
            Await FTPManager.UploadFile(logFilePath, uploadPath, Nothing, Nothing, True, "", "", "", "")

            ' True means UploadFile completed without throwing.
            Return True

        Catch ex As Exception
            ' Silently handle upload failures - don't let upload errors affect main functionality
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs an error and automatically uploads it to the cloud for the specified machine.
    ''' </summary>
    ''' <param name="ex">The exception to log and upload.</param>
    ''' <param name="machineName">The name of the machine to organize the file under.</param>
    ''' <param name="context">Additional context information about where/why the error occurred.</param>
    Public Shared Async Function LogAndUploadError(ex As Exception, Optional machineName As String = "", Optional context As String = "") As Task
        ' Validate inputs
        If String.IsNullOrWhiteSpace(machineName) Then
            Return
        End If

        ' Sanitize machine name
        Dim sanitizedMachineName As String = Info_Rennevan_1.Helpers.InputSanitizer.SanitizeMachineName(machineName)
        If String.IsNullOrWhiteSpace(sanitizedMachineName) Then
            Return
        End If

        ' First log the error locally
        Dim logFilePath = LogError(ex, context, "")
        ' LogError returns Nothing on failure, and then there is nothing to upload.
        If String.IsNullOrWhiteSpace(logFilePath) Then
            Return
        End If

        ' Then upload to cloud
        Try
            ' UploadLogToCloud receives the already-sanitized name and sanitizes it again.
            Await UploadLogToCloud(logFilePath, sanitizedMachineName)
        Catch
            ' Silently handle upload failures - logging already succeeded
        End Try
    End Function

End Class
End Namespace
