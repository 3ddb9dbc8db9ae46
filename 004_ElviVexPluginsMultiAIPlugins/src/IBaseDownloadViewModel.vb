''' <summary>
''' One row of the download list (the Genetec download tray's popup): which download it is, its
''' file, and whether it has completed or failed.
''' </summary>
Public Interface IBaseDownloadViewModel
    Property ID As Integer
    Property FileName As String
    Property IsComplete As Boolean
    Property IsError As Boolean
End Interface
