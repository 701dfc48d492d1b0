' Drives the service-status panel of the MainWindow. It looks up the background service among the
' Windows services and sets the status text, colour and button enablement from the result, and it
' shows the client name read from the saved password file. The start, install and uninstall
' actions take a ServiceManager from the caller. Install and uninstall first require administrator
' rights and offer an elevated restart; start is refused while the saved path, machine name or
' password file differ from the text boxes. Refresh runs both updates under one error handler,
' while RefreshSubSection runs only the one picked by the marker type passed. All control updates
' go through the MainWindow given to the constructor, and all text comes from the injected
' LocalizationManager.
Imports System.ServiceProcess
Imports Info_Rennevan_1
Imports Info_Rennevan_ServiceConfig.Localization


Public Class ServiceStatus
    Implements IUIActions
    ''' <summary>
    ''' Source of every UI string, read through GetLocalizedString.
    ''' </summary>
    Dim _localizationManager As LocalizationManager
    ' Direct MainWindow reference for UI CONSTRUCTION. Can be Helpful for SubUI components like SystemTrayMenuSection that need direct access to the MainWindow components. 
    Dim _configView As MainWindow

    ''' <summary>
    ''' Both references are stored as given and are dereferenced by almost every method, so they
    ''' must be set before any action or refresh runs.
    ''' </summary>
    Public Sub New(localizationManager As LocalizationManager, configView As MainWindow)
        _localizationManager = localizationManager
        _configView = configView
    End Sub

    ''' <summary>
    ''' Starts the service only when the text boxes match the settings saved on disk, so the service
    ''' never runs with values the user has typed but not saved; a start failure or a mismatch
    ''' produces a message box and no exception.
    ''' </summary>
    Public Sub ServiceStartAction(serviceManager As Service.ServiceManager)
        ' Compare current UI values with saved settings
        Dim savedSettings = SharedSettings.Load()

        ' Check if there are unsaved changes before starting service
        Dim hasUnsavedChanges As Boolean = False

        ' When no path has been saved, none of the three fields are compared and the service is
        ' started regardless of the text boxes.
        If Not String.IsNullOrEmpty(savedSettings.SelectedPath) Then
            ' Check specific fields that could be changed without saving
            If Not hasUnsavedChanges AndAlso Not savedSettings.SelectedPath.Equals(_configView.SelectedPathTextBox.Text) Then
                hasUnsavedChanges = True
            ElseIf Not hasUnsavedChanges AndAlso Not savedSettings.MachineName.Equals(_configView.MachineNameTextBox.Text) Then
                hasUnsavedChanges = True
            ElseIf Not hasUnsavedChanges AndAlso Not savedSettings.PwdFilePath.Equals(_configView.PwdFileTextBox.Text) Then
                hasUnsavedChanges = True
            End If
        End If

        If Not hasUnsavedChanges Then
            ' Start the service if no unsaved changes
            Dim serviceStarted = serviceManager.StartService()
            ' if failed to start
            If serviceStarted = False Then
                ' The ServiceUnableToStartMsg text is inserted into the ErrorStartingService
                ' template, so that template needs a {0} placeholder.
                System.Windows.MessageBox.Show(String.Format(GetLocalizedString("ErrorStartingService"), GetLocalizedString("ServiceUnableToStartMsg")), GetLocalizedString("Error"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                Return
            End If
        Else
            ' The service is left untouched; the user must save first and then start again.
            System.Windows.MessageBox.Show(String.Format(GetLocalizedString("ErrorStartingService"), GetLocalizedString("UnsavedConfigurationChanges")), GetLocalizedString("ValidationError"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
        End If
    End Sub
    ''' <summary>
    ''' Without administrator rights nothing is installed in this process. The user is only offered
    ''' an elevated restart. With rights, any exception from InstallService is logged and shown, and
    ''' no success message is shown here.
    ''' </summary>
    Public Sub InstallServiceAction(serviceManager As Service.ServiceManager)
        ' Check for admin permissions before allowing install
        If Not Permission.PermissionAppManager.IsAdministrator() Then
            Dim result = System.Windows.MessageBox.Show(GetLocalizedString("InstallServiceAdminMsg"),
                                                   GetLocalizedString("AdministratorRequired"),
                                                   System.Windows.MessageBoxButton.YesNo,
                                                   System.Windows.MessageBoxImage.Question)
            If result = System.Windows.MessageBoxResult.Yes Then
                Try
                    ' A failure to relaunch is logged under the "RestartAsAdministrator" tag and
                    ' reported with the exception message.
                    Permission.PermissionAppManager.RestartAsAdministrator()
                Catch ex As Exception
                    ErrorLogger.ErrorLogger.LogError(ex, "RestartAsAdministrator", Helpers.Machine.MachineHelper.GetMachineNameForLogging())
                    System.Windows.MessageBox.Show(String.Format(GetLocalizedString("FailedToRestartAsAdmin"), ex.Message),
                                              GetLocalizedString("Error"),
                                              System.Windows.MessageBoxButton.OK,
                                              System.Windows.MessageBoxImage.Error)
                End Try
            End If
            ' Reached on both Yes and No, so the install only ever runs from a process that
            ' already has administrator rights.
            Return
        End If

        Try
            serviceManager.InstallService()
        Catch ex As Exception
            ' Logged under "InstallService_Click" so install failures can be told apart from
            ' elevation failures in the log.
            ErrorLogger.ErrorLogger.LogError(ex, "InstallService_Click", Helpers.Machine.MachineHelper.GetMachineNameForLogging())
            System.Windows.MessageBox.Show(String.Format(GetLocalizedString("ErrorInstallingService"), ex.Message),
            GetLocalizedString("Error"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same administrator gate as InstallServiceAction. Its outcome is reported through
    ''' callbacks, so success handling lives in onSuccess rather than after the call.
    ''' </summary>
    Public Sub UninstallServiceAction(serviceManager As Service.ServiceManager)
        ' Check for admin permissions before allowing uninstall
        If Not Permission.PermissionAppManager.IsAdministrator() Then
            Dim result = System.Windows.MessageBox.Show(GetLocalizedString("UninstallServiceAdminMsg"),
                                                   GetLocalizedString("AdministratorRequired"),
                                                   System.Windows.MessageBoxButton.YesNo,
                                                   System.Windows.MessageBoxImage.Question)
            If result = System.Windows.MessageBoxResult.Yes Then
                Try
                    Permission.PermissionAppManager.RestartAsAdministrator()
                Catch ex As Exception
                    ErrorLogger.ErrorLogger.LogError(ex, "RestartAsAdministrator", Helpers.Machine.MachineHelper.GetMachineNameForLogging())
                    System.Windows.MessageBox.Show(String.Format(GetLocalizedString("FailedToRestartAsAdmin"), ex.Message),
                                              GetLocalizedString("Error"),
                                              System.Windows.MessageBoxButton.OK,
                                              System.Windows.MessageBoxImage.Error)
                End Try
            End If
            Return
        End If

        ' Define callbacks for the UninstallService method
        Dim onSuccess As Action = Sub()
                                      System.Windows.MessageBox.Show(GetLocalizedString("ServiceUninstalledSuccess"),
                                          GetLocalizedString("Success"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                                      _configView.RefreshServiceStatus()
                                  End Sub
        ' Receives the failure text from UninstallService and formats it into the
        ' FailedToUninstallService template.
        Dim onFailure As Action(Of String) = Sub(value)
                                                 System.Windows.MessageBox.Show(String.Format(GetLocalizedString("FailedToUninstallService"), value),
                                                                   GetLocalizedString("Error"),
                                                                   System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                                             End Sub

        ' Exceptions thrown by UninstallService are logged and shown with
        ' ErrorUninstallingService. Failures it reports through onFailure get the
        ' FailedToUninstallService message instead.
        Try
            serviceManager.UninstallService(onSuccess, onFailure)
        Catch ex As Exception
            ErrorLogger.ErrorLogger.LogError(ex, "UninstallService_Click", Helpers.Machine.MachineHelper.GetMachineNameForLogging())
            System.Windows.MessageBox.Show(String.Format(GetLocalizedString("ErrorUninstallingService"), ex.Message),
                                    GetLocalizedString("Error"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Try


    End Sub
    ''' <summary>
    ''' Nothing to load; the body exists only to satisfy IUIActions.
    ''' </summary>
    Public Sub Load() Implements IUIActions.Load
    End Sub
    ''' <summary>
    ''' Relabels the panel for the current language. The status text is handled apart because it
    ''' holds a value set at run time.
    ''' </summary>
    Public Sub LanguageChangeUpdate() Implements IUIActions.LanguageChangeUpdate
        _configView.ServiceStatusGroupBox.Header = GetLocalizedString("ServiceStatusHeader")
        _configView.StatusLabel.Content = GetLocalizedString("Status")
        _configView.RefreshStatusButton.Content = GetLocalizedString("Refresh")
        _configView.StartServiceButton.Content = GetLocalizedString("StartService")
        _configView.StopServiceButton.Content = GetLocalizedString("StopService")

        ' The current status text is matched against its exact English and French wordings; for
        ' example "Arrêté" becomes the current StatusStopped string. Any other text, such as a raw
        ' status name from the Case Else branch or an error message, is left unchanged.
        If _configView.ServiceStatusText.Text = "Checking..." Or
                            _configView.ServiceStatusText.Text = "Vérification..." Then
            _configView.ServiceStatusText.Text = GetLocalizedString("StatusChecking")
        ElseIf _configView.ServiceStatusText.Text = "Not Installed" Or
                            _configView.ServiceStatusText.Text = "Non installé" Then
            _configView.ServiceStatusText.Text = GetLocalizedString("StatusNotInstalled")
        ElseIf _configView.ServiceStatusText.Text = "Running" Or
                            _configView.ServiceStatusText.Text = "En cours d'exécution" Then
            _configView.ServiceStatusText.Text = GetLocalizedString("StatusRunning")
        ElseIf _configView.ServiceStatusText.Text = "Stopped" Or
                            _configView.ServiceStatusText.Text = "Arrêté" Then
            _configView.ServiceStatusText.Text = GetLocalizedString("StatusStopped")
        End If
    End Sub
    ''' <summary>
    ''' Status is updated before the client name, so an exception while reading services also skips
    ''' the client update. Either failure turns the status text red and puts the message in the
    ''' status bar.
    ''' </summary>
    Public Sub Refresh() Implements IUIActions.Refresh
        Try
            UpdateStatusInformations()
            UpdateUICurrentActiveClient()
        Catch ex As Exception
            ErrorLogger.ErrorLogger.LogError(ex, "RefreshServiceStatus", Helpers.Machine.MachineHelper.GetMachineNameForLogging())
            _configView.ServiceStatusText.Text = GetLocalizedString("ErrorCheckingStatus")
            _configView.ServiceStatusText.Foreground = Windows.Media.Brushes.Red
            _configView.StatusBarText.Text = GetLocalizedString("Error") & ": " & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Has no error handling of its own, so exceptions reach the caller; subsection types other
    ''' than the two markers are ignored.
    ''' </summary>
    Public Sub RefreshSubSection(subSection As UISubSections) Implements IUIActions.RefreshSubSection
        ' The goal is run UpdateUICurrentActiveClient if subSection is ClientInfo or Refesh If subSection is Status Info 
        If TypeOf subSection Is ClientInfo Then
            UpdateUICurrentActiveClient()
        ElseIf TypeOf subSection Is StatusInfo Then
            UpdateStatusInformations()
        End If
    End Sub

    ' Sub sections method 
    Public Sub UpdateUICurrentActiveClient()
        ' Settings are reloaded from disk on every call. Only Nothing hides the labels; an empty
        ' name still shows them with blank content.
        Dim clientName As String = VALVOBEXClientConfigManager.GetClientNameFromPwdFile(SharedSettings.Load().PwdFilePath)

        If clientName IsNot Nothing Then
            _configView.ClientNameLabel.Visibility = Windows.Visibility.Visible
            _configView.TitleClientNameLabel.Visibility = Windows.Visibility.Visible
            _configView.ClientNameLabel.Content = clientName
        Else
            _configView.ClientNameLabel.Content = ""
            _configView.ClientNameLabel.Visibility = Windows.Visibility.Collapsed
            _configView.TitleClientNameLabel.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Maps the service state onto the panel. Not installed enables only Install. Installed enables
    ''' Uninstall, with Start and Stop set by the state. The machine-name box stays enabled in every
    ''' case.
    ''' </summary>
    Private Sub UpdateStatusInformations()
        ' Check if service is installed
        Dim serviceControllers = System.ServiceProcess.ServiceController.GetServices()
        ' The first service whose name equals "InfoRennevanBackgroundService" is used; no match
        ' means the service is not installed.
        Dim service = serviceControllers.FirstOrDefault(Function(s) s.ServiceName = "InfoRennevanBackgroundService")

        If service Is Nothing Then
            ' Backgroung Service Not Installed 
            _configView.ServiceStatusText.Text = GetLocalizedString("StatusNotInstalled")
            _configView.ServiceStatusText.Foreground = Windows.Media.Brushes.Red
            _configView.StartServiceButton.IsEnabled = False
            _configView.StopServiceButton.IsEnabled = False
            _configView.InstallServiceButton.IsEnabled = True
            _configView.UninstallServiceButton.IsEnabled = False
            _configView.MachineNameTextBox.IsEnabled = True
        Else
            ' Backgroung Service Is Installed detremine the state 
            Select Case service.Status
                ' Running allows only Stop.
                Case ServiceProcess.ServiceControllerStatus.Running
                    _configView.ServiceStatusText.Text = GetLocalizedString("StatusRunning")
                    _configView.ServiceStatusText.Foreground = Windows.Media.Brushes.Green
                    _configView.StartServiceButton.IsEnabled = False
                    _configView.StopServiceButton.IsEnabled = True
                    _configView.MachineNameTextBox.IsEnabled = True
                ' Stopped allows only Start.
                Case ServiceProcess.ServiceControllerStatus.Stopped
                    _configView.ServiceStatusText.Text = GetLocalizedString("StatusStopped")
                    _configView.ServiceStatusText.Foreground = Windows.Media.Brushes.Orange
                    _configView.StartServiceButton.IsEnabled = True
                    _configView.StopServiceButton.IsEnabled = False
                    _configView.MachineNameTextBox.IsEnabled = True
                ' Any other state, such as StartPending or Paused, shows the enum name in blue
                ' with both Start and Stop disabled. LanguageChangeUpdate does not translate these
                ' names.
                Case Else
                    _configView.ServiceStatusText.Text = service.Status.ToString()
                    _configView.ServiceStatusText.Foreground = Windows.Media.Brushes.Blue
                    _configView.StartServiceButton.IsEnabled = False
                    _configView.StopServiceButton.IsEnabled = False
                    _configView.MachineNameTextBox.IsEnabled = True
            End Select
            ' Placed after the Select so that every installed state disables Install and enables
            ' Uninstall.
            _configView.InstallServiceButton.IsEnabled = False
            _configView.UninstallServiceButton.IsEnabled = True
            ' End Background Service Status
        End If
        ' Every controller returned by GetServices is disposed, including the matched one, once
        ' its status has been read.
        For Each controller In serviceControllers
            controller.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Looks up the key in the injected LocalizationManager.
    ''' </summary>
    Private Function GetLocalizedString(key As String) As String
        Return _localizationManager.GetString(key)
    End Function

End Class
