' Checks the configured folders, the password file and the machine name before an upload, a
' price-list download or a full settings check, and reports each failure as a short code string.
' The public checks call private validators that share one ByRef issueDetected string. Each
' validator writes a code into that string only when it reports a problem and returns False. The
' three folder validators all use ConfigFolderValidationLogic, which gives one code for a blank
' path and another for a folder that does not exist. Callers get the codes back through a ByRef
' list.
Imports System.IO
Imports Info_Rennevan_1.FileValidation

Namespace Helpers.Configuration
    Public Class ConfigurationValidation

        ''' <summary>
        ''' Each folder has two codes: an unset code for a blank path and a not-found code for a
        ''' missing directory.
        ''' </summary>
        Private Const VOLUME_AND_CALIBRATION_FOLDER_NOT_FOUND As String = "FolderVolumeNotFound"
        Private Const VOLUME_AND_CALIBRATION_FOLDER_UNSET As String = "UnsetVolumeAndCalibrationFolder"
        Private Const LOGGING_INSTRUCTION_NOT_FOUND As String = "FolderLoggingInstructionNotFound"
        Private Const LOGGING_INSTRUCTION_FOLDER_UNSET As String = "UnsetLoggingInstructionFolder"
        Private Const DOCUMENTS_FOLDER_NOT_FOUND As String = "FolderDocumentsNotFound"
        Private Const DOCUMENTS_FOLDER_UNSET As String = "UnsetDocumentsFolder"
        Private Const PWD_FILE_UNCONFIGURED As String = "PleaseSelectPwdFile"
        Private Const PWD_FILE_NOT_FOUND As String = "PwdFileNotFound"
        ''' <summary>
        ''' MACHINE_NAME_ISSUE_1 means nothing valid remains after sanitizing. MACHINE_NAME_ISSUE_2
        ''' means sanitizing changed the name but the name is still accepted.
        ''' </summary>
        Private Const MACHINE_NAME_ISSUE_1 As String = "MachineNameValidation1"
        Private Const MACHINE_NAME_ISSUE_2 As String = "MachineNameValidation2"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' All three strings must be non-empty. The selected path must exist as a directory when
        ''' isFolder is True, or as a file otherwise, and the password file must exist.
        ''' Whitespace-only strings pass the first test but then fail the existence checks. The
        ''' machine name is only tested for emptiness here; its characters are not sanitized.
        ''' </summary>
        Public Shared Function ConfigurationForUploadIsSet(selectedPath As String,
                                                    isFolder As Boolean,
                                                    machineName As String,
                                                    pwdFilePath As String) As Boolean
            If String.IsNullOrEmpty(selectedPath) OrElse
                String.IsNullOrEmpty(machineName) OrElse
                String.IsNullOrEmpty(pwdFilePath) Then
                Return False
            End If

            If isFolder Then
                If Not Directory.Exists(selectedPath) Then
                    Return False
                End If
            Else
                If Not File.Exists(selectedPath) Then
                    Return False
                End If
            End If

            ' Validate PWD file
            If Not File.Exists(pwdFilePath) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Checks the logging folder, the documents folder, the password file and the machine name,
        ''' in that order, and stops at the first failure. For the two folders only the not-found
        ''' code is added to issuesDetected, so an unset folder returns False with nothing added.
        ''' Password failures always add their code, and a machine-name failure adds nothing. The
        ''' volume folder is not checked here.
        ''' </summary>
        Public Shared Function IsSetForDownloadingListePrix(ByVal LoggingConfig As String,
                                                            ByVal PwdConfig As String,
                                                            ByVal machineName As String,
                                                            ByVal document As String,
                                                            ByRef issuesDetected As List(Of String)) As Boolean

            ' Every validator below shares this string and writes it only when it reports a
            ' problem. MachineNameValidation also writes the rename code when it succeeds.
            Dim issueDetected As String = ""
            If Not LoggingConfigurationValidation(LoggingConfig, issueDetected) Then
                If issueDetected.Equals(LOGGING_INSTRUCTION_NOT_FOUND) Then
                    issuesDetected.Add(issueDetected)
                End If
                Return False
            End If

            If Not DocumentsValidation(document, issueDetected) Then
                If issueDetected.Equals(DOCUMENTS_FOLDER_NOT_FOUND) Then
                    issuesDetected.Add(issueDetected)
                End If
                Return False
            End If

            If Not PwdValidation(PwdConfig, issueDetected) Then
                issuesDetected.Add(issueDetected)
                Return False
            ElseIf Not MachineNameValidation(machineName, issueDetected) Then
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Runs all five checks without stopping, so issuesDetected collects every problem in check
        ''' order. entries must hold at least five items, in the order volume, logging, documents,
        ''' password file, machine name. With fewer items, ElementAt throws
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Public Shared Function CompleteConfigurationValidation(ByVal entries As List(Of String),
                                                               ByRef issuesDetected As List(Of String)) As Boolean

            Dim issueDetected As String = ""
            Dim volumeAndCalibration = entries.ElementAt(0)
            Dim loggingInstructionFolder = entries.ElementAt(1)
            Dim documents = entries.ElementAt(2)
            Dim pwdFile = entries.ElementAt(3)
            Dim machineName = entries.ElementAt(4)

            If Not VolumeValidation(volumeAndCalibration, issueDetected) Then
                issuesDetected.Add(issueDetected)
            End If

            If Not LoggingConfigurationValidation(loggingInstructionFolder, issueDetected) Then
                issuesDetected.Add(issueDetected)
            End If

            If Not DocumentsValidation(documents, issueDetected) Then
                issuesDetected.Add(issueDetected)
            End If

            If Not PwdValidation(pwdFile, issueDetected) Then
                issuesDetected.Add(issueDetected)
            End If

            ' The ElseIf branch covers a name that passed but was altered by sanitizing, and adds
            ' the rename code as a soft issue. Only MachineNameValidation ever writes
            ' MACHINE_NAME_ISSUE_2, so a code left over from an earlier check cannot match this
            ' test.
            If Not MachineNameValidation(machineName, issueDetected) Then
                issuesDetected.Add(issueDetected)
            ElseIf issueDetected.Equals(MACHINE_NAME_ISSUE_2) Then
                machineName = InputSanitizer.SanitizeMachineName(machineName)
                issuesDetected.Add(issueDetected)
            End If

            ' The result is True when no issue was found, or when the first issue in the list is
            ' the rename code. If the list is empty on entry, that only happens when the rename is
            ' the sole issue, because it is always added last. Any items already in the list on
            ' entry also count.
            If issuesDetected.Count > 0 Then
                Return issuesDetected.ElementAt(0).Equals(MACHINE_NAME_ISSUE_2)
            End If

            Return True
        End Function

        Private Shared Function VolumeValidation(ByVal path As String, ByRef issueDetected As String) As Boolean
            Return ConfigFolderValidationLogic(path,
                                               VOLUME_AND_CALIBRATION_FOLDER_UNSET,
                                               VOLUME_AND_CALIBRATION_FOLDER_NOT_FOUND,
                                               issueDetected)
        End Function

        Private Shared Function LoggingConfigurationValidation(ByVal path As String, ByRef issueDetected As String) As Boolean
            Return ConfigFolderValidationLogic(path,
                                               LOGGING_INSTRUCTION_FOLDER_UNSET,
                                               LOGGING_INSTRUCTION_NOT_FOUND,
                                               issueDetected)
        End Function

        Private Shared Function DocumentsValidation(ByVal path As String, ByRef issueDetected As String) As Boolean
            Return ConfigFolderValidationLogic(path,
                                               DOCUMENTS_FOLDER_UNSET,
                                               DOCUMENTS_FOLDER_NOT_FOUND,
                                               issueDetected)
        End Function

        ''' <summary>
        ''' A blank or whitespace-only path gives PWD_FILE_UNCONFIGURED and a missing file
        ''' PWD_FILE_NOT_FOUND. Any other failure code comes from FilesValidation.ValidatePwdFileContent.
        ''' </summary>
        Private Shared Function PwdValidation(ByVal path As String, ByRef issueDetected As String) As Boolean
            Dim errorKeyWord As String = String.Empty
            If String.IsNullOrWhiteSpace(path) Then
                issueDetected = PWD_FILE_UNCONFIGURED
                Return False
            ElseIf Not File.Exists(path) Then
                issueDetected = PWD_FILE_NOT_FOUND
                Return False
            ElseIf Not FilesValidation.ValidatePwdFileContent(path, errorKeyWord) Then
                issueDetected = errorKeyWord
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Sanitizes name and fails with MACHINE_NAME_ISSUE_1 when nothing remains, which covers
        ''' Nothing, an empty string and input such as "  ##". Otherwise it passes. If the cleaned
        ''' text differs, for example "My PC" becoming "MyPC", it also sets MACHINE_NAME_ISSUE_2 as
        ''' a warning.
        ''' </summary>
        Private Shared Function MachineNameValidation(ByVal name As String, ByRef issueDetected As String) As Boolean
            Dim machineName As String = InputSanitizer.SanitizeMachineName(name)
            If String.IsNullOrWhiteSpace(machineName) Then
                issueDetected = MACHINE_NAME_ISSUE_1
                Return False
            End If

            ' name cannot be Nothing here, because a Nothing name sanitizes to empty and has
            ' already returned above.
            If Not name.Equals(machineName) Then
                issueDetected = MACHINE_NAME_ISSUE_2
            End If

            Return True
        End Function

        ''' <summary>
        ''' errorKeyWord is the code for a blank or whitespace path, and errorKeyWord2 is the code
        ''' for a path that is not an existing directory. A path to an existing file therefore fails
        ''' as not found.
        ''' </summary>
        Private Shared Function ConfigFolderValidationLogic(ByVal path As String,
                                                            ByVal errorKeyWord As String,
                                                            ByVal errorKeyWord2 As String,
                                                            ByRef issueDetected As String) As Boolean
            If String.IsNullOrWhiteSpace(path) Then
                issueDetected = errorKeyWord
                Return False
            End If

            If Not Directory.Exists(path) Then
                issueDetected = errorKeyWord2
                Return False
            End If

            Return True
        End Function

    End Class
End Namespace
