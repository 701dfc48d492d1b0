Imports System.Reflection
Imports System.Resources

Namespace Localization
    Public Class LocalizationManager
        ' Singleton instance for managing application localization and culture settings
        Private Shared _instance As LocalizationManager
        Private _resourceManager As ResourceManager

        ''' <summary>
        ''' Created on first access and then reused for the rest of the process.
        ''' </summary>
        Public Shared ReadOnly Property Instance As LocalizationManager
            Get
                If _instance Is Nothing Then
                    _instance = New LocalizationManager()
                End If
                Return _instance
            End Get
        End Property

        Public Event LanguageChanged As EventHandler

        Private Sub New()
            _resourceManager = New ResourceManager("Info_Rennevan_ServiceConfig.Resources",
                Assembly.GetExecutingAssembly())
        End Sub

        ''' <summary>
        ''' LanguageChanged is raised only when the requested culture is applied; the English
        ''' fallback raises no event.
        ''' </summary>
        Public Sub SetLanguage(languageCode As String)
            Try
                ' The CultureInfo constructor throws for an unknown culture name, which sends
                ' control to the English fallback.
                Dim culture = New Globalization.CultureInfo(languageCode)
                ' Both cultures are set on the calling thread only.
                Threading.Thread.CurrentThread.CurrentUICulture = culture
                Threading.Thread.CurrentThread.CurrentCulture = culture

                RaiseEvent LanguageChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                ' Fallback to English if language is not supported
                Dim englishCulture = New Globalization.CultureInfo("en")
                Threading.Thread.CurrentThread.CurrentUICulture = englishCulture
                Threading.Thread.CurrentThread.CurrentCulture = englishCulture
            End Try
        End Sub

        Public Function GetCurrentLanguage() As String
            ' Gives the two-letter code, e.g. "en" for "en-US".
            Return Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName
        End Function

        Public Function GetString(key As String) As String
            Try
                ' An absent key, for which the lookup gives Nothing, and a lookup that throws, e.g.
                ' when no resource set can be found, both give the key itself.
                Return If(_resourceManager.GetString(key, Threading.Thread.CurrentThread.CurrentUICulture), key)
            Catch ex As Exception
                ' Fallback to key if translation is not found
                Return key
            End Try
        End Function
    End Class
End Namespace
