Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Diagnostics
Imports System.ServiceProcess

''' <summary>
''' RunInstaller(True) lets InstallUtil and setup custom actions find and run this installer.
''' </summary>
<RunInstaller(True)>
Public Class ProjectInstaller
    Inherits Installer
    Private serviceProcessInstaller As ServiceProcessInstaller
    Private serviceInstaller As ServiceInstaller

    ' Must match the ServiceName the service registers with SCM.
    Private Const SERVICE_NAME As String = "InfoRennevanBackgroundService"

    Public Sub New()
        ' Configure service to run as LocalSystem
        serviceProcessInstaller = New ServiceProcessInstaller()
        ' LocalSystem matches the shared settings being kept under ProgramData rather than a user
        ' profile.
        serviceProcessInstaller.Account = ServiceAccount.LocalSystem

        serviceInstaller = New ServiceInstaller()
        ' Every lookup, stop and sc.exe delete below uses this same name.
        serviceInstaller.ServiceName = SERVICE_NAME
        serviceInstaller.DisplayName = "Info-Rennevan Background Upload Service"
        serviceInstaller.Description = "Uploads the selected folder to the cloud when new files are detected, with retry on failure"
        serviceInstaller.StartType = ServiceStartMode.Automatic

        Installers.Add(serviceProcessInstaller)
        Installers.Add(serviceInstaller)
    End Sub

    ' Run before the service runs to install to make sure that a copy can not be running when a replacement installs
    Protected Overrides Sub OnBeforeInstall(savedState As IDictionary)
        ' If a copy is running, the copy will be stopped to allow the new install to replace the service
        StopServiceIfRunning()

        ' If the service is already installed, the install step will error.
        ' If the service exists, remove the service via another method.
        RemoveServiceIfExists()
        ' The base install runs only after the old copy is stopped and removed, so it never finds
        ' the name still registered.
        MyBase.OnBeforeInstall(savedState)
    End Sub

    ' Run just before the service is uninstalled
    Protected Overrides Sub OnBeforeUninstall(savedState As IDictionary)
        ' Wrap the whole uninstall process in a Try-Catch
        ' to prevent setup from reporting failure and doing the "undo" process
        ' Use manual deletion as a last resort.
        Try
            ' If a copy is running, the copy will be stopped to allow the new uninstall
            StopServiceIfRunning()

            Dim serviceExists = False

            ' Check if the service exists and handle various scenarios
            Try
                ' Creating a ServiceController does not fail for a missing service; reading Status
                ' does, with InvalidOperationException.
                Using sc As New ServiceController(SERVICE_NAME)
                    ' Try to access a property to verify service exists
                    Dim status = sc.Status
                    serviceExists = True
                End Using
            Catch ex As InvalidOperationException
                ' Service doesn't exist - that's fine for uninstall
                serviceExists = False
            End Try

            ' With no registered service there is nothing for the base uninstall to do, so it is
            ' skipped.
            If serviceExists Then
                Try
                    ' Uninstall the service normally
                    MyBase.OnBeforeUninstall(savedState)
                Catch ex As Exception
                    ' Installer fails when assets are missing, so remove the service with the SC tool.
                    ManuallyDeleteService()
                End Try
            End If
        Catch ex As Exception
            ' Don't let uninstall errors prevent the uninstall from completing
        End Try
    End Sub

    ' Use this method to manually delete the service if the Installer cannot.
    Private Sub ManuallyDeleteService()
        Try
            ' Use SC tool to delete the service
            ' This is more reliable than directly manipulating the registry
            Dim psi As New ProcessStartInfo("sc.exe", "delete """ & SERVICE_NAME & """")
            psi.WindowStyle = ProcessWindowStyle.Hidden
            psi.CreateNoWindow = True

            Using scProcess As Process = Process.Start(psi)
                If scProcess IsNot Nothing Then
                    ' Waits at most 10 seconds, and the exit code is not checked, so a failed
                    ' delete goes unnoticed here.
                    scProcess.WaitForExit(10000)
                End If
            End Using
        Catch ex As Exception
            ' Don't let cleanup errors prevent uninstall
        End Try
    End Sub

    ' Stops the service if it's running
    Private Sub StopServiceIfRunning()
        Try
            Using sc As New ServiceController(SERVICE_NAME)
                ' StartPending counts as running, since a service still starting would otherwise
                ' finish starting and keep its files in use.
                If sc.Status = ServiceControllerStatus.Running OrElse sc.Status = ServiceControllerStatus.StartPending Then
                    sc.Stop()
                    Try
                        ' Gives the service 30 seconds to stop before its process is killed.
                        sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
                    Catch ex As TimeoutException
                        ' If the service won't stop gracefully, force terminate the process
                        TryForceTerminateService()
                    End Try
                End If
            End Using
        Catch ex As InvalidOperationException
            ' Service doesn't exist or can't be accessed
            Return
        Catch ex As Exception
            ' Ignore other errors - service might not exist
        End Try
    End Sub

    ' Tries to force terminate the service process if it won't stop gracefully
    Private Sub TryForceTerminateService()
        Try
            ' Find processes that might be our service
            Dim processes = Process.GetProcessesByName("Info-Rennevan-Service")

            For Each proc In processes
                Try
                    ' Try to kill the process
                    proc.Kill()

                    ' Wait a short time for the process to actually terminate
                    proc.WaitForExit(5000)
                Catch
                    ' Process might have already terminated or we don't have permission
                End Try
            Next
        Catch
            ' Ignore any errors with process termination
        End Try
    End Sub

    ' Removes the service if it exists to get to a clean install
    Private Sub RemoveServiceIfExists()
        Try
            ' Check if service exists by looking for it in the registry
            Dim serviceRegistryPath As String = $"SYSTEM\CurrentControlSet\Services\{SERVICE_NAME}"
            ' The key under Services exists only while the service is registered, which makes it
            ' the existence check.
            Dim serviceRegistry As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(serviceRegistryPath)

            ' If the service does not exist, no removal is required
            If serviceRegistry Is Nothing Then
                Return
            Else
                ' Close the registry key
                serviceRegistry.Close()
            End If

            ' Remove the service using the SC tool
            Dim psi As New ProcessStartInfo("sc.exe", "delete """ & SERVICE_NAME & """")
            psi.WindowStyle = ProcessWindowStyle.Hidden
            psi.CreateNoWindow = True

            ' Deletion runs through sc.exe, so any failure shows only in its exit code, which is
            ' not read.
            Using scProcess As Process = Process.Start(psi)
                If scProcess IsNot Nothing Then
                    scProcess.WaitForExit(10000)
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub
End Class
