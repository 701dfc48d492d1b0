' Supplies the My.Computer, My.User, My.Windows and My.Log properties for a WPF Visual Basic
' project, compiled only when _MyType is not "Empty". Each property delegates to its own
' ThreadSafeObjectProvider. That provider creates the object on the first request and returns the
' stored one on later requests. MyWindows has no members beyond a hidden constructor, so
' My.Windows only returns an instance.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF
    ''' projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        ''' <summary>
        ''' One provider per property; no object is built until its property is first read.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current user.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns you helper functions to create Windows.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend ReadOnly Property Windows() As MyWindows
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns you the application Log.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' EditorBrowsable Never hides the provider and the properties from IntelliSense while they
        ''' stay callable.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Private Class ThreadSafeObjectProvider(Of T As New)
            <ThreadStatic()> Private m_ThreadStaticValue As T

            Friend Function GetInstance() As T
                ' Creates the object only while the field is still Nothing and returns the stored
                ' one afterwards. The New constraint on T is what allows New T() here.
                If m_ThreadStaticValue Is Nothing Then m_ThreadStaticValue = New T()
                Return m_ThreadStaticValue
            End Function
        End Class
    End Module

    Friend Class MyWindows
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Public Sub New()
        End Sub
    End Class

End Namespace
#End If
