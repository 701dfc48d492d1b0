' Shows the ten newest Application event log entries from the background service's event source in
' the log text box, and sets the recent-logs captions. Load filters the log by the source
' constant, orders the entries newest first, and writes each one as a timestamped line followed by
' a blank line. An empty result or a failure shows a localized message instead.
Imports Info_Rennevan_1
Imports System.Windows
Imports System.Diagnostics
Imports System.Text

Public Class RecentLogSection
    Implements IUIActions

    ''' <summary>
    ''' Must equal the event source name the service writes under; any mismatch makes Load show the
    ''' no-entries text.
    ''' </summary>
    Private Const SERVICE_NAME As String = "InfoRennevanBackgroundService"
    Private _localizationManager As Localization.LocalizationManager
    Private _configView As MainWindow

    Public Sub New(localizationManager As Localization.LocalizationManager, configView As MainWindow)
        _localizationManager = localizationManager
        _configView = configView
    End Sub

    Public Sub Load() Implements IUIActions.Load
        Try
            ' Read the Application event log and keep only this service's entries
            Using appLog As New EventLog("Application")
                ' Cast enumerates the whole log before filtering, so cost grows with log size.
                ' Ordering before Take(10) is what makes these the newest ten.
                Dim entries = appLog.Entries.Cast(Of EventLogEntry)() _
                    .Where(Function(e) e.Source = SERVICE_NAME) _
                    .OrderByDescending(Function(e) e.TimeGenerated) _
                    .Take(10) _
                    .ToList()

                If entries.Any() Then
                    Dim sb As New StringBuilder()

                    For Each entry In entries
                        ' The timestamp uses a 24-hour year-month-day format, followed by the
                        ' entry text.
                        sb.AppendLine($"[{entry.TimeGenerated:yyyy-MM-dd HH:mm:ss}] {entry.Message}")
                        sb.AppendLine()
                    Next

                    _configView.LogTextBox.Text = sb.ToString()
                Else
                    _configView.LogTextBox.Text = GetLocalizedString("NoLogEntriesFound")
                End If
            End Using
        Catch ex As Exception
            ' Failures are logged with an empty machine name, and ex.Message fills the first
            ' placeholder of the localized error template.
            ErrorLogger.ErrorLogger.LogError(ex, "LoadRecentLogs", "")
            _configView.LogTextBox.Text = String.Format(GetLocalizedString("ErrorLoadingLogs"), ex.Message)
        End Try
    End Sub

    Public Sub LanguageChangeUpdate() Implements IUIActions.LanguageChangeUpdate
        ' Recent Logs
        _configView.RecentLogsGroupBox.Header = GetLocalizedString("RecentLogsHeader")
        _configView.ViewLogsButton.Content = GetLocalizedString("ViewEventLogs")

    End Sub

    Public Sub Refresh() Implements IUIActions.Refresh
    End Sub

    Public Sub RefreshSubSection(uiSubSection As UISubSections) Implements IUIActions.RefreshSubSection
    End Sub

    Private Function GetLocalizedString(key As String) As String
        Return _localizationManager.GetString(key)
    End Function
End Class
