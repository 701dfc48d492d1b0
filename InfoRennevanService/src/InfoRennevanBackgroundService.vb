' Runs as a Windows service that watches a configured folder tree and uploads new files over FTP
' once each has waited out a per-file cooldown. A newly created file, or every file inside a newly
' created folder, gets its own one-shot timer; when it elapses the path moves into a ready set and
' the debounce timer starts PerformUpload at once. PerformUpload checks the licence, reads
' settings with app-config fallbacks, uploads the ready files and, on failure, arms a retry timer
' that calls PerformUpload again. All timers, both collections and the upload flag are shared
' between thread-pool callbacks and guarded by _timerLock. OnStart sets up the licence and the
' retry interval before the watcher, so uploads it triggers find both ready.
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports System.Configuration
Imports System.Drawing
Imports Info_Rennevan_1.FTP
Imports System.Diagnostics
Imports Info_Rennevan_1

Public Class InfoRennevanBackgroundService
    Inherits ServiceBase

    Private _fileWatcher As FileSystemWatcher
    Private _debounceTimer As Timer
    Private _retryTimer As Timer
    ''' <summary>
    ''' Cooldown each detected file waits before it counts as ready (60000 ms = 60 s); the debounce
    ''' timer itself then fires with no delay.
    ''' </summary>
    Private ReadOnly _debounceDelayMs As Integer = 60000 ' 60 seconds
    ''' <summary>
    ''' Retry delay in minutes, overridable from app config; the default 5 becomes 5 * 60 * 1000 =
    ''' 300000 ms in ScheduleRetryIfNeeded.
    ''' </summary>
    Private _retryInterval As Integer = 5 ' 5 minutes
    ''' <summary>
    ''' Tested and set under _timerLock in PerformUpload, so a timer callback that arrives during an
    ''' upload is skipped.
    ''' </summary>
    Private _isUploading As Boolean = False
    ''' <summary>
    ''' Starts True so that no retry timer is armed until an attempt has failed.
    ''' </summary>
    Private _lastUploadSucceeded As Boolean = True
    Private _amountFilesUploaded As Integer = 0
    ''' <summary>
    ''' Set first in OnStop; every callback checks it and returns early, so no new work starts while
    ''' the timers are being disposed.
    ''' </summary>
    Private _stopping As Boolean = False
    ''' <summary>
    ''' One one-shot cooldown timer per path still waiting; keys ignore case, so one path reported
    ''' with different casing gets a single timer.
    ''' </summary>
    Private ReadOnly _pendingFileCooldownTimers As New Dictionary(Of String, Timer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Paths whose cooldown has elapsed; they leave the set only after a successful batch or when
    ''' found missing or outside the root.
    ''' </summary>
    Private ReadOnly _readyFilesForUpload As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly licenceManager As GSFLicense.LicenseManager = GSFLicense.LicenseManager.Instance("infotete")
    ''' <summary>
    ''' Guards the timers, both collections and _isUploading across watcher, timer and upload
    ''' threads.
    ''' </summary>
    Private ReadOnly _timerLock As New Object()

    Public Sub New()
        MyBase.New()
        Me.ServiceName = "InfoRennevanBackgroundService"
        Me.CanStop = True
        Me.CanPauseAndContinue = False
        Me.AutoLog = True
    End Sub

    ''' <summary>
    ''' Rethrowing after logging makes the service control manager see a failed start instead of a
    ''' service running without a watcher.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            LogMessage("Service starting...")
            IntializeGSFLicenseInfos()
            LoadConfiguration()
            InitializeFileWatcher()
            LogMessage("Service started.")
        Catch ex As Exception
            LogMessage($"Error starting service: {ex.Message}")
            ErrorLogger.ErrorLogger.LogError(ex, "Service OnStart", "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The watcher is shut off before the timers, so no Created event can queue a new cooldown
    ''' timer that would outlive the cleanup below.
    ''' </summary>
    Protected Overrides Sub OnStop()
        _stopping = True
        Try
            LogMessage("Service stopping...")
            If _fileWatcher IsNot Nothing Then
                _fileWatcher.EnableRaisingEvents = False
                _fileWatcher.Dispose()
                _fileWatcher = Nothing
            End If

            ' Disposal runs under the same lock as StartCooldownForFile and ScheduleRetryIfNeeded,
            ' so neither can add a timer halfway through the cleanup.
            SyncLock _timerLock
                If _debounceTimer IsNot Nothing Then
                    _debounceTimer.Dispose()
                    _debounceTimer = Nothing
                End If

                If _retryTimer IsNot Nothing Then
                    _retryTimer.Dispose()
                    _retryTimer = Nothing
                End If

                For Each t In _pendingFileCooldownTimers.Values
                    t.Dispose()
                Next
                _pendingFileCooldownTimers.Clear()
                _readyFilesForUpload.Clear()
            End SyncLock
            LogMessage("Service stopped")
        Catch ex As Exception
            LogMessage($"Error stopping service: {ex.Message}")
            ErrorLogger.ErrorLogger.LogError(ex, "Service OnStop", "")
        End Try
    End Sub

    ''' <summary>
    ''' A missing setting keeps the default of 5; TryParse writes 0 on bad text, which the check
    ''' below resets, e.g. "abc" gives 0 then 5, "-3" gives 5, "10" stays 10.
    ''' </summary>
    Private Sub LoadConfiguration()
        Try
            Dim retryInterval = ConfigurationManager.AppSettings("RetryIntervalMinutes")
            If Not String.IsNullOrEmpty(retryInterval) Then
                Integer.TryParse(retryInterval, _retryInterval)
            End If

            If _retryInterval < 1 Then
                _retryInterval = 5
            End If
        Catch ex As Exception
            LogMessage($"Error loading configuration: {ex.Message}")
            ErrorLogger.ErrorLogger.LogError(ex, "Service LoadConfiguration", "")
        End Try
    End Sub

    ''' <summary>
    ''' The path from shared settings wins over app config; if neither names an existing folder, no
    ''' debounce timer is created, so TriggerDebouncedUpload does nothing and no upload runs.
    ''' </summary>
    Private Sub InitializeFileWatcher()
        If _fileWatcher IsNot Nothing Then
            _fileWatcher.EnableRaisingEvents = False
            _fileWatcher.Dispose()
            _fileWatcher = Nothing
        End If

        Dim selectedPath = SharedSettings.Load().SelectedPath
        If String.IsNullOrEmpty(selectedPath) Then
            selectedPath = ConfigurationManager.AppSettings("SelectedPath")
        End If

        If String.IsNullOrEmpty(selectedPath) OrElse Not Directory.Exists(selectedPath) Then
            LogMessage("Selected path not configured or does not exist. File watcher not started.")
            Return
        End If

        ' Created disarmed (infinite due time and period); it only fires when
        ' TriggerDebouncedUpload sets its due time to 0.
        _debounceTimer = New Timer(AddressOf PerformUpload, Nothing, Timeout.Infinite, Timeout.Infinite)
        _fileWatcher = New FileSystemWatcher(selectedPath)
        ' Only name changes are watched and only Created is handled, so edits to an existing file
        ' never queue it again.
        _fileWatcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName
        _fileWatcher.IncludeSubdirectories = True
        AddHandler _fileWatcher.Created, AddressOf OnFileOrFolderDetected
        _fileWatcher.EnableRaisingEvents = True
        LogMessage($"File watcher started on: {selectedPath} (including subfolders)")
        ' Files already present at start go through the same cooldown; a file also reported by the
        ' watcher in the meantime is not queued twice, as StartCooldownForFile ignores known
        ' paths.
        QueueExistingFilesForUpload(selectedPath)
    End Sub

    ''' <summary>
    ''' For a created folder, every file already inside it is queued.
    ''' </summary>
    Private Sub OnFileOrFolderDetected(sender As Object, e As FileSystemEventArgs)
        If _stopping Then Return
        LogMessage($"Detected new item in monitored folder: {e.Name}")
        QueueDetectedPathForUpload(e.FullPath)
    End Sub

    ''' <summary>
    ''' Firing while an upload is running produces a callback that PerformUpload skips; its Finally
    ''' block re-triggers if ready files remain.
    ''' </summary>
    Private Sub TriggerDebouncedUpload()
        If _stopping Then Return
        SyncLock _timerLock
            If _debounceTimer IsNot Nothing Then
                _debounceTimer.Change(0, Timeout.Infinite)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Directory.GetFiles returns the whole list or throws, so an error anywhere in the tree leaves
    ''' no existing file queued.
    ''' </summary>
    Private Sub QueueExistingFilesForUpload(rootPath As String)
        If String.IsNullOrWhiteSpace(rootPath) Then Return
        If Not Directory.Exists(rootPath) Then Return

        Try
            Dim allFiles = Directory.GetFiles(rootPath, "*.*", SearchOption.AllDirectories)
            For Each singleFile In allFiles
                StartCooldownForFile(singleFile)
            Next
        Catch ex As Exception
            LogMessage($"Error queueing existing files for upload: {ex.Message}")
            ErrorLogger.ErrorLogger.LogError(ex, "Service QueueExistingFilesForUpload", "")
        End Try
    End Sub

    ''' <summary>
    ''' The item may already be gone when the event is handled; then neither branch matches and
    ''' nothing is queued.
    ''' </summary>
    Private Sub QueueDetectedPathForUpload(path As String)
        If String.IsNullOrWhiteSpace(path) Then Return

        Try
            If File.Exists(path) Then
                StartCooldownForFile(path)
                Return
            End If

            If Directory.Exists(path) Then
                Dim allFiles = Directory.GetFiles(path, "*.*", SearchOption.AllDirectories)
                For Each singleFile In allFiles
                    StartCooldownForFile(singleFile)
                Next
            End If
        Catch ex As Exception
            LogMessage($"Error queueing detected path for upload: {ex.Message}")
            ErrorLogger.ErrorLogger.LogError(ex, "Service QueueDetectedPathForUpload", "")
        End Try
    End Sub

    ''' <summary>
    ''' A path that already has a cooldown timer is ignored, so repeated detection does not restart
    ''' its cooldown.
    ''' </summary>
    Private Sub StartCooldownForFile(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) Then Return

        SyncLock _timerLock
            If _pendingFileCooldownTimers.ContainsKey(filePath) Then Return

            ' The path travels as timer state so OnFileCooldownElapsed knows which entry to
            ' retire.
            _pendingFileCooldownTimers(filePath) = New Timer(AddressOf OnFileCooldownElapsed, filePath, _debounceDelayMs, Timeout.Infinite)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Disposes and removes the file's own timer, then marks the path ready; adding a path already
    ''' in the set changes nothing.
    ''' </summary>
    Private Sub OnFileCooldownElapsed(state As Object)
        If _stopping Then Return

        Dim filePath = TryCast(state, String)
        If String.IsNullOrWhiteSpace(filePath) Then Return

        SyncLock _timerLock
            Dim t As Timer = Nothing
            If _pendingFileCooldownTimers.TryGetValue(filePath, t) Then
                t.Dispose()
                _pendingFileCooldownTimers.Remove(filePath)
            End If
            _readyFilesForUpload.Add(filePath)
        End SyncLock

        TriggerDebouncedUpload()
    End Sub

    ''' <summary>
    ''' Returns a snapshot, taken under the lock, of ready paths that still exist under the current
    ''' root, and drops every other path from the set.
    ''' </summary>
    Private Function GetReadyFilesForUpload(selectedPath As String) As List(Of String)
        Dim filesToUpload As New List(Of String)
        ' Forcing one trailing separator, e.g. "C:\Data" and "C:\Data\" both give "C:\Data\",
        ' keeps "C:\Data2\x.txt" from matching the root "C:\Data".
        Dim normalizedRoot = Path.GetFullPath(selectedPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar

        SyncLock _timerLock
            Dim staleCandidates As New List(Of String)
            For Each candidate In _readyFilesForUpload
                If File.Exists(candidate) AndAlso IsPathInRoot(candidate, normalizedRoot) Then
                    filesToUpload.Add(candidate)
                Else
                    staleCandidates.Add(candidate)
                End If
            Next

            For Each staleCandidate In staleCandidates
                _readyFilesForUpload.Remove(staleCandidate)
            Next
        End SyncLock

        Return filesToUpload
    End Function

    ''' <summary>
    ''' Called only after a whole batch uploaded; a failed batch leaves all of its paths ready for
    ''' the next attempt.
    ''' </summary>
    Private Sub RemovePendingFiles(processedFiles As IEnumerable(Of String))
        If processedFiles Is Nothing Then Return

        SyncLock _timerLock
            For Each item In processedFiles
                _readyFilesForUpload.Remove(item)
            Next
        End SyncLock
    End Sub

    Private Function HasReadyFilesPending() As Boolean
        SyncLock _timerLock
            Return _readyFilesForUpload.Count > 0
        End SyncLock
    End Function

    ''' <summary>
    ''' Case-insensitive prefix test; a path GetFullPath rejects counts as outside the root.
    ''' </summary>
    Private Function IsPathInRoot(filePath As String, rootPathWithTrailingSeparator As String) As Boolean
        Try
            Return Path.GetFullPath(filePath).StartsWith(rootPathWithTrailingSeparator, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Sub ScheduleRetryIfNeeded()
        Try
            ' Under the lock OnStop disposes the timers with, and not once it has begun, so no
            ' retry timer outlives the stop.
            SyncLock _timerLock
                If _stopping Then Return
                ' On success any pending retry is cancelled; on failure the existing timer is
                ' re-armed or a new one-shot timer created.
                If _lastUploadSucceeded Then
                    If _retryTimer IsNot Nothing Then
                        _retryTimer.Dispose()
                        _retryTimer = Nothing
                    End If
                Else
                    ' E.g. 5 minutes gives 5 * 60 * 1000 = 300000 ms.
                    Dim retryDelayMs = _retryInterval * 60 * 1000
                    If _retryTimer IsNot Nothing Then
                        _retryTimer.Change(retryDelayMs, Timeout.Infinite)
                    Else
                        _retryTimer = New Timer(AddressOf PerformUpload, Nothing, retryDelayMs, Timeout.Infinite)
                    End If
                    LogMessage($"Upload failed, will retry in {_retryInterval} minutes")
                End If
            End SyncLock
        Catch ex As Exception
            LogMessage($"Error scheduling retry: {ex.Message}")
            ErrorLogger.ErrorLogger.LogError(ex, "Service ScheduleRetryIfNeeded", "")
        End Try
    End Sub

    ''' <summary>
    ''' Creates the event source on first use; every failure here is swallowed, so logging never
    ''' throws into a caller.
    ''' </summary>
    Private Sub LogMessage(message As String)
        Try
            If Not EventLog.SourceExists(ServiceName) Then
                EventLog.CreateEventSource(ServiceName, "Application")
            End If
            EventLog.WriteEntry(ServiceName, message, EventLogEntryType.Information)
        Catch ex As Exception
            ' Ignore event log errors to avoid crashing service
        End Try
    End Sub

    ''' <summary>
    ''' Finds the licence icon: with "\bin\" in the base folder the root ends just before bin, e.g.
    ''' "C:\App\bin\Release\" has it at index 6, so Substring(0, 7) gives "C:\App\"; otherwise the
    ''' base folder itself is used. A missing icon makes Bitmap throw, which OnStart rethrows.
    ''' </summary>
    Private Function IntializeGSFLicenseInfos()
        Dim baseDir As String = AppContext.BaseDirectory
        Dim projectRoot As String = baseDir
        Dim binIndex As Integer = baseDir.IndexOf("\bin\", StringComparison.OrdinalIgnoreCase)

        If binIndex >= 0 Then
            projectRoot = baseDir.Substring(0, binIndex + 1)
        Else
            projectRoot = baseDir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        End If

        Dim iconFileName As String = "Logo (1).ico"
        Dim iconPath As String = Path.Combine(projectRoot, iconFileName)

        Using licenceIcon As New Bitmap(iconPath)
            ' The icon bitmap is disposed as soon as Initialize returns.
            licenceManager.Initialize("infotete", "", "Info-Rennevan", "1.2.1", licenceIcon)
            licenceManager.AlwaysCheckOnlineLicense = True
        End Using
    End Function

    ''' <summary>
    ''' Entry point for both timers; its state argument is unused, and all settings are read fresh
    ''' on every run.
    ''' </summary>
    Private Async Function PerformUpload(state As Object) As Task
        If _stopping Then Return

        ' Both the debounce and the retry timer call this method, and an overlapping call is
        ' skipped rather than queued. The flag is tested and set under the lock, before the
        ' licence check, so two timers firing together cannot both pass.
        SyncLock _timerLock
            If _isUploading Then
                LogMessage("Upload already in progress, skipping this cycle")
                Return
            End If
            _isUploading = True
        End SyncLock

        ' Counts files sent in this run only; it feeds the success log entry in the Finally block.
        _amountFilesUploaded = 0
        Dim validLicence As Boolean = True
        Dim pendingFiles As List(Of String) = Nothing
        ' Any exception from ValidateLicense counts as an invalid licence; the Else branch at the
        ' end then clears the flag and arms a retry.
        Try
            Me.licenceManager.ValidateLicense()
        Catch ex As Exception
            validLicence = False
            LogMessage("The online license has expired or could not be confirmed. The upload has been blocked for this attempt")
        End Try

        If validLicence Then
            Dim settings = SharedSettings.Load()
            Try
                Try
                    Dim selectedPath = settings.SelectedPath
                    Dim isFolder = settings.IsFolder
                    Dim machineName As String = settings.MachineName
                    Dim pwdFile = settings.PwdFilePath

                    ' Each empty shared setting falls back to the app-config key of the same name.
                    If String.IsNullOrEmpty(selectedPath) Then
                        selectedPath = ConfigurationManager.AppSettings("SelectedPath")
                    End If

                    If String.IsNullOrEmpty(machineName) Then
                        machineName = ConfigurationManager.AppSettings("MachineName")
                    End If

                    If String.IsNullOrEmpty(pwdFile) Then
                        pwdFile = ConfigurationManager.AppSettings("PwdFilePath")
                    End If

                    ' Every check below marks the run failed and arms the retry; the Return still
                    ' runs the outer Finally, which clears _isUploading.
                    If String.IsNullOrEmpty(selectedPath) OrElse String.IsNullOrEmpty(machineName) OrElse String.IsNullOrEmpty(pwdFile) Then
                        LogMessage("Service configuration incomplete. Please configure SelectedPath, MachineName, and PwdFilePath")
                        _lastUploadSucceeded = False
                        ScheduleRetryIfNeeded()
                        Return
                    End If

                    If isFolder AndAlso Not Directory.Exists(selectedPath) Then
                        LogMessage($"Selected folder does not exist: {selectedPath}")
                        _lastUploadSucceeded = False
                        ScheduleRetryIfNeeded()
                        Return
                    End If

                    If Not isFolder AndAlso Not File.Exists(selectedPath) Then
                        LogMessage($"Selected file does not exist: {selectedPath}")
                        _lastUploadSucceeded = False
                        ScheduleRetryIfNeeded()
                        Return
                    End If

                    If Not File.Exists(pwdFile) Then
                        LogMessage($"PWD file does not exist: {pwdFile}")
                        _lastUploadSucceeded = False
                        ScheduleRetryIfNeeded()
                        Return
                    End If

                    FTPManager.SetLocalPwdFilePath(pwdFile)

                    Dim clientName As String = VALVOBEXClientConfigManager.GetClientNameFromPwdFile(pwdFile)
                    ' Files go under a folder named after the machine, e.g. machine "PC01" gives
                    ' REMOTE_HPR_FOLDER followed by "/PC01".
                    Dim remoteDir = $"{REMOTE_HPR_FOLDER}/{machineName}"

                    Dim cts As New CancellationTokenSource()
                    Dim lastLoggedDecile As Integer = 0
                    Dim progressHandler As Action(Of Integer) = Sub(p As Integer)
                                                                    ' Clamps to 0..100, then takes tens: 57 gives 5, 150
                                                                    ' gives 10, -4 gives 0.
                                                                    Dim decile = Math.Max(0, Math.Min(100, p)) \ 10
                                                                    If decile > lastLoggedDecile Then
                                                                        lastLoggedDecile = Math.Min(decile, 10)
                                                                    End If
                                                                End Sub

                    ' Folder mode sends only ready files, one after another; the first failure
                    ' throws out of the loop, and the whole batch, including files already sent,
                    ' stays ready for the next attempt.
                    If isFolder Then
                        pendingFiles = GetReadyFilesForUpload(selectedPath)
                        ' Nothing ready counts as success, so no retry is armed.
                        If pendingFiles.Count = 0 Then
                            _lastUploadSucceeded = True
                            Return
                        End If

                        _amountFilesUploaded = 0
                        For Each singleFile In pendingFiles
                            Await FTPManager.UploadFile(singleFile, remoteDir, progressHandler, cts.Token, False, machineName, clientName, selectedPath, selectedPath)
                            _amountFilesUploaded += 1
                        Next
                        Await FTPManager.CleanupSkippedFilesInFolder(selectedPath, remoteDir)
                    Else
                        ' File mode sends selectedPath on every run, whatever the ready set holds.
                        Await FTPManager.UploadFile(selectedPath, remoteDir, progressHandler, cts.Token, False, selectedPath, "", "", "")
                        _amountFilesUploaded = 1
                    End If

                    _lastUploadSucceeded = True

                    If isFolder Then
                        RemovePendingFiles(pendingFiles)
                    End If

                Catch ex As ApplicationException
                    LogMessage($"Upload failed (ApplicationException): {ex.Message}")
                    ErrorLogger.ErrorLogger.LogError(ex, "Service PerformUpload - ApplicationException", settings.MachineName)
                    _lastUploadSucceeded = False
                Catch ex As Exception
                    LogMessage($"Error during upload: {ex.Message}")
                    ErrorLogger.ErrorLogger.LogError(ex, "Service PerformUpload", settings.MachineName)
                    _lastUploadSucceeded = False
                End Try
            Finally
                _isUploading = False
                ' Both operands are plain values, so And behaves like AndAlso here.
                If _lastUploadSucceeded And _amountFilesUploaded > 0 Then
                    LogMessage($"Upload completed successfully with {_amountFilesUploaded} uploaded")
                End If
                ScheduleRetryIfNeeded()
                ' Files that became ready during this run had their triggers skipped; this starts
                ' another run for them right away.
                If _lastUploadSucceeded AndAlso HasReadyFilesPending() Then
                    TriggerDebouncedUpload()
                End If
            End Try
        Else
            ' Licence failure skips the upload but still arms the retry, so the licence is checked
            ' again after the retry interval.
            _isUploading = False
            _lastUploadSucceeded = False
            ScheduleRetryIfNeeded()
        End If
    End Function
End Class
