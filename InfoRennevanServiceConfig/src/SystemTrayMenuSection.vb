' Owns the tray NotifyIcon for the application window. Load creates a new NotifyIcon and tries to
' give it an icon, replacing any instance passed to the constructor. SetSystemTray then builds a
' three-item menu of show, separator and exit, wired to handlers supplied by the caller, and makes
' the icon visible. SetSystemTray therefore needs Load or the two-argument constructor to run
' first. LanguageChangeUpdate relabels the menu items by position, relying on the layout
' SetSystemTray builds. Errors are logged and swallowed rather than rethrown.
Imports System.IO
Imports System.Windows
Imports Info_Rennevan_1
Imports Info_Rennevan_ServiceConfig.Localization
Imports Newtonsoft.Json

Public Class SystemTrayMenuSection
    Implements IUIActions
    Dim _localizationManager As LocalizationManager
    ''' <summary>
    ''' Nothing until Load runs or the two-argument constructor supplies it.
    ''' </summary>
    Dim _notifyIcon As Forms.NotifyIcon
    ''' <summary>
    ''' Leaves the icon unset, so Load must run before SetSystemTray; otherwise the null access
    ''' there is only logged.
    ''' </summary>
    Public Sub New(localizationManager As LocalizationManager)
        _localizationManager = localizationManager
    End Sub
    Public Sub New(localizationManager As LocalizationManager, notifyIcon As Forms.NotifyIcon)
        _localizationManager = localizationManager
        _notifyIcon = notifyIcon
    End Sub

    ''' <summary>
    ''' Returns whichever instance is current, which may be Nothing, or the one Load created in
    ''' place of an injected instance.
    ''' </summary>
    Public Function GetNotifyIcon() As Forms.NotifyIcon
        Return _notifyIcon
    End Function
    ''' <summary>
    ''' A failure while creating the icon is logged under "InitializeSystemTrayRef" and does not
    ''' stop startup.
    ''' </summary>
    Public Sub Load() Implements IUIActions.Load
        Try
            InitializeNotifyIcon()

        Catch ex As Exception
            ErrorLogger.ErrorLogger.LogError(ex, "InitializeSystemTrayRef", Helpers.Machine.MachineHelper.GetMachineNameForLogging())
        End Try
    End Sub
    Public Sub LanguageChangeUpdate() Implements IUIActions.LanguageChangeUpdate
        Try
            ' Update notify icon tooltip
            If _notifyIcon IsNot Nothing Then
                _notifyIcon.Text = GetLocalizedString("TrayTooltip")

                ' Update context menu items if they exist
                If _notifyIcon.ContextMenuStrip IsNot Nothing Then
                    ' Index 0 is the show item in the menu built by SetSystemTray; TryCast skips
                    ' any item that is not a ToolStripMenuItem.
                    If _notifyIcon.ContextMenuStrip.Items.Count > 0 Then
                        Dim showMenuItem = TryCast(_notifyIcon.ContextMenuStrip.Items(0), Forms.ToolStripMenuItem)
                        If showMenuItem IsNot Nothing Then
                            showMenuItem.Text = GetLocalizedString("TrayShowWindow")
                        End If
                    End If

                    ' Index 1 holds the separator, so the exit item is only updated when at least
                    ' three items exist.
                    If _notifyIcon.ContextMenuStrip.Items.Count > 2 Then
                        Dim exitMenuItem = TryCast(_notifyIcon.ContextMenuStrip.Items(2), Forms.ToolStripMenuItem)
                        If exitMenuItem IsNot Nothing Then
                            exitMenuItem.Text = GetLocalizedString("TrayExit")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLogger.ErrorLogger.LogError(ex, "UpdateSystemTrayMenu", Helpers.Machine.MachineHelper.GetMachineNameForLogging())
        End Try
    End Sub
    ''' <summary>
    ''' Show, exit and double-click behaviour come entirely from the handlers passed in. A missing
    ''' icon or any other error is logged and leaves the tray hidden.
    ''' </summary>
    Public Sub SetSystemTray(eShowMenuItem As EventHandler, eExitMenuItem As EventHandler, eDoubleClick As EventHandler)
        Try
            _notifyIcon.Text = GetLocalizedString("TrayTooltip")

            ' Create context menu
            Dim contextMenu As New Forms.ContextMenuStrip()

            ' Show window option
            Dim showMenuItem As New Forms.ToolStripMenuItem()
            showMenuItem.Text = GetLocalizedString("TrayShowWindow")
            ' The click handler is attached before the item is added, so the menu item is complete
            ' when it appears.
            AddHandler showMenuItem.Click, eShowMenuItem
            contextMenu.Items.Add(showMenuItem)

            ' Separator
            contextMenu.Items.Add(New Forms.ToolStripSeparator())

            ' Exit option 
            Dim exitMenuItem As New Forms.ToolStripMenuItem()
            exitMenuItem.Text = GetLocalizedString("TrayExit")
            AddHandler exitMenuItem.Click, eExitMenuItem
            contextMenu.Items.Add(exitMenuItem)

            ' Set context menu
            _notifyIcon.ContextMenuStrip = contextMenu

            ' Double click to show window
            AddHandler _notifyIcon.DoubleClick, eDoubleClick

            ' Show the tray icon
            _notifyIcon.Visible = True

        Catch ex As Exception
            ErrorLogger.ErrorLogger.LogError(ex, "SetSystemTrayRef", Helpers.Machine.MachineHelper.GetMachineNameForLogging())
        End Try
    End Sub

    ''' <summary>
    ''' The icon is searched first as a file next to the executable and then as a pack resource.
    ''' Each failure is logged separately. If both fail, the NotifyIcon exists but has no icon.
    ''' </summary>
    Private Sub InitializeNotifyIcon()
        _notifyIcon = New Forms.NotifyIcon()

        ' Set icon with better error handling
        Dim iconLoaded As Boolean = False

        ' Try to load from application directory first
        Try
            Dim appPath As String = AppContext.BaseDirectory
            Dim iconPath As String = Path.Combine(appPath, "Logo (1).ico")
            If File.Exists(iconPath) Then
                ' The stream is closed once the Icon constructor has read it.
                Using stream As FileStream = File.OpenRead(iconPath)
                    _notifyIcon.Icon = New System.Drawing.Icon(stream)
                    iconLoaded = True
                End Using
            End If
        Catch ex As Exception
            ErrorLogger.ErrorLogger.LogError(ex, "InitializeSystemTrayRef - Icon Loading", Helpers.Machine.MachineHelper.GetMachineNameForLogging())
        End Try

        ' Try to load from resources if file loading failed
        If Not iconLoaded Then
            ' Only tried when the file was missing or failed to load; a Nothing resource result
            ' leaves the icon unset without logging.
            Try
                ' Attempt to load the icon from the application resources
                Dim iconStreamInfo As Windows.Resources.StreamResourceInfo =
                    Windows.Application.GetResourceStream(New Uri("pack://application:,,,/Logo (1).ico", UriKind.Absolute))
                If iconStreamInfo IsNot Nothing Then
                    Using iconStream As Stream = iconStreamInfo.Stream
                        _notifyIcon.Icon = New System.Drawing.Icon(iconStream)
                        iconLoaded = True
                    End Using
                End If
            Catch ex As Exception
                ErrorLogger.ErrorLogger.LogError(ex, "InitializeSystemTrayRef - Resource Icon Loading", Helpers.Machine.MachineHelper.GetMachineNameForLogging())
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Looks up the key in the injected LocalizationManager.
    ''' </summary>
    Private Function GetLocalizedString(key As String) As String
        Return _localizationManager.GetString(key)
    End Function


    ''' <summary>
    ''' No-op; the tray holds no state that needs refreshing.
    ''' </summary>
    Public Sub Refresh() Implements IUIActions.Refresh
    End Sub

    Public Sub RefreshSubSection(uiSubSection As UISubSections) Implements IUIActions.RefreshSubSection
    End Sub
End Class
