' Stand-in for the maker's licence library, which cannot be had here. Its licence server always
' refuses: ValidateLicense never confirms a licence, whatever key, setting or date is given.

''' <summary>
''' One licence manager per product code. ValidateLicense refuses in the form each caller reads:
''' False in an interactive program, an exception in a service (Environment.UserInteractive False).
''' </summary>
Public Class LicenseManager
    Private Shared ReadOnly _instances As New Dictionary(Of String, LicenseManager)

    Public ReadOnly Property ProductCode As String
    Public ReadOnly Property ProductName As String
    Public ReadOnly Property ProductVersion As String
    Public ReadOnly Property ProductIcon As Object
    Public Property AlwaysCheckOnlineLicense As Boolean
    Public Property ShowDaysRemainingBeforeOnlineCheckWarningMessage As Boolean = True
    Public Property ShowDaysRemainingBeforeTrialExpiredWarningMessage As Boolean = True
    Public Property ShowDaysRemainingBeforeExpiredWarningMessage As Boolean = True

    Private Sub New(productCode As String)
        Me.ProductCode = productCode
    End Sub

    Public Shared Function Instance(productCode As String) As LicenseManager
        SyncLock _instances
            If Not _instances.ContainsKey(productCode) Then
                _instances(productCode) = New LicenseManager(productCode)
            End If
            Return _instances(productCode)
        End SyncLock
    End Function

    ''' <summary>
    ''' icon is the Bitmap the service passes or the Icon the configuration tool passes.
    ''' </summary>
    Public Sub Initialize(productCode As String, accessKey As String, productName As String, version As String, icon As Object)
        _ProductCode = productCode
        _ProductName = productName
        _ProductVersion = version
        _ProductIcon = icon
    End Sub

    Public Function ValidateLicense() As Boolean
        If Environment.UserInteractive Then Return False
        Throw New InvalidOperationException($"The licence of {ProductName} could not be confirmed by the licence server.")
    End Function
End Class
