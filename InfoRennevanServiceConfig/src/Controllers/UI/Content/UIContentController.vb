' Facade over the main window's UI sections. It owns one object per section and routes the
' window's calls to them. The constructor builds each section from the shared localization manager
' and window; the language section is taken from the caller, and only the setup section also
' receives the service manager. Refresh and language-change calls fan out to several sections,
' while each action handler delegates to the one section that owns that action. The asynchronous
' handlers are awaited, so their exceptions reach the caller.
Imports System.Threading.Tasks
Imports GSFLicense
Imports SectionCategory = Info_Rennevan_1.SectionCategory
Imports Info_Rennevan_ServiceConfig.Localization
Imports Info_Rennevan_ServiceConfig.Service

Namespace Controllers.UI.Content
Public Class UIContentController

    Private _serviceStatusSection As ServiceStatus
    Private _transferSection As TransferSection
    Private _setupSection As SetupSection
    Private _helpSection As HelpSection
    Private _languageSection As LanguageSection
    Private _serviceManagementSection As ServiceManagementSection
    Private _recentLogSection As RecentLogSection
    Private _statusBarSection As StatusBarSection
    Private _systemTrayMenuSection As SystemTrayMenuSection

    ''' <summary>
    ''' The language section is the caller's instance, not a new one, so both sides share its state.
    ''' The service actions get a ServiceManager per call instead of one stored here.
    ''' </summary>
    Public Sub New(localizationManager As LocalizationManager, configView As MainWindow, serviceManager As ServiceManager, initializationFlag As Boolean, languageSection As LanguageSection)
        _serviceStatusSection = New ServiceStatus(localizationManager, configView)
        _transferSection = New TransferSection(localizationManager, configView)
        _setupSection = New SetupSection(localizationManager, configView, serviceManager)
        _helpSection = New HelpSection(localizationManager, configView)
        _languageSection = languageSection
        _serviceManagementSection = New ServiceManagementSection(localizationManager, configView)
        _recentLogSection = New RecentLogSection(localizationManager, configView)
        _statusBarSection = New StatusBarSection(localizationManager, configView)
        _systemTrayMenuSection = New SystemTrayMenuSection(localizationManager)
    End Sub

    ''' <summary>
    ''' Exposes the notify icon owned by the tray section, so the caller uses the same icon
    ''' instance.
    ''' </summary>
    Public Function GetSystemTrayNotificationIcon() As System.Windows.Forms.NotifyIcon
        Return _systemTrayMenuSection.GetNotifyIcon()
    End Function

    ''' <summary>
    ''' The tray section is loaded before the three handlers are attached to its show item, exit
    ''' item and double-click.
    ''' </summary>
    Public Sub LoadSystemTray(eShowMenuItem As EventHandler, eExitMenuItem As EventHandler, eDoubleClick As EventHandler)
        _systemTrayMenuSection.Load()
        _systemTrayMenuSection.SetSystemTray(eShowMenuItem, eExitMenuItem, eDoubleClick)
    End Sub

    Public Sub LoadConfigurationData()
        _setupSection.Load()
    End Sub

    Public Sub LoadRecentLogs()
        _recentLogSection.Load()
    End Sub

    ''' <summary>
    ''' Refreshes the same two sections as RefreshFullSectionBy with All, and no others.
    ''' </summary>
    Public Sub RefreshPage()
        _serviceStatusSection.Refresh()
        _transferSection.Refresh()
    End Sub

    Public Sub UpdateManualSendState(value As Boolean)
        _transferSection.UpdateManualSendBtnState(value)
    End Sub

    ''' <summary>
    ''' Only the status and transfer sections can be refreshed this way; All refreshes both.
    ''' </summary>
    Public Sub RefreshFullSectionBy(section As SectionCategory.InterfaceSection)
        ' Any other enum value matches no case, so the call does nothing.
        Select Case section
            Case SectionCategory.InterfaceSection.serviceStatus
                _serviceStatusSection.Refresh()
            Case SectionCategory.InterfaceSection.transfer
                _transferSection.Refresh()
            Case SectionCategory.InterfaceSection.All
                _serviceStatusSection.Refresh()
                _transferSection.Refresh()
        End Select
    End Sub

    ''' <summary>
    ''' The status or the transfer section, or both for All, get the sub-section; each refreshes
    ''' only the sub-sections it knows.
    ''' </summary>
    Public Sub RefreshBy(section As SectionCategory.InterfaceSection, subSection As Info_Rennevan_1.UISubSections)
        ' As in RefreshFullSectionBy, a section value outside these three cases is silently
        ' ignored.
        Select Case section
            Case SectionCategory.InterfaceSection.serviceStatus
                _serviceStatusSection.RefreshSubSection(subSection)
            Case SectionCategory.InterfaceSection.transfer
                _transferSection.RefreshSubSection(subSection)
            Case SectionCategory.InterfaceSection.All
                _serviceStatusSection.RefreshSubSection(subSection)
                _transferSection.RefreshSubSection(subSection)
        End Select
    End Sub

    ''' <summary>
    ''' Every section receives the update, including the shared language section. The tray section
    ''' is guarded against Nothing before its update.
    ''' </summary>
    Public Sub LanguageChangedUpdate()
        _serviceStatusSection.LanguageChangeUpdate()
        _transferSection.LanguageChangeUpdate()
        _setupSection.LanguageChangeUpdate()
        _helpSection.LanguageChangeUpdate()
        _languageSection.LanguageChangeUpdate()
        _serviceManagementSection.LanguageChangeUpdate()
        _recentLogSection.LanguageChangeUpdate()
        _statusBarSection.LanguageChangeUpdate()
        If _systemTrayMenuSection IsNot Nothing Then _systemTrayMenuSection.LanguageChangeUpdate()
    End Sub

    ''' <summary>
    ''' Both arguments are passed ByRef to the setup section, so any value it assigns reaches the
    ''' caller. Returns whether the settings were saved.
    ''' </summary>
    Public Function HandleConfigurationSave(ByRef isFolder As Boolean, ByRef sharedSettings As SharedSettings) As Boolean
        Return _setupSection.SaveConfigAction(isFolder, sharedSettings)
    End Function

    Public Sub HandleServiceStart(serviceManager As ServiceManager)
        _serviceStatusSection.ServiceStartAction(serviceManager)
    End Sub

    Public Sub HandleServiceInstall(serviceManager As ServiceManager)
        _serviceStatusSection.InstallServiceAction(serviceManager)
    End Sub

    Public Sub HandleServiceUninstall(serviceManager As ServiceManager)
        _serviceStatusSection.UninstallServiceAction(serviceManager)
    End Sub

    Public Sub HandleSplashtopStart()
        _helpSection.SplashtopStartAction()
    End Sub

    Public Sub HandleAboutPageActivation(licenseManager As LicenseManager)
        _helpSection.AboutPageDisplayAction(licenseManager)
    End Sub

    ''' <summary>
    ''' Awaiting lets failures from the transfer section's upload surface at the caller's await.
    ''' </summary>
    Public Async Function HandleManualUploadStart(licenseManager As LicenseManager) As Task
        Await _transferSection.ManualUploadAction(licenseManager)
    End Function

    Public Async Function HandleDownloadListePrix(licenseManager As LicenseManager) As Task
        Await _transferSection.DownloadListePrixAction(licenseManager)
    End Function

End Class
End Namespace
