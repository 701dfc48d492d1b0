' Startup sets the UI culture, initializes the licence manager and then uses a session-local named
' mutex to allow a single instance. A later launch checks the licence. If it is valid, it sets a
' named auto-reset event so the running instance brings its window forward. If not, it stops and
' uninstalls the background service. In both cases the later launch then exits. The primary
' instance creates that event, and a background thread waits on it and hands each signal to the
' dispatcher, which restores the main window. OnExit disposes the event and the mutex, and
' unhandled dispatcher exceptions are logged and shown in a message box.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports GSFLicense
Imports Info_Rennevan_1.ErrorLogger
Imports Info_Rennevan_ServiceConfig.Localization

Public Class Application

    ''' <summary>
    ''' Assigned at the start of Startup, before LoadLanguagePreference, which calls SetLanguage on
    ''' it.
    ''' </summary>
    Public Shared localizationManager As LocalizationManager
    Private Shared _appMutex As Mutex
    Private Shared _showEvent As EventWaitHandle
    ''' <summary>
    ''' The mutex and the show event share this base name, and the "Local\" prefix scopes both to
    ''' the current logon session.
    ''' </summary>
    Private Const BaseName As String = "Infotete-ServiceConfig-{A0E4E9C7-6D6A-4CE1-9B41-3C1B1D7D6B1D}"
    Private Const MutexName As String = "Local\" & BaseName
    Private Const ShowEventName As String = "Local\" & BaseName & ":SHOW"
    Private Const SERVICE_NAME As String = "InfoRennevanBackgroundService"
    ''' <summary>
    ''' Initialize must run on this instance before ValidateLicense, which is why Startup calls
    ''' IntializeGSFLicenseInfos before any licence check.
    ''' </summary>
    Private _licenseManager As LicenseManager = LicenseManager.Instance("infotete")
    Private serviceManager As Info_Rennevan_1.Service.ServiceManager
    Private configFilePath As String = ""
    ''' <summary>
    ''' Set to True only after a successful validation and never reset in this class.
    ''' </summary>
    Public Shared licenceValid As Boolean = False

    Public Shared compiledDate As DateTime = #08/12/2026#

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Order matters here: the localization manager must exist before the language is applied,
        ' and the licence manager must be initialized before either instance path validates it.
        localizationManager = LocalizationManager.Instance
        LoadLanguagePreference()
        IntializeGSFLicenseInfos()

        ' Single-instance check and handle
        Dim createdNew As Boolean
        ' createdNew is True only when this call created the mutex. Because initiallyOwned is
        ' False, the mutex is never held by this thread.
        _appMutex = New Mutex(False, MutexName, createdNew)

        If Not createdNew Then
            ' Another instance is running: check licence to see if still valid
            Try
                ' OpenExisting throws if the primary instance has not yet created the event. The
                ' empty Catch then lets this launch simply exit.
                Using existing As EventWaitHandle = EventWaitHandle.OpenExisting(ShowEventName)
                    If ValidateLicence() Then
                        licenceValid = True
                        ' Suppress popup messages from GSFLicense
                        _licenseManager.ShowDaysRemainingBeforeOnlineCheckWarningMessage = False
                        _licenseManager.ShowDaysRemainingBeforeTrialExpiredWarningMessage = False
                        _licenseManager.ShowDaysRemainingBeforeExpiredWarningMessage = False

                        ' Setting the auto-reset event releases exactly one WaitOne in the
                        ' primary's WaitAndShow, and the event then resets itself.
                        existing.Set() ' Signals the running instance to restore its window
                    Else
                        ' With an invalid licence, the service is stopped before InstallUtil
                        ' uninstalls it, and KillProcess blocks until InstallUtil finishes.
                        StopService()
                        KillProcess()
                        existing.Close()
                    End If
                End Using
            Catch
                ' Signal failed; instance will just exit
            End Try
            ' Reached on every path of a later launch, including a failed signal.
            Shutdown() ' Exit this duplicate instance
            Return
        End If

        ' This is the primary instance
        If ValidateLicence() Then licenceValid = True Else StopService() : KillProcess() : Shutdown()

        ' Create the named event for future launches
        _showEvent = New EventWaitHandle(False, EventResetMode.AutoReset, ShowEventName)
        ' Start a background thread to watch for "show" signals
        Dim waiter As New Thread(AddressOf WaitAndShow) With {.IsBackground = True}
        ' A background thread does not keep the process alive, so its endless loop ends when the
        ' application exits.
        waiter.Start()

        ' Only the primary instance loads the shared settings, because a later launch has already
        ' returned above.
        SharedSettings.Load()

        ' Legacy log cleanup runs on the thread pool so startup is not delayed, and its failures
        ' are discarded.
        Task.Run(
            Sub()
                Try
                    ErrorLogger.CleanupLegacyLogFiles()
                Catch
                    ' Ignore background cleanup failures
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' On success the exception is marked handled and the app keeps running. If logging or the
    ''' first message box throws, the fallback box omits the log path and Handled stays False.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Try
            Dim logPath As String = Info_Rennevan_1.ErrorLogger.ErrorLogger.LogError(
                    e.Exception,
                    "Unhandled ServiceConfig Exception",
                    "")

            MessageBox.Show($"An unexpected error occurred:{vbCrLf}{vbCrLf}{e.Exception.Message}{vbCrLf}{vbCrLf}The error has been logged to: {logPath}",
                "Configuration Tool Error",
                MessageBoxButton.OK,
                MessageBoxImage.Error)

            e.Handled = True
        Catch ex As Exception
            MessageBox.Show($"An unexpected error occurred:{vbCrLf}{vbCrLf}{e.Exception.Message}",
                "Configuration Tool Error",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
        End Try
    End Sub


    Private Sub LoadLanguagePreference()
        ' The language comes from the OS UI culture, not from a stored preference.
        Dim savedLanguage As String = CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        ' Only English and French are supported, so "de" becomes "en" while "fr" stays "fr".
        Dim selectedLanguage As String = If(savedLanguage = "en" OrElse savedLanguage = "fr", savedLanguage, "en")

        Dim culture = New CultureInfo(selectedLanguage)
        CultureInfo.CurrentCulture = culture
        CultureInfo.CurrentUICulture = culture
        ' Setting the default thread cultures makes threads started later, such as the show-signal
        ' waiter and pool tasks, start with the same culture.
        CultureInfo.DefaultThreadCurrentCulture = culture
        CultureInfo.DefaultThreadCurrentUICulture = culture
        Thread.CurrentThread.CurrentCulture = culture
        Thread.CurrentThread.CurrentUICulture = culture

        ' Makes WPF bindings format with the chosen language instead of the en-US default. Because
        ' a second metadata override for the same type throws, this method can run only once per
        ' process.
        FrameworkElement.LanguageProperty.OverrideMetadata(
            GetType(FrameworkElement),
            New FrameworkPropertyMetadata(XmlLanguage.GetLanguage(selectedLanguage)))

        localizationManager.SetLanguage(selectedLanguage)
    End Sub


    Private Function ValidateLicence() As Boolean
        Dim isValidLicense As Boolean = _licenseManager.ValidateLicense()

        Return isValidLicense
    End Function


    Private Sub WaitAndShow()
        While True
            ' Blocks until a later launch sets the event, and each Set wakes this loop once.
            _showEvent.WaitOne()
            ' Always marshal to Dispatcher
            Try
                ' Windows may only be touched on the dispatcher thread. BeginInvoke does not
                ' block, so the loop returns to waiting at once.
                Me.Dispatcher.BeginInvoke(Sub() RestoreAndActivateMainWindow())
            Catch
                ' Ignore failures if app is shutting down
            End Try
        End While
    End Sub


    Private Sub RestoreAndActivateMainWindow()
        ' If no main window exists yet, a new MainWindow is created, made the application's main
        ' window and shown.
        Dim win = Me.MainWindow
        If win Is Nothing Then
            win = New MainWindow()
            Me.MainWindow = win
            win.Show()
        End If
        If Not win.IsVisible Then win.Show()
        If win.WindowState = WindowState.Minimized Then win.WindowState = WindowState.Normal
        win.Activate()
        ' Briefly making the window topmost lifts it above other windows, and clearing the flag
        ' restores normal stacking.
        win.Topmost = True
        win.Topmost = False
        win.Focus()
    End Sub


    Protected Overrides Sub OnExit(e As ExitEventArgs)
        If _showEvent IsNot Nothing Then
            _showEvent.Dispose()
            _showEvent = Nothing
        End If
        If _appMutex IsNot Nothing Then
            Try
                ' The mutex was never acquired by this thread, so releasing it can throw; the Try
                ' absorbs that before disposal.
                _appMutex.ReleaseMutex()
            Catch
                ' Ignore
            End Try
            _appMutex.Dispose()
            _appMutex = Nothing
        End If
        MyBase.OnExit(e)
    End Sub


    Private Function IntializeGSFLicenseInfos()
        ' Resolve the shared root folder and load the icon
        Dim baseDir As String = AppContext.BaseDirectory
        Dim sharedRoot As String = baseDir
        ' Given a base directory such as C:\App\bin\Release\, "\bin\" is found at index 6 and
        ' Substring(0, 7) gives C:\App\, the folder expected to hold the icon.
        Dim marker As Integer = baseDir.IndexOf("\bin\", StringComparison.OrdinalIgnoreCase)

        If marker >= 0 Then
            sharedRoot = baseDir.Substring(0, marker + 1)
        Else
            ' Without a bin folder, trailing separators are trimmed and exactly one is appended,
            ' so C:\App becomes C:\App\.
            sharedRoot = baseDir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        End If


        Dim iconRelativePath As String = "Logo (1).ico"
        Dim iconPath As String = Path.Combine(sharedRoot, iconRelativePath)
        Dim appIcon As New Drawing.Icon(iconPath)

        ' Get assembly version in the required format
        Dim assemblyVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
        Dim formattedVersion As String = $"{assemblyVersion.Major}.{assemblyVersion.Minor}.{assemblyVersion.Build}"

        ' Initialize license manager
        _licenseManager.Initialize(
            "infotete", ' Product code
            "",         ' Optional access key
            "Info-Rennevan", ' Product name
            formattedVersion, ' Product version
            appIcon)    ' Product icon

        ' Enable periodic online checks (recommended)
        _licenseManager.AlwaysCheckOnlineLicense = True

        Return Nothing
    End Function

    ''' <summary>
    ''' The service is stopped only when it is running, with a wait of up to 30 seconds. A timeout,
    ''' a missing service or any other failure is swallowed.
    ''' </summary>
    Private Sub StopService()
        Try
            Using svc As New ServiceController(SERVICE_NAME)
                If svc.Status = ServiceControllerStatus.Running Then
                    svc.Stop()
                    svc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
                End If
            End Using
        Catch
            ' Continue with uninstallation even if service stop fails
        End Try
    End Sub

    ' Uninstalls the service through InstallUtil
    Private Function KillProcess() As Process
        ' Find config path before running the process
        FindServiceFiles()

        ' Remove the .config extension for the InstallUtil argument
        Dim configPathNoExt As String = configFilePath.Replace(".config", "")

        ' Use x64 framework for the compiled service
        Dim installUtilPath As String = "C:\Windows\Microsoft.NET\Framework64\v4.0.30319\InstallUtil.exe"
        ' Prefers the 64-bit .NET Framework InstallUtil and falls back to the 32-bit one when it
        ' is absent.
        If Not File.Exists(installUtilPath) Then
            installUtilPath = "C:\Windows\Microsoft.NET\Framework\v4.0.30319\InstallUtil.exe"
        End If

        Dim proc As Process = New Process()
        With proc.StartInfo
            .FileName = installUtilPath
            ' configPathNoExt is the service executable path, so
            ' "...\Info-Rennevan-Service.exe.config" becomes "...\Info-Rennevan-Service.exe". If
            ' no candidate was found, configFilePath keeps its earlier value, which is empty at
            ' first.
            .Arguments = "/u " & """" & configPathNoExt & """"
            ' UseShellExecute must be False for output redirection and for CreateNoWindow to
            ' apply.
            .UseShellExecute = False
            .RedirectStandardOutput = True
            .RedirectStandardError = True
            .CreateNoWindow = True
        End With

        ' Start the process
        proc.Start()
        ' Blocks the calling thread, which at startup is the UI thread, until InstallUtil exits.
        proc.WaitForExit()
        Return proc
    End Function

    ''' <summary>
    ''' Checks a copy beside this application first, then sibling build output folders. The first
    ''' existing file wins, and GetFullPath resolves the ".." segments.
    ''' </summary>
    Private Sub FindServiceFiles()
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory

        ' Try multiple possible paths
        Dim possibleServicePaths = New String() {
            Path.Combine(baseDir, "Info-Rennevan-Service.exe"),
            Path.Combine(baseDir, "..", "..", "..", "Info-Rennevan-Service", "bin", "Debug", "Info-Rennevan-Service.exe"),
            Path.Combine(baseDir, "..", "..", "..", "Info-Rennevan-Service", "bin", "Release", "Info-Rennevan-Service.exe"),
            Path.Combine(baseDir, "..", "Info-Rennevan-Service", "bin", "Release", "Info-Rennevan-Service.exe"),
            Path.Combine(baseDir, "..", "Info-Rennevan-Service", "bin", "Debug", "Info-Rennevan-Service.exe"),
            Path.Combine(baseDir, "..", "..", "Info-Rennevan-Service", "bin", "Release", "Info-Rennevan-Service.exe"),
            Path.Combine(baseDir, "..", "..", "Info-Rennevan-Service", "bin", "Debug", "Info-Rennevan-Service.exe")
        }

        For Each possiblePath In possibleServicePaths
            Dim fullPath As String = Path.GetFullPath(possiblePath)
            If File.Exists(fullPath) Then
                ' The stored path is the executable path with ".config" appended.
                configFilePath = fullPath & ".config"
                Return
            End If
        Next
    End Sub

End Class
