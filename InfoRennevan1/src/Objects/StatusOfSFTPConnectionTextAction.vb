' Shows or hides a status label: an empty value collapses it, and any other value is looked up and
' displayed.
Imports Info_Rennevan_1.Interfaces
Imports System.Windows
Imports System.Windows.Controls

Namespace Objects
    Public Class StatusOfSFTPConnectionTextAction
        Implements IUpdateAction

        Public Sub ResolveContext(value As String, element As TextBlock, Optional resourceLanguageInvoke As Func(Of String, String) = Nothing) Implements IUpdateAction.ResolveContext
            ' The old text stays while collapsed and is overwritten when the next non-empty value
            ' arrives.
            If value.Equals("") Then
                element.Visibility = Visibility.Collapsed
            Else
                If element.Visibility = Visibility.Collapsed Then
                    element.Visibility = Visibility.Visible
                End If

                ' The value is treated as a resource key, so resourceLanguageInvoke must be
                ' supplied for every non-empty value.
                element.Text = resourceLanguageInvoke.Invoke(value)
            End If
        End Sub
    End Class
End Namespace
