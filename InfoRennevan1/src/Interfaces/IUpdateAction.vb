' Implementations write a value into a TextBlock, optionally translating it through the given
' lookup.
Imports System.Windows.Controls

Namespace Interfaces
    Public Interface IUpdateAction
        Sub ResolveContext(value As String, element As TextBlock, Optional resourceLanguageInvoke As Func(Of String, String) = Nothing)
    End Interface
End Namespace
