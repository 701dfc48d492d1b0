' Checks whether the current Windows user is in the built-in Administrators role and can relaunch
' the running executable with the shell's elevation verb, then shut down the current WPF
' application.
Imports System.Diagnostics
Imports System.Security.Principal

Namespace Permission
Public Class PermissionAppManager

    Public Shared Function IsAdministrator() As Boolean
        Dim identity = WindowsIdentity.GetCurrent()
        Dim principal = New WindowsPrincipal(identity)
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Public Shared Sub RestartAsAdministrator()
        Dim startInfo As New ProcessStartInfo() With {
            .UseShellExecute = True,
            .WorkingDirectory = Environment.CurrentDirectory,
            .FileName = Process.GetCurrentProcess().MainModule.FileName,
            .Verb = "runas"
        }
        Try
            ' Shutdown only runs after Process.Start returns, so a launch that fails or is refused
            ' throws before the running instance closes.
            Process.Start(startInfo)
            System.Windows.Application.Current.Shutdown()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
End Namespace
