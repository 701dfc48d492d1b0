' Strips user input down to allowed ASCII characters for machine names and numeric-style fields,
' and tests whether a name is made only of letters and digits.
Imports System.Text
Imports System.Windows.Controls

Namespace Helpers
    Public Class InputSanitizer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' FormD splits an accented letter into a base letter plus a combining mark, and the mark
        ''' is dropped, so "Poste Été #2" becomes "PosteEte2". Only ASCII letters, digits, '-', '.'
        ''' and '_' are kept.
        ''' </summary>
        Public Shared Function SanitizeMachineName(input As String) As String
            If String.IsNullOrEmpty(input) Then Return String.Empty

            Dim normalized = input.Normalize(NormalizationForm.FormD)
            Dim result As New StringBuilder()
            For Each c As Char In normalized
                If (c >= "A"c AndAlso c <= "Z"c) OrElse
                   (c >= "a"c AndAlso c <= "z"c) OrElse
                   (c >= "0"c AndAlso c <= "9"c) OrElse
                   (c = "-"c OrElse c = "."c OrElse c = "_"c) Then
                    result.Append(c)
                End If
            Next

            Return result.ToString()
        End Function

        ''' <summary>
        ''' Keeps digits and ASCII letters, plus '-' only when it is the very first character. For
        ''' example, "-12.5" gives "-125" and "5-3" gives "53".
        ''' </summary>
        Public Shared Function SanitizeNumericInputs(ByVal input As String) As String
            If String.IsNullOrEmpty(input) Then Return String.Empty

            Dim normalized = input.Normalize(NormalizationForm.FormD)
            Dim result As New StringBuilder()
            Dim index As Integer = 0
            For Each c As Char In normalized
                If index = 0 AndAlso c = "-"c Then
                    result.Append(c)
                ElseIf (c >= "0"c AndAlso c <= "9"c) OrElse
                     (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) Then
                    result.Append(c)
                End If
                index += 1
            Next

            Return result.ToString()
        End Function

        ''' <summary>
        ''' Stricter than SanitizeMachineName, because '-', '.' and '_' fail here; a sanitized
        ''' "PC-01" is therefore not valid. Accented characters are not normalized first, so they
        ''' fail too.
        ''' </summary>
        Public Shared Function IsValidMachineName(ByVal machineName As String) As Boolean
            If String.IsNullOrEmpty(machineName) Then Return False
            For Each c As Char In machineName
                If Not ((c >= "A"c AndAlso c <= "Z"c) OrElse
                    (c >= "a"c AndAlso c <= "z"c) OrElse
                    (c >= "0"c AndAlso c <= "9"c)) Then
                    Return False
                End If
            Next

            Return True
        End Function

    End Class
End Namespace
