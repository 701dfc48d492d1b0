' Contract for views that load, refresh and retranslate their UI sections.
Imports System.Windows.Controls

Public Interface IUIActions
    Sub Load()
    Sub LanguageChangeUpdate()
    Sub Refresh()
    Sub RefreshSubSection(uiSubSection As UISubSections)
End Interface
