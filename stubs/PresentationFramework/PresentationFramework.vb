' Stand-in for WPF's PresentationFramework, which Mono does not have. It is copied beside the tests
' only, so that the WPF types in the signatures of the code they run can be loaded. The WPF
' programs themselves build against the real reference assemblies and run on Windows.
Namespace System.Windows
    ''' <summary>
    ''' The buttons argument of the informUser callback of FTPManager.DownloadMachineFiles.
    ''' </summary>
    Public Enum MessageBoxButton
        OK = 0
    End Enum

    ''' <summary>
    ''' The image argument of the informUser callback of FTPManager.DownloadMachineFiles.
    ''' </summary>
    Public Enum MessageBoxImage
        Information = 64
    End Enum

    ''' <summary>
    ''' Base type of the configuration tool's MainWindow, which its ServiceManager holds.
    ''' </summary>
    Public Class Window
    End Class
End Namespace
