' Controls the background Windows service from the desktop app: StopService asks the Service
' Control Manager to stop it and waits, while StopServiceProcess uninstalls it through
' InstallUtil. FindServiceFiles locates the service executable and stores it in configFilePath,
' the only state shared between calls; StopServiceProcess calls it first. The stored path carries
' a .config suffix that StopServiceProcess strips again before passing the executable to
' InstallUtil.
Imports System.ServiceProcess
Imports System.Diagnostics
Imports System.IO
Namespace Service
Public Class ServiceManager
    Public Const SERVICE_NAME As String = "InfoRennevanBackgroundService"
    ''' <summary>
    ''' Stays empty until FindServiceFiles finds an executable; a later search with no hit keeps the
    ''' previous path.
    ''' </summary>
    Private configFilePath As String = ""

    ''' <summary>
    ''' Runs InstallUtil /u on the located service executable and blocks until it exits; the caller
    ''' gets the finished process and may read its standard error. Standard output is drained while
    ''' it runs, so a full pipe cannot block it.
    ''' </summary>
    Public Function StopServiceProcess() As Process
        ' Uninstall the service using InstallUtil
        FindServiceFiles()

        ' E.g. "C:\App\Info-Rennevan-Service.exe.config" becomes
        ' "C:\App\Info-Rennevan-Service.exe"; if nothing was found the argument is empty.
        Dim configBase = configFilePath.Replace(".config", "")

        ' Prefers the 64-bit .NET 4 InstallUtil and falls back to the 32-bit one without checking
        ' it, so Start throws if neither exists.
        Dim installUtilPath = "C:\Windows\Microsoft.NET\Framework64\v4.0.30319\InstallUtil.exe"
        If Not File.Exists(installUtilPath) Then
            installUtilPath = "C:\Windows\Microsoft.NET\Framework\v4.0.30319\InstallUtil.exe"
        End If
        Dim uninstallProcess As New Process()
        With uninstallProcess.StartInfo
            .FileName = installUtilPath
            ' Quotes the path so folders with spaces stay one argument.
            .Arguments = $"/u ""{configBase}"""
            .UseShellExecute = False
            .RedirectStandardOutput = True
            .RedirectStandardError = True
            .CreateNoWindow = True
        End With
        uninstallProcess.Start()
        uninstallProcess.BeginOutputReadLine()
        uninstallProcess.WaitForExit()
        Return uninstallProcess
    End Function

    Public Sub StopService()
        Try

            ' Only a Running service is asked to stop; a missing service, or one still running
            ' after 30 seconds, ends in the catch and is ignored, so the caller cannot tell
            ' whether it stopped.
            Using sc As New ServiceController(SERVICE_NAME)
                If sc.Status = ServiceControllerStatus.Running Then
                    sc.Stop()
                    sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
                End If


            End Using
        Catch
            ' Ignore errors
        End Try
    End Sub

    Public Sub FindServiceFiles()
        Dim applicationDirectory = AppDomain.CurrentDomain.BaseDirectory

        ' The first existing file wins, checked in this order; e.g. with base
        ' "C:\Sol\App\bin\Debug\" the three ".." steps reach "C:\Sol\" and its
        ' Info-Rennevan-Service project.
        Dim candidatePaths As String() = {
            Path.Combine(applicationDirectory, "Info-Rennevan-Service.exe"),
            Path.Combine(applicationDirectory, "..", "..", "..", "Info-Rennevan-Service", "bin", "Debug", "Info-Rennevan-Service.exe"),
            Path.Combine(applicationDirectory, "..", "..", "..", "Info-Rennevan-Service", "bin", "Release", "Info-Rennevan-Service.exe"),
            Path.Combine(applicationDirectory, "..", "Info-Rennevan-Service", "bin", "Release", "Info-Rennevan-Service.exe"),
            Path.Combine(applicationDirectory, "..", "Info-Rennevan-Service", "bin", "Debug", "Info-Rennevan-Service.exe"),
            Path.Combine(applicationDirectory, "..", "..", "Info-Rennevan-Service", "bin", "Release", "Info-Rennevan-Service.exe"),
            Path.Combine(applicationDirectory, "..", "..", "Info-Rennevan-Service", "bin", "Debug", "Info-Rennevan-Service.exe")
        }

        For Each candidatePath In candidatePaths
            ' GetFullPath resolves the ".." segments so the stored path is absolute.
            Dim resolvedPath = Path.GetFullPath(candidatePath)
            If File.Exists(resolvedPath) Then
                configFilePath = resolvedPath & ".config"
                Exit For
            End If
        Next
    End Sub
End Class
End Namespace
