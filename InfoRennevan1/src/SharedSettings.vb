' Holds the settings shared by the app's parts in one indented JSON file under the common
' application data folder. Load builds an instance from that file or falls back to defaults. Save
' writes every public property back and overwrites the file.
Imports System.IO
Imports Newtonsoft.Json
Imports Info_Rennevan_1.ErrorLogger

Public Class SharedSettings
    Private Shared ReadOnly SharedConfigFileName As String = "Info-Rennevan-Shared.config.json"

    ' Information Paths
    Public Property SelectedPath As String
    Public Property IsFolder As Boolean
    Public Property MachineName As String
    Public Property PwdFilePath As String
    Public Property SplashtopPath As String
    Public Property LoggingInstructionPath As String
    Public Property DocumentsPath As String

    ' Language
    Public Property Language As String = ""

    ' Folder Watcher Services Setting
    Public Property ServiceMode As String = "Auto"

    ' File Sending
    Public Property LastVolumeAndConfigFileSentAt As DateTime

    ' Logging Instructions Watcher
    Public Property LastLoggingInstructionReceivedAt As DateTime

    ' Document Watcher
    Public Property LastDocumentsReceivedAt As DateTime

    ''' <summary>
    ''' Creates the folder when it is missing, so even GetConfigurationPath has that side effect.
    ''' </summary>
    Private Shared Function GetSharedConfigPath() As String
        ' Store shared config in "C:\ProgramData\VALVOBEX\Info-Rennevan" folder
        Dim commonAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim sharedFolder = Path.Combine(commonAppData, "VALVOBEX", "Info-Rennevan")

        If Not Directory.Exists(sharedFolder) Then
            Directory.CreateDirectory(sharedFolder)
        End If

        Return Path.Combine(sharedFolder, SharedConfigFileName)
    End Function

    ''' <summary>
    ''' A missing file gives defaults, and read or parse errors are logged and also give defaults,
    ''' so callers cannot tell a broken file from a missing one. Properties absent from the JSON
    ''' keep their initial values: ServiceMode stays "Auto" and the dates stay DateTime.MinValue.
    ''' </summary>
    Public Shared Function Load() As SharedSettings
        Try
            Dim configPath = GetSharedConfigPath()
            If File.Exists(configPath) Then
                Dim json = File.ReadAllText(configPath)
                ' An empty file or a JSON null deserializes to Nothing, which gives the defaults too.
                Return If(JsonConvert.DeserializeObject(Of SharedSettings)(json), New SharedSettings())
            End If
        Catch ex As Exception
            ErrorLogger.ErrorLogger.LogError(ex, "SharedSettings Load", "")
        End Try

        Return New SharedSettings()
    End Function

    ''' <summary>
    ''' Unlike Load, Save rethrows failures, wrapped with the original exception as the inner
    ''' exception.
    ''' </summary>
    Public Sub Save()
        Try
            Dim configPath = GetSharedConfigPath()
            Dim settings = JsonConvert.SerializeObject(Me, Formatting.Indented)
            File.WriteAllText(configPath, settings)
        Catch ex As Exception
            Throw New Exception($"Failed to save shared settings: {ex.Message}", ex)
        End Try
    End Sub

    Public Shared Function GetConfigurationPath() As String
        Return GetSharedConfigPath()
    End Function
End Class
