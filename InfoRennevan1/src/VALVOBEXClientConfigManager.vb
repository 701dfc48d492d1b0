' Finds a password file through the PortailVALVOBEXLastPWD user setting and reads values from
' fixed line positions in it. The sixth line gives a client name, and the letters after the last
' dot of the third line give a host type. When the setting is blank, the content getters fall back
' to SharedSettings.Load().PwdFilePath, but GetLocalPwdFile does not. Each public lookup returns
' Nothing instead of throwing when the path is blank, the file is absent or parsing fails.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class VALVOBEXClientConfigManager
    Private Sub New()
    End Sub

    Public Shared Function GetLocalPwdFile() As FileInfo

        ' Only the user setting is read here, so a path set only in SharedSettings gives Nothing.
        Dim pwdFilePath As String = My.Settings.PortailVALVOBEXLastPWD
        If Not String.IsNullOrWhiteSpace(pwdFilePath) AndAlso File.Exists(pwdFilePath) Then
            Return New FileInfo(pwdFilePath)
        End If
        Return Nothing
    End Function

    Public Shared Function GetLocalPwdFileContent() As String
        Dim pwdFilePath As String = My.Settings.PortailVALVOBEXLastPWD
        If String.IsNullOrWhiteSpace(pwdFilePath) Then
            pwdFilePath = SharedSettings.Load().PwdFilePath
        End If
        If Not String.IsNullOrWhiteSpace(pwdFilePath) AndAlso File.Exists(pwdFilePath) Then
            Return File.ReadAllText(pwdFilePath, Encoding.UTF8)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same lookup and read as GetLocalPwdFileContent and returns the text unsplit.
    ''' </summary>
    Public Shared Function GetLocalPwdFileContentMultiline() As String
        Dim pwdFilePath As String = My.Settings.PortailVALVOBEXLastPWD
        If String.IsNullOrWhiteSpace(pwdFilePath) Then
            pwdFilePath = SharedSettings.Load().PwdFilePath
        End If
        If Not String.IsNullOrWhiteSpace(pwdFilePath) AndAlso File.Exists(pwdFilePath) Then
            Return File.ReadAllText(pwdFilePath, Encoding.UTF8)
        End If
        Return Nothing
    End Function

    Public Shared Function GetClientNameFromPwdFile() As String
        Try
            Dim pwdFileContent As String = GetLocalPwdFileContent()
            If String.IsNullOrWhiteSpace(pwdFileContent) Then
                Return Nothing
            End If
            Return GetClientNameFromPwdFileContent(pwdFileContent)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetClientNameFromPwdFile(pwdFilePath As String) As String
        Try
            ' Si le chemin passé est vide ou le fichier introuvable, on renvoie Nothing 
            If String.IsNullOrWhiteSpace(pwdFilePath) OrElse Not File.Exists(pwdFilePath) Then
                Return Nothing
            End If
            Dim content = File.ReadAllText(pwdFilePath, Encoding.UTF8)
            Return GetClientNameFromPwdFileContent(content)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetHostTypeFrom(pwdFilePath As String) As String
        Try
            ' Si le chemin passé est vide ou le fichier introuvable, on renvoie Nothing 
            If String.IsNullOrWhiteSpace(pwdFilePath) OrElse Not File.Exists(pwdFilePath) Then
                Return Nothing
            End If
            Dim content = File.ReadAllText(pwdFilePath, Encoding.UTF8)
            Return GetHostTypeOfClient(content)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function GetHostTypeOfClient(pwdFileContent As String) As String
        Try
            ' Splitting on CR first handles CRLF and CR-only files. In a CRLF file the later lines
            ' keep a leading LF, which Trim removes. A single element means there was no CR, so LF
            ' is tried instead.
            Dim lignes = pwdFileContent.Split(ControlChars.Cr)
            If lignes.Length = 1 Then lignes = pwdFileContent.Split(ControlChars.Lf)
            Dim sftpUrl As String
            ' Six or more lines are required even though only the third is read. Otherwise sftpUrl
            ' stays Nothing and Regex.Match throws, which the Catch turns into Nothing.
            If lignes.Length > 5 AndAlso Not String.IsNullOrWhiteSpace(lignes(2)) Then
                sftpUrl = lignes(2).Trim()
            End If
            ' Takes the last run of characters without a dot at the end of the line, so "a.b.xy9"
            ' gives "xy9", and keeping letters only then gives "xy". A value that ends in a dot
            ' does not match.
            Dim match = Regex.Match(sftpUrl, "[^.]+$")
            If match.Success Then
                Return Regex.Replace(match.Value, "[^A-Za-z]", "")
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function GetClientNameFromPwdFileContent(pwdFileContent As String) As String
        Try
            Dim lignes = pwdFileContent.Split(ControlChars.Cr)
            If lignes.Length = 1 Then lignes = pwdFileContent.Split(ControlChars.Lf)
            ' Index 5 is the sixth line, so a blank sixth line or a shorter file gives Nothing.
            If lignes.Length > 5 AndAlso Not String.IsNullOrWhiteSpace(lignes(5)) Then
                Return lignes(5).Trim()
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
