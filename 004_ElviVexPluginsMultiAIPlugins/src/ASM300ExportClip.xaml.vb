' Drives a native clip-export library from a WPF export window, cutting recorder video between two
' times into an MP4 or N3R file. A constructor registers three callbacks and binds the device; the
' Export button then checks the connection and starts MediaExport, and the result arrives later in
' OnDownloadStatus. The context-menu paths instead export a fixed ten-second clip around one play
' time. The multi-item path chains itself: each completion callback advances Args._Index and
' starts the next clip until the list ends. ExportProcessing is the shared flag that turns the
' Export button into Cancel and tells the disposal thread when to release the library.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ElviVex.Media.Utility
Imports System.Windows

Public Class ASM300ExportClip
    Implements IDisposable
    
#Region " Constants "
    ''' <summary>
    ''' Library name shared by every DllImport below; each entry point is bound with StdCall and
    ''' ANSI strings, so times, paths and credentials are marshalled as single-byte text.
    ''' </summary>
    Private Const MediaControl As String = "MediaControl.dll"
#End Region

#Region "Fields"
    ''' <summary>
    ''' Backing flag for ExportProcessing; assign it through the property so the button label
    ''' follows it.
    ''' </summary>
    Private _ExportProcessing As Boolean = False
    Private _Args As ElviVex.Plugins.MultiAIPlugins.ArgumentTypeForExportClips
#End Region

#Region "Enums"
    ''' <summary>
    ''' Passed as the isDst argument of MediaExport: NORMAL is 0 and SUMMER is 1, chosen from
    ''' Utilities.IsDaylightSaving at each export.
    ''' </summary>
    Private Enum Daylight
        NORMAL
        SUMMER
    End Enum
    ''' <summary>
    ''' Numeric codes sent as the videoFormat argument; Export_Click picks among the first four from
    ''' destination and audio choice, while the menu paths always send 2.
    ''' </summary>
    Private Enum VideoFormat
        MP4_VIDEO_ONLY = 1
        MP4_VIDEO_AUDIO = 2
        N3R_VIDEO_ONLY = 3
        N3R_VIDEO_AUDIO = 4
        RECORDING_EVENT = 5
    End Enum
#End Region

#Region "Delegates"
    ''' <summary>
    ''' Signature for the error and completion callbacks; the StdCall convention declared here has
    ''' to match the one the library uses to call back.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)> _
        Public Delegate Sub ExportDelegate(ByVal status As Integer, ByVal info As String)

    <UnmanagedFunctionPointer(CallingConvention.StdCall)> _
        Public Delegate Sub PlaybackDelegate(ByVal channel As Integer, ByVal status As Integer)
#End Region

#Region "DLLImports"
    ''' <summary>
    ''' Registers the three callbacks; every path calls it before MediaExportSetupDevice.
    ''' </summary>
    <DllImport(MediaControl, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi)>
    Private Shared Sub MediaExportInitialize(ByVal errorStaus As ExportDelegate, ByVal deviceStatus As PlaybackDelegate, ByVal mp4DownloadStatus As ExportDelegate)
    End Sub

    <DllImport(MediaControl, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi)>
    Private Shared Sub MediaExportSetupDevice(ByVal lChanel As UInt16, ByVal deviceType As UInt16, ByVal cameraIP As String, ByVal cameraPort As UInt16, ByVal userName As String, ByVal password As String)
    End Sub

    ''' <summary>
    ''' Checked before each MediaExport call; a False result aborts the export with an error message
    ''' or status.
    ''' </summary>
    <DllImport(MediaControl, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi)>
    Private Shared Function MediaExportOpenSuccess() As Boolean
    End Function

    <DllImport(MediaControl, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi)>
    Private Shared Sub MediaExport(ByVal startTime As String, ByVal endTime As String, ByVal videoFormat As UInt16, ByVal isDst As UInt16, ByVal fileName As String)
    End Sub

    <DllImport(MediaControl, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi)>
    Private Shared Sub MediaExportCancel()
    End Sub

    <DllImport(MediaControl, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Ansi)>
    Private Shared Sub MediaExportDispose()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The delegates are held in fields rather than only passed inline, so the garbage collector
    ''' cannot reclaim them while the native library still holds their function pointers; each
    ''' re-initialization replaces them.
    ''' </summary>
    Private CbErrorStatus As ExportDelegate
    Private CbDeviceStatus As PlaybackDelegate
    Private cbMp4DownloadStatus As ExportDelegate

    ''' <summary>
    ''' The setter writes _ViewModel.DisplayName, so _ViewModel must be assigned first; the menu
    ''' paths build their view model before setting this to True.
    ''' </summary>
    Public Property ExportProcessing As Boolean
        Get
            Return _ExportProcessing
        End Get
        Set(value As Boolean)
            _ExportProcessing = value
            If value Then
                _ViewModel.DisplayName = My.Resources.DisplayTextCancelButton
            Else
                _ViewModel.DisplayName = My.Resources.ExportVideoExport
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Carries the thumbnail list, current index, base file path and numbering limit for the
    ''' multi-clip export; OnDownloadStatus advances it and finally resets it.
    ''' </summary>
    Public Property Args() As ElviVex.Plugins.MultiAIPlugins.ArgumentTypeForExportClips
        Get
            Return _Args
        End Get
        Set(ByVal value As ElviVex.Plugins.MultiAIPlugins.ArgumentTypeForExportClips)
            _Args = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Set by the single-clip menu paths; a failed download then shows a message box, and a
    ''' finished one releases the library on a separate thread.
    ''' </summary>
    Private _ExportFromMenu As Boolean = False
    ''' <summary>
    ''' Set by the multi-clip path; makes OnDownloadStatus start the next clip instead of ending.
    ''' </summary>
    Private _ExportMultipleFromMenu As Boolean = False
    Private _ViewModel As ASM300ExportClipViewModel
    ''' <summary>
    ''' Copy of the target path taken when Export is pressed.
    ''' </summary>
    Private _FilePath As String = String.Empty
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Prepares the library for the Export button. Callbacks are registered and the device is bound
    ''' here once, and Export_Click later only checks the connection and starts MediaExport. The
    ''' view model gets recorder.PlayDate as given; times are converted to recorder time only when
    ''' Export is pressed.
    ''' </summary>
    Public Sub New(ByVal recorder As RecoderInfo)
        InitializeComponent()
        CbErrorStatus = New ExportDelegate(AddressOf OnErrorStatus)
        CbDeviceStatus = New PlaybackDelegate(AddressOf OnDevStatus)
        cbMp4DownloadStatus = New ExportDelegate(AddressOf OnDownloadStatus)
        MediaExportInitialize(CbErrorStatus, CbDeviceStatus, cbMp4DownloadStatus)
        MediaExportSetupDevice(recorder.ChanelID, recorder.DeviceType, recorder.IPAddress, recorder.Port, recorder.UserName, recorder.Password)
        _ViewModel = New ASM300ExportClipViewModel(recorder.PlayDate)
        ExportProcessing = False
        DataContext = _ViewModel
    End Sub
    ''' <summary>
    ''' Exports one clip for the thumbnail at Args._Index. OnDownloadStatus calls this again for
    ''' each following index, so the thumbnails are exported one after another, each with a fresh
    ''' view model, callbacks and device binding.
    ''' </summary>
    Public Sub ExportMultipleVideosViaContextMenu()
        If Args IsNot Nothing AndAlso Args._BaseThumbnails IsNot Nothing Then
            _ExportMultipleFromMenu = True
            ' Args._Index must be within _BaseThumbnails; the completion callback resets Args once
            ' the index reaches Count.
            Dim Video = Args._BaseThumbnails(Args._Index)
            If Video IsNot Nothing Then
                Dim Recorder As New RecoderInfo
                With Recorder
                    .IPAddress = Video.CameraInfo.NXRIPAddr
                    .Port = Video.CameraInfo.NXRPort
                    ' Stored camera credentials are decrypted before being passed to
                    ' MediaExportSetupDevice.
                    .UserName = Utilities.AES256Decrypt(Video.CameraInfo.NXRUsername, RequestAPI.Salt)
                    .Password = Utilities.AES256Decrypt(Video.CameraInfo.NXRPassword, RequestAPI.Salt)
                    .ChanelID = Video.CameraInfo.NXRChannel
                    .CameraID = Video.CameraInfo.CameraID
                    .PlayDate = Video.DateThumbnailItem
                End With
                Args._Recorder = Recorder
                Dim ConvertPlayDate = Utilities.ConvertLocalToRecorderTime(Args._Recorder.PlayDate)
                ' The clip spans five seconds either side of the converted play time: 14:30:00
                ' gives 14:29:55 to 14:30:05. It is written with the invariant culture so the
                ' slashes and 24-hour clock do not depend on the user's locale.
                Dim ClipStartTime = $"{ConvertPlayDate.Add(New TimeSpan(0, 0, 0, -5, 0)).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)}"
                Dim ClipEndTime = $"{ConvertPlayDate.Add(New TimeSpan(0, 0, 0, 5, 0)).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)}"
                Dim tempFolder As String = "", tempFileName As String = "", newFileName As String = ""
                Dim selectedItemName As String = Args._DateTimeItem.ToString("yyyyMMdd_HH_mm_ss")
                tempFolder = IO.Path.GetDirectoryName(Args._FilePath)
                tempFileName = IO.Path.GetFileNameWithoutExtension(Args._FilePath)
                ' When the chosen file name is the selected item's own timestamp name, each clip
                ' is named by its thumbnail time alone. Otherwise the user's name is kept as a
                ' prefix, so "clip" becomes "clip_<thumbnail time>.mp4".
                If (selectedItemName.Equals(tempFileName)) Then
                    newFileName = String.Format("{0}{1}", Video.DateThumbnailItem.ToString("yyyyMMdd_HH_mm_ss"), ".mp4")
                Else
                    newFileName = String.Format("{0}_{1}{2}", tempFileName, Video.DateThumbnailItem.ToString("yyyyMMdd_HH_mm_ss"), ".mp4")
                End If

                Dim filePath As String = IO.Path.Combine(tempFolder, newFileName)
                ' On a name clash, suffixes _1, _2 and so on up to Args._MaxVideoExport are tried,
                ' and the first free one is used; if all are taken, filePath holds the last
                ' candidate, which is deleted below once the connection opens.
                If IO.File.Exists(filePath) Then
                    For index As Integer = 1 To Args._MaxVideoExport
                        If (selectedItemName.Equals(tempFileName)) Then
                            newFileName = String.Format("{0}_{1}{2}", Video.DateThumbnailItem.ToString("yyyyMMdd_HH_mm_ss"), index.ToString(), ".mp4")
                        Else
                            newFileName = String.Format("{0}_{1}_{2}{3}", tempFileName, Video.DateThumbnailItem.ToString("yyyyMMdd_HH_mm_ss"), index.ToString(), ".mp4")
                        End If
                        filePath = IO.Path.Combine(tempFolder, newFileName)
                        If Not IO.File.Exists(filePath) Then Exit For
                    Next
                End If
                If Not Utilities.IsGrantedDirectoryPermission(filePath) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ErrorSavingFile2, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                    Exit Sub
                End If
                ' Built before ExportProcessing is set because the setter writes into the view
                ' model; ClipPath is where OnDownloadStatus moves the finished file.
                _ViewModel = New ASM300ExportClipViewModel(ConvertPlayDate) With {.ClipPath = filePath}
                ExportProcessing = True
                CbErrorStatus = New ExportDelegate(AddressOf OnErrorStatus)
                CbDeviceStatus = New PlaybackDelegate(AddressOf OnDevStatus)
                cbMp4DownloadStatus = New ExportDelegate(AddressOf OnDownloadStatus)
                MediaExportInitialize(CbErrorStatus, CbDeviceStatus, cbMp4DownloadStatus)
                MediaExportSetupDevice(Args._Recorder.ChanelID, Args._Recorder.DeviceType, Args._Recorder.IPAddress, Args._Recorder.Port, Args._Recorder.UserName, Args._Recorder.Password)
                Try
                    Dim b As Boolean = MediaExportOpenSuccess()
                    If Not b Then
                        Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DownloadErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                        ExportProcessing = False
                        ' This failure ends the chain: the library is released and the remaining
                        ' thumbnails are not exported.
                        RunThreadDisposeMediaExport()
                        Exit Sub
                    Else
                        ' The old file is removed only after the connection is confirmed, so a
                        ' failed open leaves it in place.
                        If IO.File.Exists(filePath) Then
                            IO.File.Delete(filePath)
                        End If
                    End If
                Catch ex As Exception
                    Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
                End Try
                Dim isDaylightSaving = Utilities.IsDaylightSaving()
                ' IIf evaluates both branches and returns Object, which is converted to the UInt16
                ' isDst argument: 1 in summer time, 0 otherwise. Completion is reported later
                ' through OnDownloadStatus.
                MediaExport(ClipStartTime, ClipEndTime, VideoFormat.MP4_VIDEO_AUDIO, IIf(isDaylightSaving, Daylight.SUMMER, Daylight.NORMAL), filePath)
                Thread.Sleep(500)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Single-clip export on an already open window. Like the constructor that takes a file path,
    ''' it re-registers callbacks and binds the device itself, so it does not rely on earlier setup.
    ''' </summary>
    Public Sub ExportViaContextMenu(ByVal recorder As RecoderInfo, ByVal filePath As String)
        _ExportFromMenu = True
        Dim ConvertPlayDate = Utilities.ConvertLocalToRecorderTime(recorder.PlayDate)

        ' Same ten-second window as the multi-clip path.
        Dim ClipStartTime = $"{ConvertPlayDate.Add(New TimeSpan(0, 0, 0, -5, 0)).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)}"
        Dim ClipEndTime = $"{ConvertPlayDate.Add(New TimeSpan(0, 0, 0, 5, 0)).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)}"
        _ViewModel = New ASM300ExportClipViewModel(ConvertPlayDate) With {.ClipPath = filePath}
        ExportProcessing = True
        CbErrorStatus = New ExportDelegate(AddressOf OnErrorStatus)
        CbDeviceStatus = New PlaybackDelegate(AddressOf OnDevStatus)
        cbMp4DownloadStatus = New ExportDelegate(AddressOf OnDownloadStatus)
        MediaExportInitialize(CbErrorStatus, CbDeviceStatus, cbMp4DownloadStatus)
        MediaExportSetupDevice(recorder.ChanelID, recorder.DeviceType, recorder.IPAddress, recorder.Port, recorder.UserName, recorder.Password)
        Try
            Dim b As Boolean = MediaExportOpenSuccess()
            If Not b Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DownloadErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                Exit Sub
            Else
                If IO.File.Exists(filePath) Then
                    IO.File.Delete(filePath)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Dim isDaylightSaving = Utilities.IsDaylightSaving()
        MediaExport(ClipStartTime, ClipEndTime, VideoFormat.MP4_VIDEO_AUDIO, IIf(isDaylightSaving, Daylight.SUMMER, Daylight.NORMAL), filePath)
        Thread.Sleep(500)
    End Sub

    ''' <summary>
    ''' Starts a single-clip export from inside the constructor, before the window is shown. It sets
    ''' _ExportFromMenu so the completion callback reports failure in a message box and releases the
    ''' library.
    ''' </summary>
    Public Sub New(ByVal recorder As RecoderInfo, filePath As String)
        InitializeComponent()
        _ExportFromMenu = True
        Dim ConvertPlayDate = Utilities.ConvertLocalToRecorderTime(recorder.PlayDate)
        Dim ClipStartTime = $"{ConvertPlayDate.Add(New TimeSpan(0, 0, 0, -5, 0)).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)}"
        Dim ClipEndTime = $"{ConvertPlayDate.Add(New TimeSpan(0, 0, 0, 5, 0)).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)}"
        _ViewModel = New ASM300ExportClipViewModel(ConvertPlayDate) With {.ClipPath = filePath}
        CbErrorStatus = New ExportDelegate(AddressOf OnErrorStatus)
        CbDeviceStatus = New PlaybackDelegate(AddressOf OnDevStatus)
        cbMp4DownloadStatus = New ExportDelegate(AddressOf OnDownloadStatus)
        MediaExportInitialize(CbErrorStatus, CbDeviceStatus, cbMp4DownloadStatus)
        MediaExportSetupDevice(recorder.ChanelID, recorder.DeviceType, recorder.IPAddress, recorder.Port, recorder.UserName, recorder.Password)
        Try
            Dim b As Boolean = MediaExportOpenSuccess()
            If Not b Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DownloadErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                Exit Sub
            Else
                If IO.File.Exists(filePath) Then
                    IO.File.Delete(filePath)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Dim isDaylightSaving = Utilities.IsDaylightSaving()
        MediaExport(ClipStartTime, ClipEndTime, VideoFormat.MP4_VIDEO_AUDIO, IIf(isDaylightSaving, Daylight.SUMMER, Daylight.NORMAL), filePath)
    End Sub

    ''' <summary>
    ''' Updates the status text from the library's error callback. The message check runs first, and
    ''' a matching code then overwrites its result. Three specific codes all give the same
    ''' download-error text, and any other code keeps whatever the message check set. A Nothing
    ''' message makes Contains throw, which is logged and skips the code check.
    ''' </summary>
    Private Sub OnErrorStatus(ByVal errorCode As Integer, ByVal errorStr As String)
        Try
            If errorStr.Contains("Failed to HttpSendRequest") OrElse errorStr.Contains("Process was interrupted for netowork") Then
                _ViewModel.DownloadStatus = $"{My.Resources.UnexpectedlyError}"
            End If
            Select Case errorCode
                Case -22525840
                    _ViewModel.DownloadStatus = $"{My.Resources.ExportPopupViewDownloadError}"
                Case -22525839
                    _ViewModel.DownloadStatus = $"{My.Resources.ExportPopupViewDownloadError}"
                Case -22525770
                    _ViewModel.DownloadStatus = $"{My.Resources.ExportPopupViewDownloadError}"
                Case Else

            End Select
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Receives device status callbacks and discards them; the delegate still fills the second slot
    ''' of MediaExportInitialize.
    ''' </summary>
    Private Sub OnDevStatus(ByVal channel As Integer, ByVal status As Integer)

    End Sub

    ''' <summary>
    ''' Completion callback. A status other than 2 together with a file name counts as success;
    ''' status 2 or an empty name counts as failure.
    ''' </summary>
    Private Sub OnDownloadStatus(ByVal status As Integer, ByVal fileName As String)
        If status <> 2 AndAlso Not String.IsNullOrEmpty(fileName) Then
            _ViewModel.DownloadStatus = $"{My.Resources.ExportStatus}: {My.Resources.ExportPopupViewDownloadComplete}"
            ' The library's output file is moved onto ClipPath, replacing any file there. An N3R
            ' export with audio is the exception: that file is left where the library delivered
            ' it.
            If _ViewModel.ExportDestination <> ExportDestinationTypes.N3R OrElse Not _ViewModel.IncludeAudio Then
                If IO.File.Exists(_ViewModel.ClipPath) Then
                    IO.File.Delete(_ViewModel.ClipPath)
                End If
                IO.File.Move(fileName, _ViewModel.ClipPath)
            End If
        Else
            If _ExportFromMenu OrElse _ExportMultipleFromMenu Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DownloadErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
            Else
                ' If the flag is still set, the text reads as a download error. If it was cleared,
                ' as after a user cancel in Export_Click or Close_Click, it reads as canceled.
                Dim c = IIf(ExportProcessing, My.Resources.ExportPopupViewDownloadError, My.Resources.ExportPopupViewDownloadCanceled)
                _ViewModel.DownloadStatus = $"{My.Resources.ExportStatus}: {c}"
            End If
        End If
        ' Multi-clip chaining: each completion, success or failure, advances the index. With three
        ' thumbnails, indexes 0, 1 and 2 export in turn. The callback after index 2 moves it to 3,
        ' which equals Count, so Args is reset and the library released instead of a fourth
        ' export.
        If _ExportMultipleFromMenu Then
            Args._Index += 1
            If Args._Index >= Args._BaseThumbnails.Count Then
                Args = New ArgumentTypeForExportClips() With {
                      ._Index = 0,
                      ._BaseThumbnails = Nothing,
                      ._DateTimeItem = Date.MinValue,
                      ._FilePath = "",
                      ._MaxVideoExport = Utilities.GetMaxVideoClipExport(),
                      ._Recorder = Nothing
                }
                ExportProcessing = False
                RunThreadDisposeMediaExport()
                Exit Sub
            End If
            ' Starts the next clip from inside this callback, so the library is re-initialized
            ' before this callback has returned.
            ExportMultipleVideosViaContextMenu()
        Else
            ExportProcessing = False
            ' Exports started with the Export button keep the library open so another clip can be
            ' exported; only menu exports release it here.
            If _ExportFromMenu Then RunThreadDisposeMediaExport()
        End If
    End Sub
    ''' <summary>
    ''' Disposal runs on its own thread after at least one 2-second sleep, so this callback has
    ''' returned before the library is disposed. The loop waits up to 30 seconds for
    ''' ExportProcessing to clear. Every caller clears it first, so the loop ends after one sleep.
    ''' </summary>
    Private Sub RunThreadDisposeMediaExport()
        ' A Thread created this way is a foreground thread, so a closing process can wait for it
        ' until it finishes.
        Dim cancelThread As New Thread(New ThreadStart(Sub()
                                                                     Try
                                                                         Dim endTime As Integer = 30 * 1000
                                                                         Dim stopWatch = System.Diagnostics.Stopwatch.StartNew()
                                                                         While stopWatch.ElapsedMilliseconds < endTime
                                                                             Thread.Sleep(2000)
                                                                             If Not ExportProcessing Then
                                                                                 Exit While
                                                                             End If
                                                                         End While
                                                                         stopWatch.Stop()
                                                                         MediaExportDispose()
                                                                     Catch exception As Exception
                                                                         Logger.WriteException(exception, Reflection.MethodBase.GetCurrentMethod.Name)
                                                                     End Try
                                                                 End Sub))
        cancelThread.Start()
    End Sub
    Private Sub BrowseButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Using saveFileDialog As New System.Windows.Forms.SaveFileDialog()
            ' The filter follows the chosen destination; for any other destination the dialog
            ' keeps its default filter.
            If _ViewModel.ExportDestination = ExportDestinationTypes.MP4 Then
                saveFileDialog.Filter = My.Resources.ExportFilterMP4
            ElseIf _ViewModel.ExportDestination = ExportDestinationTypes.N3R Then
                saveFileDialog.Filter = "Lorvolin Proprietary Video File|*.n3r"
            End If
            saveFileDialog.Title = My.Resources.SaveFileDialogTitle
            saveFileDialog.FileName = _ViewModel.DefaultFileName
            saveFileDialog.RestoreDirectory = True
            saveFileDialog.InitialDirectory = _ViewModel.DefaultClipPath
            If saveFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                _ViewModel.ClipPath = saveFileDialog.FileName
                Try
                    Dim path As String = IO.Path.GetDirectoryName(saveFileDialog.FileName)
                    ' The folder is remembered only when it exists, differs from the current
                    ' default and has at least four characters; a drive root such as C:\ has three
                    ' characters and is never stored.
                    If (Len(path) >= 4 AndAlso System.IO.Directory.Exists(path) AndAlso _ViewModel.DefaultClipPath <> path) Then
                        _ViewModel.DefaultClipPath = path
                    End If
                Catch ex As Exception
                    Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The same button starts an export or, while ExportProcessing is True, offers to cancel it.
    ''' </summary>
    Private Sub Export_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not ExportProcessing Then
            Try
                _FilePath = _ViewModel.ClipPath
                ' Creates the target folder if needed before the permission check, which tests the
                ' full file path.
                Dim directory = IO.Path.GetDirectoryName(_FilePath)
                If Not IO.Directory.Exists(directory) Then
                    IO.Directory.CreateDirectory(directory)
                End If
                If Not Utilities.IsGrantedDirectoryPermission(_FilePath) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ErrorSavingFile2, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                    Exit Sub
                End If
                If Not _ViewModel.VerifyDurationTime() Then
                    Exit Sub
                End If
                ' The target is deleted only after the permission and duration checks pass, so a
                ' rejected export keeps the old file.
                If IO.File.Exists(_FilePath) Then
                    IO.File.Delete(_FilePath)
                End If
                Dim ClipStartTime As String = Utilities.ConvertLocalToRecorderTime(_ViewModel.StartTime).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                Dim ClipEndTime As String = Utilities.ConvertLocalToRecorderTime(_ViewModel.EndTime).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                ' Defaults to MP4 video only for a destination that is neither MP4 nor N3R.
                ' Otherwise the code follows destination and audio choice: MP4 with audio gives 2,
                ' and N3R without audio gives 3.
                Dim VideoExportFormat As VideoFormat = VideoFormat.MP4_VIDEO_ONLY
                Select Case _ViewModel.ExportDestination
                    Case ExportDestinationTypes.MP4
                        If _ViewModel.IncludeAudio Then
                            VideoExportFormat = VideoFormat.MP4_VIDEO_AUDIO
                        Else
                            VideoExportFormat = VideoFormat.MP4_VIDEO_ONLY
                        End If
                    Case ExportDestinationTypes.N3R
                        If _ViewModel.IncludeAudio Then
                            VideoExportFormat = VideoFormat.N3R_VIDEO_AUDIO
                        Else
                            VideoExportFormat = VideoFormat.N3R_VIDEO_ONLY
                        End If
                End Select
                _ViewModel.DownloadStatus = $"{My.Resources.ExportStatus}: {My.Resources.ExportPopupViewDownloading}"
                ' Relies on the device binding made in the constructor. On failure the flag stays
                ' False, so the button keeps its Export label.
                If Not MediaExportOpenSuccess() Then
                    _ViewModel.DownloadStatus = $"{My.Resources.ExportPopupViewDownloadError}"
                    Return
                End If
                Dim isDaylightSaving = Utilities.IsDaylightSaving()
                MediaExport(ClipStartTime, ClipEndTime, VideoExportFormat, IIf(isDaylightSaving, Daylight.SUMMER, Daylight.NORMAL), _FilePath)
                ' Set only after MediaExport is called, which switches the button to Cancel;
                ' OnDownloadStatus clears it when the clip ends.
                ExportProcessing = True
            Catch ex As Exception
                Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
            End Try
        Else
            Try
                If ExportProcessing Then
                    Dim bResult = Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.CancelExportWhileDownloading, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, False), False, True, 1.0)
                    If (bResult) Then
                        ' Cancel is requested only after the user confirms; declining leaves the
                        ' export running.
                        MediaExportCancel()
                        _ViewModel.DownloadStatus = $"{My.Resources.ExportStatus}: {My.Resources.ExportPopupViewDownloadCanceled}"
                        ExportProcessing = False
                    End If
                End If
            Catch ex As Exception
                Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' While exporting, closing needs confirmation and cancels the export first; declining keeps
    ''' the window open and the export running. The library itself is released by Dispose, not here.
    ''' </summary>
    Private Sub Close_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If ExportProcessing Then
                If Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.CancelExportWhileDownloading, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, False), False, True, 1.0) Then
                    MediaExportCancel()
                    ExportProcessing = False
                    Close()
                End If
            Else
                Close()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub WindowBar_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Only single clicks start a drag, so a double click on the bar is not passed to DragMove.
        If e.ClickCount = 1 Then
            Me.DragMove()
        End If
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' MediaExportDispose runs only for an explicit Dispose, and disposedValue makes repeat
        ' calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                MediaExportDispose()
            End If
            Me.disposedValue = True
        End If
    End Sub

    ''' <summary>
    ''' Public entry point; releases the native library through Dispose(True).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
