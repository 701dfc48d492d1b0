' Reports SFTP connection progress to two caller-supplied callbacks, one for progress and one for
' status text, with one method per stage. Each stage method sends a fixed percentage and a status
' code string. The percentages rise 15, 75, 85, 100 for connecting, connected, opening the remote
' folder and ready, but nothing enforces that order of calls.
Imports Renci.SshNet

Namespace Helpers.Connection
    Public Class FtpConnectionHelper

        Private _progressChanged As Action(Of Integer)
        Private _statusTextHandler As Action(Of String)
        ''' <summary>
        ''' Stays True unless the constructor received a Nothing callback. When it is False, every
        ''' stage method does nothing.
        ''' </summary>
        Private helperIsSet As Boolean = True

        ' Constants for progress phases
        Private Const STARTING_VALUE As Integer = 0
        Private Const CONNECTING_TO_SFTP_SERVER_VALUE As Integer = 15
        Private Const SERVER_IDENTIFICATION_RECEIVED As Integer = 25
        Private Const HOST_KEY_RECEIVED As Integer = 45
        Private Const CONNECTED_TO_SFTP_SERVER_VALUE As Integer = 75
        Private Const OPENING_REMOTE_FOLDER_VALUE As Integer = 85
        Private Const SFTP_CONNECTION_READY_VALUE As Integer = 100

        Public Sub New(ByVal sftpClient As SftpClient, ByVal progressChanged As Action(Of Integer), ByVal statusTextHandler As Action(Of String))
            ' If either callback is Nothing, both fields stay Nothing and the helper disables
            ' itself instead of failing on a later Invoke.
            If progressChanged Is Nothing Or statusTextHandler Is Nothing Then
                helperIsSet = False
                Return
            End If
            _progressChanged = progressChanged
            _statusTextHandler = statusTextHandler
        End Sub

        Public Sub SFTP_ConnectingAction()
            If helperIsSet Then
                _progressChanged.Invoke(CONNECTING_TO_SFTP_SERVER_VALUE)
                _statusTextHandler.Invoke("ConnectingToSFTP")
            End If
        End Sub

        Public Sub SFTP_ConnectedAction()
            If helperIsSet Then
                _progressChanged.Invoke(CONNECTED_TO_SFTP_SERVER_VALUE)
                _statusTextHandler.Invoke("ConnectedToSFTP")
            End If
        End Sub

        Public Sub SFTP_ConnectionReadyAction()
            If helperIsSet Then
                _progressChanged.Invoke(SFTP_CONNECTION_READY_VALUE)
                _statusTextHandler.Invoke("ConnectionSFTPReady")
            End If
        End Sub

        Public Sub OpeningRemoteFolderAction()
            If helperIsSet Then
                _progressChanged.Invoke(OPENING_REMOTE_FOLDER_VALUE)
                _statusTextHandler.Invoke("OpeningRemoteFolder")
            End If
        End Sub

    End Class
End Namespace
