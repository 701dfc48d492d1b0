' Persists application-wide settings as indented JSON in a fixed file under the common application
' data folder. Load and Save each rebuild the path through GetSharedConfigPath, which creates the
' folder on first use. Load does not throw for a missing, empty or unreadable file; it returns
' defaults and logs any read error. Save wraps any failure in a new exception for the caller.
Imports Info_Rennevan_1.ErrorLogger
Imports Newtonsoft.Json
Imports System.IO

Public Class SharedSettings
    Public Property SelectedPath As String
    Public Property IsFolder As Boolean
    Public Property MachineName As String
    Public Property PwdFilePath As String
    Public Property SplashtopPath As String
    Public Property LoggingInstructionPath As String
    Public Property DocumentsPath As String
    ''' <summary>
    ''' Json.NET fills an already constructed object, so these initial values survive when the file
    ''' lacks the property, and the dates then stay at Date.MinValue.
    ''' </summary>
    Public Property Language As String = ""
    Public Property ServiceMode As String = "Auto"
    Public Property LastVolumeAndConfigFileSentAt As Date
    Public Property LastLoggingInstructionReceivedAt As Date
    Public Property LastDocumentsReceivedAt As Date

    Private Shared ReadOnly SharedConfigFileName As String = "Info-Rennevan-Shared.config.json"

    Private Shared Function GetSharedConfigPath() As String
        Dim sharedFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VALVOBEX", "Info-Rennevan")
        If Not Directory.Exists(sharedFolder) Then
            Directory.CreateDirectory(sharedFolder)
        End If
        Return Path.Combine(sharedFolder, SharedConfigFileName)
    End Function

    Public Shared Function Load() As SharedSettings
        Try
            Dim configPath As String = GetSharedConfigPath()

            If File.Exists(configPath) Then
                Dim json As String = File.ReadAllText(configPath)
                ' An empty file or a JSON null deserializes to Nothing, which gives the defaults too.
                Return If(JsonConvert.DeserializeObject(Of SharedSettings)(json), New SharedSettings())
            End If
        Catch ex As Exception
            ErrorLogger.LogError(ex, "SharedSettings Load", "")
        End Try

        Return New SharedSettings()
    End Function

    ''' <summary>
    ''' Writes every public property and replaces the whole file, so saving a fresh instance over an
    ''' existing file resets every unset field to its default.
    ''' </summary>
    Public Sub Save()
        Try
            Dim configPath As String = GetSharedConfigPath()
            Dim json As String = JsonConvert.SerializeObject(Me, Formatting.Indented)
            File.WriteAllText(configPath, json)
        Catch ex As Exception
            Throw New Exception($"Failed to save shared settings: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Also creates the folder if it is missing, through GetSharedConfigPath.
    ''' </summary>
    Public Shared Function GetConfigurationPath() As String
        Return GetSharedConfigPath()
    End Function
End Class
