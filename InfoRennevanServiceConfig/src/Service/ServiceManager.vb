' Controls the background Windows service from the configuration window: it starts, stops,
' restarts, installs and uninstalls it through ServiceController and InstallUtil, and refreshes
' the MainWindow status after each change. Installing and uninstalling first call
' FindServiceFiles, which probes a list of folders relative to the application base directory and
' records the executable's path plus ".config" in configFilePath. The install and uninstall steps
' derive the executable path back from that field. RestartAction ties the pieces together, calling
' itself again until the service runs. It also edits appSettings XML nodes and reads the machine
' name from SharedSettings for error logs.
Imports System.ServiceProcess
Imports System.IO
Imports Info_Rennevan_1.ErrorLogger

Namespace Service
    Public Class ServiceManager
        ' Service constants
        Private Const SERVICE_NAME As String = "InfoRennevanBackgroundService"
        Private ReadOnly _configView As MainWindow

        ''' <summary>
        ''' Holds the located executable's full path with ".config" appended. It is empty until
        ''' FindServiceFiles finds a file, and it keeps its last value when a later search finds
        ''' none.
        ''' </summary>
        Private configFilePath As String = ""
        ''' <summary>
        ''' Used only by InstallService, which returns without installing if this 64-bit .NET 4 path
        ''' is missing. The uninstall methods use their own local path with a 32-bit fallback.
        ''' </summary>
        Private installUtil As String = "C:\Windows\Microsoft.NET\Framework64\v4.0.30319\InstallUtil.exe"
        ''' <summary>
        ''' The window is kept so its status displays can be refreshed after a start, a stop or an
        ''' install.
        ''' </summary>
        Public Sub New(configView As MainWindow)
            _configView = configView
        End Sub

        ''' <summary>
        ''' Each failed step recurses with retryCount + 1, so after 25 attempts (counts 0 to 24) the
        ''' next call throws. A running service is stopped and then started, and a stopped one is
        ''' started. A missing one is installed and then examined again, so it takes at least two
        ''' calls: count 0 installs it, and count 1 finds it stopped and starts it.
        ''' </summary>
        Public Sub RestartAction(Optional retryCount As Integer = 0)
            If retryCount >= 25 Then
                Throw New InvalidOperationException("The maximum attempt of trying to Restart the service has been reached, the function state makes it impossible to end it in its current state.")
            End If

            If ServiceExists() Then
                If ServiceIsRunning() Then
                    If (StopService()) Then
                        If Not StartService() Then
                            RestartAction(retryCount + 1)
                            Return
                        End If
                    Else
                        RestartAction(retryCount + 1)
                        Return
                    End If
                Else
                    If Not StartService() Then
                        RestartAction(retryCount + 1)
                        Return
                    End If
                End If
            Else
                ' InstallService reports nothing, so the recursive call is what checks whether it
                ' worked. If the install keeps failing, this branch repeats until the limit
                ' throws.
                InstallService()
                RestartAction(retryCount + 1)
            End If
        End Sub

        ''' <summary>
        ''' Returns True whenever no exception occurs, including when the service was in any state
        ''' other than Stopped and nothing was done. A start that does not reach Running within 30
        ''' seconds makes WaitForStatus throw, which gives False.
        ''' </summary>
        Public Function StartService() As Boolean
            Try
                Using sc As New ServiceController(SERVICE_NAME)
                    If sc.Status = ServiceControllerStatus.Stopped Then
                        sc.Start()
                        sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
                        ' The window is refreshed only after a real start, with False passed to
                        ' RefreshManualSendStatus; StopService passes True.
                        _configView.RefreshServiceStatus()
                        _configView.RefreshManualSendStatus(False)
                    End If
                End Using
                Return True
            Catch ex As Exception
                Console.WriteLine("An error happend while trying to start the service")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Mirrors StartService: only a Running service is stopped, and any other state returns
        ''' True without a change. Any exception, including the 30-second wait running out, gives
        ''' False.
        ''' </summary>
        Public Function StopService() As Boolean
            Try
                Using sc As New ServiceController(SERVICE_NAME)
                    If sc.Status = ServiceControllerStatus.Running Then
                        sc.Stop()
                        sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
                        _configView.RefreshServiceStatus()
                        _configView.RefreshManualSendStatus(True)
                    End If
                End Using
                Return True
            Catch
                Console.WriteLine("An error happend while trying to stop the Service")
                Return False
            End Try
        End Function

        Public Sub InstallService()
            Try
                ' Find service executable
                FindServiceFiles()

                ' Strips the suffix added by FindServiceFiles, e.g.
                ' "C:\Svc\Info-Rennevan-Service.exe.config" becomes "C:\Svc\Info-Rennevan-Service.exe".
                Dim servicePath As String = configFilePath.Replace(".config", "")

                ' A missing executable or a missing InstallUtil ends the install quietly, with
                ' nothing logged.
                If Not File.Exists(servicePath) Then
                    Return
                End If

                If Not File.Exists(installUtil) Then
                    Return
                End If

                ' Install service
                Using installProcess As New Process()
                    installProcess.StartInfo.FileName = installUtil
                    ' The path is quoted so that folders with spaces reach InstallUtil as one
                    ' argument.
                    installProcess.StartInfo.Arguments = $"""{servicePath}"""
                    installProcess.StartInfo.UseShellExecute = False
                    installProcess.StartInfo.RedirectStandardOutput = True
                    installProcess.StartInfo.RedirectStandardError = True
                    installProcess.StartInfo.CreateNoWindow = True
                    installProcess.Start()
                    ' Both streams are read while it runs, so a full pipe cannot block it.
                    installProcess.BeginOutputReadLine()
                    ' ReadToEnd returns only once InstallUtil closes its error stream, normally
                    ' when it exits.
                    Dim errorOutput As String = installProcess.StandardError.ReadToEnd()
                    installProcess.WaitForExit()

                    If installProcess.ExitCode = 0 Then
                        _configView.RefreshServiceStatus()
                    Else
                        ' A non-zero exit is turned into an exception so that it reaches the
                        ' logging catch below with InstallUtil's error text.
                        Throw New InvalidOperationException($"InstallUtil exited with code {installProcess.ExitCode}: {errorOutput}")
                    End If
                End Using
            Catch ex As Exception
                ' Errors, a failed install among them, are logged and swallowed; callers learn the
                ' outcome only through ServiceExists.
                ErrorLogger.LogError(ex, "InstallService_Click", GetMachineNameForLogging())
            End Try


        End Sub

        ''' <summary>
        ''' Runs InstallUtil /u on the located executable and returns the exited Process so the
        ''' caller can read ExitCode and the redirected standard error. Standard output is drained
        ''' while it runs, so a full pipe cannot block it.
        ''' </summary>
        Public Function StopServiceProcess() As Process
            ' Find service executable
            FindServiceFiles()
            Dim servicePath As String = configFilePath.Replace(".config", "")

            ' First, try to uninstall the service
            Dim installUtil As String = "C:\Windows\Microsoft.NET\Framework64\v4.0.30319\InstallUtil.exe"
            ' Falls back to the 32-bit .NET 4 folder when the 64-bit InstallUtil is absent. If
            ' neither exists, Start throws.
            If Not File.Exists(installUtil) Then
                installUtil = "C:\Windows\Microsoft.NET\Framework\v4.0.30319\InstallUtil.exe"
            End If


            ' The process is not disposed here. Ownership passes to the caller, which reads
            ' ExitCode and StandardError and then disposes it.
            Dim uninstallProcess As New Process()
            With uninstallProcess.StartInfo
                .FileName = installUtil
                .Arguments = $"/u ""{servicePath}"""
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

        ''' <summary>
        ''' Reading Status forces a lookup of the service. ServiceController throws
        ''' InvalidOperationException when no service of that name is installed, and every exception
        ''' is treated as the service being absent.
        ''' </summary>
        Public Function ServiceExists() As Boolean
            Try
                Using sc As New ServiceController(SERVICE_NAME)
                    Dim status = sc.Status
                    Return True
                End Using
            Catch ex As InvalidOperationException
                Return False
            Catch ex As ComponentModel.Win32Exception
                Return False
            Catch
                Return False
            End Try
        End Function

        Public Function ServiceIsRunning() As Boolean
            Try
                Using sc As New ServiceController(SERVICE_NAME)
                    sc.Refresh()
                    Return sc.Status = ServiceControllerStatus.Running
                End Using
            Catch ex As Exception
                ' Any failure, a missing service among them, reads as not running, so
                ' RestartAction calls ServiceExists first to tell the two cases apart.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Tries the paths in order and stops at the first existing file. The application's own
        ''' folder comes first, then sibling project build folders three, one and two levels up;
        ''' Debug comes before Release at three levels, and Release before Debug at one and two
        ''' levels.
        ''' </summary>
        Public Sub FindServiceFiles()
            Dim currentDir As String = AppDomain.CurrentDomain.BaseDirectory
            Dim possiblePaths As String() = {
                Path.Combine(currentDir, "Info-Rennevan-Service.exe"),
                Path.Combine(currentDir, "..", "..", "..", "Info-Rennevan-Service", "bin", "Debug", "Info-Rennevan-Service.exe"),
                Path.Combine(currentDir, "..", "..", "..", "Info-Rennevan-Service", "bin", "Release", "Info-Rennevan-Service.exe"),
                Path.Combine(currentDir, "..", "Info-Rennevan-Service", "bin", "Release", "Info-Rennevan-Service.exe"),
                Path.Combine(currentDir, "..", "Info-Rennevan-Service", "bin", "Debug", "Info-Rennevan-Service.exe"),
                Path.Combine(currentDir, "..", "..", "Info-Rennevan-Service", "bin", "Release", "Info-Rennevan-Service.exe"),
                Path.Combine(currentDir, "..", "..", "Info-Rennevan-Service", "bin", "Debug", "Info-Rennevan-Service.exe")
            }

            For Each servicePath As String In possiblePaths
                ' Resolves the ".." segments, e.g. base "C:\A\B\C\D\" with three ".." gives
                ' "C:\A\Info-Rennevan-Service\...".
                Dim fullPath As String = Path.GetFullPath(servicePath)
                If File.Exists(fullPath) Then
                    ' InstallService and the uninstall methods strip this ".config" suffix again
                    ' with Replace. When nothing matches, the field is left unchanged.
                    configFilePath = fullPath & ".config"
                    Return
                End If
            Next

        End Sub

        ''' <summary>
        ''' SuccessHandler runs only on exit code 0; FailureHandler receives InstallUtil's standard
        ''' error. Exceptions are logged and then rethrown.
        ''' </summary>
        Public Sub UninstallService(SuccessHandler As Action, FailureHandler As Action(Of String))
            ' StopService's result is ignored, so the uninstall goes ahead even if the stop failed
            ' or timed out.
            Try
                ' Stop the service if it's running
                StopService()

                ' Uninstall it
                Using uninstallProcess As Process = KillProcess()

                    ' Handle the result
                    If uninstallProcess.ExitCode = 0 Then
                        SuccessHandler.Invoke()
                    Else
                        ' Standard error was redirected but not read during the run, so it is read
                        ' in full here, and only on failure.
                        Dim errorOutput As String = uninstallProcess.StandardError.ReadToEnd()
                        FailureHandler.Invoke(errorOutput)
                    End If
                End Using

            Catch ex As Exception
                ' Logged under the same machine-name lookup as installs, then passed on to the
                ' caller.
                ErrorLogger.LogError(ex, "UninstallService_Click", GetMachineNameForLogging())
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Runs InstallUtil /u with the same steps as StopServiceProcess and hands the exited,
        ''' undisposed Process to the caller. UninstallService disposes it through its Using block.
        ''' </summary>
        Public Function KillProcess() As Process
            ' Find service executable
            FindServiceFiles()
            ' First, try to uninstall the service
            Dim servicePath As String = GetConfigPath().Replace(".config", "")
            Dim installUtil As String = "C:\Windows\Microsoft.NET\Framework64\v4.0.30319\InstallUtil.exe"
            If Not File.Exists(installUtil) Then
                installUtil = "C:\Windows\Microsoft.NET\Framework\v4.0.30319\InstallUtil.exe"
            End If

            Dim uninstallProcess As New Process()
            With uninstallProcess.StartInfo
                .FileName = installUtil
                .Arguments = $"/u ""{servicePath}"""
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

        Public Function GetConfigPath() As String
            Return configFilePath
        End Function

        ''' <summary>
        ''' Changes only the in-memory document, so the caller must save it. The first add element
        ''' whose key attribute equals key gets its value replaced. Otherwise a new add element
        ''' carrying the key and value attributes is appended as the last child, e.g. an absent key
        ''' "Mode" gives an element with key "Mode" and the given value.
        ''' </summary>
        Public Sub UpdateOrAddSetting(doc As Xml.XmlDocument, appSettings As Xml.XmlNode, key As String, value As String)
            Dim existingSetting As Xml.XmlNode = Nothing
            For Each node As Xml.XmlNode In appSettings.ChildNodes
                ' The node-type check skips comments and text among the children.
                If node.NodeType = Xml.XmlNodeType.Element AndAlso node.Name = "add" Then
                    If node.Attributes("key")?.Value = key Then
                        existingSetting = node
                        Exit For
                    End If
                End If
            Next

            If existingSetting IsNot Nothing Then
                existingSetting.Attributes("value").Value = value
            Else
                Dim newSetting As Xml.XmlElement = doc.CreateElement("add")

                Dim keyAttr As Xml.XmlAttribute = doc.CreateAttribute("key")
                keyAttr.Value = key

                Dim valueAttr As Xml.XmlAttribute = doc.CreateAttribute("value")
                valueAttr.Value = value

                newSetting.Attributes.Append(keyAttr)
                newSetting.Attributes.Append(valueAttr)

                appSettings.AppendChild(newSetting)
            End If
        End Sub

        ''' <summary>
        ''' SharedSettings.Load already returns defaults when it fails, so an unset or blank
        ''' MachineName is the usual way to reach the empty result. The Catch covers any other
        ''' exception.
        ''' </summary>
        Private Function GetMachineNameForLogging() As String
            Try
                Dim settings As SharedSettings = SharedSettings.Load()
                If Not String.IsNullOrWhiteSpace(settings.MachineName) Then
                    Return settings.MachineName
                End If
            Catch
                ' Shared settings not available, continue with empty string
            End Try

            Return String.Empty
        End Function

    End Class
End Namespace
