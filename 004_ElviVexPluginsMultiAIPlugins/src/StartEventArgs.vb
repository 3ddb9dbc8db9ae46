''' <summary>
''' Carries the download ID and the full path of the target file to Begined handlers, telling
''' listeners where a starting download will be written.
''' </summary>
Public Class StartEventArgs
    Inherits EventArgs
    Private _DownloadID As Integer
    Private _FileDownload As String
    Public ReadOnly Property DownloadID As Integer
        Get
            Return _DownloadID
        End Get
    End Property

    Public ReadOnly Property FileDownload As String
        Get
            Return _FileDownload
        End Get
    End Property

    Public Sub New(ByVal downloadID As Integer, ByVal fileDownload As String)
        _DownloadID = downloadID
        _FileDownload = fileDownload
    End Sub
End Class
