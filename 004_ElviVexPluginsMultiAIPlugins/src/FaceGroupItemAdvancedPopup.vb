''' <summary>
''' Window kind of the face group pop-up. LicensePlateListControl makes an open one of these (or a
''' LicensePlateGroupItemAdvancedPopup) the owner of the group manager window. No such pop-up is
''' opened today, so the group manager is owned by the main window's owner.
''' </summary>
Public Class FaceGroupItemAdvancedPopup
    Inherits Window
End Class
