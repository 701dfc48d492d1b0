Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Imports Info_Rennevan_1.FileManager
Imports Info_Rennevan_1.FileValidation
Imports Info_Rennevan_1.Helpers
Imports Info_Rennevan_1.Helpers.Connection
Imports Info_Rennevan_1.Helpers.SendFilesAt
Imports Info_Rennevan_1.Objects.Machine

Namespace FTP
    ''' <summary>
    ''' SFTP transfers of the suite. Each call opens its own connection from the PWD file and closes
    ''' it before returning; errors reach the caller. Callbacks are invoked on the caller's context.
    ''' </summary>
    Public Class FTPManager
        Private Const SFTP_PORT As Integer = 22
        ''' <summary>
        ''' Local subfolder holding the upload history; it is not sent as data.
        ''' </summary>
        Private Const HISTORY_SUBFOLDER As String = "Listes"

        Private Shared _localPwdFilePath As String

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Later connections use this PWD file. Until it is set, the file that
        ''' VALVOBEXClientConfigManager finds is used.
        ''' </summary>
        Public Shared Sub SetLocalPwdFilePath(pwdFilePath As String)
            _localPwdFilePath = pwdFilePath
        End Sub

        ''' <summary>
        ''' The client ID is line 2 of the PWD file; Nothing when there is no PWD file.
        ''' </summary>
        Public Shared Function GetClientID() As String
            Dim lines = GetPwdFileLines()
            If lines Is Nothing OrElse lines.Length < 2 Then Return Nothing
            Return lines(1)
        End Function

        ''' <summary>
        ''' Lines are split as VALVOBEXClientConfigManager splits them (CR, else LF) and trimmed.
        ''' </summary>
        Private Shared Function GetPwdFileLines() As String()
            Dim content As String
            If Not String.IsNullOrWhiteSpace(_localPwdFilePath) Then
                content = File.ReadAllText(_localPwdFilePath, Encoding.UTF8)
            Else
                content = VALVOBEXClientConfigManager.GetLocalPwdFileContent()
            End If
            If String.IsNullOrWhiteSpace(content) Then Return Nothing

            Dim lines = content.Split(ControlChars.Cr)
            If lines.Length = 1 Then lines = content.Split(ControlChars.Lf)
            Return lines.Select(Function(line) line.Trim()).ToArray()
        End Function

        ''' <summary>
        ''' PWD lines: 1 host, 2 client ID, 3 user name, 4 password encrypted with DESEncryption.
        ''' </summary>
        Private Shared Function CreateClient() As SftpClient
            Dim lines = GetPwdFileLines()
            If lines Is Nothing OrElse lines.Length < 4 Then
                Throw New ApplicationException("The PWD file is missing or incomplete.")
            End If
            Return New SftpClient(lines(0), SFTP_PORT, lines(2), DESEncryption.DecryptString(lines(3)))
        End Function

        Private Shared Async Function ConnectAsync(token As CancellationToken) As Task(Of SftpClient)
            Dim client = CreateClient()
            Try
                Await Task.Run(Sub() client.Connect(), token)
                Return client
            Catch
                client.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The entries of remoteDir; a folder that does not exist yet gives none.
        ''' </summary>
        Public Shared Async Function GetFilesOnFtp(remoteDir As String) As Task(Of List(Of ISftpFile))
            Using client = Await ConnectAsync(CancellationToken.None)
                Return Await Task.Run(Function() ListRemoteFolder(client, remoteDir))
            End Using
        End Function

        Private Shared Function ListRemoteFolder(client As SftpClient, remoteDir As String) As List(Of ISftpFile)
            If Not client.Exists(remoteDir) Then Return New List(Of ISftpFile)()
            Return client.ListDirectory(remoteDir).ToList()
        End Function

        ''' <summary>
        ''' Creates remoteDir and each missing parent.
        ''' </summary>
        Private Shared Sub CreateRemoteFolder(client As SftpClient, remoteDir As String)
            Dim current As String = ""
            For Each part In remoteDir.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                current &= "/" & part
                If Not client.Exists(current) Then client.CreateDirectory(current)
            Next
        End Sub

        ''' <summary>
        ''' A file in a subfolder of rootFolder goes to the same subfolder under remoteDir: with root
        ''' "C:\Data", "C:\Data\A\x.dat" and "/HPR/M1" give "/HPR/M1/A".
        ''' </summary>
        Private Shared Function GetRemoteTargetFolder(localFile As String, remoteDir As String, rootFolder As String) As String
            Dim target = remoteDir.TrimEnd("/"c)
            If String.IsNullOrWhiteSpace(rootFolder) Then Return target

            Dim separators = {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}
            Dim root = Path.GetFullPath(rootFolder).TrimEnd(separators) & Path.DirectorySeparatorChar
            Dim fileFolder = Path.GetDirectoryName(Path.GetFullPath(localFile)) & Path.DirectorySeparatorChar
            If Not fileFolder.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Return target

            Dim relative = fileFolder.Substring(root.Length).Trim(separators)
            If relative.Length = 0 Then Return target
            Return target & "/" & String.Join("/", relative.Split(separators))
        End Function

        ''' <summary>
        ''' Sends one file over an open connection, replacing any remote copy. progress gets 0 to 100.
        ''' </summary>
        Private Shared Async Function SendFileAsync(client As SftpClient, localFile As String, targetFolder As String,
                                                    progress As Action(Of Integer), token As CancellationToken) As Task
            Dim reporter As IProgress(Of Integer) = If(progress Is Nothing, Nothing, New Progress(Of Integer)(progress))
            Dim length As Long = New FileInfo(localFile).Length
            reporter?.Report(0)
            Await Task.Run(Sub()
                               CreateRemoteFolder(client, targetFolder)
                               Using stream = File.OpenRead(localFile)
                                   client.UploadFile(stream, targetFolder & "/" & Path.GetFileName(localFile), True,
                                                     Sub(sent) reporter?.Report(If(length = 0, 100, CInt(CLng(sent) * 100 \ length))))
                               End Using
                           End Sub, token)
            reporter?.Report(100)
        End Function

        ''' <summary>
        ''' Sends localFile to remoteDir (to the matching subfolder when it lies under rootFolder).
        ''' Without overwrite, a file the server holds with the same name and size is not sent again
        ''' and the result is False. When machineName and historyFolder are given, the sent name is
        ''' recorded in the upload history.
        ''' </summary>
        Public Shared Async Function UploadFile(localFile As String, remoteDir As String, progress As Action(Of Integer),
                                                token As CancellationToken, overwrite As Boolean, machineName As String,
                                                clientName As String, rootFolder As String, historyFolder As String) As Task(Of Boolean)
            Dim targetFolder = GetRemoteTargetFolder(localFile, remoteDir, rootFolder)
            If Not overwrite AndAlso Await FilesValidation.LocalFileDuplicateOfRemote(localFile, targetFolder) Then
                Return False
            End If

            Using client = Await ConnectAsync(token)
                Await SendFileAsync(client, localFile, targetFolder, progress, token)
            End Using

            If Not String.IsNullOrWhiteSpace(machineName) AndAlso Not String.IsNullOrWhiteSpace(historyFolder) Then
                UploadHistory.RecordUploadedFiles(clientName, machineName, {Path.GetFileName(localFile)}, historyFolder)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Sends each file under folder, subfolders kept, that the server lacks or holds at another
        ''' size, and returns how many were sent. progress gets 0 to 100 over the batch; statusText
        ''' gets the connection steps as resource keys, then "". The sent names go to the upload
        ''' history, which is then sent too. resourceLookup is the caller's text lookup: the keys
        ''' handed to statusText are resolved by statusText itself.
        ''' </summary>
        Public Shared Async Function UploadFolder(folder As String, remoteDir As String, progress As Action(Of Integer),
                                                  token As CancellationToken, machineName As String, clientName As String,
                                                  resourceLookup As Func(Of String, String), statusText As Action(Of String)) As Task(Of Integer)
            Dim historyFolder = Path.GetFullPath(Path.Combine(folder, HISTORY_SUBFOLDER)) & Path.DirectorySeparatorChar
            Dim localFiles = Directory.GetFiles(folder, "*", SearchOption.AllDirectories) _
                .Where(Function(f) Not Path.GetFullPath(f).StartsWith(historyFolder, StringComparison.OrdinalIgnoreCase)) _
                .ToList()
            Dim sentNames As New List(Of String)

            Using client = CreateClient()
                Dim connectionHelper As New FtpConnectionHelper(client, progress, statusText)
                connectionHelper.SFTP_ConnectingAction()
                Await Task.Run(Sub() client.Connect(), token)
                connectionHelper.SFTP_ConnectedAction()
                connectionHelper.OpeningRemoteFolderAction()
                Await Task.Run(Sub() CreateRemoteFolder(client, remoteDir), token)
                connectionHelper.SFTP_ConnectionReadyAction()

                For index = 0 To localFiles.Count - 1
                    token.ThrowIfCancellationRequested()
                    Dim targetFolder = GetRemoteTargetFolder(localFiles(index), remoteDir, folder)
                    If Not Await FilesValidation.LocalFileDuplicateOfRemote(localFiles(index), targetFolder) Then
                        Await SendFileAsync(client, localFiles(index), targetFolder, Nothing, token)
                        sentNames.Add(Path.GetFileName(localFiles(index)))
                    End If
                    progress?.Invoke((index + 1) * 100 \ localFiles.Count)
                Next
            End Using
            statusText?.Invoke("")

            If sentNames.Count > 0 Then
                UploadHistory.RecordUploadedFiles(clientName, machineName, sentNames, folder)
                Await UploadHistory.UploadHistoryFileToCloud(clientName, machineName, folder)
            End If
            Return sentNames.Count
        End Function

        ''' <summary>
        ''' Removes the files under folder that the server already holds (same name and size, in the
        ''' matching remote subfolder) and that are older than two months. Nothing outside folder is
        ''' touched.
        ''' </summary>
        Public Shared Async Function CleanupSkippedFilesInFolder(folder As String, remoteDir As String) As Task
            For Each localFile In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
                If Not FilesValidation.FileIsOlderThanWantedLimit(localFile) Then Continue For
                If Await FilesValidation.LocalFileDuplicateOfRemote(localFile, GetRemoteTargetFolder(localFile, remoteDir, folder)) Then
                    LocalFileManager.RemoveLocalFileSafely(localFile, folder)
                End If
            Next
        End Function

        ''' <summary>
        ''' Downloads the machine's price lists (.apt) and documents (.pdf) from
        ''' /HPR/{machine}/ListesPrix into their configured folders when missing or of another size,
        ''' reports each price list to the portal, stores the receive dates and tells the user how
        ''' many files came.
        ''' </summary>
        Public Shared Async Function DownloadMachineFiles(settings As SharedSettings, progress As Action(Of Integer), infoText As Action(Of String),
                                                          informUser As Action(Of String, String, MessageBoxButton, MessageBoxImage, String),
                                                          lastDocument As Action(Of String), lastPrix As Action(Of String)) As Task
            infoText?.Invoke("DownloadMachineFiles")
            progress?.Invoke(0)
            SetLocalPwdFilePath(settings.PwdFilePath)
            Dim remoteDir = $"{REMOTE_HPR_FOLDER}/{InputSanitizer.SanitizeMachineName(settings.MachineName)}/{REMOTE_PRICE_LISTES_FOLDER}"
            Dim receivedNames As New List(Of String)

            Using client = Await ConnectAsync(CancellationToken.None)
                Dim remoteFiles = Await Task.Run(Function() ListRemoteFolder(client, remoteDir))
                Dim wantedFiles = remoteFiles.Where(Function(f) f.IsRegularFile) _
                    .Select(Function(f) (RemoteFile:=f, LocalFolder:=SendFilesAtHelper.SetFolderToSendTo(settings, f.Name))) _
                    .Where(Function(w) w.LocalFolder <> "" AndAlso
                               FilesValidation.FileNeedsToBeDownloaded(New KeyValuePair(Of String, Long)(w.RemoteFile.Name, w.RemoteFile.Length), w.LocalFolder)) _
                    .ToList()
                For index = 0 To wantedFiles.Count - 1
                    Dim remoteFile = wantedFiles(index).RemoteFile
                    Dim localPath = Path.Combine(wantedFiles(index).LocalFolder, remoteFile.Name)
                    Await Task.Run(Sub()
                                       Using stream = File.Create(localPath)
                                           client.DownloadFile(remoteFile.FullName, stream)
                                       End Using
                                   End Sub)
                    receivedNames.Add(remoteFile.Name)
                    infoText?.Invoke($"{index + 1}/{wantedFiles.Count}")
                    progress?.Invoke((index + 1) * 100 \ wantedFiles.Count)
                Next
            End Using

            Dim priceLists = receivedNames.Where(Function(n) Path.GetExtension(n).Equals(SendFilesAtHelper.APT_FILE_EXTENSION, StringComparison.OrdinalIgnoreCase)).ToList()
            For Each priceList In priceLists
                Await PortailVALVOBEXManager.MachineDownloadedFileUpdate(New MachineInfoBasedOnFileAssociation(Environment.MachineName, settings.MachineName, priceList))
            Next

            Dim receivedAt = DateTime.Now
            If receivedNames.Any(Function(n) Path.GetExtension(n).Equals(SendFilesAtHelper.PDF_FILE_EXTENSION, StringComparison.OrdinalIgnoreCase)) Then
                settings.LastDocumentsReceivedAt = receivedAt
                lastDocument?.Invoke(receivedAt.ToString())
            End If
            If priceLists.Count > 0 Then
                settings.LastLoggingInstructionReceivedAt = receivedAt
                lastPrix?.Invoke(receivedAt.ToString())
            End If

            If receivedNames.Count > 0 Then
                settings.Save()
                informUser?.Invoke("DownloadFilesReceived", "DownloadTitle", MessageBoxButton.OK, MessageBoxImage.Information, receivedNames.Count.ToString())
            Else
                informUser?.Invoke("DownloadNoNewFiles", "DownloadTitle", MessageBoxButton.OK, MessageBoxImage.Information, "")
            End If
        End Function
    End Class
End Namespace
