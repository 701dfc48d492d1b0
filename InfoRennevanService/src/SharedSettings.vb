' Keeps one set of settings in a JSON file under the machine-wide common application data folder,
' so every account, SYSTEM included, reads the same file. Load reads it or falls back to defaults,
' and Save serializes every public property back to it.
Imports Newtonsoft.Json
Imports System.IO

Public Class SharedSettings
    Public Property SelectedPath As String
    Public Property IsFolder As Boolean
    Public Property MachineName As String
    Public Property PwdFilePath As String
    Public Property SplashtopPath As String
    ''' <summary>
    ''' When the file lacks this value or is missing, it stays Date.MinValue.
    ''' </summary>
    Public Property LastVolumeAndConfigFileSentAt As Date

    Private Shared ReadOnly SharedConfigFileName As String = "Info-Rennevan-Shared.config.json"

    ''' <summary>
    ''' Creates the folder when it is absent, so Load and Save never need to check for it.
    ''' </summary>
    Private Shared Function GetSharedConfigPath() As String
        ' The background service runs as SYSTEM, so user-specific config paths are unavailable when it saves settings on startup.
        Dim commonDataFolder As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "VALVOBEX",
            "Info-Rennevan")

        If Not Directory.Exists(commonDataFolder) Then
            Directory.CreateDirectory(commonDataFolder)
        End If

        Return Path.Combine(commonDataFolder, SharedConfigFileName)
    End Function

    Public Shared Function Load() As SharedSettings
        Try
            Dim path As String = GetSharedConfigPath()
            If File.Exists(path) Then
                Dim json As String = File.ReadAllText(path)
                Return JsonConvert.DeserializeObject(Of SharedSettings)(json)
            End If
        Catch ex As Exception
            ' Read or parse failures are only logged as warnings. Control then falls through to
            ' defaults, so a corrupt file reads as empty and the next Save overwrites it.
            EventLog.WriteEntry("InfoRennevanBackgroundService", $"Failed to load shared settings: {ex.Message}", EventLogEntryType.Warning)
        End Try

        Return New SharedSettings()
    End Function

    Public Sub Save()
        Try
            Dim path As String = GetSharedConfigPath()
            Dim json As String = JsonConvert.SerializeObject(Me, Formatting.Indented)
            File.WriteAllText(path, json)
        Catch ex As Exception
            EventLog.WriteEntry("InfoRennevanBackgroundService", $"Failed to save shared settings: {ex.Message}", EventLogEntryType.Error)
            ' Unlike Load, Save rethrows after logging, so callers see the failure.
            Throw
        End Try
    End Sub
End Class
