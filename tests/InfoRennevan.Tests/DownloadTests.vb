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

    Public ReadOnly RecordFile As String = Path.Combine(NewFolder(), "downloads.txt")
    Private ReadOnly _portal As Process

    Public Sub New()
        Dim finder As New TcpListener(IPAddress.Loopback, 0)
        finder.Start()
        Dim port = CType(finder.LocalEndpoint, IPEndPoint).Port
        finder.Stop()

        Dim portalExe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Portal.exe")
        _portal = Process.Start(New ProcessStartInfo("mono", $"""{portalExe}"" {port} ""{RecordFile}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim line As String = _portal.StandardOutput.ReadLine()
        While line IsNot Nothing AndAlso Not line.StartsWith("Portal listening")
            line = _portal.StandardOutput.ReadLine()
        End While
        If line Is Nothing Then Throw New InvalidOperationException("The portal stand-in did not start.")
        Info_Rennevan_1.My.MySettings.Default.PortailVALVOBEXEnvironment = $"localhost:{port}"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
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
    Private ReadOnly _informed As New List(Of String)
    Private ReadOnly _inform As Action(Of String, String, MessageBoxButton, MessageBoxImage, String) =
        Sub(message, title, button, image, extra) _informed.Add($"{message}|{title}|{extra}")

    Public Sub New(portal As PortalFixture)
        _portal = portal
    End Sub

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
        Dim machine = NewMachineName()
        Dim settings = SaveSettings(machine, ("prices.apt", "price list"), ("manual.pdf", "document"), ("notes.txt", "other"))
        Dim infoTexts As New List(Of String)
        Dim lastDocument As String = Nothing
        Dim lastPrix As String = Nothing

        Await FTPManager.DownloadMachineFiles(settings, Nothing, Sub(text) infoTexts.Add(text), _inform, Sub(d) lastDocument = d, Sub(d) lastPrix = d)
        Await FTPManager.DownloadMachineFiles(SharedSettings.Load(), Nothing, Nothing, _inform, Nothing, Nothing)

        Assert.Equal({"prices.apt"}, FileNames(settings.LoggingInstructionPath))
        Assert.Equal("price list", File.ReadAllText(Path.Combine(settings.LoggingInstructionPath, "prices.apt")))
        Assert.Equal({"manual.pdf"}, FileNames(settings.DocumentsPath))
        Assert.Equal({$"{machine}{vbTab}prices.apt"}, File.ReadAllLines(_portal.RecordFile).Where(Function(l) l.StartsWith(machine)))
        Dim saved = SharedSettings.Load()
        Assert.Equal(lastDocument, saved.LastDocumentsReceivedAt.ToString())
        Assert.Equal(lastPrix, saved.LastLoggingInstructionReceivedAt.ToString())
        Assert.Equal({"DownloadMachineFiles", "1/2", "2/2"}, infoTexts)
        Assert.Equal({"DownloadFilesReceived|DownloadTitle|2", "DownloadNoNewFiles|DownloadTitle|"}, _informed)
    End Function

    <Fact>
    Public Async Function DownloadMachineFiles_ReplacesALocalFileOfAnotherSize_NotOneOfTheSameSize() As Task
        Dim settings = SaveSettings(NewMachineName(), ("manual.pdf", "second edition"), ("prices.apt", "new"))
        Dim changedDocument = WriteFile(Path.Combine(settings.DocumentsPath, "manual.pdf"), "first")
        Dim samePriceList = WriteFile(Path.Combine(settings.LoggingInstructionPath, "prices.apt"), "old")

        Await FTPManager.DownloadMachineFiles(settings, Nothing, Nothing, _inform, Nothing, Nothing)

        Assert.Equal("second edition", File.ReadAllText(changedDocument))
        Assert.Equal("old", File.ReadAllText(samePriceList))
        Assert.Equal({"DownloadFilesReceived|DownloadTitle|1"}, _informed)
    End Function
End Class
