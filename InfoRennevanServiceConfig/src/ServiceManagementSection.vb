' Sets the service-management group box, button and note captions in the current language. The
' other interface members are empty.
Imports Info_Rennevan_1
Imports System.Windows

Public Class ServiceManagementSection
    Implements IUIActions

    Private _localizationManager As Localization.LocalizationManager
    Private _configView As MainWindow


    Public Sub New(localizationManager As Localization.LocalizationManager, configView As MainWindow)
        _localizationManager = localizationManager
        _configView = configView

    End Sub

    Public Sub Load() Implements IUIActions.Load
    End Sub

    ''' <summary>
    ''' Each text is read fresh from the manager, so calling this after a language change updates
    ''' all five controls.
    ''' </summary>
    Public Sub LanguageChangeUpdate() Implements IUIActions.LanguageChangeUpdate
        'Service Management
        _configView.ServiceManagementGroupBox.Header = GetLocalizedString("ServiceManagementHeader")
        _configView.SaveConfigButton.Content = GetLocalizedString("SaveConfiguration")
        _configView.InstallServiceButton.Content = GetLocalizedString("InstallService")
        _configView.UninstallServiceButton.Content = GetLocalizedString("UninstallService")
        _configView.InstallUninstallNote.Text = GetLocalizedString("InstallUninstallNote")
    End Sub

    ''' <summary>
    ''' A thin wrapper around the shared localization lookup.
    ''' </summary>
    Private Function GetLocalizedString(key As String) As String
        Return _localizationManager.GetString(key)
    End Function

    Public Sub Refresh() Implements IUIActions.Refresh
    End Sub

    Public Sub RefreshSubSection(uiSubSection As UISubSections) Implements IUIActions.RefreshSubSection
    End Sub
End Class
