' Ties a machine's ID and name to a file name; all three values are set only in the constructor
' and read back through the getters.
Namespace Objects.Machine
    Public Class MachineInfoBasedOnFileAssociation
        Private MachineID As String
        Private MachineName As String
        Private NameOfFile As String

        ''' <summary>
        ''' Arguments are not checked, so null or empty values are stored and returned as given.
        ''' </summary>
        Public Sub New(id As String, name As String, fileName As String)
            MachineID = id
            MachineName = name
            NameOfFile = fileName
        End Sub

        Public Function GetMachineID() As String
            Return MachineID
        End Function

        Public Function GetMachineName() As String
            Return MachineName
        End Function

        Public Function GetFileName() As String
            Return NameOfFile
        End Function
    End Class
End Namespace
