Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Info_Rennevan_1.Interfaces

Namespace Helpers
    ''' <summary>
    ''' Provides utility methods for updating UI elements in a thread-safe manner.
    ''' </summary>
    Public Class ViewElementsUpdates

        ''' <summary>
        ''' Updates a progress bar's value in a thread-safe way.
        ''' </summary>
        ''' <param name="element">The progress bar element.</param>
        ''' <returns>An action that updates the progress bar's value.</returns>
        Public Shared Function SetProgressBarEventUpdate(element As ProgressBar) As Action(Of Integer)
            Return Sub(percent As Integer)
                       ' Clamp percent between 0 and 100 for safety
                       Dim clamped = Math.Max(0, Math.Min(100, percent))
                       Dim updateAction As Action = Sub() element.Value = clamped

                       If element.Dispatcher.CheckAccess() Then
                           updateAction.Invoke()
                       Else
                           element.Dispatcher.InvokeAsync(updateAction, DispatcherPriority.Render)
                       End If
                   End Sub
        End Function

        ''' <summary>
        ''' Updates a TextBlock element's resource key in a thread-safe manner using the provided
        ''' <see cref="IUpdateAction"/> implementation.
        ''' This allows for dynamic text updates in bound UI elements in a thread-safe way, 
        ''' based on the current language resource key.
        ''' </summary>
        ''' <param name="element">The TextBlock element to update.</param>
        ''' <param name="context">The <see cref="IUpdateAction"/> implementation to invoke on the UI thread.</param>
        ''' <param name="resourceLanguageInvoke">Optional func that contains the resource language.</param>
        ''' <returns>An action that updates the text property of the specified TextBlock element based on the resource key.</returns>
        Public Shared Function TextUpdate(element As TextBlock, context As IUpdateAction, Optional resourceLanguageInvoke As Func(Of String, String) = Nothing) As Action(Of String)
            Return Sub(resourceKey As String)
                       ' Makes an element visible.
                       ' Sets the Visibility property of the text block to Visible only if it is currently collapsed.
                       ' This ensures that the text block becomes visible in the UI if it was previously hidden.
                       ' Invoke runs it at once on the UI thread and marshals it there from any other thread.
                       element.Dispatcher.Invoke(Sub() TextVisibilitySwitch(element))

                       ' Dispatches to UI thread via context
                       context.ResolveContext(resourceKey, element, resourceLanguageInvoke)
                   End Sub
        End Function

        ''' <summary>
        ''' Updates a TextBlock element's resource key in a thread-safe manner, using the provided <see cref="IUpdateAction"/> implementation,
        ''' WITHOUT changing the visibility. Intended for bound UI elements, enabling dynamic text updates based on the current language resource key.
        ''' </summary>
        ''' <param name="element">The TextBlock element to update.</param>
        ''' <param name="context">The <see cref="IUpdateAction"/> implementation to invoke on the UI thread.</param>
        ''' <param name="resourceLanguageInvoke">Optional func that contains the resource language.</param>
        ''' <returns>An action that updates the text property of the specified TextBlock element based on the resource key.</returns>
        Public Shared Function TextUpdateNoSwitch(element As TextBlock, context As IUpdateAction, Optional resourceLanguageInvoke As Func(Of String, String) = Nothing) As Action(Of String)
            Return Sub(resourceKey As String)
                       ' Dispatches to UI thread via context
                       context.ResolveContext(resourceKey, element, resourceLanguageInvoke)
                   End Sub
        End Function

        ''' <summary>
        ''' Thread-safe update for inform the user.
        ''' </summary>
        ''' <param name="resourceLanguageInvoke">Func that provides the text in the language asked by the user.</param>
        ''' <returns>The update action</returns>
        Public Shared Function InformUserUpdate(resourceLanguageInvoke As Func(Of String, String)) As Action(Of String, String, MessageBoxButton, MessageBoxImage, String)
            Return Sub(message As String, title As String, boxBtn As MessageBoxButton, boxImg As MessageBoxImage, extra As String)
                       Dim resolvedMessage = resourceLanguageInvoke.Invoke(message)
                       Dim resolvedTitle = resourceLanguageInvoke.Invoke(title)

                       If extra.Length > 0 Then
                           resolvedMessage = $"{resolvedMessage}: {extra}"
                       End If

                       MessageBox.Show(
                        resolvedMessage,
                        resolvedTitle,
                        boxBtn,
                        boxImg)
                   End Sub
        End Function

        ''' <summary>
        ''' Makes an element visible.
        ''' Sets the Visibility property of the text block to Visible only if it is currently collapsed.
        ''' This ensures that the text block becomes visible in the UI if it was previously hidden.
        ''' </summary>
        Private Shared Sub TextVisibilitySwitch(element As TextBlock)
            If element.Visibility = Visibility.Collapsed Then
                element.Visibility = Visibility.Visible
            End If
        End Sub
    End Class
End Namespace
