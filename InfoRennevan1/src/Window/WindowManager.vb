Namespace Window
Public Class WindowManager

    ''' <summary>
    ''' Builds a window title with the application version (Major.Minor.Build only)
    ''' </summary>
    ''' <param name="windowTitle">The base title text for the window</param>
    ''' <returns>Formatted window title string with version</returns>
    Public Shared Function BuildWindowTitle(windowTitle As String) As String
        Try
            Dim executingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim assemblyName As System.Reflection.AssemblyName = executingAssembly.GetName
            Dim version As Version = assemblyName.Version

            ' A fixed v1.0.0 is shown when there is no version or when reading it throws.
            If version Is Nothing Then
                Return $"{windowTitle} - v1.0.0"
            Else
                ' Show only Major.Minor.Build (omit revision)
                Dim versionString As String = $"{version.Major}.{version.Minor}.{version.Build}"
                Return $"{windowTitle} - v{versionString}"
            End If
        Catch ex As Exception
            Return $"{windowTitle} - v1.0.0"
        End Try
    End Function
End Class
End Namespace
