Imports Info_Rennevan_1.Interfaces
Imports System.Windows.Controls
Imports System.Text.RegularExpressions

Namespace Objects
    Public Class ProgressTextAction
        Implements IUpdateAction

        Public Sub ResolveContext(value As String, element As TextBlock, Optional resourceLanguageInvoke As Func(Of String, String) = Nothing) Implements IUpdateAction.ResolveContext
            ' These two keys replace the whole text with a looked-up string, so resourceLanguageInvoke must
            ' be supplied.
            If value.Equals("DownloadMachineFiles") Or value.Equals("Validations") Then
                element.Text = resourceLanguageInvoke.Invoke(value)
                Exit Sub
            End If

            Dim currentText = element.Text
            Dim pattern = "\d+/\d+"  ' Regex pattern to match progress values

            ' Every "n/m" match is replaced, so "Files 3/10" with "4/10" gives "Files 4/10";
            ' otherwise the value is appended.
            If Regex.IsMatch(currentText, pattern) Then
                ' Replace the progress value in the text
                element.Text = Regex.Replace(currentText, pattern, value)
            Else
                ' Append the value if the progress pattern isn't found
                element.Text &= $" {value}"
            End If
        End Sub
    End Class
End Namespace
