''' <summary>
''' Carries the outcome of one download to Finished handlers: the task's download ID, so listeners
''' can tell concurrent tasks apart, and its Success, Cancel or Errors result.
''' </summary>
Public Class DownloadTaskResultEventArgs
    Inherits EventArgs
    Private _DownloadID As Integer
    Private _Result As DownloadTaskResult
    Public ReadOnly Property DownloadID As Integer
        Get
            Return _DownloadID
        End Get
    End Property

    Public ReadOnly Property Result As DownloadTaskResult
        Get
            Return _Result
        End Get
    End Property

    Public Sub New(ByVal downloadID As Integer, ByVal result As DownloadTaskResult)
        _DownloadID = downloadID
        _Result = result
    End Sub
End Class
