''' <summary>
''' Holds a nested enum naming interface sections, including an All value.
''' </summary>
Public Class SectionCategory
    Enum InterfaceSection
        ServiceStatus
        Transfer
        All
    End Enum

End Class
