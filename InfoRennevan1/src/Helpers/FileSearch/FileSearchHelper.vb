' Finds the files and timestamps used to tell when something was last sent or logged. It returns
' the newest matching file in a folder, the bracketed timestamp on the last line of a log, and a
' per-client, per-machine upload history file. Client and machine names are cleaned with
' InputSanitizer.SanitizeMachineName before the history file name is built.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Helpers.FileSearch
    Public Class FileSearchHelper

        ''' <summary>
        ''' Filter entries are compared with FileInfo.Extension, which includes the dot, so pass
        ''' values such as ".csv". Matching ignores case, and only the top level of the folder is
        ''' searched. Returns DateTime.MinValue when no file matches.
        ''' </summary>
        Public Shared Function GetMostRecentFileInFolder(ByVal folderPath As String, ByVal filter As String()) As DateTime

            Dim folderInfo As DirectoryInfo = New DirectoryInfo(folderPath)
            Dim recentFile As FileInfo = (folderInfo.GetFiles().
                Where(Function(f) filter.Contains(f.Extension, StringComparer.OrdinalIgnoreCase)).
                OrderByDescending(Function(f) f.LastWriteTime).
                FirstOrDefault)

            If recentFile Is Nothing Then
                Return DateTime.MinValue
            End If

            Return recentFile.LastWriteTime
        End Function

        ''' <summary>
        ''' With no declared return type, this returns Object. It gives a DateTime parsed from the
        ''' first bracketed group on the last line, in the form "[yyyy-MM-dd HH:mm:ss] ...", or
        ''' Nothing when there are no brackets. Bracket text in any other format makes ParseExact
        ''' throw FormatException.
        ''' </summary>
        Public Shared Function GetDateFromLastLogFile(ByVal filePath As String)
            Dim lastLine As String = GetLastEntryInTextFile(filePath)
            Dim lineMatch As Match = Regex.Match(lastLine, "\[(.*?)\]")
            If lineMatch.Success Then
                Dim dateTimeString As String = lineMatch.Groups(1).Value
                Dim parsedDate As DateTime = DateTime.ParseExact(dateTimeString, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                Return parsedDate
            End If

            Return Nothing
        End Function

        Public Shared Function GetPathCurrentMachineLogFile(ByVal clientName As String, ByVal machineName As String, ByVal pathToHistoricFileSent As String) As String
            Dim currentMachineFileSent As FileInfo = GetCurrentMachineLogFile(clientName, machineName, pathToHistoricFileSent)
            If currentMachineFileSent Is Nothing Then Return Nothing
            Return currentMachineFileSent.FullName
        End Function

        Public Shared Function GetCurrentMachineLogFile(ByVal clientName As String, ByVal machineName As String, ByVal pathToHistoricFileSent As String) As FileInfo
            Dim cleanClientName As String = InputSanitizer.SanitizeMachineName(clientName)
            Dim cleanMachineName As String = InputSanitizer.SanitizeMachineName(machineName)
            ' For example, client "Client 1" and machine "PC-01" give
            ' "Client1_PC-01_uploaded_files.txt".
            Dim fileName As String = $"{cleanClientName}_{cleanMachineName}_uploaded_files.txt"
            Dim formerMachineFileSent As String = Path.Combine(pathToHistoricFileSent, fileName)
            If File.Exists(formerMachineFileSent) Then
                Return New FileInfo(formerMachineFileSent)
            End If
            Return Nothing
        End Function

        Public Shared Function GetLastEntryInTextFile(ByVal filePath As String) As String
            ' Streams through the whole file to reach the last line. An empty file gives Nothing.
            Return File.ReadLines(filePath, System.Text.Encoding.UTF8).LastOrDefault()
        End Function
    End Class
End Namespace
