' Marker type: an instance passed to ServiceStatus.RefreshSubSection re-reads only the background
' service status.
Imports Info_Rennevan_1

Public Class StatusInfo
    Inherits UISubSections

End Class
