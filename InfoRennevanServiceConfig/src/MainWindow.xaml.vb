' Main window of a WPF tool that configures and controls a background service. The constructor
' runs only if the application reports a valid licence, and otherwise shuts the application down.
' It takes the shared localization manager, builds a ServiceManager, a LanguageSection and a
' UIContentController, then restarts the services. Nearly every button handler hands its work to
' the content controller, which also owns the system tray icon. The isInitializing flag is True
' until construction ends and is passed along on language events. Closing the window hides it to
' the tray unless the tray's Exit item has set isClosing first.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports GSFLicense
Imports Info_Rennevan_ServiceConfig.Localization
Imports Info_Rennevan_ServiceConfig.Service
Imports Info_Rennevan_1
Imports Info_Rennevan_1.ErrorLogger
Imports Info_Rennevan_1.Helpers.Machine
Imports Info_Rennevan_1.Window
Imports Info_Rennevan_ServiceConfig.Controllers.UI.Content

Public Class MainWindow

#Region "variables Globales"

    Private Const SERVICE_NAME As String = "InfoRennevanBackgroundService"
    Private Const SERVICE_MODE_AUTO As String = "Auto"
    ''' <summary>
    ''' Passed to HandleConfigurationSave on every save; each successful folder pick in
    ''' SelectFolder_Click sets it to True.
    ''' </summary>
    Private isFolder As Boolean = True
    Private localizationManager As LocalizationManager
    ''' <summary>
    ''' True for the whole constructor, and reset on both the normal and the exception path;
    ''' LanguageSection reads the current value on each combo-box change and language refresh.
    ''' </summary>
    Private isInitializing As Boolean = True
    ''' <summary>
    ''' While False, Window_Closing cancels the close and hides the window; only ExitMenuItem_Click
    ''' sets it.
    ''' </summary>
    Private isClosing As Boolean = False
    Private _isUploadingFlag As Integer = 0
    ''' <summary>
    ''' One shared licence manager instance, handed to the About page, manual upload and price-list
    ''' download handlers.
    ''' </summary>
    Private licenseManager As GSFLicense.LicenseManager = GSFLicense.LicenseManager.Instance("infotete")

    'Component instances
    Private _serviceManager As ServiceManager
    Private _uiContentController As UIContentController
    Private _languageSection As LanguageSection

#End Region

#Region "Constructeurs"

    Public Sub New()
        Try
            If Application.licenceValid = True Then
                ' Initialize localization manager
                localizationManager = Application.localizationManager
                InitializeComponent()
                ' Caps the window at the desktop work area height, so a tall layout cannot grow
                ' past the visible screen space.
                Me.MaxHeight = SystemParameters.WorkArea.Height


                ' Subscribe to language change events
                AddHandler localizationManager.LanguageChanged, AddressOf OnLanguageChanged

                ' Set window title
                Title = WindowManager.BuildWindowTitle(GetLocalizedString("WindowTitle"))

                ' Initialize components
                _serviceManager = New ServiceManager(Me)
                ' Built before the content controller because the controller's constructor takes
                ' it.
                _languageSection = New LanguageSection(localizationManager, Me)
                _uiContentController = New UIContentController(localizationManager, Me, _serviceManager, isInitializing, _languageSection)

                ' The tray icon is wired to this window's Show, Exit and double-click handlers,
                ' which all act on this window.
                _uiContentController.LoadSystemTray(AddressOf ShowMenuItem_Click, AddressOf ExitMenuItem_Click, AddressOf NotifyIcon_DoubleClick)

                ' Apply localized strings to UI
                UpdateUILanguage()

                ' Load configuration
                _uiContentController.LoadConfigurationData()

                ' Runs after the configuration has loaded, so the page is drawn with the loaded
                ' values.
                _uiContentController.RefreshPage()

                ' Load recent logs
                LoadRecentLogs()

                'Progress Bar InVisible par defaut
                RefreshStatusButton.Visibility = Visibility.Collapsed
                ' These collapses run after the load and refresh calls, so these sections and
                ' progress indicators start hidden whatever those calls set.
                RecentLogsGroupBox.Visibility = Visibility.Collapsed
                LanguageGroupBox.Visibility = Visibility.Collapsed
                ServiceManagementGroupBox.Visibility = Visibility.Collapsed
                ManualUploadProgress.Visibility = Visibility.Collapsed
                MachineFilesDownloadProgress.Visibility = Visibility.Collapsed
                DownloadInfoStateTxtBlock.Visibility = Visibility.Collapsed
                StatusOfUploadEvent.Visibility = Visibility.Collapsed

                ' Arrêter et redémarrer les différents services InfoRennevan.
                Try
                    ' Any failure of the restart is reported to the user here, so the Closing
                    ' handler below is still attached and isInitializing is reset.
                    _serviceManager.RestartAction(0)
                Catch ex As Exception
                    LogError(ex, ex.Message, GetMachineNameForLogging())
                    MessageBox.Show(String.Format(GetLocalizedString("ErrorStartingService"), GetLocalizedString("ServiceUnableToStartMsg")),
                                GetLocalizedString("Error"),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error)
                End Try

                ' Handle window closing
                AddHandler Me.Closing, AddressOf Window_Closing

            Else
                ' Shutdown does not stop this constructor: execution continues to the next line,
                ' which clears isInitializing, and no controls or handlers are set up.
                System.Windows.Application.Current.Shutdown()
            End If
            isInitializing = False
        Catch ex As Exception
            ' Only logs. The window may be left partly set up, with no message shown, but language
            ' changes are no longer ignored.
            LogError(ex, "An unexpected exception occured durring the application start up", GetMachineNameForLogging())
            isInitializing = False
        End Try
    End Sub

#End Region

#Region "Methodes"

    ''' <summary>
    ''' Public so code outside this class can request a redraw of every section; RefreshStatus_Click
    ''' also uses it.
    ''' </summary>
    Public Sub RefreshServiceStatus()
        _uiContentController.RefreshFullSectionBy(SectionCategory.InterfaceSection.All)
    End Sub

    ''' <summary>
    ''' Forwards the manual-send state to the content controller, which updates the display.
    ''' </summary>
    Public Sub RefreshManualSendStatus(value As Boolean)
        _uiContentController.UpdateManualSendState(value)
    End Sub

#End Region

#Region "Methodes pour gerer les User-Controls"

    ''' <summary>
    ''' Passes the current isInitializing value, which is True for any selection change raised while
    ''' the constructor is still running.
    ''' </summary>
    Private Sub LanguageComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        _languageSection.HandleComboBoxTriggerEvent(isInitializing)
    End Sub

#End Region

#Region "Language Management"

    Private Sub OnLanguageChanged(sender As Object, e As EventArgs)
        UpdateUILanguage()
    End Sub

    ''' <summary>
    ''' Runs once during construction and again on every LanguageChanged event. Any failure is
    ''' logged and shown in the status bar rather than raised, so a language switch never crashes
    ''' the window.
    ''' </summary>
    Private Sub UpdateUILanguage()
        Try

            ' Update window title
            Title = WindowManager.BuildWindowTitle(GetLocalizedString("WindowTitle"))

            ' Update configuration expander header
            ConfigExpanderHeader.Text = GetLocalizedString("ConfigurationHeader")

            _uiContentController.LanguageChangedUpdate()

            ' Comes after the controller's text update, so the combo box matches the active
            ' language once the labels have changed.
            _languageSection.SyncLanguageComboboxSelection(isInitializing)

        Catch ex As Exception
            LogError(ex, "UpdateUILanguage", GetMachineNameForLogging())
            StatusBarText.Text = GetLocalizedString("ErrorLoadingConfiguration")
        End Try
    End Sub

    ''' <summary>
    ''' Every visible string in this class goes through this lookup on the shared localization
    ''' manager.
    ''' </summary>
    Private Function GetLocalizedString(key As String) As String
        Return localizationManager.GetString(key)
    End Function

#End Region

#Region "ConfigTabItem"

    Private Sub SaveConfig_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The new settings object is handed to the controller, and its PwdFilePath is read
            ' afterwards to choose the portal host.
            Dim settings As SharedSettings = New SharedSettings()
            ' A refused or failed save has already shown its own message.
            If Not _uiContentController.HandleConfigurationSave(isFolder, settings) Then Return
            ' Each section is refreshed with a new, empty ClientInfo after a save that passed.
            _uiContentController.RefreshBy(SectionCategory.InterfaceSection.All, New ClientInfo())

            ' The host keyword comes from the password file path, so changing that file in the
            ' form can move the portal to another host.
            PortailVALVOBEXManager.SetHostByKeyword(VALVOBEXClientConfigManager.GetHostTypeFrom(settings.PwdFilePath))

            MessageBox.Show(GetLocalizedString("ConfigurationSavedSuccess"),
                           GetLocalizedString("Success"),
                           MessageBoxButton.OK,
                           MessageBoxImage.Information)

            ' The path shown comes from the shared static location, not from settings.
            StatusBarText.Text = String.Format(GetLocalizedString("ConfigurationSavedTo"), SharedSettings.GetConfigurationPath())

        Catch ex As Exception
            LogError(ex, "SaveConfig_Click", GetMachineNameForLogging())
            MessageBox.Show(String.Format(GetLocalizedString("ErrorSavingConfiguration"), ex.Message),
                           GetLocalizedString("Error"),
                           MessageBoxButton.OK,
                           MessageBoxImage.Error)
            StatusBarText.Text = GetLocalizedString("ErrorSavingConfigurationStatus")
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves three browse buttons, told apart by comparing the sender's Name with each
    ''' named button. A cancelled dialog or an unknown button changes nothing.
    ''' </summary>
    Private Sub SelectFolder_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As Button = CType(sender, Button)
        Dim dialog As New Forms.FolderBrowserDialog()
        dialog.Description = GetLocalizedString("SelectFolderDialogDesc")
        If dialog.ShowDialog() = Forms.DialogResult.OK Then
            If btn.Name.Equals(SelectFolderButton.Name) Then
                SelectedPathTextBox.Text = dialog.SelectedPath
                isFolder = True
            ElseIf btn.Name.Equals(SelectListePrixBtn.Name) Then
                ListePrixTextBox.Text = dialog.SelectedPath
                isFolder = True
            ElseIf btn.Name.Equals(SelectDocumentsBtn.Name) Then
                DocumentsTxtBox.Text = dialog.SelectedPath
                isFolder = True
            End If
        End If
    End Sub

    Private Sub SelectPwdFile_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog()
        dialog.Title = GetLocalizedString("SelectPwdFileDialogTitle")
        ' The .pwd filter is listed first, so it is the default; "All files" remains available.
        dialog.Filter = "Password files (*.pwd)|*.pwd|All files (*.*)|*.*"
        If dialog.ShowDialog() = True Then
            PwdFileTextBox.Text = dialog.FileName
        End If
    End Sub

#End Region

#Region "serviceTab"

    ''' <summary>
    ''' Refreshes the sections and then reloads the recent logs.
    ''' </summary>
    Private Sub RefreshStatus_Click(sender As Object, e As RoutedEventArgs)
        RefreshServiceStatus()
        LoadRecentLogs()
    End Sub

    Private Sub StartService_Click(sender As Object, e As RoutedEventArgs)
        _uiContentController.HandleServiceStart(_serviceManager)
    End Sub

    ''' <summary>
    ''' Unlike start, install and uninstall, stopping goes straight to the ServiceManager without
    ''' the content controller.
    ''' </summary>
    Private Sub StopService_Click(sender As Object, e As RoutedEventArgs)
        _serviceManager.StopService()
    End Sub

    Private Sub InstallService_Click(sender As Object, e As RoutedEventArgs)
        _uiContentController.HandleServiceInstall(_serviceManager)
    End Sub

    Private Sub UninstallService_Click(sender As Object, e As RoutedEventArgs)
        _uiContentController.HandleServiceUninstall(_serviceManager)
    End Sub

    ''' <summary>
    ''' Opens the Event Viewer on the Application log; a failure to launch it is logged and shown in
    ''' a message box.
    ''' </summary>
    Private Sub ViewLogs_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Open Windows Event Viewer
            Process.Start("eventvwr.msc", "/c:Application")
        Catch ex As Exception
            LogError(ex, "ViewLogs_Click", GetMachineNameForLogging())
            MessageBox.Show(String.Format(GetLocalizedString("ErrorOpeningEventViewer"), ex.Message),
                           GetLocalizedString("Error"),
                           MessageBoxButton.OK,
                           MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub LaunchSplashtop_Click(sender As Object, e As RoutedEventArgs)
        _uiContentController.HandleSplashtopStart()
    End Sub

    Private Sub LoadRecentLogs()
        _uiContentController.LoadRecentLogs()
    End Sub

    ' Gestionnaire de l'événement Closing de la fenêtre

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' This handler is attached only once the licence check has passed and the startup restart
        ' has run. The balloon tip below shows for 2000 ms.
        If Not isClosing Then
            ' L'utilisateur a cliqué sur le X ou fait Alt+F4
            ' Au lieu de fermer, on minimise vers la barre d'état système
            e.Cancel = True  ' Annule la fermeture
            Me.WindowState = Windows.WindowState.Minimized
            Me.Hide()

            ' Afficher une notification que l'app est en arrière-plan
            _uiContentController.GetSystemTrayNotificationIcon().ShowBalloonTip(2000,
                GetLocalizedString("TrayMinimizedTitle"),
                GetLocalizedString("TrayMinimizedMessage"),
                Forms.ToolTipIcon.Info
            )
        End If
    End Sub

    Private Sub NotifyIcon_DoubleClick(sender As Object, e As EventArgs)
        RestoreWindow()
    End Sub

    Private Sub ShowMenuItem_Click(sender As Object, e As EventArgs)
        RestoreWindow()
    End Sub

    Private Sub ExitMenuItem_Click(sender As Object, e As EventArgs)
        ' Set before Shutdown, so the Closing event raised while the application closes goes
        ' through instead of hiding the window again.
        isClosing = True

        ' Nettoyer la barre d'état système avant de fermer
        If _uiContentController.GetSystemTrayNotificationIcon() IsNot Nothing Then
            ' Hiding the icon before disposing it keeps a dead icon from staying in the
            ' notification area.
            _uiContentController.GetSystemTrayNotificationIcon().Visible = False
            _uiContentController.GetSystemTrayNotificationIcon().Dispose()
        End If

        ' Fermer l'application
        System.Windows.Application.Current.Shutdown()
    End Sub

    ''' <summary>
    ''' Show must come before the state change, because a hidden window cannot be restored; Activate
    ''' then brings it to the foreground.
    ''' </summary>
    Private Sub RestoreWindow()
        ' Restaure la fenêtre depuis l'état minimisé
        Me.Show()
        Me.WindowState = Windows.WindowState.Normal
        Me.Activate()
    End Sub

    Private Sub RequestAboutPageDisplay_Click(sender As Object, e As EventArgs)
        _uiContentController.HandleAboutPageActivation(licenseManager)
    End Sub

#End Region

#Region "Transferts"

    ''' <summary>
    ''' Async Sub because it is an event handler; the UI thread stays free while the controller's
    ''' upload task runs.
    ''' </summary>
    Private Async Sub LaunchManualUpload_Click(sender As Object, e As RoutedEventArgs)
        Await _uiContentController.HandleManualUploadStart(licenseManager)
    End Sub

    ''' <summary>
    ''' Same pattern as the manual upload: the handler awaits the controller's price-list download
    ''' with the shared licence manager.
    ''' </summary>
    Private Async Sub DownloadButton_Click(sender As Object, e As EventArgs)
        Await _uiContentController.HandleDownloadListePrix(licenseManager)
    End Sub

#End Region

End Class
