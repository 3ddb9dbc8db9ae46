''' <summary>
''' Carries a download's ID and its overall percentage to Progress handlers; for converting tasks
''' the value already combines export and conversion into one scale.
''' </summary>
Public Class ProgressEventArgs
    Inherits EventArgs

    Private _DownloadID As Integer
    Private _Percentage As Integer

    Public ReadOnly Property DownloadID As Integer
        Get
            Return _DownloadID
        End Get
    End Property

    Public ReadOnly Property Percentage As Integer
        Get
            Return _Percentage
        End Get
    End Property

    Public Sub New(ByVal downloadID As Integer, ByVal percentage As Integer)
        _DownloadID = downloadID
        _Percentage = percentage
    End Sub
End Class
