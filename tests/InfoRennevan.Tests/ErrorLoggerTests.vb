Imports System.IO
Imports System.Text.RegularExpressions
Imports Info_Rennevan_1
Imports Info_Rennevan_1.FTP
Imports Xunit

''' <summary>
''' Error reporting: Logs/error.log beside the program, legacy logs cleaned, the log sent to
''' /HPR/{machine}/logs.
''' </summary>
Public Class ErrorLoggerTests
    ''' <summary>
    ''' The folder is resolved against the test run's base directory, so the assertions read the
    ''' same Logs/error.log that the logger writes beside the program.
    ''' </summary>
    Private ReadOnly _logsFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs")
    ''' <summary>
    ''' Tests never delete this file, so entries pile up across runs; the assertions look for
    ''' contained text, or for counts relative to a starting count, rather than exact contents.
    ''' </summary>
    Private ReadOnly _logFile As String = Path.Combine(_logsFolder, "error.log")

    <Fact>
    Public Async Function LogAndUploadError_AppendsTheEntry_AndSendsTheLogToTheMachine() As Task
        ' A fresh machine name makes the remote path /HPR/{machine}/logs unique, so the server
        ' check cannot match a log left by an earlier run.
        Dim machine = NewMachineName()
        Dim context = "Test context " & Guid.NewGuid().ToString("N")
        ' Right after a start no PWD file is set: the one of the shared settings is used.
        FTPManager.SetLocalPwdFilePath(Nothing)
        ' Saving writes the machine-wide settings file that the logger reads for its PWD file;
        ' that PWD file, written by WritePwdFile, is the only place in this set-up where "Client
        ' Test" appears.
        Dim settings As New SharedSettings With {.MachineName = machine, .PwdFilePath = WritePwdFile(NewFolder())}
        settings.Save()

        Await ErrorLogger.ErrorLogger.LogAndUploadError(New InvalidOperationException("Disk full"), machine, context)

        Dim entry = File.ReadAllText(_logFile)
        Assert.Contains($"Context: {context}", entry)
        Assert.Contains("User: Client Test", entry)
        ' The server is opened only after the awaited call returns, so the upload has to finish
        ' inside LogAndUploadError itself.
        Using server = OpenServer()
            Assert.Contains(context, server.ReadAllText($"/HPR/{machine}/logs/error.log"))
        End Using
    End Function

    <Fact>
    Public Sub CleanupLegacyLogFiles_RemovesOnlyTimestampedLogsAndUploadMarkers()
        ' The names set up the three cases: a timestamped log, the same name with an .uploaded
        ' marker, and an error_ log whose suffix is not a timestamp and must survive.
        Dim timestamped = WriteFile(Path.Combine(_logsFolder, "error_2024-01-31_08-15-00.log"), "old")
        Dim marker = WriteFile(Path.Combine(_logsFolder, "error_2024-01-31_08-15-00.log.uploaded"), "")
        Dim otherLog = WriteFile(Path.Combine(_logsFolder, "error_kept.log"), "kept")

        ErrorLogger.ErrorLogger.CleanupLegacyLogFiles()

        Assert.False(File.Exists(timestamped))
        Assert.False(File.Exists(marker))
        Assert.True(File.Exists(otherLog))
    End Sub

    <Fact>
    Public Sub SharedSettingsLoad_OfAFileThatIsNotJson_LogsTheFailureOnceAndGivesDefaults()
        Dim configPath = SharedSettings.GetConfigurationPath()
        ' The real configuration file is kept here and put back in Finally, because the test
        ' overwrites the machine-wide settings that other tests share.
        Dim stored = If(File.Exists(configPath), File.ReadAllText(configPath), Nothing)
        ' Counts entries for this context and gives 0 while no log exists yet, so earlier entries
        ' from other runs do not matter.
        Dim entries = Function() If(File.Exists(_logFile), Regex.Matches(File.ReadAllText(_logFile), "Context: SharedSettings Load").Count, 0)
        Try
            File.WriteAllText(configPath, "{ not json")
            Dim before = entries()

            Dim settings = SharedSettings.Load()
            Assert.Null(settings.MachineName)
            Assert.Equal("Auto", settings.ServiceMode)
            ' Load must log exactly one entry for the bad file, for example 3 entries before and 4
            ' after.
            Assert.Equal(before + 1, entries())
            ' The configuration tool's own copy logs through the same logger.
            Assert.Equal("Auto", Info_Rennevan_ServiceConfig.SharedSettings.Load().ServiceMode)
            Assert.Equal(before + 2, entries())
        Finally
            ' When no file existed before, it is deleted so the test leaves no settings behind.
            If stored Is Nothing Then File.Delete(configPath) Else File.WriteAllText(configPath, stored)
        End Try
    End Sub
End Class
