' Fills the five setup text boxes and the caller's isFolder flag from the shared JSON settings,
' the same way SetupSection.Load does. Here the controls are passed in, and there is no
' service-file lookup and no status text.
Imports Info_Rennevan_1
Imports System.Windows.Controls

Namespace UI.Helpers
Public Class ConfigurationHelper
        ''' <summary>
        ''' Initializes the configuration from the shared settings file.
        ''' </summary>
        Public Shared Sub InitializeConfiguration(SelectedPathTextBox As TextBox, ByRef isFolder As Boolean, MachineNameTextBox As TextBox, PwdFileTextBox As TextBox, ListePrixTextBox As TextBox, DocumentsTxtBox As TextBox)
            ' Any failure is swallowed with no log or message. Boxes filled before the failure
            ' keep their values, and the rest stay unchanged.
            Try
                ' Load configuration from JSON file
                Dim settings As SharedSettings = SharedSettings.Load()

                ' Apply settings to UI elements if they exist
                If Not String.IsNullOrEmpty(settings.SelectedPath) Then
                    SelectedPathTextBox.Text = settings.SelectedPath
                End If

                ' isFolder is assigned unconditionally, unlike the text fields, which change only
                ' for non-empty saved values.
                isFolder = settings.IsFolder

                If Not String.IsNullOrEmpty(settings.MachineName) Then
                    MachineNameTextBox.Text = settings.MachineName
                End If

                If Not String.IsNullOrEmpty(settings.PwdFilePath) Then
                    PwdFileTextBox.Text = settings.PwdFilePath
                    ' Selects the portal host from the password-file path, as SetupSection.Load
                    ' does.
                    PortailVALVOBEXManager.SetHostByKeyword(VALVOBEXClientConfigManager.GetHostTypeFrom(settings.PwdFilePath))
                End If

                If Not String.IsNullOrEmpty(settings.LoggingInstructionPath) Then
                    ListePrixTextBox.Text = settings.LoggingInstructionPath
                End If

                If Not String.IsNullOrEmpty(settings.DocumentsPath) Then
                    DocumentsTxtBox.Text = settings.DocumentsPath
                End If

            Catch ex As Exception

            End Try
        End Sub
    End Class
End Namespace
