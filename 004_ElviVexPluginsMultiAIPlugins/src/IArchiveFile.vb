''' <summary>
''' Asks for a camera's archive file at a given time and reports the result through the
''' RequestArchiveFiles event.
''' </summary>
Public Interface IArchiveFile
    Event RequestArchiveFiles(ByVal archiveFile As GenetecArchiveFile)
    Sub GetArchiveFile(ByVal cameraID As Guid, ByVal targetDateTime As DateTime)
End Interface
