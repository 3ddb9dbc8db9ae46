' Defines a cancellable video download. Its events report start, progress and finish,
' FinishedSignal lets other threads wait for the end, and DownloadTaskResult gives the outcome.
Imports System.Threading

Public Enum DownloadTaskResult
    None
    Success
    Cancel
    Errors
End Enum


Public Interface IVideoDownloadTask
    Inherits IDisposable


#Region "Event"
    Event Begined As EventHandler(Of StartEventArgs)
    Event Progress As EventHandler(Of ProgressEventArgs)
    Event Finished As EventHandler(Of DownloadTaskResultEventArgs)
#End Region

    ''' <summary>
    ''' A wait handle, so a thread can block until the download ends.
    ''' </summary>
    ReadOnly Property FinishedSignal As EventWaitHandle
    Sub Begin()
    Sub Cancel()
End Interface
