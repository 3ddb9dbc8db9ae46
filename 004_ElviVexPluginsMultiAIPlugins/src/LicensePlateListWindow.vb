''' <summary>
''' Window kind of the licence-plate list. LicensePlateEditWindow looks for an open one of these
''' (or for itself) to own its unsaved-changes message. The plug-in shows the plate list as
''' LicensePlateListControl inside the LPR watchlist, so no such window is opened today and the
''' message falls back to the main window.
''' </summary>
Public Class LicensePlateListWindow
    Inherits Window
End Class
