Imports System.IO
Imports System.Text
Imports Info_Rennevan_1.FTP

Namespace Helpers
    ''' <summary>
    ''' Logs successfully uploaded file names for each machine to a local txt file,
    ''' then uploads it to /HPR/{machine_name} on FTP.
    ''' </summary>
    Public Class UploadHistory

        ' Maximum size for upload history files in megabytes
        Private Const MAX_HISTORY_FILE_SIZE_MB As Integer = 5

        ' Conversion factor from bytes to megabytes
        Private Const BYTES_PER_MB As Long = 1024 * 1024

        ' Maximum size in bytes calculated from MB constant
        Private Shared ReadOnly MAX_HISTORY_FILE_SIZE_BYTES As Long = MAX_HISTORY_FILE_SIZE_MB * BYTES_PER_MB

        Private Sub New()
            ' Prevent instantiation
        End Sub

        ''' <summary>
        ''' Appends uploaded file names along with the current date and time to a machine-specific text log file.
        ''' If the file does not exist, it will be created. Entries are appended with timestamps in the format
        ''' "[yyyy-MM-dd HH:mm:ss] filename".
        ''' </summary>
        ''' <param name="clientName">The name of the client whose file list should be logged.</param>
        ''' <param name="machineName">The machine name to associate with this log or history entry.</param>
        ''' <param name="uploadedFileNames">The collection of file names to log as successfully uploaded.</param>
        ''' <param name="localFolderPath">The local file path where the machine-specific file log should be stored.</param>
        Public Shared Sub RecordUploadedFiles(clientName As String, machineName As String, uploadedFileNames As IEnumerable(Of String), localFolderPath As String)
            If String.IsNullOrWhiteSpace(machineName) OrElse uploadedFileNames Is Nothing OrElse Not uploadedFileNames.Any() Then Return

            Try
                ' Create sanitized machine name
                Dim sanitizedMachineName = InputSanitizer.SanitizeMachineName(machineName)

                ' Check sanitized machine name
                If String.IsNullOrWhiteSpace(sanitizedMachineName) Then Return

                ' Create Listes folder
                Dim listFolder As String = Path.Combine(localFolderPath, "Listes")
                Directory.CreateDirectory(listFolder)

                ' Sanitize client name
                Dim sanitizedClientName As String = If(Not String.IsNullOrWhiteSpace(clientName),
                             InputSanitizer.SanitizeMachineName(clientName),
                             "")

                ' Create file name based on the content of the client name
                Dim fileName As String = If(Not String.IsNullOrWhiteSpace(sanitizedClientName),
                              $"{sanitizedClientName}_{sanitizedMachineName}_uploaded_files.txt",
                              $"{sanitizedMachineName}_uploaded_files.txt")

                ' Set file path
                Dim historyFile As String = Path.Combine(listFolder, fileName)

                Dim now = DateTime.Now
                Dim timestamp = now.ToString("yyyy-MM-dd HH:mm:ss")

                Dim sb As New StringBuilder()

                For Each uploadedFileName As String In uploadedFileNames
                    sb.AppendLine($"[{timestamp}] {uploadedFileName}")
                Next

                File.AppendAllText(historyFile, sb.ToString(), Encoding.UTF8)

            Catch ex As Exception
                ' Suppress logging errors to avoid disrupting the service
            End Try
        End Sub

        ''' <summary>
        ''' Uploads the local history file for a given machine to the remote FTP server at /HPR/{machine_name}.
        ''' </summary>
        ''' <param name="clientName">The name of the client whose file history should be uploaded.</param>
        ''' <param name="machineName">The name of the machine to identify the remote folder.</param>
        ''' <param name="localFolderPath">The file path to the local folder containing the history file.</param>
        ''' <returns>True if upload succeeded, False otherwise.</returns>
        Public Shared Async Function UploadHistoryFileToCloud(clientName As String, machineName As String, localFolderPath As String) As Task(Of Boolean)
            If String.IsNullOrWhiteSpace(machineName) Then
                Return False
            End If

            Try
                ' Create sanitized machine name
                Dim sanitizedMachineName = InputSanitizer.SanitizeMachineName(machineName)

                ' Check sanitized machine name
                If String.IsNullOrWhiteSpace(sanitizedMachineName) Then
                    Return False
                End If

                Dim historyFilePath As String = Path.Combine(localFolderPath, "Listes")

                ' Sanitize client name
                Dim sanitizedClientName As String = If(Not String.IsNullOrWhiteSpace(clientName),
                              InputSanitizer.SanitizeMachineName(clientName),
                              "")

                ' Create file name based on the content of the client name
                Dim fileName As String = If(Not String.IsNullOrWhiteSpace(sanitizedClientName),
                                          $"{sanitizedClientName}_{sanitizedMachineName}_uploaded_files.txt",
                                          $"{sanitizedMachineName}_uploaded_files.txt")

                Dim historyFile As String = Path.Combine(historyFilePath, fileName)

                If Not File.Exists(historyFile) Then
                    Return False
                End If

                ' Check file size before uploading
                Dim fileInfo As New FileInfo(historyFile)
                If fileInfo.Length > MAX_HISTORY_FILE_SIZE_BYTES Then
                    ' File exceeds maximum allowed size, skip upload
                    Return False
                End If

                ' Set target location
                Dim target As String = $"{REMOTE_HPR_FOLDER}/{sanitizedMachineName}"

                Await FTPManager.UploadFile(historyFile, target, Nothing, Nothing, True, "", "", "", "")
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
