' Rewrites a label's value part while keeping its title before the first colon.
Imports Info_Rennevan_1.Interfaces
Imports System.Windows.Controls

Namespace Objects
    Public Class LastLoggedFileTextAction
        Implements IUpdateAction

        Public Sub ResolveContext(value As String, element As TextBlock, Optional resourceLanguageInvoke As Func(Of String, String) = Nothing) Implements IUpdateAction.ResolveContext
            ' Only text before the first colon survives, e.g. "Last file: a.txt" with value
            ' "b.txt" becomes "Last file: b.txt"; text without a colon is kept whole as the title.
            Dim title = element.Text.Split(":"c)(0)

            element.Text = $"{title}: {value}"
        End Sub
    End Class
End Namespace
