' Drives the transfer area of the configuration window. It shows localized "last sent" and "last
' received" lines built from the shared settings, and it runs the manual upload and price-list
' download flows. Both flows check the network and the license before any transfer, and each also
' checks the saved configuration. They show progress through controls on the main window and
' return those controls to a hidden, zeroed state afterwards. The download passes the FTP manager
' callbacks bound to window controls. The upload chooses between folder and single-file upload,
' then stores the date read from the machine's log file in the shared settings.
Imports System
Imports System.Collections.Generic
Imports System.Security.Principal
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GSFLicense
Imports Info_Rennevan_1
Imports Info_Rennevan_1.FTP
Imports Info_Rennevan_1.Helpers
Imports Info_Rennevan_1.Helpers.Configuration
Imports Info_Rennevan_1.Helpers.FileSearch
Imports Info_Rennevan_1.Helpers.Machine
Imports Info_Rennevan_1.Helpers.Network
Imports Info_Rennevan_1.Interfaces
Imports Info_Rennevan_1.Objects
Imports Info_Rennevan_ServiceConfig.Localization

''' <summary>
''' Each instance works on the single window given to its constructor; Refresh and
''' LanguageChangeUpdate reload settings from disk on every call.
''' </summary>
Public Class TransferSection
    Implements IUIActions

    ''' <summary>
    ''' Resolves every label and message key shown by this section, including the error keys
    ''' produced by configuration validation.
    ''' </summary>
    Private _localizationManager As LocalizationManager
    ''' <summary>
    ''' Window whose named controls (progress bars, status text blocks, buttons, group boxes) this
    ''' section reads and writes directly.
    ''' </summary>
    Private _configView As MainWindow

    Public Sub New(localizationManager As LocalizationManager, configView As MainWindow)
        _localizationManager = localizationManager
        _configView = configView
    End Sub

    Public Sub ActivateStatusText()
        _configView.StatusOfUploadEvent.Visibility = Visibility.Visible
        ' Clears any text left from a previous upload as soon as the status line becomes visible
        ' again.
        UpdateUploadStatusAction("")
    End Sub

    Public Sub DeactivateStatusText()
        _configView.StatusOfUploadEvent.Visibility = Visibility.Collapsed
    End Sub

    Public Sub UpdateUploadStatusAction(value As String)
        _configView.StatusOfUploadEvent.Text = value
    End Sub

    Public Sub UpdateManualSendBtnState(value As Boolean)
        _configView.SendNowButton.IsEnabled = value
    End Sub

    Public Sub LanguageChangeUpdate() Implements IUIActions.LanguageChangeUpdate
        _configView.SendNowButton.Content = GetLocalizedString("SendNow")
        ' The last-transfer lines embed localized words, so they must be rebuilt after a language
        ' switch, not only on refresh.
        UpdateLastTransferredFilesUI()
        _configView.TransferGroupBox.Header = GetLocalizedString("TransferTitle")
        _configView.SendGroupBox.Header = GetLocalizedString("SendTitle")
        _configView.Download_GroupBox.Header = GetLocalizedString("ReceiveTitle")
        _configView.DownloadBtn.Content = GetLocalizedString("ListePrixLabel")
    End Sub

    Public Sub Refresh() Implements IUIActions.Refresh
        UpdateLastTransferredFilesUI()
    End Sub

    ''' <summary>
    ''' No transfer sub-section is refreshed separately; the whole section is redrawn through
    ''' Refresh instead.
    ''' </summary>
    Public Sub RefreshSubSection(subSection As UISubSections) Implements IUIActions.RefreshSubSection

    End Sub

    ''' <summary>
    ''' Called on the empty-path exit, in the download catch block and at the end of the download,
    ''' so the bar never stays visible at a partial value.
    ''' </summary>
    Private Sub ResetProgressDownloadElementsToInitialState()
        _configView.MachineFilesDownloadProgress.Value = 0
        _configView.MachineFilesDownloadProgress.Visibility = Visibility.Collapsed
        _configView.DownloadInfoStateTxtBlock.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Only ever clears the flag, so callers must start it at True; a valid license leaves it
    ''' unchanged.
    ''' </summary>
    Private Sub ManageLicenceValidation(ByRef licenceValidity As Boolean, licenseManager As LicenseManager)
        If Not licenseManager.ValidateLicense() Then
            licenceValidity = False
        End If
    End Sub

    Private Sub UpdateLastTransferredFilesUI()
        ' Settings are reloaded on every call so that dates saved by the upload or download flows
        ' are picked up.
        Dim sharedSettings As SharedSettings = SharedSettings.Load()

        If TransferInfoShouldBeActive(sharedSettings.LastVolumeAndConfigFileSentAt) Then
            UpdateSendInfo(sharedSettings)
            InfoVisibilitySwitch(True, _configView.LastUploadInformations)
        Else
            InfoVisibilitySwitch(False, _configView.LastUploadInformations)
        End If

        If TransferInfoShouldBeActive(sharedSettings.LastDocumentsReceivedAt) Then
            UpdateDocumentInfo(sharedSettings)
            InfoVisibilitySwitch(True, _configView.LastDocumentDownloaded)
        Else
            InfoVisibilitySwitch(False, _configView.LastDocumentDownloaded)
        End If

        If TransferInfoShouldBeActive(sharedSettings.LastLoggingInstructionReceivedAt) Then
            UpdateLoggingInstructionInfo(sharedSettings)
            InfoVisibilitySwitch(True, _configView.LastLoggingInstructionDownloaded)
        Else
            InfoVisibilitySwitch(False, _configView.LastLoggingInstructionDownloaded)
        End If
    End Sub

    ''' <summary>
    ''' Collapsed rather than Hidden, so an absent line takes no layout space.
    ''' </summary>
    Private Sub InfoVisibilitySwitch(switch As Boolean, info As TextBlock)
        If switch Then
            info.Visibility = Visibility.Visible
        Else
            info.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Date is a value type, so comparing with Nothing compares against the default Date; a
    ''' never-set timestamp therefore hides its line.
    ''' </summary>
    Private Function TransferInfoShouldBeActive(receivedAt As Date) As Boolean
        Return receivedAt <> Nothing
    End Function

    Private Sub UpdateLoggingInstructionInfo(sharedSettings As SharedSettings)
        ' The date is interpolated with its default current-culture formatting.
        _configView.LastLoggingInstructionDownloaded.Text = $"{GetLocalizedString("Last")} {GetLocalizedString("InstructionAbattage")} {GetLocalizedString("Received")}: {sharedSettings.LastLoggingInstructionReceivedAt}"
    End Sub

    Private Sub UpdateDocumentInfo(sharedSettings As SharedSettings)
        ' The word "Documents" is a literal and stays the same in every language.
        _configView.LastDocumentDownloaded.Text = $"{GetLocalizedString("Last")} Documents {GetLocalizedString("Received")}: {sharedSettings.LastDocumentsReceivedAt}"
    End Sub

    Private Sub UpdateSendInfo(sharedSettings As SharedSettings)
        _configView.LastUploadInformations.Text =
            $"{GetLocalizedString("Last")} {GetLocalizedString("Send")}: {sharedSettings.LastVolumeAndConfigFileSentAt}"
    End Sub

    Public Sub Load() Implements IUIActions.Load

    End Sub

    Private Function GetLocalizedString(key As String) As String
        Return _localizationManager.GetString(key)
    End Function

    ''' <summary>
    ''' Steps run in a fixed order: configuration check, network check, license check, building
    ''' callbacks, path check, portal reachability check, then the download. Any failed check shows
    ''' a message and returns before anything is transferred.
    ''' </summary>
    Public Async Function DownloadListePrixAction(licenseManager As LicenseManager) As Task
        Dim sharedSettings As SharedSettings = SharedSettings.Load()
        Dim validationErrors As New List(Of String)()
        ' Each failed requirement adds a localization key to validationErrors. Every key is shown
        ' in its own warning box before the summary message.
        If Not Configuration.ConfigurationValidation.IsSetForDownloadingListePrix(sharedSettings.LoggingInstructionPath, sharedSettings.PwdFilePath,
                                                                   sharedSettings.MachineName, sharedSettings.DocumentsPath, validationErrors) Then
            For Each errorKey As String In validationErrors
                MessageBox.Show(GetLocalizedString(errorKey), GetLocalizedString("DownloadTitle"), MessageBoxButton.OK, MessageBoxImage.Warning)
            Next
            MessageBox.Show(GetLocalizedString("UnableToStartDownloadIncompleteConfig"), GetLocalizedString("DownloadTitle"), MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Function
        End If

        ' The connection is treated as missing only when Wi-Fi is disabled and Ethernet is
        ' disconnected; an enabled Wi-Fi adapter alone is enough to continue.
        If Not NetworkValidationHelper.IsWifiEnabled() AndAlso Not NetworkValidationHelper.IsEthernetConnected() Then
            MessageBox.Show(GetLocalizedString("NoInternetMessage"), GetLocalizedString("NoInternetTitle"), MessageBoxButton.OK, MessageBoxImage.Warning)
            _configView.StatusBarText.Text = GetLocalizedString("NoInternetTitle")
            Exit Function
        End If

        Dim licenceValidity As Boolean = True
        ManageLicenceValidation(licenceValidity, licenseManager)

        If Not licenceValidity Then
            MessageBox.Show(GetLocalizedString("LicenseInvalidMessage"), GetLocalizedString("LicenseInvalidTitle"), MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Function
        End If

        ' These callbacks bind window controls and the localizer so that the FTP manager can
        ' report progress, status text, user prompts and new last-received dates without
        ' referencing the window.
        Dim machineFilesDownloadProgressAction = ViewElementsUpdates.SetProgressBarEventUpdate(_configView.MachineFilesDownloadProgress)
        Dim downloadInfoText = ViewElementsUpdates.TextUpdate(_configView.DownloadInfoStateTxtBlock, New ProgressTextAction(), Function(value) GetLocalizedString(value))
        Dim informUserAction As Action(Of String, String, MessageBoxButton, MessageBoxImage, String) = ViewElementsUpdates.InformUserUpdate(Function(value) GetLocalizedString(value))
        Dim lastDocumentDownloadedAction = ViewElementsUpdates.TextUpdate(_configView.LastDocumentDownloaded, New LastLoggedFileTextAction(), Function(value) GetLocalizedString(value))
        Dim lastPrixDownloadedAction = ViewElementsUpdates.TextUpdate(_configView.LastLoggingInstructionDownloaded, New LastLoggedFileTextAction(), Function(value) GetLocalizedString(value))

        ' This check runs after the callbacks are created, so the progress elements are reset
        ' before leaving.
        If String.IsNullOrWhiteSpace(sharedSettings.SelectedPath) Then
            ResetProgressDownloadElementsToInitialState()
            MessageBox.Show(GetLocalizedString("FolderNotFound"), GetLocalizedString("ValidationError"), MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Function
        End If

        Try
            downloadInfoText?.Invoke("Validations")

            ' The progress bar becomes visible only after the portal answers. An unreachable
            ' portal shows an error and falls through to the final reset.
            Dim valvobexPortalIsReachable As Boolean = Await PortailVALVOBEXManager.IsPortalReachable()

            If valvobexPortalIsReachable Then
                _configView.MachineFilesDownloadProgress.Visibility = Visibility.Visible

                ' Settings are loaded again here instead of reusing the earlier instance.
                Await FTP.FTPManager.DownloadMachineFiles(Info_Rennevan_1.SharedSettings.Load(), machineFilesDownloadProgressAction, downloadInfoText, informUserAction, lastDocumentDownloadedAction, lastPrixDownloadedAction)
            Else
                MessageBox.Show(GetLocalizedString("VALVOBEXPortalUnreachable"),
                                GetLocalizedString("ValidationError"), MessageBoxButton.OK,
                                MessageBoxImage.Error)
            End If

        Catch ex As Exception
            ' The logged context name and the machine name identify where the failure happened;
            ' the raw exception message is shown to the user.
            ErrorLogger.ErrorLogger.LogError(ex, "DownloadButton_Click", MachineHelper.GetMachineNameForLogging())
            MessageBox.Show(ex.Message, GetLocalizedString("Error"), MessageBoxButton.OK, MessageBoxImage.Error)
            ResetProgressDownloadElementsToInitialState()
        End Try
        ' Runs after both the success path and the catch, so the download UI always ends hidden
        ' and at zero.
        ResetProgressDownloadElementsToInitialState()
    End Function

    ''' <summary>
    ''' Unlike the download, every step here sits inside the Try. ApplicationException gets a
    ''' generic localized message; any other exception is logged, and its message is shown and also
    ''' reflected in the status bar.
    ''' </summary>
    Public Async Function ManualUploadAction(licenseManager As LicenseManager) As Task
        Try
            If Not NetworkValidationHelper.IsWifiEnabled() AndAlso Not NetworkValidationHelper.IsEthernetConnected() Then
                MessageBox.Show(GetLocalizedString("NoInternetMessage"), GetLocalizedString("NoInternetTitle"), MessageBoxButton.OK, MessageBoxImage.Warning)
                _configView.StatusBarText.Text = GetLocalizedString("NoInternetTitle")
                Exit Function
            End If

            Dim licenceValidity As Boolean = True
            ManageLicenceValidation(licenceValidity, licenseManager)

            If Not licenceValidity Then
                MessageBox.Show(GetLocalizedString("LicenseInvalidMessage"), GetLocalizedString("LicenseInvalidTitle"), MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Function
            End If

            Dim sharedSettings As SharedSettings = SharedSettings.Load()

            Dim selectedPath As String = sharedSettings.SelectedPath
            Dim isFolder As Boolean = sharedSettings.IsFolder
            Dim machineName As String = sharedSettings.MachineName
            Dim pwdFilePath As String = sharedSettings.PwdFilePath

            ' If the configuration is incomplete, this method exits without showing a message of
            ' its own.
            If Not ConfigurationValidation.ConfigurationForUploadIsSet(selectedPath, isFolder, machineName, pwdFilePath) Then Exit Function

            _configView.ManualUploadProgress.Visibility = Visibility.Visible
            ' The FTP manager keeps this password file path for later calls, so it is set before
            ' any upload starts.
            FTPManager.SetLocalPwdFilePath(pwdFilePath)
            Dim clientName As String = VALVOBEXClientConfigManager.GetClientNameFromPwdFile(pwdFilePath)
            ' For a machine named M1, uploads go to REMOTE_HPR_FOLDER followed by "/M1".
            Dim destinationDirectory As String = $"{REMOTE_HPR_FOLDER}/{machineName}"
            Dim cancellationTokenSource As CancellationTokenSource = New CancellationTokenSource()
            ' After setting the value, the empty Background-priority Invoke blocks until
            ' higher-priority queued dispatcher work, such as rendering, has run. This lets the
            ' bar repaint when progress is reported on the UI thread.
            Dim manualUploadProgressAction As Action(Of Integer) =
                    Sub(percent)
                        _configView.ManualUploadProgress.Value = percent
                        _configView.Dispatcher.Invoke(
                            Sub()
                            End Sub,
                            DispatcherPriority.Background)
                    End Sub
            Dim statusTextAction As Func(Of String, String) = Function(value) GetLocalizedString(value)
            Dim statusOfUploadTextAction = ViewElementsUpdates.TextUpdate(_configView.StatusOfUploadEvent, New StatusOfSFTPConnectionTextAction(), statusTextAction)
            Dim filesSentCount As Integer = 0
            ' A folder upload returns how many files were sent. A single file counts as 1 once
            ' UploadFile completes without throwing.
            If isFolder Then
                filesSentCount = Await FTPManager.UploadFolder(
                    selectedPath,
                    destinationDirectory, manualUploadProgressAction, cancellationTokenSource.Token,
                    machineName, clientName, statusTextAction, statusOfUploadTextAction)
            Else
                Await FTPManager.UploadFile(selectedPath, destinationDirectory, manualUploadProgressAction,
                                            cancellationTokenSource.Token, False, "", "", "", "")
                filesSentCount = 1
            End If

            Dim currentWindowsIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()
            Dim currentWindowsPrincipal As WindowsPrincipal = New WindowsPrincipal(currentWindowsIdentity)
            If filesSentCount > 0 Then
                ' The machine's log file is searched under the "Listes" subfolder of the selected
                ' path.
                Dim currentMonthFilePath As String =
                        FileSearchHelper.GetPathCurrentMachineLogFile(clientName, machineName,
                                                                      $"{selectedPath}/Listes")

                ' When no log file is found, the stored send date is left unchanged, but the
                ' upload is still treated as successful.
                If currentMonthFilePath IsNot Nothing Then
                    Dim logFileLastDate As Object = FileSearchHelper.GetDateFromLastLogFile(currentMonthFilePath)
                    ' The conversion from Object throws if the value cannot be converted to a
                    ' Date; the general handler below catches that.
                    sharedSettings.LastVolumeAndConfigFileSentAt = CType(logFileLastDate, Date)
                    sharedSettings.Save()

                    If _configView.LastUploadInformations.Visibility = Visibility.Collapsed Then _configView.LastUploadInformations.Visibility = Visibility.Visible

                    _configView.LastUploadInformations.Text =
                    $"{GetLocalizedString("Last")} {GetLocalizedString("Send")}: {sharedSettings.LastVolumeAndConfigFileSentAt}"
                End If
                ' The success message is logged only when the process runs with the Administrator
                ' role.
                If currentWindowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator) Then
                    MessageLogger.LogApplicationMessages.LogMessage($"Upload completed successfully! {filesSentCount} file(s) uploaded.")
                End If
                _configView.ManualUploadProgress.Value = 0
                _configView.ManualUploadProgress.Visibility = Visibility.Collapsed
            Else
                MessageBox.Show(GetLocalizedString("UploadNoFilesMessage"),
                                GetLocalizedString("UploadNoFilesTitle"), MessageBoxButton.OK,
                                MessageBoxImage.Information)
                _configView.ManualUploadProgress.Value = 0
                _configView.ManualUploadProgress.Visibility = Visibility.Collapsed
            End If
        Catch ex As ApplicationException

            MessageBox.Show(GetLocalizedString("UploadApplicationErrorMessage"),
                            GetLocalizedString("UploadApplicationErrorTitle"),
                            MessageBoxButton.OK, MessageBoxImage.Error)
            _configView.ManualUploadProgress.Value = 0
            _configView.ManualUploadProgress.Visibility = Visibility.Collapsed
        Catch ex As Exception
            ErrorLogger.ErrorLogger.LogError(ex, "LaunchManualUpload_Click", MachineHelper.GetMachineNameForLogging())
            ' The localized format string receives the exception message as its {0} argument.
            MessageBox.Show(
                    String.Format(GetLocalizedString("ErrorLaunchingManualUpload"), ex.Message),
                    GetLocalizedString("Error"), MessageBoxButton.OK, MessageBoxImage.Error)
            _configView.StatusBarText.Text = GetLocalizedString("ErrorLaunchingManualUploadStatus")
            _configView.ManualUploadProgress.Value = 0
            _configView.ManualUploadProgress.Visibility = Visibility.Collapsed
        End Try
    End Function
End Class
