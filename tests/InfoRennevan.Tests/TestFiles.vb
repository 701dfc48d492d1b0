Imports System.IO
Imports Renci.SshNet
Imports Xunit

' The tests share the machine-wide settings file, the SFTP account and FTPManager's PWD file.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Folders, PWD files and a server view for the tests; the SFTP account is the one that
''' tests/sftp-server.sh sets up on this machine.
''' </summary>
Friend Module TestFiles
    Friend Const SftpUser As String = "gsfclients"
    Friend Const SftpPassword As String = "InfoRennevan-Test1"

    Friend Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "inforennevan-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A folder of the repository, found above the test output.
    ''' </summary>
    Friend Function RepoFolder(ParamArray parts As String()) As String
        Dim root As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(root.FullName, "InfoRennevanServiceConfig"))
            root = root.Parent
        Loop
        Return Path.Combine({root.FullName}.Concat(parts).ToArray())
    End Function

    Friend Function NewMachineName() As String
        Return "T" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Friend Function WriteFile(filePath As String, content As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        File.WriteAllText(filePath, content)
        Return filePath
    End Function

    ''' <summary>
    ''' A PWD file: host, client ID, user name, DES-encrypted password, folder, client name.
    ''' </summary>
    Friend Function WritePwdFile(folder As String, Optional host As String = "localhost",
                                 Optional password As String = SftpPassword) As String
        Dim lines = {host, "4711", SftpUser, Info_Rennevan_1.FTP.DESEncryption.EncryptString(password), "\\share\clients", "Client Test"}
        Return WriteFile(Path.Combine(folder, "client.pwd"), String.Join(vbCrLf, lines))
    End Function

    ''' <summary>
    ''' The server as the tests see it, for checks and set-up.
    ''' </summary>
    Friend Function OpenServer() As SftpClient
        Dim client As New SftpClient("localhost", 22, SftpUser, SftpPassword)
        client.Connect()
        Return client
    End Function

    Friend Sub PutOnServer(server As SftpClient, remotePath As String, content As String)
        Dim current = ""
        For Each part In remotePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Reverse().Skip(1).Reverse()
            current &= "/" & part
            If Not server.Exists(current) Then server.CreateDirectory(current)
        Next
        server.WriteAllText(remotePath, content)
    End Sub
End Module
