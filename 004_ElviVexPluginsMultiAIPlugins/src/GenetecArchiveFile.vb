''' <summary>
''' Plain data holder for one archive file's identifier, time span, path and size.
''' </summary>
Public Class GenetecArchiveFile
    Public Property ArchiveFileID As Guid
    Public Property ArchiveFileStartTime As DateTime
    Public Property ArchiveFileEndTime As DateTime
    Public Property ArchiveFilePath As String
    Public Property ArchiveFileSize As Decimal
End Class
