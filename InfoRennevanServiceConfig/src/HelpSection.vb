' Shows the About dialog, starts an external remote-support program, and sets the help-area
' captions in the current language. Every action reads or writes controls on the MainWindow given
' to the constructor. All visible text comes from the LocalizationManager, so LanguageChangeUpdate
' must run again after a language switch. The About action looks for the logo next to the
' application, or in the folder above its bin folder, and shows a modal window owned by the main
' view. The launch action uses the program path saved in shared settings first, then tries a fixed
' list of locations, and reports the result in the status bar.
Imports Info_Rennevan_1
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.IO
Imports GSFLicense

Public Class HelpSection
    Implements IUIActions

    Private _localizationManager As Localization.LocalizationManager
    Private _configView As MainWindow
    ''' <summary>
    ''' Keeps the localization manager and main window for all later actions; neither argument is
    ''' checked for Nothing.
    ''' </summary>
    Public Sub New(localizationManager As Localization.LocalizationManager, configView As MainWindow)
        _localizationManager = localizationManager
        _configView = configView
    End Sub

    ''' <summary>
    ''' The license manager is passed unchanged to the About window.
    ''' </summary>
    Public Sub AboutPageDisplayAction(licenseManager As LicenseManager)
        Dim logoImage As New BitmapImage
        ' BeginInit must come before UriSource is set; EndInit below starts the load from that
        ' URI.
        logoImage.BeginInit()

        Dim sWorkingDirectory As String = AppContext.BaseDirectory
        Dim binIndex As Integer = sWorkingDirectory.IndexOf("\bin\", StringComparison.OrdinalIgnoreCase)

        ' Get app title and version information
        Dim appTitle As String = "Info-Rennevan"

        ' Extract version number from file version (e.g., 1.10.0.12 -> 1.10.0)
        Dim assemblyVersion As System.Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Dim appVersion As String = String.Format("{0}.{1}.{2}", assemblyVersion.Major, assemblyVersion.Minor, assemblyVersion.Build)

        ' Use a custom source image filename
        Dim sCustomImageFileName As String = "Logo (1).ico"

        ' When running from a bin folder, look for the image in the folder above it
        If binIndex >= 0 Then
            ' Cuts the path just after the separator that begins "\bin\", keeping a trailing
            ' separator. For example, "C:\App\bin\Release\" gives binIndex 6, and Substring(0, 7)
            ' returns "C:\App\".
            sWorkingDirectory = sWorkingDirectory.Substring(0, binIndex + 1)
        Else
            ' Trims any trailing separators and appends exactly one, so "C:\App" and "C:\App\"
            ' both become "C:\App\".
            sWorkingDirectory = sWorkingDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        End If

        ' Build the full path of the logo image
        Dim sCustomImageName As String = Path.Combine(sWorkingDirectory, sCustomImageFileName)
        ' Path.Combine yields an absolute path here when the base directory is absolute;
        ' RelativeOrAbsolute accepts either form.
        logoImage.UriSource = New Uri(sCustomImageName, UriKind.RelativeOrAbsolute)

        logoImage.EndInit()

        ' Freeze the image so it can be shared
        logoImage.Freeze()

        ' The compiled date and the frozen logo go into the dialog. The last argument is passed as
        ' Nothing.
        Dim aboutParent As New WndAbout(appTitle, appVersion, Application.compiledDate, logoImage, licenseManager, Nothing)
        ' Setting Owner before ShowDialog keeps the dialog tied to the main view; ShowDialog
        ' blocks until the About window closes.
        aboutParent.Owner = _configView
        aboutParent.ShowDialog()
    End Sub

    ''' <summary>
    ''' Each caption is read fresh from the manager, so calling this after a language change updates
    ''' all five controls.
    ''' </summary>
    Public Sub LanguageChangeUpdate() Implements IUIActions.LanguageChangeUpdate
        'Remote Support
        _configView.RemoteSupportGroupBox.Header = GetLocalizedString("RemoteSupportHeader")
        _configView.LaunchSplashtopButton.Content = GetLocalizedString("LaunchSplashtop")
        _configView.LaunchSplashtopNoteText.Text = GetLocalizedString("LaunchSplashtopNote")

        'About Section
        _configView.About_GroupBox.Header = GetLocalizedString("AboutTitle")
        _configView.AboutInfoTxt.Text = GetLocalizedString("AboutInfo")


    End Sub

    Public Sub SplashtopStartAction()
        Try
            ' First check saved path in config
            Dim splashtopPath As String = Nothing
            ' Settings are reloaded on every launch, so a path saved since the last click is used.
            Dim settings As SharedSettings = SharedSettings.Load()

            ' Check if we have a saved path
            If Not String.IsNullOrEmpty(settings.SplashtopPath) AndAlso File.Exists(settings.SplashtopPath) Then
                splashtopPath = settings.SplashtopPath
            Else
                ' Try to find in common locations in the project structure
                Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
                ' Candidates are tried in order, and the first existing file wins. GetFullPath
                ' collapses ".." segments. For example, base "C:\x\y\z\w\" with three ".."
                ' resolves under "C:\x\".
                Dim possiblePaths As String() = {
                    Path.Combine(baseDir, "SplashtopSOS.exe"),
                    Path.Combine(baseDir, "_External_Programs", "SplashtopSOS.exe"),
                    Path.Combine(baseDir, "..", "..", "..", "Info-Rennevan-1", "_External_Programs", "SplashtopSOS.exe"),
                    Path.Combine(baseDir, "..", "Info-Rennevan-1", "_External_Programs", "SplashtopSOS.exe")
                }

                For Each candidatePath In possiblePaths
                    Dim fullPath As String = Path.GetFullPath(candidatePath)
                    If File.Exists(fullPath) Then
                        splashtopPath = fullPath
                        Exit For
                    End If
                Next
            End If

            ' Check if the file exists
            If splashtopPath Is Nothing Then
                ' Reached only when neither the saved path nor any candidate exists: the user gets
                ' a warning, the status bar is set, and nothing is started.
                MessageBox.Show(_localizationManager.GetString("SplashtopNotFound"),
                               _localizationManager.GetString("FileNotFound"),
                               MessageBoxButton.OK,
                               MessageBoxImage.Exclamation)
                _configView.StatusBarText.Text = _localizationManager.GetString("SplashtopNotFoundStatus")
                Return
            End If

            ' Create process start info
            Dim startInfo As New ProcessStartInfo With {
                .FileName = splashtopPath,
                .UseShellExecute = True,
                .WorkingDirectory = Path.GetDirectoryName(splashtopPath)
            }

            ' Start the process
            Process.Start(startInfo)

            ' The success status is set only after Process.Start returns without throwing.
            _configView.StatusBarText.Text = _localizationManager.GetString("SplashtopLaunchedSuccess")
        Catch ex As Exception
            ' Any failure lands here and is logged with the machine name, whether it comes from
            ' loading settings, probing paths or starting the process. The localized template
            ' receives ex.Message as its first placeholder.
            ErrorLogger.ErrorLogger.LogError(ex, "LaunchSplashtop_Click", Machine.MachineHelper.GetMachineNameForLogging())
            MessageBox.Show(
                String.Format(_localizationManager.GetString("ErrorLaunchingSplashtop"), ex.Message),
                    _localizationManager.GetString("Error"),
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
            _configView.StatusBarText.Text = _localizationManager.GetString("ErrorLaunchingSplashtopStatus")
        End Try
    End Sub

    ''' <summary>
    ''' A thin wrapper, so captions and messages share one lookup.
    ''' </summary>
    Private Function GetLocalizedString(key As String) As String
        Return _localizationManager.GetString(key)
    End Function

    ''' <summary>
    ''' Load, Refresh and RefreshSubSection exist only to satisfy IUIActions and do nothing.
    ''' </summary>
    Public Sub Load() Implements IUIActions.Load
    End Sub

    Public Sub Refresh() Implements IUIActions.Refresh
    End Sub

    Public Sub RefreshSubSection(uiSubSection As UISubSections) Implements IUIActions.RefreshSubSection
    End Sub
End Class
