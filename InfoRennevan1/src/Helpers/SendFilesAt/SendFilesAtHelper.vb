Namespace Helpers.SendFilesAt
    ''' <summary>
    ''' Provides helper methods for verifying, resolving for sending and managing shared settings for sending
    ''' files.
    ''' </summary>
    Public Class SendFilesAtHelper

#Region "File Types"

        ''' <summary>
        ''' File extension for PDF files.
        ''' </summary>
        Public Const PDF_FILE_EXTENSION As String = ".pdf"

        ''' <summary>
        ''' Represents the file extension for APT files. APT files are specialized documents
        ''' used to log instructions within the application for internal communication.
        ''' </summary>
        Public Const APT_FILE_EXTENSION As String = ".apt"

#End Region

#Region "Methods"

        ''' <summary>
        ''' Determines the target folder path based on the file type and shared settings.
        ''' </summary>
        ''' <param name="sharedSettings">The configuration settings object.</param>
        ''' <param name="fileName">The name of the file being processed.</param>
        ''' <returns>The target folder path.</returns>
        Public Shared Function SetFolderToSendTo(sharedSettings As SharedSettings, fileName As String) As String
            Dim targetFolder As String = ""

            Dim fileExtension = GetFileExtension(fileName)

            If fileExtension.Equals(PDF_FILE_EXTENSION, StringComparison.OrdinalIgnoreCase) Then
                targetFolder = $"{sharedSettings.DocumentsPath}"
            ElseIf fileExtension.Equals(APT_FILE_EXTENSION, StringComparison.OrdinalIgnoreCase) Then
                targetFolder = $"{sharedSettings.LoggingInstructionPath}"
            End If

            Return targetFolder
        End Function


        ''' <summary>
        ''' Retrieves the file extension for the specified file name.
        ''' </summary>
        ''' <param name="fileName">The name of the file whose extension is to be retrieved.</param>
        ''' <returns>
        ''' A string containing the file extension, including the leading dot.
        ''' </returns>
        Private Shared Function GetFileExtension(fileName As String) As String
            Return System.IO.Path.GetExtension(fileName)
        End Function

#End Region
    End Class
End Namespace
