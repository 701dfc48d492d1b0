' Reads the machine name from the shared settings file, and returns an empty string when the name
' is blank or loading throws.
Namespace Helpers.Machine
    Public Class MachineHelper

        Public Shared Function GetMachineNameForLogging() As String

            Try
                Dim currentSharedSettings = SharedSettings.Load()
                If Not String.IsNullOrWhiteSpace(currentSharedSettings.MachineName) Then
                    Return currentSharedSettings.MachineName
                End If
            Catch ex As Exception
            End Try

            Return String.Empty

        End Function
    End Class
End Namespace
