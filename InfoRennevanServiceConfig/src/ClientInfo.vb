' Marker type: an instance passed to ServiceStatus.RefreshSubSection refreshes only the
' client-name labels.
Imports Info_Rennevan_1

Public Class ClientInfo
    Inherits UISubSections

End Class
