Imports System.IO
Imports System.Threading
Imports Info_Rennevan_1
Imports Info_Rennevan_1.FTP
Imports Info_Rennevan_1.Helpers.FileSearch
Imports Xunit

Public Class UploadTests

    ''' <summary>
    ''' Send now and the upload window: the folder goes to /HPR/{machine} with its subfolder, once.
    ''' </summary>
    <Fact>
    Public Async Function UploadFolder_SendsNewFilesOnce_AndKeepsTheHistory() As Task
        Dim folder = NewFolder()
        Dim machine = NewMachineName()
        WriteFile(Path.Combine(folder, "volume.csv"), "v;1")
        WriteFile(Path.Combine(folder, "calibration", "cal.dat"), "calibration data")
        ' The PWD path is static state in FTPManager; the assembly runs tests one at a time, so
        ' this setting holds for the whole test.
        FTPManager.SetLocalPwdFilePath(WritePwdFile(NewFolder()))
        Dim statusKeys As New List(Of String)

        ' The first call passes a progress callback that does nothing and records each status key;
        ' it returns the number of files sent, here 2 including the one in the subfolder.
        Dim sent = Await FTPManager.UploadFolder(folder, $"/HPR/{machine}", Sub(p)
                                                                           End Sub, CancellationToken.None, machine, "Client Test", Nothing, Sub(key) statusKeys.Add(key))
        ' The same folder sent again returns 0, because both files are already in the history;
        ' Nothing is accepted for both callbacks.
        Dim sentAgain = Await FTPManager.UploadFolder(folder, $"/HPR/{machine}", Nothing, CancellationToken.None, machine, "Client Test", Nothing, Nothing)

        Assert.Equal(2, sent)
        Assert.Equal(0, sentAgain)
        ' The last key reported is an empty string, after the four connection steps.
        Assert.Equal({"ConnectingToSFTP", "ConnectedToSFTP", "OpeningRemoteFolder", "ConnectionSFTPReady", ""}, statusKeys)
        Dim historyFile = FileSearchHelper.GetPathCurrentMachineLogFile("Client Test", machine, Path.Combine(folder, "Listes"))
        ' Each history line has a 22-character prefix before a bare file name (cal.dat, not
        ' calibration/cal.dat); both lists are sorted, so the order of sending does not matter.
        Assert.Equal({"volume.csv", "cal.dat"}.OrderBy(Function(n) n), File.ReadAllLines(historyFile).Select(Function(l) l.Substring(22)).OrderBy(Function(n) n))
        Dim lastSent As Date = FileSearchHelper.GetDateFromLastLogFile(historyFile)
        ' The last-sent date read from the history must fall within the last two minutes.
        Assert.InRange(lastSent, DateTime.Now.AddMinutes(-2), DateTime.Now)
        Using server = OpenServer()
            Assert.Equal("v;1", server.ReadAllText($"/HPR/{machine}/volume.csv"))
            Assert.Equal("calibration data", server.ReadAllText($"/HPR/{machine}/calibration/cal.dat"))
            ' The history file from Listes is sent to the machine folder, but the Listes folder
            ' itself is not recreated on the server.
            Assert.True(server.Exists($"/HPR/{machine}/{Path.GetFileName(historyFile)}"))
            Assert.False(server.Exists($"/HPR/{machine}/Listes"))
        End Using
    End Function

    ''' <summary>
    ''' The service behind the licence: each ready file, then the clean-up of old files the server holds.
    ''' </summary>
    <Fact>
    Public Async Function ServiceUpload_ThenCleanup_RemovesOnlyOldFilesTheServerHolds() As Task
        Dim funnel = NewFolder()
        Dim machine = NewMachineName()
        Dim remoteDir = $"/HPR/{machine}"
        ' Three cases: old.dat in the 2024 subfolder is sent and later backdated, new.dat is sent
        ' and stays recent, and kept.dat is backdated but never sent.
        Dim oldSent = WriteFile(Path.Combine(funnel, "2024", "old.dat"), "old data")
        Dim newSent = WriteFile(Path.Combine(funnel, "new.dat"), "new data")
        Dim oldNotSent = WriteFile(Path.Combine(funnel, "kept.dat"), "never sent")
        FTPManager.SetLocalPwdFilePath(WritePwdFile(NewFolder()))

        For Each readyFile In {oldSent, newSent}
            Assert.True(Await FTPManager.UploadFile(readyFile, remoteDir, Nothing, CancellationToken.None, False, machine, "Client Test", funnel, funnel))
        Next
        ' Sending new.dat again returns False instead of uploading it twice.
        Assert.False(Await FTPManager.UploadFile(newSent, remoteDir, Nothing, CancellationToken.None, False, machine, "Client Test", funnel, funnel))
        ' Backdating by three months makes the two files old enough for the clean-up; newSent
        ' keeps its current time.
        File.SetLastWriteTime(oldSent, DateTime.Now.AddMonths(-3))
        File.SetLastWriteTime(oldNotSent, DateTime.Now.AddMonths(-3))
        ' Only old.dat is both old and held by the server, so only it is deleted locally; kept.dat
        ' stays because it was never sent.
        Await FTPManager.CleanupSkippedFilesInFolder(funnel, remoteDir)

        Assert.False(File.Exists(oldSent))
        Assert.True(File.Exists(newSent))
        Assert.True(File.Exists(oldNotSent))
        Using server = OpenServer()
            ' The clean-up deletes only the local copy; the server copy under 2024 remains.
            Assert.Equal("old data", server.ReadAllText($"{remoteDir}/2024/old.dat"))
        End Using
        ' The history file name drops the space from the client name; its two lines are the two
        ' sends, and the refused resend adds none.
        Dim history = File.ReadAllLines(Path.Combine(funnel, "Listes", $"ClientTest_{machine}_uploaded_files.txt"))
        Assert.Equal(2, history.Length)
    End Function

    <Fact>
    Public Async Function UploadFile_WithAWrongPassword_FailsToTheCaller() As Task
        Dim file = WriteFile(Path.Combine(NewFolder(), "a.txt"), "a")
        FTPManager.SetLocalPwdFilePath(WritePwdFile(NewFolder(), password:="not-the-password"))

        ' With a wrong password the authentication exception reaches the caller instead of a False
        ' result.
        Await Assert.ThrowsAsync(Of Renci.SshNet.Common.SshAuthenticationException)(Function() FTPManager.UploadFile(file, "/HPR/nobody", Nothing, CancellationToken.None, True, "", "", "", ""))
    End Function
End Class
