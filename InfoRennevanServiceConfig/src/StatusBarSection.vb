Imports Info_Rennevan_1
Imports Info_Rennevan_ServiceConfig.Localization

''' <summary>
''' Only reacts to language changes; Load, Refresh and RefreshSubSection do nothing.
''' </summary>
Public Class StatusBarSection
    Implements IUIActions
    Dim _localizationManager As LocalizationManager
    ' Direct MainWindow reference for UI CONSTRUCTION. Can be Helpful for SubUI components like SystemTrayMenuSection that need direct access to the MainWindow components. 
    Dim _configView As MainWindow
    Public Sub New(localizationManager As LocalizationManager, configView As MainWindow)
        _localizationManager = localizationManager
        _configView = configView
    End Sub

    Public Sub Load() Implements IUIActions.Load
    End Sub
    Public Sub LanguageChangeUpdate() Implements IUIActions.LanguageChangeUpdate
        ' Any text other than Ready, in either language, is replaced by the configuration-loaded
        ' message. An error left in the status bar by ServiceStatus.Refresh is therefore
        ' overwritten on a language change.
        If _configView.StatusBarText.Text = "Ready" Or
            _configView.StatusBarText.Text = "Prêt" Then
            _configView.StatusBarText.Text = GetLocalizedString("Ready")
        Else
            _configView.StatusBarText.Text = String.Format(GetLocalizedString("ConfigurationLoadedFrom"), SharedSettings.GetConfigurationPath())
        End If
    End Sub
    Public Sub Refresh() Implements IUIActions.Refresh
    End Sub

    Public Sub RefreshSubSection(uiSubSection As UISubSections) Implements IUIActions.RefreshSubSection
    End Sub

    ' Helper method for localized strings
    Private Function GetLocalizedString(key As String) As String
        Return _localizationManager.GetString(key)
    End Function
End Class
