' Downloads a time range of archived video from one camera through the Genetec SDK and can convert
' it to MP4, reporting the work as events. Begin starts a MediaExporter, whose StatisticsReceived
' and ExportEnded callbacks report progress and then either finish the task or pass the first
' exported file to a G64ToMp4Converter. That converter's ProgressChanged and ConversionFinished
' callbacks then take over. Every end state raises Finished, which also sets FinishedSignal so
' callers can block until completion. The shared engine must be assigned before Begin is called.
Imports Genetec.Sdk
Imports Genetec.Sdk.Media
Imports Genetec.Sdk.Media.Export
Imports System.ComponentModel
Imports System.Threading

Public Class GenetecDownloadTask
    Implements IVideoDownloadTask
    ''' <summary>
    ''' Shared by every task; Begin hands it to the exporter, so it has to be set before any task
    ''' begins.
    ''' </summary>
    Public Shared _SdkEngine As IEngine
    Private _DownloadID As Integer
    Private _CameraID As Guid
    Private _TimeRange As Genetec.Sdk.Media.DateTimeRange
    Private _FileInfo As IO.FileInfo
    Private _MediaExporter As MediaExporter
    Private _ConverterMp4 As G64ToMp4Converter
    ''' <summary>
    ''' 1 when the G64X export is the final product, 2 when an MP4 conversion follows; it halves
    ''' progress values and selects the conversion path in ExportEnded.
    ''' </summary>
    Private _DivideFactor As Integer
    ''' <summary>
    ''' Starts signalled, so waiting on a task that was never begun returns at once; Begin resets it
    ''' and the Finished handler sets it again.
    ''' </summary>
    Private _FinishedSignal As EventWaitHandle = New ManualResetEvent(True)

    Private _DeleteIntermediaryG64x As Boolean
    Private _IncludeAudio As Boolean
    Private _ShowTimestamp As Boolean

    ''' <summary>
    ''' Set to True before Finished is raised, so handlers already see the task as done.
    ''' </summary>
    Public IsFinished As Boolean = False
    Private _DisposedValue As Boolean

    Public Event Begined As EventHandler(Of StartEventArgs) Implements IVideoDownloadTask.Begined
    Public Event Progress As EventHandler(Of ProgressEventArgs) Implements IVideoDownloadTask.Progress
    Public Event Finished As EventHandler(Of DownloadTaskResultEventArgs) Implements IVideoDownloadTask.Finished
    Public Property DownloadID As Integer
        Get
            Return _DownloadID
        End Get
        Set(ByVal value As Integer)
            _DownloadID = value
        End Set
    End Property

    Public ReadOnly Property FileName As String
        Get
            Return _FileInfo.FullName
        End Get
    End Property

    Public ReadOnly Property FinishedSignal As EventWaitHandle Implements IVideoDownloadTask.FinishedSignal
        Get
            Return _FinishedSignal
        End Get
    End Property

    Public Sub New(cameraID As Guid, convertType As ConverterTypes, timeRange As Genetec.Sdk.DateTimeRange, fileName As String, deleteIntermediaryG64x As Boolean, includeAudio As Boolean, showTimestamp As Boolean)
        _CameraID = cameraID
        ' Both ends are converted to UTC and copied into the media range type the exporter takes,
        ' so callers may pass local times.
        _TimeRange = New Genetec.Sdk.Media.DateTimeRange(timeRange.StartTime.ToUniversalTime, timeRange.EndTime.ToUniversalTime)
        _FileInfo = New IO.FileInfo(fileName)
        _DeleteIntermediaryG64x = deleteIntermediaryG64x
        _IncludeAudio = includeAudio
        _ShowTimestamp = showTimestamp
        _MediaExporter = New MediaExporter()
        AddHandler _MediaExporter.ExportEnded, AddressOf ExportEnded
        AddHandler _MediaExporter.StatisticsReceived, AddressOf StatisticsReceived
        _ConverterMp4 = New G64ToMp4Converter()
        AddHandler _ConverterMp4.ConversionFinished, AddressOf ConvertEnded
        AddHandler _ConverterMp4.ProgressChanged, AddressOf ProgressChanged
        ' Relaxed delegate conversion lets the argument-less Set handle Finished directly; this is
        ' what releases FinishedSignal on every outcome.
        AddHandler Finished, AddressOf FinishedSignal.Set
        ' Any converter type other than G64X means export first, then convert.
        _DivideFactor = IIf(convertType = ConverterTypes.G64X, 1, 2)
    End Sub

    Public Sub Begin() Implements IVideoDownloadTask.Begin
        _FinishedSignal.Reset()
        _MediaExporter.Initialize(_SdkEngine, _FileInfo.Directory.FullName)
        ' The export is written to the target's directory under the target name with its extension
        ' removed, e.g. C:\out\clip.mp4 becomes C:\out\clip; the single range is wrapped in a
        ' one-item list.
        _MediaExporter.ExportAsync(New CameraExportConfig(_CameraID, New Generic.List(Of Genetec.Sdk.Media.DateTimeRange)({_TimeRange})), PlaybackMode.Push, System.IO.Path.ChangeExtension(_FileInfo.FullName, Nothing), False)
    End Sub

    Public Sub Cancel() Implements IVideoDownloadTask.Cancel
        ' Both stages are cancelled, whichever one is running; any resulting Cancel outcome is
        ' reported by the ended callbacks, not by this method.
        _MediaExporter.CancelExport(True)
        _ConverterMp4.CancelConversion(True)
    End Sub

    Protected Sub RaiseBeginedEvent()
        RaiseEvent Begined(Me, New StartEventArgs(_DownloadID, _FileInfo.FullName))
    End Sub

    Protected Sub RaiseFinishedEvent(taskResult As DownloadTaskResult)
        RaiseEvent Finished(Me, New DownloadTaskResultEventArgs(_DownloadID, taskResult))
    End Sub

    Protected Sub RaiseProgressEvent(ByVal progressValue As Integer)
        RaiseEvent Progress(Me, New ProgressEventArgs(_DownloadID, progressValue))
    End Sub

    Private Sub StatisticsReceived(sender As Object, e As ExportStatisticsEventArgs)
        ' Export fills the first half when a conversion follows: 60% exported reports 30 with
        ' factor 2 and 60 with factor 1.
        RaiseProgressEvent(System.Math.Floor(e.ExportPercentComplete / _DivideFactor))
    End Sub

    Private Sub ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        ' Conversion fills the second half by adding 100 before halving: 40% converted gives (40 +
        ' 100) / 2 = 70.
        Dim value = (e.ProgressPercentage + 100) / _DivideFactor
        RaiseProgressEvent(System.Math.Floor(value))
    End Sub

    Private Sub ExportEnded(sender As Object, e As ExportEndedEventArgs)
        Select Case e.Results
            Case ExportResults.Success
                If _DivideFactor = 2 Then
                    ' Only the first exported file is converted, and the MP4 is written to the
                    ' task's own target path.
                    _ConverterMp4.Initialize(e.ExportFileList.Item(0), _IncludeAudio, _FileInfo.FullName)
                    _ConverterMp4.ConvertAsync()
                Else
                    IsFinished = True
                    RaiseFinishedEvent(DownloadTaskResult.Success)
                End If
            Case ExportResults.Cancel
                IsFinished = True
                RaiseFinishedEvent(DownloadTaskResult.Cancel)
            Case Else
                IsFinished = True
                RaiseFinishedEvent(DownloadTaskResult.Errors)
                ' Logs the result name plus the SDK error message, falling back to the exception's
                ' message when that error message is empty.
                Utilities.WriteLogException($"{e.Results.ToString}{vbLf}{If(String.IsNullOrEmpty(e.ErrorMessage), e.ExceptionDetails?.Message, e.ErrorMessage)}", System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Select
    End Sub

    Private Sub ConvertEnded(sender As Object, e As ConversionFinishedEventArgs)
        IsFinished = True
        Select Case e.Result
            ' NoSourceVideo is reported to listeners as success but is still logged below.
            Case ConversionResult.Completed, ConversionResult.NoSourceVideo
                RaiseEvent Finished(Me, New DownloadTaskResultEventArgs(_DownloadID, DownloadTaskResult.Success))
            Case ConversionResult.Canceled
                RaiseEvent Finished(Me, New DownloadTaskResultEventArgs(_DownloadID, DownloadTaskResult.Cancel))
            Case Else
                RaiseEvent Finished(Me, New DownloadTaskResultEventArgs(_DownloadID, DownloadTaskResult.Errors))
        End Select
        ' Logs every outcome other than a clean completion or cancellation, adding the error
        ' message when one is present.
        If e.Result <> ConversionResult.Completed AndAlso e.Result <> ConversionResult.Canceled Then
            Utilities.WriteLogException(String.Format("{0}" + IIf(Not String.IsNullOrEmpty(e.ErrorMessage), String.Format(", Details: {0}", e.ErrorMessage), String.Empty), e.Result), System.Reflection.MethodBase.GetCurrentMethod().Name)
        End If
    End Sub

    ''' <summary>
    ''' A file counts as locked when it cannot be opened for exclusive read-write access; any
    ''' exception, including a missing file, yields True and is logged.
    ''' </summary>
    Public Shared Function IsFileLocked(file As IO.FileInfo) As Boolean
        Dim stream As IO.FileStream = Nothing
        Try
            stream = file.Open(IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
        Catch ex As Exception
            Utilities.WriteLogException(ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return True
        Finally
            If stream IsNot Nothing Then
                stream.Close()
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The intermediate G64X file exists only on the conversion path, so this is True only when
    ''' deletion was requested and factor is 2; with G64X output that file is the result itself.
    ''' </summary>
    Public Function DeleteIntermediaryG64x() As Boolean
        Return _DeleteIntermediaryG64x AndAlso _DivideFactor = 2
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' Handlers are detached before disposal so no late export or conversion callback
                ' reaches this task.
                If _MediaExporter IsNot Nothing Then
                    RemoveHandler _MediaExporter.ExportEnded, AddressOf ExportEnded
                    RemoveHandler _MediaExporter.StatisticsReceived, AddressOf StatisticsReceived
                    _MediaExporter.Dispose()
                    _MediaExporter = Nothing
                End If
                If _ConverterMp4 IsNot Nothing Then
                    RemoveHandler _ConverterMp4.ConversionFinished, AddressOf ConvertEnded
                    RemoveHandler _ConverterMp4.ProgressChanged, AddressOf ProgressChanged
                    _ConverterMp4.Dispose()
                    _ConverterMp4 = Nothing
                End If
            End If
            ' Set even when disposing is False, so any later call does nothing.
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
