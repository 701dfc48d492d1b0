' Keeps the language combo box and the localization manager in step in both directions.
' SyncLanguageComboboxSelection pushes the manager's current language into the combo box and
' raises a caller-owned flag while it does so. HandleComboBoxTriggerEvent receives that same flag
' from the selection handler, ignores the programmatic change, and applies only real picks through
' each item's Tag. LanguageChangeUpdate sets the group box, label and option captions.
Imports Info_Rennevan_1
Imports System.Windows
Imports System.Windows.Controls

Public Class LanguageSection
    Implements IUIActions

    Private _localizationManager As Localization.LocalizationManager
    Private _configView As MainWindow

    Public Sub New(localizationManager As Localization.LocalizationManager, configView As MainWindow)
        _localizationManager = localizationManager
        _configView = configView
    End Sub

    Public Sub LanguageChangeUpdate() Implements IUIActions.LanguageChangeUpdate
        _configView.LanguageGroupBox.Header = GetLocalizedString("LanguageHeader")
        _configView.LanguageLabel.Content = GetLocalizedString("Language")
        _configView.EnglishOption.Content = GetLocalizedString("LanguageEnglish")
        _configView.FrenchOption.Content = GetLocalizedString("LanguageFrench")
    End Sub

    Public Sub SyncLanguageComboboxSelection(ByRef isInitialized As Boolean)
        ' Only "en" maps to index 0; any other current language selects index 1.
        Dim langSelection = If(_localizationManager.GetCurrentLanguage() = "en", 0, 1)
        If _configView.LanguageComboBox.SelectedIndex <> langSelection Then
            ' Temporarily disable event handling
            ' by setting isInitialized.
            Dim wasInitialized = isInitialized
            ' Setting the flag True makes HandleComboBoxTriggerEvent skip the SelectionChanged
            ' raised by the assignment below. The parameter is ByRef so the caller's own flag
            ' changes, and Finally restores it even if the assignment throws.
            isInitialized = True
            Try
                ' Set the language selection
                _configView.LanguageComboBox.SelectedIndex = langSelection
            Finally
                ' Restore the original initialization state
                isInitialized = wasInitialized
            End Try
        End If

    End Sub

    ''' <summary>
    ''' A True flag means the change is ignored; only False applies the selected language.
    ''' </summary>
    Public Sub HandleComboBoxTriggerEvent(isInitialized As Boolean)
        If Not isInitialized Then
            Try
                ' Get selected language from combobox
                Dim selectedComboboxItem As ComboBoxItem = TryCast(_configView.LanguageComboBox.SelectedItem, ComboBoxItem)
                If selectedComboboxItem Is Nothing Then
                    ' If something unexpected happened
                    Return
                End If

                ' The item's Tag holds the language code handed to SetLanguage. The
                ' null-conditional returns Nothing for an item without a Tag.
                Dim selectedLanguage = selectedComboboxItem.Tag?.ToString()
                If String.IsNullOrEmpty(selectedLanguage) Then
                    ' If something unexpected happened
                    Return
                End If

                ' Set language
                _localizationManager.SetLanguage(selectedLanguage)

            Catch ex As Exception
                ' Errors from SetLanguage are logged and swallowed, and the combo box keeps the
                ' user's selection.
                ErrorLogger.ErrorLogger.LogError(ex, "LanguageComboBox_SelectionChanged", Machine.MachineHelper.GetMachineNameForLogging())
            End Try
        End If
    End Sub

    Private Function GetLocalizedString(key As String) As String
        Return _localizationManager.GetString(key)
    End Function

    Public Sub Refresh() Implements IUIActions.Refresh
    End Sub

    Public Sub Load() Implements IUIActions.Load
    End Sub

    Public Sub RefreshSubSection(uiSubSection As UISubSections) Implements IUIActions.RefreshSubSection
    End Sub
End Class
