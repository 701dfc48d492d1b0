''' <summary>
''' Base of the marker types that name one part of a UI section, for IUIActions.RefreshSubSection.
''' </summary>
Public MustInherit Class UISubSections
End Class
