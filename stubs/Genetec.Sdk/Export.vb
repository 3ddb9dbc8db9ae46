' Stand-in for the Genetec host SDK (Genetec.Sdk.Media.Export): the archive exporter and the G64 to
' MP4 converter. They work on what they are given: the exporter writes an export file for the camera
' and time ranges to the path the caller passes (the camera must be in the engine); the converter
' writes the source file's content to the target path. Both report progress and end once.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Namespace Genetec.Sdk.Media.Export

    Public Enum ExportResults
        Success
        Cancel
        Failed
    End Enum

    Public Enum ConversionResult
        Completed
        NoSourceVideo
        Canceled
        Failed
    End Enum

    Public Class CameraExportConfig
        Public Sub New(cameraGuid As Guid, ranges As List(Of DateTimeRange))
            Me.CameraGuid = cameraGuid
            Me.Ranges = ranges
        End Sub
        Public ReadOnly Property CameraGuid As Guid
        Public ReadOnly Property Ranges As List(Of DateTimeRange)
    End Class

    Public Class ExportEndedEventArgs
        Inherits EventArgs
        Public Sub New(results As ExportResults, exportFileList As List(Of String), errorMessage As String, exceptionDetails As Exception)
            Me.Results = results
            Me.ExportFileList = exportFileList
            Me.ErrorMessage = errorMessage
            Me.ExceptionDetails = exceptionDetails
        End Sub
        Public ReadOnly Property Results As ExportResults
        Public ReadOnly Property ExportFileList As List(Of String)
        Public ReadOnly Property ErrorMessage As String
        Public ReadOnly Property ExceptionDetails As Exception
    End Class

    Public Class ExportStatisticsEventArgs
        Inherits EventArgs
        Public Sub New(exportPercentComplete As Double)
            Me.ExportPercentComplete = exportPercentComplete
        End Sub
        Public ReadOnly Property ExportPercentComplete As Double
    End Class

    Public Class ConversionFinishedEventArgs
        Inherits EventArgs
        Public Sub New(result As ConversionResult, errorMessage As String)
            Me.Result = result
            Me.ErrorMessage = errorMessage
        End Sub
        Public ReadOnly Property Result As ConversionResult
        Public ReadOnly Property ErrorMessage As String
    End Class

    Public Class MediaExporter
        Implements IDisposable

        Public Const FileExtension As String = ".g64x"
        Private _Engine As IEngine
        Private _Folder As String
        Private _Cancel As Boolean

        Public Event ExportEnded(sender As Object, e As ExportEndedEventArgs)
        Public Event StatisticsReceived(sender As Object, e As ExportStatisticsEventArgs)

        Public Sub Initialize(engine As IEngine, folder As String)
            _Engine = engine
            _Folder = folder
        End Sub

        ''' <summary>Writes <paramref name="pathWithoutExtension"/> plus .g64x on a worker thread, then raises ExportEnded.</summary>
        Public Sub ExportAsync(config As CameraExportConfig, mode As PlaybackMode, pathWithoutExtension As String, flag As Boolean)
            _Cancel = False
            ThreadPool.QueueUserWorkItem(Sub() Export(config, pathWithoutExtension))
        End Sub

        Public Sub CancelExport(wait As Boolean)
            _Cancel = True
        End Sub

        Private Sub Export(config As CameraExportConfig, pathWithoutExtension As String)
            Try
                If _Engine Is Nothing Then Throw New InvalidOperationException("The exporter is not initialized.")
                Dim camera = TryCast(_Engine.GetEntity(config.CameraGuid), Entities.Camera)
                If camera Is Nothing Then
                    RaiseEvent ExportEnded(Me, New ExportEndedEventArgs(ExportResults.Failed, New List(Of String), $"Camera {config.CameraGuid} not found.", Nothing))
                    Return
                End If
                Dim fileName = Path.Combine(_Folder, pathWithoutExtension & FileExtension)
                Using writer As New StreamWriter(fileName)
                    writer.WriteLine($"camera {camera.Guid} {camera.Name}")
                    For i = 0 To config.Ranges.Count - 1
                        If _Cancel Then Exit For
                        Dim range = config.Ranges(i)
                        writer.WriteLine($"range {range.StartTime:o} {range.EndTime:o}")
                        RaiseEvent StatisticsReceived(Me, New ExportStatisticsEventArgs((i + 1) * 100.0 / config.Ranges.Count))
                    Next
                End Using
                If _Cancel Then
                    File.Delete(fileName)
                    RaiseEvent ExportEnded(Me, New ExportEndedEventArgs(ExportResults.Cancel, New List(Of String), Nothing, Nothing))
                Else
                    RaiseEvent ExportEnded(Me, New ExportEndedEventArgs(ExportResults.Success, New List(Of String) From {fileName}, Nothing, Nothing))
                End If
            Catch ex As Exception
                RaiseEvent ExportEnded(Me, New ExportEndedEventArgs(ExportResults.Failed, New List(Of String), ex.Message, ex))
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Cancel = True
            _Engine = Nothing
        End Sub
    End Class

    Public Class G64ToMp4Converter
        Implements IDisposable

        Private _Source As String
        Private _IncludeAudio As Boolean
        Private _Target As String
        Private _Cancel As Boolean

        Public Event ConversionFinished(sender As Object, e As ConversionFinishedEventArgs)
        Public Event ProgressChanged(sender As Object, e As ProgressChangedEventArgs)

        Public Sub Initialize(source As String, includeAudio As Boolean, target As String)
            _Source = source
            _IncludeAudio = includeAudio
            _Target = target
        End Sub

        ''' <summary>Writes the source's content to the target on a worker thread, then raises ConversionFinished.</summary>
        Public Sub ConvertAsync()
            _Cancel = False
            ThreadPool.QueueUserWorkItem(Sub() Convert())
        End Sub

        Public Sub CancelConversion(wait As Boolean)
            _Cancel = True
        End Sub

        Private Sub Convert()
            Try
                If Not File.Exists(_Source) Then
                    RaiseEvent ConversionFinished(Me, New ConversionFinishedEventArgs(ConversionResult.NoSourceVideo, _Source))
                    Return
                End If
                Dim content = File.ReadAllBytes(_Source)
                RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(50, Nothing))
                If _Cancel Then
                    RaiseEvent ConversionFinished(Me, New ConversionFinishedEventArgs(ConversionResult.Canceled, Nothing))
                    Return
                End If
                File.WriteAllBytes(_Target, content)
                RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(100, Nothing))
                RaiseEvent ConversionFinished(Me, New ConversionFinishedEventArgs(ConversionResult.Completed, Nothing))
            Catch ex As Exception
                RaiseEvent ConversionFinished(Me, New ConversionFinishedEventArgs(ConversionResult.Failed, ex.Message))
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Cancel = True
        End Sub
    End Class

End Namespace
