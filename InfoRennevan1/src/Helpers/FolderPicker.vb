' Shows the Windows shell folder-selection dialog through COM interop and returns the chosen
' file-system path. ShowDialog creates the dialog object and switches it to folder mode. It sets
' the WPF main window as owner when one exists, shows the dialog modally, and reads the result as
' a shell item whose display name is the full path. A cancel returns False, any other COM failure
' becomes InvalidOperationException, and both COM objects are released whether the call succeeds,
' is cancelled or fails.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

Namespace Helpers
    Public Class FolderPicker

        ' CLSID_FileOpenDialog
        <ComImport> <Guid("DC1C5A9C-E88A-4DDE-A5A1-60F82A20AEF7")>
        Private Class FileOpenDialogRCW
        End Class

        ''' <summary>
        ''' COM calls these methods by vtable position, not by name. Their order and signatures must
        ''' stay exactly as declared, including members that are never called. Inserting or dropping
        ''' one would make calls land on the wrong method.
        ''' </summary>
        <ComImport> <Guid("42F85136-DB7E-439C-85F1-E4075D135FC8")>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Private Interface IFileOpenDialog
            ''' <summary>
            ''' Interop turns a failing HRESULT from Show into a COMException, which is how a cancel
            ''' reaches the catch below.
            ''' </summary>
            Sub Show(<[In]> ByVal parent As IntPtr)
            Sub SetFileTypes(ByVal cFileTypes As UInteger, <[In], MarshalAs(UnmanagedType.LPArray)> ByVal rgFilterSpec As IntPtr)
            Sub SetFileTypeIndex(ByVal iFileType As UInteger)
            Sub GetFileTypeIndex(ByRef piFileType As UInteger)
            Sub Advise(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pfde As IntPtr, ByRef pdwCookie As UInteger)
            Sub Unadvise(ByVal dwCookie As UInteger)
            Sub SetOptions(ByVal fos As UInteger)
            Sub GetOptions(ByRef pfos As UInteger)
            Sub SetDefaultFolder(<[In], MarshalAs(UnmanagedType.Interface)> ByVal psi As IShellItem)
            Sub SetFolder(<[In], MarshalAs(UnmanagedType.Interface)> ByVal psi As IShellItem)
            Sub GetFolder(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
            Sub GetCurrentSelection(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
            Sub SetFileName(<[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As String)
            Sub GetFileName(<MarshalAs(UnmanagedType.LPWStr)> ByRef pszName As String)
            Sub SetTitle(<[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszTitle As String)
            Sub SetOkButtonLabel(<[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszText As String)
            Sub SetFileNameLabel(<[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszLabel As String)
            Sub GetResult(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
            Sub AddPlace(<[In], MarshalAs(UnmanagedType.Interface)> ByVal psi As IShellItem, ByVal fdap As Integer)
            Sub SetDefaultExtension(<[In], MarshalAs(UnmanagedType.LPWStr)> ByVal pszDefaultExtension As String)
            Sub Close(ByVal hr As Integer)
            Sub SetClientGuid(ByRef guid As Guid)
            Sub ClearClientData()
            Sub SetFilter(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pFilter As IntPtr)
            Sub GetResults(<MarshalAs(UnmanagedType.Interface)> ByRef ppenum As IntPtr)
            Sub GetSelectedItems(<MarshalAs(UnmanagedType.Interface)> ByRef ppsai As IntPtr)
        End Interface

        ''' <summary>
        ''' The same positional rule applies here. Only GetDisplayName is used, but the earlier
        ''' slots must stay to keep it in its place.
        ''' </summary>
        <ComImport> <Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Private Interface IShellItem
            Sub BindToHandler(ByVal pbc As IntPtr, ByRef bhid As Guid, ByRef riid As Guid, ByRef ppv As IntPtr)
            Sub GetParent(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
            Sub GetDisplayName(ByVal sigdnName As UInteger, <MarshalAs(UnmanagedType.LPWStr)> ByRef ppszName As String)
            Sub GetAttributes(ByVal sfgaoMask As UInteger, ByRef psfgaoAttribs As UInteger)
            Sub Compare(<[In], MarshalAs(UnmanagedType.Interface)> ByVal psi As IShellItem, ByVal hint As UInteger, ByRef piOrder As Integer)
        End Interface

        ' FOS flags and SIGDN values
        Private Const FOS_PICKFOLDERS As UInteger = &H20
        Private Const FOS_FORCEFILESYSTEM As UInteger = &H40

        ''' <summary>
        ''' The error code the dialog reports when the user cancels. It is caught separately so that
        ''' a cancel is not treated as a failure.
        ''' </summary>
        Private Const HRESULT_CANCELLED As Integer = &H800704C7I

        ''' <summary>
        ''' Makes GetDisplayName return the item's full file-system path rather than a friendly
        ''' name.
        ''' </summary>
        Private Const SIGDN_FILESYSPATH As UInteger = &H80058000UI

        ''' <summary>
        ''' selectedPath is only assigned when the user confirms, so after a cancel it keeps the
        ''' caller's value. Returns True only for a non-blank path.
        ''' </summary>
        Public Shared Function ShowDialog(ByVal title As String, ByRef selectedPath As String) As Boolean
            Dim dialog As IFileOpenDialog = Nothing
            Dim shellItem As IShellItem = Nothing

            Try
                dialog = CType(New FileOpenDialogRCW(), IFileOpenDialog)
                ' The two flags combine to &H60, so the dialog picks folders and accepts only
                ' items that have a file-system path.
                dialog.SetOptions(FOS_PICKFOLDERS Or FOS_FORCEFILESYSTEM)

                If Not String.IsNullOrEmpty(title) Then
                    dialog.SetTitle(title)
                End If

                ' Center on main window if available
                Dim hwndOwner As IntPtr = IntPtr.Zero
                ' Without a WPF application or main window, the owner handle stays zero and the
                ' dialog opens unowned.
                If Application.Current IsNot Nothing AndAlso Application.Current.MainWindow IsNot Nothing Then
                    hwndOwner = (New WindowInteropHelper(Application.Current.MainWindow)).Handle
                End If

                dialog.Show(hwndOwner)
                dialog.GetResult(shellItem)

                Dim pathStr As String = Nothing
                shellItem.GetDisplayName(SIGDN_FILESYSPATH, pathStr)

                selectedPath = pathStr
                Return Not String.IsNullOrWhiteSpace(selectedPath)
            Catch ex As COMException When ex.HResult = HRESULT_CANCELLED
                Return False
            Catch ex As COMException
                Throw New InvalidOperationException("Failed to show folder picker dialog.", ex)
            Finally
                ' Release errors are swallowed so that cleanup cannot replace the result or the
                ' exception from the Try block.
                If shellItem IsNot Nothing Then
                    Try
                        Marshal.FinalReleaseComObject(shellItem)
                    Catch
                    End Try
                End If

                If dialog IsNot Nothing Then
                    Try
                        Marshal.FinalReleaseComObject(dialog)
                    Catch
                    End Try
                End If
            End Try
        End Function

    End Class
End Namespace
