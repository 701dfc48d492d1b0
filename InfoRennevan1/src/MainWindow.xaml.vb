Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Public Class mainWindow

    ' Track upload state to prevent concurrent uploads
    Private _isUploadingFlag As Integer = 0

    ''' <summary>
    ''' Marshals to the dispatcher when called from another thread, as the progress handler may be.
    ''' </summary>
    Private Sub UpdateStatus(ByVal message As String)
        If StatusText.Dispatcher.CheckAccess() Then
            StatusText.Text = message
        Else
            StatusText.Dispatcher.Invoke(Sub() StatusText.Text = message)
        End If
    End Sub

    ''' <summary>
    ''' Async Sub: exceptions are caught inside because one escaping here would surface on the
    ''' dispatcher, not to a caller.
    ''' </summary>
    Private Async Sub UploadButton_Click(sender As Object, e As RoutedEventArgs)
        ' Check if upload already in progress - prevent concurrent uploads
        If System.Threading.Interlocked.CompareExchange(_isUploadingFlag, 1, 0) <> 0 Then
            UpdateStatus("Upload already in progress, please wait...")
            Return
        End If
        
        ' Every early Return below still passes through Finally, which clears the flag and
        ' re-enables the button.
        Try
            UploadButton.IsEnabled = False
            UpdateStatus("Starting manual upload...")

            ' Settings are loaded on each click rather than kept in the window.
            Dim settings = SharedSettings.Load()
            Dim selectedPath = settings.SelectedPath
            Dim isFolder = settings.IsFolder
            Dim machineName = settings.MachineName
            Dim pwdFilePath = settings.PwdFilePath

            ' Validate configuration - no fallback to defaults
            If String.IsNullOrEmpty(selectedPath) OrElse
               String.IsNullOrEmpty(machineName) OrElse
               String.IsNullOrEmpty(pwdFilePath) Then
                UpdateStatus("Error: Configuration incomplete. Please configure SelectedPath, MachineName, and PwdFilePath using the service configuration tool.")
                Return
            End If

            ' Validate that files/folders exist
            If isFolder Then
                If Not Directory.Exists(selectedPath) Then
                    UpdateStatus($"Error: Selected folder does not exist: {selectedPath}")
                    Return
                End If
            Else
                If Not File.Exists(selectedPath) Then
                    UpdateStatus($"Error: Selected file does not exist: {selectedPath}")
                    Return
                End If
            End If

            If Not File.Exists(pwdFilePath) Then
                UpdateStatus($"Error: PWD file does not exist: {pwdFilePath}")
                Return
            End If

            ' Set the local PWD file path for FTPManager to use when reconnecting
            Info_Rennevan_1.FTP.FTPManager.SetLocalPwdFilePath(pwdFilePath)

            ' Extract client name from PWD file for GUID-based disconnect
            Dim clientName As String = VALVOBEXClientConfigManager.GetClientNameFromPwdFile(pwdFilePath)

            ' Build the remote path
            Dim relativeTarget As String = $"{REMOTE_HPR_FOLDER}/{machineName}"

            ' Create cancellation token for upload
            Dim cancelToken As New CancellationTokenSource()

            ' Create progress handler
            Dim progressHandler As Action(Of Integer) = Sub(percent) UpdateStatus($"Upload progress: {percent}%")

            Dim totalUploaded As Integer = 0

            If isFolder Then
                ' Upload folder - machine name is now explicit parameter, clientName for reconnection
                totalUploaded = Await Info_Rennevan_1.FTP.FTPManager.UploadFolder(selectedPath, relativeTarget, progressHandler, cancelToken.Token, machineName, clientName, Nothing, Nothing)
            Else
                ' Upload single file - no machine name needed for individual file uploads
                Await Info_Rennevan_1.FTP.FTPManager.UploadFile(selectedPath, relativeTarget, progressHandler, cancelToken.Token, False, "", "", "", "")
                ' The single-file call gives no count here, so one file is reported.
                totalUploaded = 1
            End If

            UpdateStatus($"Upload completed successfully! {totalUploaded} file(s) uploaded.")

        Catch ex As Exception
            UpdateStatus($"Error during upload: {ex.Message}")
        Finally
            ' Always reset the flag and re-enable button
            System.Threading.Interlocked.Exchange(_isUploadingFlag, 0)
            UploadButton.IsEnabled = True
        End Try
    End Sub

End Class
