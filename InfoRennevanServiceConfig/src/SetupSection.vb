' Moves the setup fields between the form, the shared JSON settings and the background service's
' XML config. Load fills the text boxes from SharedSettings, picks the portal host from the
' password-file path, and asks the ServiceManager to locate the service files. SaveConfigAction
' validates the five fields and writes them to SharedSettings. When the ServiceManager then finds
' an existing config file, it copies the same values into that file's appSettings and restarts the
' service. Both methods call FindServiceFiles before reading GetConfigPath.
Imports Info_Rennevan_1
Imports System.Windows
Imports System.IO
Imports Info_Rennevan_1.Helpers.Machine
Imports Info_Rennevan_1.Helpers.Configuration
Imports Info_Rennevan_ServiceConfig.Service

Public Class SetupSection
    Implements IUIActions

    Private _localizationManager As Localization.LocalizationManager
    Private _configView As MainWindow
    ''' <summary>
    ''' Supplies the service config path, edits its settings and restarts the service.
    ''' </summary>
    Private _serviceManager As ServiceManager

    Public Sub New(localizationManager As Localization.LocalizationManager, configView As MainWindow, serviceManager As ServiceManager)
        _localizationManager = localizationManager
        _configView = configView
        _serviceManager = serviceManager
    End Sub

    ''' <summary>
    ''' An empty saved value leaves that text box as it was, so form defaults survive missing
    ''' settings.
    ''' </summary>
    Public Sub Load() Implements IUIActions.Load
        Try

            ' Load configuration from JSON file
            Dim settings As SharedSettings = SharedSettings.Load()

            ' Apply settings to UI elements if they exist
            If Not String.IsNullOrEmpty(settings.SelectedPath) Then
                _configView.SelectedPathTextBox.Text = settings.SelectedPath
            End If

            If Not String.IsNullOrEmpty(settings.MachineName) Then
                _configView.MachineNameTextBox.Text = settings.MachineName
            End If

            If Not String.IsNullOrEmpty(settings.PwdFilePath) Then
                _configView.PwdFileTextBox.Text = settings.PwdFilePath
                ' The host is picked by a keyword derived from the password-file path, and only
                ' when a path was saved.
                PortailVALVOBEXManager.SetHostByKeyword(VALVOBEXClientConfigManager.GetHostTypeFrom(settings.PwdFilePath))
            End If

            If Not String.IsNullOrEmpty(settings.LoggingInstructionPath) Then
                _configView.ListePrixTextBox.Text = settings.LoggingInstructionPath
            End If

            If Not String.IsNullOrEmpty(settings.DocumentsPath) Then
                _configView.DocumentsTxtBox.Text = settings.DocumentsPath
            End If
            ' Find service files
            _serviceManager.FindServiceFiles()

            ' The status text puts the JSON settings path into the localized template.
            _configView.StatusBarText.Text = String.Format(_localizationManager.GetString("ConfigurationLoadedFrom"), SharedSettings.GetConfigurationPath())
        Catch ex As Exception
            ' Any failure is logged and shown, and the status bar is set. Boxes filled before the
            ' failure keep their new values.
            ErrorLogger.ErrorLogger.LogError(ex, "InitializeConfiguration", Machine.MachineHelper.GetMachineNameForLogging())
            MessageBox.Show(String.Format(_localizationManager.GetString("ErrorLoadingConfigurationMsg"), ex.Message),
                           _localizationManager.GetString("Error"),
                           MessageBoxButton.OK,
                           MessageBoxImage.Error)

            _configView.StatusBarText.Text = _localizationManager.GetString("ErrorLoadingConfiguration")
        End Try

    End Sub

    ''' <summary>
    ''' On success the caller's isFolder is set to True and True is returned. A refused or failed
    ''' save shows its own message and returns False.
    ''' </summary>
    Public Function SaveConfigAction(ByRef isFolder As Boolean, ByRef sharedSettings As SharedSettings) As Boolean
        Try
            Dim validationErrors As New List(Of String)()
            ' The list is positional: selected path, logging instruction, documents, password
            ' file, machine name. validationErrors collects localization keys, not display text.
            Dim isValid As Boolean = ConfigurationValidation.CompleteConfigurationValidation(
                New List(Of String) From {
                _configView.SelectedPathTextBox.Text,
                _configView.ListePrixTextBox.Text,
                _configView.DocumentsTxtBox.Text,
                _configView.PwdFileTextBox.Text,
                _configView.MachineNameTextBox.Text
            },
                validationErrors
            )
            If Not isValid Then
                ' Shows one translated warning per error key, then refuses the save.
                For Each errors In validationErrors
                    MessageBox.Show(_localizationManager.GetString(errors),
                                    _localizationManager.GetString("ValidationError"),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Warning)
                Next
                Return False
            End If
            ' Validation can pass while still adding an entry. In that case one machine-name
            ' warning is shown and the save continues.
            If validationErrors.Count <> 0 Then
                MessageBox.Show(_localizationManager.GetString("MachineNameValidation2"),
                                _localizationManager.GetString("ValidationError"),
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
            End If
            ' The selected path is always treated as a folder
            isFolder = True

            ' Copy the form values into the shared settings
            SetSharedConfigElements(sharedSettings, isFolder)

            ' Save to JSON file
            sharedSettings.Save()

            ' Find service files
            _serviceManager.FindServiceFiles()

            ' Update XML configuration if necessary
            If Not String.IsNullOrEmpty(_serviceManager.GetConfigPath()) AndAlso File.Exists(_serviceManager.GetConfigPath()) Then
                ' The XML is updated only when the config path is non-empty and the file exists;
                ' otherwise the method returns True without restarting the service.
                Dim xmlDoc As New Xml.XmlDocument()
                xmlDoc.Load(_serviceManager.GetConfigPath())

                ' "//appSettings" matches the first such node anywhere in the file. When none
                ' exists, the file is saved back unchanged.
                Dim appSettingsNode As Xml.XmlNode = xmlDoc.SelectSingleNode("//appSettings")
                If appSettingsNode IsNot Nothing Then
                    _serviceManager.UpdateOrAddSetting(xmlDoc, appSettingsNode, "SelectedPath", _configView.SelectedPathTextBox.Text)
                    ' Boolean.ToString writes "True" here, because isFolder was just set.
                    _serviceManager.UpdateOrAddSetting(xmlDoc, appSettingsNode, "IsFolder", isFolder.ToString())
                    _serviceManager.UpdateOrAddSetting(xmlDoc, appSettingsNode, "MachineName", _configView.MachineNameTextBox.Text)
                    _serviceManager.UpdateOrAddSetting(xmlDoc, appSettingsNode, "PwdFilePath", _configView.PwdFileTextBox.Text)
                    _serviceManager.UpdateOrAddSetting(xmlDoc, appSettingsNode, "LoggingInstructionPath", _configView.ListePrixTextBox.Text)
                    _serviceManager.UpdateOrAddSetting(xmlDoc, appSettingsNode, "DocumentsPath", _configView.DocumentsTxtBox.Text)
                End If

                xmlDoc.Save(_serviceManager.GetConfigPath())

                Try
                    ' Only InvalidOperationException from the restart is caught here. Both files
                    ' are already written, so True is still returned. Any other exception falls to
                    ' the outer Catch and returns False.
                    _serviceManager.RestartAction(0)
                Catch ex As InvalidOperationException
                    ErrorLogger.ErrorLogger.LogError(ex, ex.Message, Machine.MachineHelper.GetMachineNameForLogging)
                    MessageBox.Show(String.Format(_localizationManager.GetString("ErrorStartingService"), _localizationManager.GetString("ServiceUnableToStartMsg")),
                                       _localizationManager.GetString("Error"),
                                       MessageBoxButton.OK,
                                       MessageBoxImage.Error)

                End Try
            End If
            Return True

        Catch ex As Exception
            ' Any failure before or during the writes ends here: it is logged, shown, and reported
            ' in the status bar.
            ErrorLogger.ErrorLogger.LogError(ex, "SaveConfig_Click", Machine.MachineHelper.GetMachineNameForLogging())
            MessageBox.Show(String.Format(_localizationManager.GetString("ErrorSavingConfiguration"), ex.Message),
                                   _localizationManager.GetString("Error"),
                                   MessageBoxButton.OK,
                                   MessageBoxImage.Error)
            _configView.StatusBarText.Text = _localizationManager.GetString("ErrorSavingConfigurationStatus")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each caption is re-read from the manager, so calling this after a language change updates
    ''' all six controls.
    ''' </summary>
    Public Sub LanguageChangeUpdate() Implements IUIActions.LanguageChangeUpdate
        _configView.FolderFileLabel.Content = GetLocalizedString("FolderFileToUpload")
        _configView.MachineNameLabel.Content = GetLocalizedString("MachineName")
        _configView.PwdFileLabel.Content = GetLocalizedString("PwdFile")
        _configView.ListePrixLabel.Content = GetLocalizedString("LoggingTitle")
        _configView.DocumentsLabel.Content = GetLocalizedString("DocumentsLabel")
        _configView.ConfigExpanderHeader.Text = GetLocalizedString("ConfigurationHeader")
    End Sub

    ''' <summary>
    ''' Copies the text boxes exactly as typed, with no trimming; an empty box stores an empty
    ''' string.
    ''' </summary>
    Private Sub SetSharedConfigElements(settings As SharedSettings, isFolder As Boolean)
        settings.SelectedPath = _configView.SelectedPathTextBox.Text
        settings.IsFolder = isFolder
        settings.MachineName = _configView.MachineNameTextBox.Text
        settings.PwdFilePath = _configView.PwdFileTextBox.Text
        settings.LoggingInstructionPath = _configView.ListePrixTextBox.Text
        settings.DocumentsPath = _configView.DocumentsTxtBox.Text
    End Sub

    Private Function GetLocalizedString(key As String) As String
        Return _localizationManager.GetString(key)
    End Function

    Public Sub Refresh() Implements IUIActions.Refresh
    End Sub

    Public Sub RefreshSubSection(uiSubSection As UISubSections) Implements IUIActions.RefreshSubSection
    End Sub
End Class
