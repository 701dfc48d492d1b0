Imports System.IO
Imports System.Text
Imports Renci.SshNet
Imports Renci.SshNet.Sftp

Namespace FileValidation

    ''' <summary>
    ''' Shared helpers that decide by file name and size whether files are duplicates or need
    ''' downloading, and that check the PWD file layout.
    ''' </summary>
    Public Class FilesValidation

        Private Shared Function FileIsSameSizeAsRemote(localFile As FileInfo, remoteFile As ISftpFile) As Boolean
            Dim localSize As Long = localFile.Length

            ' Dynamically check if Length property exists
            Dim remoteSize As Long
            ' Reads the size through reflection on the runtime type, so any implementation
            ' exposing a Length property is used. Otherwise the size comes from the file
            ' attributes.
            If remoteFile.GetType().GetProperty("Length") IsNot Nothing Then
                remoteSize = CLng(remoteFile.GetType().GetProperty("Length").GetValue(remoteFile))
            Else
                remoteSize = remoteFile.Attributes.Size
            End If

            If localSize = remoteSize Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Shared Function IsRemotePresentWithinFolder(localFile As FileInfo, remoteFile As ISftpFile) As Boolean
            If remoteFile Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function TimesClose(t1 As Date, t2 As Date, toleranceSeconds As Integer) As Boolean
            ' Uses the absolute difference, so argument order does not matter. The bound is
            ' inclusive: 10:00:00 and 10:00:02 with tolerance 2 count as close.
            Dim diff = Math.Abs((t1 - t2).TotalSeconds)
            Return diff <= toleranceSeconds
        End Function

        Public Shared Function FileNeedsToBeDownloaded(fileData As KeyValuePair(Of String, Long), localPath As String) As Boolean
            Dim localfiles As String() = Directory.GetFiles(localPath, "*.*", SearchOption.AllDirectories)
            Dim remoteFileName As String = fileData.Key
            For Each localFilePath In localfiles
                Dim localFileName As String = Path.GetFileName(localFilePath)
                ' Matches on bare file name with an ordinal, case-sensitive comparison across all
                ' subfolders. The first match decides the result; no match means the file must be
                ' downloaded.
                If localFileName.Equals(remoteFileName) Then
                    Dim localFile As New FileInfo(localFilePath)
                    Dim localSize As Long = localFile.Length

                    ' Compare both local and remote file sizes to determine if download is needed
                    If localSize = fileData.Value Then
                        Return False ' File exists locally and is correct size, no need to download
                    Else
                        Return True ' File exists locally but is incorrect size, needs to be downloaded
                    End If
                End If
            Next
            Return True
        End Function

        Public Shared Function CalculateFirst100LocalFilesSize(localFolderPath As String, allowedExtensions As String()) As (TotalSize As Long, FileCount As Integer, LocalFilePaths As List(Of String))
            Dim fileDictionary As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
            Dim NumberOfFilesDetected = 0

            ' Get all files from directory and subdirectories and filter by allowed extensions
            Dim allFiles As String() = Directory.GetFiles(localFolderPath, "*.*", SearchOption.AllDirectories)

            For Each filePath In allFiles
                ' Check if file has allowed extension
                If HasAllowedExtension(filePath, allowedExtensions) Then
                    Dim fileInfo As New FileInfo(filePath)
                    Dim fileName As String = Path.GetFileName(filePath)
                    ' Keyed by bare file name, ignoring case, so same-named files in different
                    ' subfolders collapse to the last size seen. For example, a\x.dat (10 bytes)
                    ' and b\X.DAT (30 bytes) give TotalSize 30 and FileCount 1, while
                    ' NumberOfFilesDetected is 2.
                    fileDictionary(fileName) = fileInfo.Length
                    NumberOfFilesDetected += 1 ' Increment file count for each detected file
                End If
            Next

            ' Calculate total size from the allowed files
            Dim totalSize As Long = 0
            Dim fileCount As Integer = 0
            Dim localFilePaths As New List(Of String)()
            For Each kvp In fileDictionary
                totalSize += kvp.Value
                fileCount += 1
                ' Adds the bare file name, not the full path.
                localFilePaths.Add(kvp.Key)
            Next

            Return (totalSize, fileCount, localFilePaths)
        End Function

        ' Check if local file is older than 2 months
        Public Shared Function FileIsOlderThanWantedLimit(localPath As String) As Boolean
            Dim fileInfo As New FileInfo(localPath)
            Dim fileLastWriteTime As DateTime = fileInfo.LastWriteTime

            ' Check if the file is more than 2 months old
            Dim TwoMonthsAgo As DateTime = DateTime.Now.AddMonths(-2)
            ' The comparison is strict, so a file written exactly at the cut-off is not older.
            ' Both sides use local time. AddMonths clamps to the month's last day, so 30 April
            ' gives the last day of February.
            Return fileLastWriteTime < TwoMonthsAgo
        End Function

        ' Helper method to check file extension
        Private Shared Function HasAllowedExtension(filePath As String, allowedExtensions As String()) As Boolean
            Dim fileExtension As String = Path.GetExtension(filePath)
            ' Entries in allowedExtensions must include the leading dot, since Path.GetExtension
            ' returns values like ".csv". The comparison ignores case.
            Return allowedExtensions.Any(Function(ext) String.Equals(ext, fileExtension, StringComparison.OrdinalIgnoreCase))
        End Function

        ' Validates PWD file content with format:
        ' Line 1: storage-host.example
        ' Line 2: numeric values only (client ID)
        ' Line 3: must contain "gsfclients"
        ' Line 4: any value (password)
        ' Line 5: any value (folder path often contains backslashes)
        ' Line 6: any value (client name for auto-deduction)
        Public Shared Function ValidatePwdFileContent(pwdFilePath As String, ByRef errorMessage As String) As Boolean
            ' Cleared first so a True result always leaves an empty message.
            errorMessage = String.Empty

            ' Any read or parse exception becomes errorMessage and False, so callers never see an
            ' exception from here.
            Try
                If Not File.Exists(pwdFilePath) Then
                    errorMessage = "PWD file does not exist."
                    Return False
                End If

                Dim content As String = File.ReadAllText(pwdFilePath, Encoding.UTF8)

                If String.IsNullOrWhiteSpace(content) Then
                    errorMessage = "PWD file is empty."
                    Return False
                End If

                ' vbCrLf is listed first so a Windows line break splits once, instead of leaving
                ' an empty line between CR and LF. A trailing break adds an empty last element,
                ' and any lines after the sixth are ignored.
                Dim lines As String() = content.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None)

                If lines.Length < 6 Then
                    errorMessage = "PWD file must contain at least 6 lines (host, client ID, username, password, folder, client name)."
                    Return False
                End If

                ' Validate line 1: must be storage-host.example
                If Not lines(0).Trim().Equals("storage-host.example", StringComparison.OrdinalIgnoreCase) Then
                    errorMessage = "Line 1 must be 'storage-host.example'."
                    Return False
                End If

                ' Validate line 2: numeric values only (client ID)
                Dim line2 As String = lines(1).Trim()
                ' Char.IsDigit also accepts non-ASCII Unicode decimal digits.
                If String.IsNullOrWhiteSpace(line2) OrElse Not line2.All(AddressOf Char.IsDigit) Then
                    errorMessage = "Line 2 must contain only numeric values (client ID)."
                    Return False
                End If

                ' Validate line 3: must contain "gsfclients"
                Dim line3 As String = lines(2).Trim()
                If String.IsNullOrWhiteSpace(line3) OrElse line3.IndexOf("gsfclients", StringComparison.OrdinalIgnoreCase) < 0 Then
                    errorMessage = "Line 3 must contain 'gsfclients'."
                    Return False
                End If

                ' Validate line 4: must have value (password)
                If String.IsNullOrWhiteSpace(lines(3).Trim()) Then
                    errorMessage = "Line 4 (password) cannot be empty."
                    Return False
                End If

                ' Validate line 5: must have value (folder path)
                Dim line5 As String = lines(4).Trim()
                If String.IsNullOrWhiteSpace(line5) Then
                    errorMessage = "Line 5 (folder path) cannot be empty."
                    Return False
                End If

                ' Line 5 can contain backslashes but should have at least one valid value
                If Not line5.Contains("\") AndAlso Not line5.StartsWith("/") Then
                    errorMessage = "Line 5 (folder path) must contain at least one backslash (\) or start with forward slash (/)."
                    Return False
                End If

                ' Validate line 6: must have value (client name for auto-deduction)
                If String.IsNullOrWhiteSpace(lines(5).Trim()) Then
                    errorMessage = "Line 6 (client name) cannot be empty."
                    Return False
                End If

                Return True

            Catch ex As Exception
                errorMessage = $"Error validating PWD file: {ex.Message}"
                Return False
            End Try
        End Function

        ' Check if local file is duplicate of remote file by size
        Public Shared Async Function LocalFileDuplicateOfRemote(localPath As String, remoteDir As String) As Task(Of Boolean)
            ' Bad arguments or a missing local file throw. False only means no same-named remote
            ' file was found, or the sizes differ.
            If String.IsNullOrWhiteSpace(localPath) Then Throw New ArgumentNullException(NameOf(localPath))
            If String.IsNullOrWhiteSpace(remoteDir) Then Throw New ArgumentNullException(NameOf(remoteDir))
            If Not File.Exists(localPath) Then
                Throw New FileNotFoundException($"Local file not found: {localPath}")
            End If

            ' Get local file info
            Dim localFile As New FileInfo(localPath)
            Dim localFileName As String = Path.GetFileName(localPath)

            ' Asynchronously get remote files on FTP
            Dim remoteFilesDetected = Await FTP.FTPManager.GetFilesOnFtp(remoteDir).ConfigureAwait(False)
            ' The name lookup ignores case and covers only the listing returned for remoteDir.
            Dim remoteFile As ISftpFile = remoteFilesDetected.FirstOrDefault(Function(f) String.Equals(f.Name, localFileName, StringComparison.OrdinalIgnoreCase))
            If Not IsRemotePresentWithinFolder(localFile, remoteFile) Then Return False

            Return Await IsDuplicate(localFile, remoteFile)
        End Function

        ' Helper: returns True if file sizes match (handles both ISftpFile and SftpFile objects)
        Private Shared Async Function IsDuplicate(localFile As FileInfo, remoteFile As ISftpFile) As Task(Of Boolean)
            If FileIsSameSizeAsRemote(localFile, remoteFile) Then
                Return True
            End If
            Return False
        End Function

        ' Calculate total size of remote files matching local files
        Public Shared Async Function CalculateMatchingRemoteFilesSize(ftp As SftpClient, remoteFolderPath As String, localFilePaths As List(Of String)) As Task(Of (TotalSize As Long, FileCount As Integer))
            Dim totalSize As Long = 0
            Dim fileCount As Integer = 0

            ' A blank remote folder or a null list returns (0, 0) without touching the connection.
            If String.IsNullOrWhiteSpace(remoteFolderPath) OrElse localFilePaths Is Nothing Then
                Return (0, 0)
            End If

            ' Normalize remote directory (no trailing slash)
            remoteFolderPath = remoteFolderPath.TrimEnd("/"c)

            ' Extract file names from local paths (local paths may include subfolders; match by name for SFTP listing)
            Dim localFileNames As HashSet(Of String) = localFilePaths _
                .Where(Function(p) Not String.IsNullOrWhiteSpace(p)) _
                .Select(Function(p) Path.GetFileName(p)) _
                .Where(Function(name) Not String.IsNullOrWhiteSpace(name)) _
                .ToHashSet(StringComparer.OrdinalIgnoreCase)


            ' If no local files provided, nothing to do
            If localFileNames.Count = 0 Then
                Return (0, 0)
            End If

            ' List remote directory and enumerate items, matching by file name (top-level)
            Try
                ' Only top-level entries of the remote folder are counted. Directories are
                ' skipped, and each matching name adds its size once.
                For Each item As ISftpFile In ftp.ListDirectory(remoteFolderPath)
                    Dim remoteItem = DirectCast(item, SftpFile)
                    If Not remoteItem.IsDirectory Then
                        If localFileNames.Contains(remoteItem.Name) Then
                            totalSize += remoteItem.Attributes.Size
                            fileCount += 1
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try

            Return (totalSize, fileCount)
        End Function

    End Class

End Namespace
