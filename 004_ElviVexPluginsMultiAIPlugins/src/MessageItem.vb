''' <summary>
''' One row of the result of saving, deleting or copying a face registration on an AI server:
''' the server, its address, the result code text and message, and the matching list and
''' category that were sent.
''' </summary>
Public Class MessageItem
    Public Property ServerID As String
    Public Property IPAddress As String
    Public Property Code As String
    Public Property Message As String
    Public Property MatchingListID As String
    Public Property CategoryID As String
End Class
