Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows
Imports Info_Rennevan_1
Imports Info_Rennevan_1.FTP
Imports Xunit

''' <summary>
''' Starts the portal stand-in on a free local port and points the portal setting at it.
''' </summary>
Public Class PortalFixture
    Implements IDisposable

    ''' <summary>
    ''' The portal appends one line per reported download to this file, which sits in a fresh
    ''' folder.
    ''' </summary>
    Public ReadOnly RecordFile As String = Path.Combine(NewFolder(), "downloads.txt")
    Private ReadOnly _portal As Process

    Public Sub New()
        ' Binding port 0 makes the system pick a free port. The listener is stopped at once so the
        ' portal can bind that port.
        Dim finder As New TcpListener(IPAddress.Loopback, 0)
        finder.Start()
        Dim port = CType(finder.LocalEndpoint, IPEndPoint).Port
        finder.Stop()

        Dim portalExe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Portal.exe")
        _portal = Process.Start(New ProcessStartInfo("mono", $"""{portalExe}"" {port} ""{RecordFile}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' The portal prints "Portal listening" only after its certificate is trusted and its
        ' listener has started. Nothing means standard output ended, because the process exited
        ' first.
        Dim line As String = _portal.StandardOutput.ReadLine()
        While line IsNot Nothing AndAlso Not line.StartsWith("Portal listening")
            line = _portal.StandardOutput.ReadLine()
        End While
        If line Is Nothing Then Throw New InvalidOperationException("The portal stand-in did not start.")
        Info_Rennevan_1.My.MySettings.Default.PortailVALVOBEXEnvironment = $"localhost:{port}"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is needed because the portal loops forever accepting connections.
        _portal.Kill()
        _portal.Dispose()
    End Sub
End Class

''' <summary>
''' Receive behind the licence: the machine's price lists and documents come down and the price
''' lists are reported to the portal.
''' </summary>
Public Class DownloadTests
    Implements IClassFixture(Of PortalFixture)

    Private ReadOnly _portal As PortalFixture
    ''' <summary>
    ''' Each informUser call is recorded as "message|title|extra". xUnit builds a new instance per
    ''' test, so this list starts empty in each one.
    ''' </summary>
    Private ReadOnly _informed As New List(Of String)
    Private ReadOnly _inform As Action(Of String, String, MessageBoxButton, MessageBoxImage, String) =
        Sub(message, title, button, image, extra) _informed.Add($"{message}|{title}|{extra}")

    Public Sub New(portal As PortalFixture)
        _portal = portal
    End Sub

    ''' <summary>
    ''' Saves shared settings with fresh folders and a PWD file, so a later SharedSettings.Load
    ''' reads them back. Each remote file is then uploaded under /HPR/&lt;machine&gt;/ListesPrix/.
    ''' </summary>
    Private Shared Function SaveSettings(machine As String, ParamArray remoteFiles As (Name As String, Content As String)()) As SharedSettings
        Dim settings As New SharedSettings With {.MachineName = machine, .PwdFilePath = WritePwdFile(NewFolder()),
            .LoggingInstructionPath = NewFolder(), .DocumentsPath = NewFolder(), .SelectedPath = NewFolder(), .IsFolder = True}
        settings.Save()
        Using server = OpenServer()
            For Each remoteFile In remoteFiles
                PutOnServer(server, $"/HPR/{machine}/ListesPrix/{remoteFile.Name}", remoteFile.Content)
            Next
        End Using
        Return settings
    End Function

    Private Shared Function FileNames(folder As String) As String()
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).ToArray()
    End Function

    <Fact>
    Public Async Function DownloadMachineFiles_SortsReportsAndDatesTheFiles_ThenFindsNothingNew() As Task
        ' A fresh machine name keeps this run's files and record lines apart from others. Record
        ' lines are filtered by this name below.
        Dim machine = NewMachineName()
        Dim settings = SaveSettings(machine, ("prices.apt", "price list"), ("manual.pdf", "document"), ("notes.txt", "other"),
                                    ("SCAN.PDF", "scanned"), ("EXTRA.APT", "second list"))
        Dim infoTexts As New List(Of String)
        Dim lastDocument As String = Nothing
        Dim lastPrix As String = Nothing

        Await FTPManager.DownloadMachineFiles(settings, Nothing, Sub(text) infoTexts.Add(text), _inform, Sub(d) lastDocument = d, Sub(d) lastPrix = d)
        ' The second call reloads the settings that the first call saved and passes no progress or
        ' date callbacks.
        Await FTPManager.DownloadMachineFiles(SharedSettings.Load(), Nothing, Nothing, _inform, Nothing, Nothing)

        ' Files ending .apt in any case go to the logging instruction folder and .pdf files go to
        ' documents, while notes.txt lands in neither. Ordinal order puts capitals first: 'E' (69)
        ' sorts before 'p' (112), and 'S' (83) before 'm' (109).
        Assert.Equal({"EXTRA.APT", "prices.apt"}, FileNames(settings.LoggingInstructionPath).OrderBy(Function(n) n, StringComparer.Ordinal))
        Assert.Equal("price list", File.ReadAllText(Path.Combine(settings.LoggingInstructionPath, "prices.apt")))
        Assert.Equal({"SCAN.PDF", "manual.pdf"}, FileNames(settings.DocumentsPath).OrderBy(Function(n) n, StringComparer.Ordinal))
        ' Only the two price lists are reported to the portal, one record line each.
        Assert.Equal({$"{machine}{vbTab}EXTRA.APT", $"{machine}{vbTab}prices.apt"},
                     File.ReadAllLines(_portal.RecordFile).Where(Function(l) l.StartsWith(machine)).OrderBy(Function(l) l, StringComparer.Ordinal))
        Dim saved = SharedSettings.Load()
        ' The date strings handed to the callbacks must equal the stored dates as text, so the
        ' same values were saved.
        Assert.Equal(lastDocument, saved.LastDocumentsReceivedAt.ToString())
        Assert.Equal(lastPrix, saved.LastLoggingInstructionReceivedAt.ToString())
        ' The progress key comes first, then n/4 for the four kept files; notes.txt is not
        ' counted.
        Assert.Equal({"DownloadMachineFiles", "1/4", "2/4", "3/4", "4/4"}, infoTexts)
        ' The first call reports the count, 4, in the extra argument. The second finds nothing new
        ' and passes an empty extra.
        Assert.Equal({"DownloadFilesReceived|DownloadTitle|4", "DownloadNoNewFiles|DownloadTitle|"}, _informed)
    End Function

    <Fact>
    Public Async Function DownloadMachineFiles_ReplacesALocalFileOfAnotherSize_NotOneOfTheSameSize() As Task
        ' "second edition" (14 bytes) differs in size from "first" (5), so it is replaced. "new"
        ' and "old" are both 3 bytes, so the local price list is kept even though its content
        ' differs.
        Dim settings = SaveSettings(NewMachineName(), ("manual.pdf", "second edition"), ("prices.apt", "new"))
        Dim changedDocument = WriteFile(Path.Combine(settings.DocumentsPath, "manual.pdf"), "first")
        Dim samePriceList = WriteFile(Path.Combine(settings.LoggingInstructionPath, "prices.apt"), "old")

        Await FTPManager.DownloadMachineFiles(settings, Nothing, Nothing, _inform, Nothing, Nothing)

        Assert.Equal("second edition", File.ReadAllText(changedDocument))
        Assert.Equal("old", File.ReadAllText(samePriceList))
        ' The count is 1, only the replaced document.
        Assert.Equal({"DownloadFilesReceived|DownloadTitle|1"}, _informed)
    End Function
End Class

''' <summary>
''' The portal client's host: the environment setting after a PWD file's keyword, and the stored
''' password when the portal cannot be reached.
''' </summary>
Public Class PortalSettingsTests
    Implements IDisposable

    ''' <summary>
    ''' This is the program's shared default settings object. Dispose restores the environment and
    ''' clears the stored password so later tests start clean.
    ''' </summary>
    Private ReadOnly _settings As Info_Rennevan_1.My.MySettings = Info_Rennevan_1.My.MySettings.Default
    Private ReadOnly _environment As String = _settings.PortailVALVOBEXEnvironment

    Public Sub Dispose() Implements IDisposable.Dispose
        _settings.PortailVALVOBEXEnvironment = _environment
        _settings.PortailVALVOBEXLastPWD = ""
    End Sub

    <Fact>
    Public Sub SetHostByKeyword_GivesAHostThatHostCanRead()
        PortailVALVOBEXManager.SetHostByKeyword("dev")
        ' Outside the EXAMPLE domain every environment is served by the production host.
        Assert.Equal("portal.example", PortailVALVOBEXManager.Host)
    End Sub

    <Fact>
    Public Async Function GetPWD_WhenThePortalCannotBeReached_ReturnsTheStoredPassword() As Task
        ' The port is found free and then released, so nothing listens there. The connection is
        ' refused, which is the unreachable case.
        Dim finder As New TcpListener(IPAddress.Loopback, 0)
        finder.Start()
        _settings.PortailVALVOBEXEnvironment = $"localhost:{CType(finder.LocalEndpoint, IPEndPoint).Port}"
        finder.Stop()
        _settings.PortailVALVOBEXUsername = "machine@client.test"
        _settings.PortailVALVOBEXLastPWD = "stored pwd"

        ' The result must be the stored PortailVALVOBEXLastPWD value.
        Assert.Equal("stored pwd", Await PortailVALVOBEXManager.GetPWD())
    End Function
End Class
