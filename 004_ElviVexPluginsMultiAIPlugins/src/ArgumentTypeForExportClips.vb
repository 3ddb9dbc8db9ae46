' Groups a recorder, thumbnail list, export limit, file path, timestamp and index into one object
' with public fields and no behaviour.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

Public Class ArgumentTypeForExportClips
    Public _Recorder As RecoderInfo
    Public _BaseThumbnails As List(Of BaseThumbnail)
    Public _MaxVideoExport As Integer
    Public _FilePath As String
    Public _DateTimeItem As DateTime
    Public _Index As Integer
End Class
