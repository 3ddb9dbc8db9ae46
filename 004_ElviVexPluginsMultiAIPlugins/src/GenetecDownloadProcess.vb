' Keeps one shared download pipeline for Genetec tasks. Each task gets a random integer ID, is
' queued, and the tasks are started one after another, with a view-model row per task in an
' observable collection for the UI. Adding a task begins it at once if nothing is running. The
' Finished handler updates the row through the UI dispatcher, drops the task from the lookup,
' lowers the running count, removes the .g64x intermediate file and starts the next queued task.
' _NextTask, _StartDownload and the queue are shared state, and GetNextTask clears _StartDownload
' when the queue runs dry.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Public Class GenetecDownloadProcess


    ''' <summary>
    ''' Maps each task's ID to the task so Cancel and Closed can find it; it is declared As Object,
    ''' so the calls on it bind late.
    ''' </summary>
    Private Shared _DownloadTasks As Object = New Dictionary(Of Integer, GenetecDownloadTask)()
    ''' <summary>
    ''' Holds tasks waiting to start; the running task has already been dequeued into _NextTask.
    ''' </summary>
    Private Shared _DownloadQueue As Object = New Queue(Of GenetecDownloadTask)
    ''' <summary>
    ''' Rows shown by the UI; each row's ID equals its task's DownloadID.
    ''' </summary>
    Public Shared ModelDownloads As Object = New ObservableCollection(Of VideoDownloadViewModel)

    Private Shared _NextTask As GenetecDownloadTask
    ''' <summary>
    ''' Set when a task is begun from AddGenetecDownloadTask and cleared when the queue is found
    ''' empty, so the next Add starts work immediately.
    ''' </summary>
    Private Shared _StartDownload As Boolean = False

    ''' <summary>
    ''' Counts added tasks that have not finished; every change is reported through
    ''' TotalDownloadProcessing.
    ''' </summary>
    Private Shared _TotalDownloadProcessing As Integer = 0

    Public Shared Event TotalDownloadProcessing(ByVal total As Integer)

    Public Shared Sub AddGenetecDownloadTask(ByVal task As GenetecDownloadTask)

        Dim newGuid = Guid.NewGuid()

        ' The GUID's hash serves as a random Integer ID; a repeated ID makes Dictionary.Add throw
        ' before the task is queued.
        Dim ID As Integer = newGuid.GetHashCode()
        _DownloadTasks.[Add](ID, task)

        task.DownloadID = ID
        ' Handlers are attached before Begin so that even a quickly finishing task reaches the
        ' Finished handler.
        AddHandler task.Finished, AddressOf GenetecDownloadTaskFinished
        AddHandler task.Progress, AddressOf GenetecDownloadTaskProgress

        ' Enqueuing before the start check lets GetNextTask dequeue this very task when nothing is
        ' running.
        _DownloadQueue.Enqueue(task)

        ' Example: adding A to an idle pipeline dequeues A, begins it and sets the flag; adding B
        ' afterwards leaves B waiting in the queue.
        If (Not _StartDownload) Then
            _NextTask = GetNextTask()
            _NextTask.Begin()

            _StartDownload = True
        End If

        _TotalDownloadProcessing += 1
        RaiseEvent TotalDownloadProcessing(_TotalDownloadProcessing)

        ' The row is added after Begin; the Finished and Progress handlers do nothing for an ID
        ' that has no row.
        GenetecDownloadTaskStarted(task)
    End Sub


    Private Shared Function GetNextTask() As GenetecDownloadTask
        If _DownloadQueue.Count > 0 Then
            Return _DownloadQueue.Dequeue()
        Else
            _StartDownload = False
            Return Nothing
        End If
    End Function

    Private Shared Sub StartNextTask()
        _NextTask = GetNextTask()
        If _NextTask IsNot Nothing Then
            _NextTask.Begin()
        End If

    End Sub

    Private Shared Sub GenetecDownloadTaskStarted(ByVal task As GenetecDownloadTask)
        Dim videoDownload As New VideoDownloadViewModel() With {
            .ID = task.DownloadID,
            .FileName = task.FileName,
            .FileSize = 100,
            .ProgressValue = 0,
            .IsComplete = False,
            .IsError = False
        }
        ModelDownloads.Add(videoDownload)
    End Sub

    ''' <summary>
    ''' Row changes go through Dispatcher.BeginInvoke because this handler runs on whatever thread
    ''' raised Finished.
    ''' </summary>
    Private Shared Sub GenetecDownloadTaskFinished(ByVal sender As Object, ByVal e As DownloadTaskResultEventArgs)
        If ModelDownloads.Count = 0 Then
            Return
        End If

        Dim downloadModel As VideoDownloadViewModel = Nothing
        For Each model As VideoDownloadViewModel In ModelDownloads
            If model.ID = e.DownloadID Then
                downloadModel = model
                Exit For
            End If
        Next

        If downloadModel IsNot Nothing Then
            If (e.Result = DownloadTaskResult.Success) Then
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                downloadModel.IsComplete = True
                                                                downloadModel.ProgressValue = 100
                                                            End Sub)
            ElseIf (e.Result = DownloadTaskResult.Cancel) Then
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                RemoveDownloadView(e.DownloadID)
                                                            End Sub)
                DeleteClipFile(downloadModel.FileName)
            Else
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                downloadModel.IsError = True
                                                            End Sub)
            End If

            ' This bookkeeping runs for every result, whether success, cancel or error.
            _DownloadTasks.Remove(e.DownloadID)
            _TotalDownloadProcessing -= 1
            RaiseEvent TotalDownloadProcessing(_TotalDownloadProcessing)

            ' The delete setting is read from _NextTask, so this must run before StartNextTask
            ' replaces it.
            DeleteTemporaryFile(downloadModel.FileName)

            ' The next queued task is begun only when the current one reports it is finished.
            If (_DownloadQueue.Count > 0) AndAlso (_NextTask.IsFinished) Then
                StartNextTask()
                Return
            End If

            If (_DownloadQueue.Count = 0) Then
                _StartDownload = False
                Return
            End If

            ' Otherwise the queue is rebuilt without entries carrying the finished ID, keeping
            ' order: [B, A, C] after A finishes becomes [B, C].
            Dim tasks(_DownloadQueue.Count - 1) As GenetecDownloadTask
            _DownloadQueue.CopyTo(tasks, 0)
            tasks = (From task In tasks Where task.DownloadID <> e.DownloadID).ToArray()

            _DownloadQueue = New Queue(Of GenetecDownloadTask)(tasks)
        End If
    End Sub

    ''' <summary>
    ''' Copies the reported percentage onto the matching row through the UI dispatcher.
    ''' </summary>
    Private Shared Sub GenetecDownloadTaskProgress(ByVal sender As Object, ByVal e As ProgressEventArgs)
        If ModelDownloads.Count = 0 Then
            Return
        End If

        Dim downloadModel As VideoDownloadViewModel = Nothing
        For Each model As VideoDownloadViewModel In ModelDownloads
            If (model.ID = e.DownloadID) Then
                downloadModel = model
                Exit For
            End If
        Next

        If downloadModel IsNot Nothing Then
            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                            downloadModel.ProgressValue = e.Percentage
                                                        End Sub)
        End If
    End Sub
    Private Shared Sub DeleteClipFile(ByVal fileName As String)
        If Not [String].IsNullOrWhiteSpace(fileName) AndAlso File.Exists(fileName) Then
            Try
                Dim fileInfo As New FileInfo(fileName)
                While GenetecDownloadTask.IsFileLocked(fileInfo)
                    System.Threading.Thread.Sleep(1000)
                    fileInfo.Delete()
                    Exit While
                End While

            Catch ex As Exception
                ' Errors are logged with this method's name instead of thrown, so the Finished
                ' handler carries on.
                Utilities.WriteLogException(ex.Message, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            End Try
        End If
    End Sub

    Private Shared Sub DeleteTemporaryFile(ByVal fileName As String)
        ' Swaps the extension, for example clips\cam1.mp4 becomes clips\cam1.g64x.
        Dim g64xFileName As String = Path.ChangeExtension(fileName, Nothing) & ".g64x"
        If IsDeleteIntermediaryG64x() AndAlso File.Exists(g64xFileName) Then
            Try
                File.Delete(g64xFileName)
            Catch ex As Exception
                Utilities.WriteLogException(ex.Message, System.Reflection.MethodInfo.GetCurrentMethod().Name)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The option comes from whichever task is currently held in _NextTask.
    ''' </summary>
    Private Shared Function IsDeleteIntermediaryG64x() As Boolean
        Return _NextTask.DeleteIntermediaryG64x()
    End Function

    Public Shared Sub CancelGenetecDownloadTask(ByVal id As Integer)
        ' The dictionary indexer throws KeyNotFoundException for an ID that is not registered.
        CType(_DownloadTasks.Item(id), GenetecDownloadTask).Cancel()
    End Sub

    ''' <summary>
    ''' Drops the lookup entry and the row, leaving the queue and the running count untouched.
    ''' </summary>
    Public Shared Sub ClosedGenetecDownloadTask(ByVal id As Integer)
        _DownloadTasks.Remove(id)
        RemoveDownloadView(id)
    End Sub

    ''' <summary>
    ''' Linear search by ID; an empty collection or an absent ID leaves the rows unchanged.
    ''' </summary>
    Public Shared Sub RemoveDownloadView(ByVal id As Integer)
        If ModelDownloads.Count = 0 Then
            Return
        End If

        Dim downloadModel As VideoDownloadViewModel = Nothing
        For Each model As VideoDownloadViewModel In ModelDownloads
            If model.ID = id Then
                downloadModel = model
                Exit For
            End If
        Next

        If downloadModel IsNot Nothing Then
            ModelDownloads.Remove(downloadModel)
        End If
    End Sub
End Class
