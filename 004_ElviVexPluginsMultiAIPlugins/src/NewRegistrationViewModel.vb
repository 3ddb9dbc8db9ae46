' Backs a WPF view that finds a face, person or vehicle in a photo: it shows the image in
' PreviewImage, waits five seconds on a timer, then runs detection and exposes the results for
' binding. In check-area mode, chosen by _IsCheckArea, the tick looks for the first face in an
' image and draws a box on the given canvas; in file mode it runs the detector for
' SystemTypeDetect on the file and fills DetectImageList. Choosing a result through
' DetectItemSelected switches to check-area mode, redraws the box and shows a warning for small
' items. RotateImage writes a rotated temp copy and restarts the wait, and the tick deletes that
' copy after detecting. The canvas, rectangle and ImageGrid must be supplied before a box is
' drawn, and ClearImageControl or Dispose release the images and detected items.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Runtime.Caching

Public Class NewRegistrationViewModel
    Implements INotifyPropertyChanged, IDisposable

    Public Delegate Sub OnSelectImageEventHandler(detectItem As BaseDetectItem)
    Public Event OnSelectImage As OnSelectImageEventHandler
    Public Delegate Sub OnPhotoSimilarityValueChangedEventHandler(value As Integer)
    ''' <summary>
    ''' Raised by the PhotoSimilarity setter before its change notification, carrying the new value;
    ''' SliderValue writes the field directly and does not raise it.
    ''' </summary>
    Public Event OnPhotoSimilarityValueChanged As OnPhotoSimilarityValueChangedEventHandler
    Public Delegate Sub OnHandleVisibleWarningMessageEventHandler()
    ''' <summary>
    ''' Raised from SelectionChangePreviewImage right after the small-size warning is made visible.
    ''' </summary>
    Public Event OnHandleVisibleWarningMessage As OnHandleVisibleWarningMessageEventHandler
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Each setter below passes its own name as a string literal, so renaming a property needs that
    ''' string changed as well or bindings stop updating.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' A System.Timers.Timer, so Elapsed runs on a pool thread and the tick moves its work to the
    ''' UI dispatcher. Nothing means no wait is running, which is how StartTracking decides whether
    ''' to build a new timer.
    ''' </summary>
    Private _TrackingTimer As Timer = Nothing
    ''' <summary>
    ''' Measures the wait since the last StartTracking; detection runs once it passes
    ''' _FaceTrackingSpan.
    ''' </summary>
    Private _StopWatchTraking As New Stopwatch()
    Private _StopWatchTrakingLastElapsed As Long = 0
    Private _OriginalFileName As String = String.Empty
    Private _ImageCanvas As Canvas
    Private _ItemRectangle As Rectangle
    Private _ImageSource As ImageSource
    ''' <summary>
    ''' Box of the face or person last found, in source-bitmap pixels; the SetEyeMask methods scale
    ''' it onto the canvas.
    ''' </summary>
    Private Eye As RegEye
    ''' <summary>
    ''' Timing in milliseconds: the timer first fires after _FaceTrackInterval, detection waits
    ''' until the stopwatch passes _FaceTrackingSpan, and no rescheduled interval is shorter than
    ''' MinTimerInterval.
    ''' </summary>
    Private Const MinTimerInterval As Integer = 10
    Private Const _FaceTrackInterval As Double = 500
    Private Const _FaceTrackingSpan As Double = 5000
    Private _OrientationQuery As String = "System.Photo.Orientation"
    ''' <summary>
    ''' Rotation applied to the preview and the temp copy; SetupMetadataOnImage advances it by 90
    ''' degrees per call and selecting an item resets it to 0.
    ''' </summary>
    Private _CurrenRotation As Rotation
    ''' <summary>
    ''' Path of the temp copy under C:\Temp. While non-empty, the CheckArea methods and the tick
    ''' read it instead of the crop or the original; the tick deletes the file and empties this once
    ''' detection has run.
    ''' </summary>
    Private _RotationFileName As String = String.Empty
    ''' <summary>
    ''' Bitmap kept by CheckAreaPeopleImage for drawing; it is released only in Dispose.
    ''' </summary>
    Private _Bitmap As System.Drawing.Bitmap
    Private _PreviewImage As ImageSource
    ''' <summary>
    ''' Detection results for the list view: StartTracking replaces it with an empty list,
    ''' GetTrackingFace with the results, and ClearImageControl and Dispose dispose its items.
    ''' </summary>
    Private _DetectImageList As ObservableCollection(Of BaseDetectItem)
    Private _DetectItemSelected As BaseDetectItem
    Private _IsShowImageList As Boolean
    Private _IsLoadingDetect As Boolean
    ''' <summary>
    ''' Chooses the tick's branch: True looks for the first face in _ImageSource, False runs the
    ''' type's detector over the file and fills DetectImageList.
    ''' </summary>
    Private _IsCheckArea As Boolean = True
    Private _IsNoSuitableWasDetected As Boolean
    Private _IsGettingDetect As Boolean
    Private _IsVisbleMaximize As Boolean = True
    Private _IsVisbleRestore As Boolean = False
    Private _IsLoadingDefaultImage As Boolean
    Private _IsVisibleNotMeetRecommendedPixelMessages As Boolean = False
    Private _NotMeetRecommendedPixelMessages As String
    Private _PhotoSimilarity As Integer
    Private _SliderValue As Integer
    ''' <summary>
    ''' Offset of the centred image grid inside the canvas, recomputed in SetEyeMaskPeople and added
    ''' to the people box position.
    ''' </summary>
    Public _CanvasTop As Double
    Public _CanvasLeft As Double
    ''' <summary>
    ''' Picks the detector in GetTrackingFace, the hint texts in the constructor and the warning
    ''' text when an item is selected.
    ''' </summary>
    Public SystemTypeDetect As Constants.SystemTypeDetect
    Private _DisplayTextNoteDetected As String
    Private _DisplayTextNoteSelectDetected As String
    Private _NoSuitableWasDetected As String
    Private _ImageGrid As Grid

    Public Property PreviewImage As ImageSource
        Get
            Return _PreviewImage
        End Get
        Set(value As ImageSource)
            _PreviewImage = value
            OnPropertyChanged("PreviewImage")
        End Set
    End Property

    Public Property DetectImageList As ObservableCollection(Of BaseDetectItem)
        Get
            Return _DetectImageList
        End Get
        Set(value As ObservableCollection(Of BaseDetectItem))
            _DetectImageList = value
            OnPropertyChanged("DetectImageList")
        End Set
    End Property

    ''' <summary>
    ''' Setting this also runs SelectionChangePreviewImage. For faces, that replaces the backing
    ''' field with the re-detected item, when one is found, without raising another change
    ''' notification.
    ''' </summary>
    Public Property DetectItemSelected As BaseDetectItem
        Get
            Return _DetectItemSelected
        End Get
        Set(value As BaseDetectItem)
            _DetectItemSelected = value
            OnPropertyChanged("DetectItemSelected")
            SelectionChangePreviewImage()
        End Set
    End Property

    Public Property IsShowImageList As Boolean
        Get
            Return _IsShowImageList
        End Get
        Set(value As Boolean)
            _IsShowImageList = value
            OnPropertyChanged("IsShowImageList")
        End Set
    End Property

    Public Property IsLoadingDetect As Boolean
        Get
            Return _IsLoadingDetect
        End Get
        Set(value As Boolean)
            _IsLoadingDetect = value
            OnPropertyChanged("IsLoadingDetect")
        End Set
    End Property

    Public Property IsCheckArea As Boolean
        Get
            Return _IsCheckArea
        End Get
        Set(value As Boolean)
            _IsCheckArea = value
            OnPropertyChanged("IsCheckArea")
        End Set
    End Property

    Public Property IsNoSuitableWasDetected As Boolean
        Get
            Return _IsNoSuitableWasDetected
        End Get
        Set(value As Boolean)
            _IsNoSuitableWasDetected = value
            OnPropertyChanged("IsNoSuitableWasDetected")
        End Set
    End Property

    Public Property IsGettingFaceDetect As Boolean
        Get
            Return _IsGettingDetect
        End Get
        Set(value As Boolean)
            _IsGettingDetect = value
            OnPropertyChanged("IsGettingFaceDetect")
        End Set
    End Property

    Public Property IsVisbleMaximize As Boolean
        Get
            Return _IsVisbleMaximize
        End Get
        Set(value As Boolean)
            _IsVisbleMaximize = value
            OnPropertyChanged("IsVisbleMaximize")
        End Set
    End Property

    Public Property IsVisbleRestore As Boolean
        Get
            Return _IsVisbleRestore
        End Get
        Set(value As Boolean)
            _IsVisbleRestore = value
            OnPropertyChanged("IsVisbleRestore")
        End Set
    End Property

    Public Property IsLoadingDefaultImage As Boolean
        Get
            Return _IsLoadingDefaultImage
        End Get
        Set(value As Boolean)
            _IsLoadingDefaultImage = value
            OnPropertyChanged("IsLoadingDefaultImage")
        End Set
    End Property

    Public Property IsVisibleNotMeetRecommendedPixelMessages As Boolean
        Get
            Return _IsVisibleNotMeetRecommendedPixelMessages
        End Get
        Set(value As Boolean)
            _IsVisibleNotMeetRecommendedPixelMessages = value
            OnPropertyChanged("IsVisibleNotMeetRecommendedPixelMessages")
        End Set
    End Property

    Public Property NotMeetRecommendedPixelMessages As String
        Get
            Return _NotMeetRecommendedPixelMessages
        End Get
        Set(value As String)
            _NotMeetRecommendedPixelMessages = value
            OnPropertyChanged("NotMeetRecommendedPixelMessages")
        End Set
    End Property

    Public Property PhotoSimilarity As Integer
        Get
            Return _PhotoSimilarity
        End Get
        Set(value As Integer)
            _PhotoSimilarity = value
            ' The custom event fires before PropertyChanged, with the new value already stored in
            ' the field.
            RaiseEvent OnPhotoSimilarityValueChanged(value)
            OnPropertyChanged("PhotoSimilarity")

        End Set
    End Property

    ''' <summary>Up and Down keys in the similarity box: one step, within 0 to 100.</summary>
    Public ReadOnly Property IncreaseSimilarityCommand As ICommand = New RelayCommand(Sub(p) PhotoSimilarity = Math.Min(100, PhotoSimilarity + 1))
    Public ReadOnly Property DecreaseSimilarityCommand As ICommand = New RelayCommand(Sub(p) PhotoSimilarity = Math.Max(0, PhotoSimilarity - 1))

    Public Property SliderValue As Integer
        Get
            Return _SliderValue
        End Get
        Set(value As Integer)
            _SliderValue = value
            OnPropertyChanged("SliderValue")
            ' Writes the backing field, so OnPhotoSimilarityValueChanged is not raised; each
            ' slider step is 50 similarity points, e.g. SliderValue 2 gives PhotoSimilarity 100.
            _PhotoSimilarity = _SliderValue * 50
            OnPropertyChanged("PhotoSimilarity")
        End Set
    End Property

    Public Property DisplayTextNoteDetected As String
        Get
            Return _DisplayTextNoteDetected
        End Get
        Set(value As String)
            _DisplayTextNoteDetected = value
            OnPropertyChanged("DisplayTextNoteDetected")
        End Set
    End Property

    Public Property DisplayTextNoteSelectDetected As String
        Get
            Return _DisplayTextNoteSelectDetected
        End Get
        Set(value As String)
            _DisplayTextNoteSelectDetected = value
            OnPropertyChanged("DisplayTextNoteSelectDetected")
        End Set
    End Property

    Public Property NoSuitableWasDetected As String
        Get
            Return _NoSuitableWasDetected
        End Get
        Set(value As String)
            _NoSuitableWasDetected = value
            OnPropertyChanged("NoSuitableWasDetected")
        End Set
    End Property

    Public Property ImageGrid As Grid
        Get
            Return _ImageGrid
        End Get
        Set(value As Grid)
            _ImageGrid = value
            OnPropertyChanged("ImageGrid")
        End Set
    End Property

    ''' <summary>
    ''' Check-area constructor: the given image is searched for a face when the wait ends. It does
    ''' not chain to the type constructor, so SystemTypeDetect and the hint texts keep their default
    ''' values.
    ''' </summary>
    Public Sub New(bmpSource As ImageSource)
        Initialize()
        _IsCheckArea = True
        _ImageSource = bmpSource
        ' An empty name is enough here, because in this mode the tick reads _ImageSource, or the
        ' temp copy when one exists, rather than a file name.
        StartTracking(String.Empty)
    End Sub

    ''' <summary>
    ''' File mode: shows the unrotated file right away and starts the wait. Detection of the given
    ''' type runs from the file when it ends; the type's hint texts and the canvas are set as well.
    ''' </summary>
    Public Sub New(filename As String, imageCanvas As Canvas, Optional detectType As Constants.SystemTypeDetect = Constants.SystemTypeDetect.Face)
        ' Sets the type, the hint texts and IsLoadingDefaultImage True, which the next line turns
        ' off again.
        Me.New(detectType)
        IsLoadingDefaultImage = False
        _ImageCanvas = imageCanvas
        _IsCheckArea = False
        _OriginalFileName = filename
        ' There is no catch here, so an unreadable file throws out of the constructor through
        ' Image.FromFile.
        PreviewImage = LoadImageFile(filename, Rotation.Rotate0)
        If _DetectImageList Is Nothing Then
            _DetectImageList = New ObservableCollection(Of BaseDetectItem)
        End If
        StartTracking(filename)
    End Sub

    ''' <summary>
    ''' Base constructor: stores the type and picks the two hint texts for it; for a type with no
    ''' case the texts stay Nothing.
    ''' </summary>
    Public Sub New(Optional detectType As Constants.SystemTypeDetect = Constants.SystemTypeDetect.Face)
        SystemTypeDetect = detectType
        IsLoadingDefaultImage = True
        Select Case detectType
            Case Constants.SystemTypeDetect.Face
                _DisplayTextNoteDetected = My.Resources.DisplayTextNoteDetectedFace
                _DisplayTextNoteSelectDetected = My.Resources.DisplayTextNoteSelectDetectedFace
            Case Constants.SystemTypeDetect.People
                _DisplayTextNoteDetected = My.Resources.DisplayTextNoteDetectedPeople
                _DisplayTextNoteSelectDetected = My.Resources.DisplayTextNoteSelectDetectedPeople
            Case Constants.SystemTypeDetect.Vehicle
                _DisplayTextNoteDetected = My.Resources.DisplayTextNoteDetectedVehicle
                _DisplayTextNoteSelectDetected = My.Resources.DisplayTextNoteSelectDetectedVehicle
            Case Else
                ' Thông thương sẽ không đi vào đây, nếu có mới chú ý đến việc xử lý
        End Select
    End Sub

    ''' <summary>
    ''' Puts the view model into check-area mode with both loading flags on; those two flags are
    ''' written to their fields, so bound views get no notification for them here.
    ''' </summary>
    Public Sub Initialize()
        IsCheckArea = True
        _IsLoadingDetect = True
        _IsGettingDetect = True
        If _DetectImageList Is Nothing Then
            _DetectImageList = New ObservableCollection(Of BaseDetectItem)
        End If
    End Sub

    ''' <summary>
    ''' Switches to file mode on a new file. If a wait is already running, StartTracking keeps that
    ''' timer and the current list and only restarts the five-second wait.
    ''' </summary>
    Public Sub BeginDetectFace(filename As String)
        IsCheckArea = False
        _OriginalFileName = filename
        IsLoadingDefaultImage = False
        PreviewImage = LoadImageFile(filename, Rotation.Rotate0)
        If _DetectImageList Is Nothing Then
            _DetectImageList = New ObservableCollection(Of BaseDetectItem)
        End If
        StartTracking(filename)
    End Sub

    ''' <summary>
    ''' Decodes with System.Drawing, rotates in memory, then re-encodes to PNG in a MemoryStream for
    ''' WPF. Disposing the Drawing image releases the lock Image.FromFile keeps on the file, and
    ''' OnLoad makes EndInit read the whole stream, so the BitmapImage stays usable after the Using
    ''' disposes it. Rotate0 leaves the pixels as loaded.
    ''' </summary>
    Public Function LoadImageFile(path As String, rotation As Rotation) As BitmapSource
        Dim getImage = System.Drawing.Image.FromFile(path)
        If rotation = Rotation.Rotate90 Then
            getImage.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone)
        ElseIf rotation = Rotation.Rotate180 Then
            getImage.RotateFlip(System.Drawing.RotateFlipType.Rotate180FlipNone)
        ElseIf rotation = Rotation.Rotate270 Then
            getImage.RotateFlip(System.Drawing.RotateFlipType.Rotate270FlipNone)
        End If

        ' Recorded even for Rotate0, so the preview and SetupMetadataOnImage work from one current
        ' angle.
        _CurrenRotation = rotation
        Dim getBitmapImage As New BitmapImage()
        Using ms = New MemoryStream()
            getImage.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            getImage.Dispose()
            ms.Position = 0
            getBitmapImage.BeginInit()
            getBitmapImage.StreamSource = ms
            getBitmapImage.CacheOption = BitmapCacheOption.OnLoad
            getBitmapImage.EndInit()
        End Using
        Return getBitmapImage
    End Function

    ''' <summary>
    ''' Stores the canvas and rectangle the mask methods draw on. SetEyeMask reads both, so if a
    ''' check-area detection finds a face before this is called, the exception lands in that
    ''' method's catch and PreviewImage is not updated.
    ''' </summary>
    Public Sub SetImageControl(imageCanvas As Canvas, faceRectangle As Rectangle)
        _ImageCanvas = imageCanvas
        _ItemRectangle = faceRectangle
    End Sub

    ''' <summary>
    ''' Stops the wait and frees the images and detected items. The stopwatch is set to Nothing and
    ''' StartTracking uses it without a check, so tracking can't be started on this instance after
    ''' this call.
    ''' </summary>
    Public Sub ClearImageControl()
        StopTracking()
        If _StopWatchTraking IsNot Nothing Then
            _StopWatchTraking.Stop()
            _StopWatchTraking = Nothing
        End If
        ResetEyeMask()
        _OriginalFileName = Nothing
        _ImageSource = Nothing
        If Eye IsNot Nothing Then
            Eye.Dispose()
            Eye = Nothing
        End If
        PreviewImage = Nothing
        If DetectImageList IsNot Nothing Then
            For Each image In DetectImageList
                image.Dispose()
            Next
            ' Items are disposed before the list is cleared and dropped, so views bound to
            ' DetectImageList then see Nothing.
            DetectImageList.Clear()
            DetectImageList = Nothing
        End If

        If DetectItemSelected IsNot Nothing Then
            DetectItemSelected.Dispose()
            ' Goes through the property, which runs SelectionChangePreviewImage; that does nothing
            ' when the selection is Nothing.
            DetectItemSelected = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes the image to a temp bitmap, or loads the rotated temp copy, runs face detection on
    ''' that file and keeps only the first face. Its box becomes Eye and is drawn on the UI thread,
    ''' then the bitmap becomes the preview. Returns Nothing when no face is found, the file is
    ''' missing or an exception is logged before a face was taken.
    ''' </summary>
    Public Function CheckAreaItemImage(image As ImageSource, Optional isSelectFaceDetect As Boolean = False) As BaseDetectItem
        Dim newFaceFileName As String = String.Empty
        Dim newBitmap As System.Drawing.Bitmap = Nothing
        Dim newItem As BaseDetectItem = Nothing
        Try
            If String.IsNullOrEmpty(_RotationFileName) Then
                ' The two names keep the selection crop and the whole-area image apart;
                ' File.Exists below checks the name as given, relative to the working directory.
                Dim fileName = IIf(isSelectFaceDetect, "detect_face_select.bmp", "detect_face_area.bmp")
                newBitmap = Utilities.SaveFileDetectFaceTemp(image, fileName)
                newFaceFileName = fileName
            Else
                If Not String.IsNullOrEmpty(_RotationFileName) Then
                    newBitmap = System.Drawing.Image.FromFile(_RotationFileName)
                End If
                newFaceFileName = _RotationFileName
            End If
            If Not String.IsNullOrEmpty(newFaceFileName) AndAlso File.Exists(newFaceFileName) Then
                Dim newFaceListItemSource = New ObservableCollection(Of BaseDetectItem)(FaceDetectUtils.GetTrackingFaceFromFile(newFaceFileName))
                If newFaceListItemSource IsNot Nothing AndAlso newFaceListItemSource.Count > 0 Then
                    newItem = newFaceListItemSource.FirstOrDefault
                    Eye = New RegEye() With {.FacePosX = newItem.ItemCoordinateX, .FacePosY = newItem.ItemCoordinateY, .FacePosW = newItem.ItemWidth, .FacePosH = newItem.ItemHeight}
                    ' Invoke blocks until the UI thread has drawn the mask, and an exception
                    ' thrown there comes back to this method's catch.
                    Application.Current.Dispatcher.Invoke(Sub()
                                                               If newBitmap IsNot Nothing Then
                                                                   SetEyeMask(newBitmap)
                                                               End If
                                                           End Sub)
                End If
            End If
            ' Runs whether or not a face was found, so the preview shows the tested image even
            ' when the result is Nothing.
            If newBitmap IsNot Nothing Then
                PreviewImage = BaseViewModel.BitmapToImageSource(newBitmap)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return newItem
    End Function

    ''' <summary>
    ''' Same steps as CheckAreaItemImage but taking a BitmapSource; SelectionChangePreviewImage
    ''' calls it with isSelectFaceDetect True for the chosen crop.
    ''' </summary>
    Public Function CheckAreaFaceImage(image As BitmapSource, Optional isSelectFaceDetect As Boolean = False) As BaseDetectItem
        Dim newFaceFileName As String = String.Empty
        Dim newBitmap As System.Drawing.Bitmap = Nothing
        Dim newItem As BaseDetectItem = Nothing
        Try
            If String.IsNullOrEmpty(_RotationFileName) Then
                Dim fileName = IIf(isSelectFaceDetect, "detect_face_select.bmp", "detect_face_area.bmp")
                newBitmap = Utilities.SaveFileDetectFaceTemp(image, fileName)
                newFaceFileName = fileName
            Else
                If Not String.IsNullOrEmpty(_RotationFileName) Then
                    newBitmap = System.Drawing.Image.FromFile(_RotationFileName)
                End If
                newFaceFileName = _RotationFileName
            End If
            If Not String.IsNullOrEmpty(newFaceFileName) AndAlso File.Exists(newFaceFileName) Then
                Dim newFaceListItemSource = New ObservableCollection(Of BaseDetectItem)(FaceDetectUtils.GetTrackingFaceFromFile(newFaceFileName))
                If newFaceListItemSource IsNot Nothing AndAlso newFaceListItemSource.Count > 0 Then
                    newItem = newFaceListItemSource.FirstOrDefault
                    Eye = New RegEye() With {.FacePosX = newItem.ItemCoordinateX, .FacePosY = newItem.ItemCoordinateY, .FacePosW = newItem.ItemWidth, .FacePosH = newItem.ItemHeight}
                    Application.Current.Dispatcher.Invoke(Sub()
                                                               If newBitmap IsNot Nothing Then
                                                                   SetEyeMask(newBitmap)
                                                               End If
                                                           End Sub)
                End If
            End If
            If newBitmap IsNot Nothing Then
                PreviewImage = BaseViewModel.BitmapToImageSource(newBitmap)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return newItem
    End Function

    ''' <summary>
    ''' Draws the box of an already detected person or vehicle without detecting again. The bitmap
    ''' is kept in _Bitmap and the preview is not changed. Nothing is drawn while DetectImageList is
    ''' empty or the temp file is missing, and a Nothing item throws and is logged.
    ''' </summary>
    Public Sub CheckAreaPeopleImage(image As ImageSource, detectedFaceItem As BaseDetectItem)
        Dim newFaceFileName As String = String.Empty
        _Bitmap = Nothing
        Try
            If String.IsNullOrEmpty(_RotationFileName) Then
                Dim fileName As String = "detect_face_select.bmp"
                _Bitmap = Utilities.SaveFileDetectFaceTemp(image, fileName)
                newFaceFileName = fileName
            Else
                If Not String.IsNullOrEmpty(_RotationFileName) Then
                    _Bitmap = System.Drawing.Image.FromFile(_RotationFileName)
                End If
                newFaceFileName = _RotationFileName
            End If
            If Not String.IsNullOrEmpty(newFaceFileName) AndAlso File.Exists(newFaceFileName) Then
                If DetectImageList IsNot Nothing AndAlso DetectImageList.Count > 0 Then
                    ' The item's scale factors are copied too, because SetEyeMaskPeople divides
                    ' the bitmap size by them.
                    Eye = New RegEye() With {.FacePosX = detectedFaceItem.ItemCoordinateX, .FacePosY = detectedFaceItem.ItemCoordinateY, .FacePosW = detectedFaceItem.ItemWidth, .FacePosH = detectedFaceItem.ItemHeight,
                        .ScaleX = detectedFaceItem.ScaleX, .ScaleY = detectedFaceItem.ScaleY}
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              If _Bitmap IsNot Nothing Then
                                                                  SetEyeMaskPeople(_Bitmap)
                                                              End If
                                                          End Sub)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Starts or extends the wait before detection. The stopwatch is always restarted; only when no
    ''' timer exists are the flags and list reset, _OriginalFileName stored and a new 500 ms timer
    ''' started. Calling it during a wait therefore pushes detection back by the full span without
    ''' changing the file.
    ''' </summary>
    Public Sub StartTracking(imageFile As String)
        _StopWatchTraking.Reset()
        If _TrackingTimer Is Nothing Then
            IsNoSuitableWasDetected = False
            IsShowImageList = False
            IsGettingFaceDetect = True
            DetectImageList = New ObservableCollection(Of BaseDetectItem)
            _TrackingTimer = New Timer
            _OriginalFileName = imageFile
            AddHandler _TrackingTimer.Elapsed, AddressOf TrackingFaceTimer_Tick
            _TrackingTimer.Interval = _FaceTrackInterval
            _TrackingTimer.Start()
        End If
        _StopWatchTraking.Start()
        ' The tick measures its next interval from this value.
        _StopWatchTrakingLastElapsed = 0
    End Sub

    ''' <summary>
    ''' The handler is removed before the timer is dropped, so later Elapsed events no longer reach
    ''' the tick; leaving the field Nothing is what lets StartTracking build a fresh timer.
    ''' </summary>
    Public Sub StopTracking()
        If _TrackingTimer IsNot Nothing Then
            RemoveHandler _TrackingTimer.Elapsed, AddressOf TrackingFaceTimer_Tick
            _TrackingTimer.Stop()
            _TrackingTimer = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Maps Eye from bitmap pixels to canvas units with separate X and Y factors, then clamps the
    ''' box to the canvas. Example: canvas 400x300 and bitmap 800x600 give 0.5 on both axes, so a
    ''' face at 200,100 sized 100x120 becomes left 100, top 50, 50x60. The factors use the canvas's
    ''' set Width and Height, not its actual size.
    ''' </summary>
    Private Sub SetEyeMask(bmp As System.Drawing.Bitmap)
        Dim scaleX As Double = (_ImageCanvas.Width) / (bmp.Width)
        Dim scaleY As Double = (_ImageCanvas.Height) / (bmp.Height)
        Dim _left As Double = (Eye.FacePosX * scaleX)
        Dim _top As Double = (Eye.FacePosY * scaleY)
        Dim _width As Double = (Eye.FacePosW * scaleX)
        Dim _height As Double = (Eye.FacePosH * scaleY)
        ' Left and top are kept within 0 and the canvas size, then width and height are cut so the
        ' box ends at the canvas edge, e.g. left 380 with width 50 on a 400-wide canvas gives
        ' width 20.
        If _left < 0 Then
            _left = 0
        ElseIf _left > _ImageCanvas.Width Then
            _left = _ImageCanvas.Width
        End If
        If _top < 0 Then
            _top = 0
        ElseIf _top > _ImageCanvas.Height Then
            _top = _ImageCanvas.Height
        End If
        If _width < 0 Then
            _width = 0
        ElseIf (_left + _width) > _ImageCanvas.Width Then
            _width = (_ImageCanvas.Width - _left)
        End If
        If _height < 0 Then
            _height = 0
        ElseIf (_top + _height) > _ImageCanvas.Height Then
            _height = (_ImageCanvas.Height - _top)
        End If
        _ItemRectangle.Height = _height
        _ItemRectangle.Width = _width
        _ItemRectangle.Stroke = Brushes.White
        _ItemRectangle.StrokeThickness = 1
        Canvas.SetLeft(_ItemRectangle, _left)
        Canvas.SetTop(_ItemRectangle, _top)
    End Sub

    ''' <summary>
    ''' The bitmap size divided by the item's scale gives the image size the box was measured in,
    ''' and the smaller of the two canvas ratios fits that image into the canvas with its aspect
    ''' kept. Example: canvas 400x300, bitmap 200x200 and scale 1 give ratios 2 and 1.5, so 1.5 is
    ''' used and a box at 20,40 sized 60x80 becomes 30,60 sized 90x120.
    ''' </summary>
    Private Sub SetEyeMaskPeople(bmp As System.Drawing.Bitmap)
        Dim scaleX As Double = (_ImageCanvas.Width) / (bmp.Width / Eye.ScaleX)
        Dim scaleY As Double = (_ImageCanvas.Height) / (bmp.Height / Eye.ScaleY)
        Dim ratioDistance = Math.Min(scaleX, scaleY)
        Dim _left As Double = (Eye.FacePosX * ratioDistance)
        Dim _top As Double = (Eye.FacePosY * ratioDistance)
        Dim _width As Double = (Eye.FacePosW * ratioDistance)
        Dim _height As Double = (Eye.FacePosH * ratioDistance)
        If _left < 0 Then
            _left = 0
        ElseIf _left > _ImageCanvas.Width Then
            _left = _ImageCanvas.Width
        End If
        If _top < 0 Then
            _top = 0
        ElseIf _top > _ImageCanvas.Height Then
            _top = _ImageCanvas.Height
        End If
        If _width < 0 Then
            _width = 0
        ElseIf (_left + _width) > _ImageCanvas.Width Then
            _width = (_ImageCanvas.Width - _left)
        End If
        If _height < 0 Then
            _height = 0
        ElseIf (_top + _height) > _ImageCanvas.Height Then
            _height = (_ImageCanvas.Height - _top)
        End If
        _ItemRectangle.Height = _height
        _ItemRectangle.Width = _width
        _ItemRectangle.Stroke = Brushes.Yellow
        _ItemRectangle.StrokeThickness = 2

        ' The image grid sits centred in the canvas, so half the size difference is added to the
        ' position: a 300x300 grid on a 400x300 canvas shifts the box 50 to the right, to 80,60.
        ' ImageGrid must be assigned before this runs, and the clamping above happens before this
        ' offset.
        If _ImageCanvas IsNot Nothing Then
            _CanvasLeft = (_ImageCanvas.Width - _ImageGrid.ActualWidth) / 2
            _CanvasTop = (_ImageCanvas.Height - _ImageGrid.ActualHeight) / 2
        End If
        Canvas.SetLeft(_ItemRectangle, _left + _CanvasLeft)
        Canvas.SetTop(_ItemRectangle, _top + _CanvasTop)
    End Sub

    ''' <summary>
    ''' Does all its work on the UI dispatcher. It stops the timer while working; before the span
    ''' ends it restarts it with a shorter interval, and after the span it runs detection once and
    ''' discards the timer.
    ''' </summary>
    Private Sub TrackingFaceTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Application.Current.Dispatcher.Invoke(Sub()
                                                  With CType(sender, Timer)
                                                      If sender IsNot Nothing Then
                                                          .[Stop]()
                                                      End If
                                                      ' After 5000 ms, check-area mode looks for a face in
                                                      ' _ImageSource, while file mode runs the type's
                                                      ' detector on the temp copy when one is set, else on
                                                      ' the original.
                                                      If _StopWatchTraking.ElapsedMilliseconds > _FaceTrackingSpan Then
                                                          _StopWatchTraking.Stop()
                                                          If _IsCheckArea Then
                                                              CheckAreaItemImage(_ImageSource)
                                                              IsShowImageList = False
                                                              IsLoadingDetect = False
                                                          Else
                                                              Dim imageFile As String = IIf(Not String.IsNullOrEmpty(_RotationFileName), _RotationFileName, _OriginalFileName)
                                                              GetTrackingFace(imageFile)
                                                          End If
                                                          IsGettingFaceDetect = False
                                                          ' The temp copy is removed only after detection has
                                                          ' read it; File.Exists on an empty name is False, so
                                                          ' nothing is deleted when no copy was made.
                                                          If (File.Exists(_RotationFileName)) Then
                                                              File.Delete(_RotationFileName)
                                                              _RotationFileName = String.Empty
                                                          End If
                                                          StopTracking()
                                                      Else
                                                          ' _StopWatchTrakingLastElapsed is only ever set to
                                                          ' 0, so this is the whole elapsed time: at the first
                                                          ' tick near 500 ms the next interval is about 0 and
                                                          ' is raised to 10, so later checks run about every
                                                          ' 10 ms until the span passes.
                                                          Dim interval As Long = _StopWatchTraking.ElapsedMilliseconds - _StopWatchTrakingLastElapsed
                                                          Dim _nextInterval = _FaceTrackInterval - interval
                                                          If Not _nextInterval >= MinTimerInterval Then
                                                              _nextInterval = MinTimerInterval
                                                          End If
                                                          If sender IsNot Nothing Then
                                                              .Interval = _nextInterval
                                                              .Start()
                                                          End If
                                                      End If
                                                  End With
                                              End Sub)
    End Sub

    ''' <summary>
    ''' Fills DetectImageList using the detector for SystemTypeDetect and sets the matching
    ''' not-found text. A non-empty list is shown; an empty one, or a type with no case, which keeps
    ''' the list StartTracking made, sets IsNoSuitableWasDetected. An exception is logged and
    ''' neither flag changes.
    ''' </summary>
    Private Sub GetTrackingFace(filename As String)
        Try
            Select Case SystemTypeDetect
                Case Constants.SystemTypeDetect.Face
                    DetectImageList = New ObservableCollection(Of BaseDetectItem)(FaceDetectUtils.GetTrackingFaceFromFile(filename))
                    NoSuitableWasDetected = My.Resources.NoSuitableFaceWasDetected

                Case Constants.SystemTypeDetect.People
                    DetectImageList = New ObservableCollection(Of BaseDetectItem)(FaceDetectUtils.GetTrackingPeopleFromFile(filename))
                    NoSuitableWasDetected = My.Resources.NoSuitablePeopleWasDetected

                Case Constants.SystemTypeDetect.Vehicle
                    DetectImageList = New ObservableCollection(Of BaseDetectItem)(FaceDetectUtils.GetTrackingVehicleFromFile(filename))
                    NoSuitableWasDetected = My.Resources.NoSuitableVehicleWasDetected
            End Select

            If DetectImageList IsNot Nothing AndAlso DetectImageList.Count > 0 Then
                IsShowImageList = True
            Else
                IsNoSuitableWasDetected = True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every selection change. A width of 100 or less shows the type's warning, formatted
    ''' with a line break as {0} and the width as {1}; e.g. 80 shows it and raises
    ''' OnHandleVisibleWarningMessage, while 101 or a missing width hides it.
    ''' </summary>
    Private Sub SelectionChangePreviewImage()
        If DetectItemSelected IsNot Nothing Then
            If DetectItemSelected.ItemWidth IsNot Nothing AndAlso DetectItemSelected.ItemWidth <= 100 Then
                Select Case SystemTypeDetect
                    Case Constants.SystemTypeDetect.People
                        NotMeetRecommendedPixelMessages = String.Format(My.Resources.PeopleNotMeetRecommendedPixelMessages, vbCrLf, DetectItemSelected.ItemWidth)
                    Case Constants.SystemTypeDetect.Vehicle
                        NotMeetRecommendedPixelMessages = String.Format(My.Resources.VehicleNotMeetRecommendedPixelMessages, vbCrLf, DetectItemSelected.ItemWidth)
                    Case Constants.SystemTypeDetect.Face
                        NotMeetRecommendedPixelMessages = String.Format(My.Resources.FaceNotMeetRecommendedPixelMessages, vbCrLf, DetectItemSelected.ItemWidth)
                End Select

                IsVisibleNotMeetRecommendedPixelMessages = True
                RaiseEvent OnHandleVisibleWarningMessage()
            Else
                IsVisibleNotMeetRecommendedPixelMessages = False
            End If

            ' Back to check-area mode with a clear mask and angle, so a later RotateImage only
            ' clears the mask instead of reloading the file. The CheckArea calls below read the
            ' temp copy instead of the crop if _RotationFileName is still set.
            IsCheckArea = True
            ResetEyeMask()
            _CurrenRotation = Rotation.Rotate0
            ' For faces, the selection is replaced by the first face found inside its crop, and
            ' kept when none is found there. This writes the backing field, so no change
            ' notification fires and this method is not re-entered.
            Dim image = BaseViewModel.Base64ToImage(DetectItemSelected.Base64DetectItem)
            Select Case SystemTypeDetect
                Case Constants.SystemTypeDetect.Face
                    _DetectItemSelected = If(CheckAreaFaceImage(image, True), _DetectItemSelected)
                Case Constants.SystemTypeDetect.People
                    ' People and vehicles share one drawing path, using the selected item's own
                    ' image and box.
                    CheckAreaPeopleImage(_DetectItemSelected.ItemImage, _DetectItemSelected)
                Case Constants.SystemTypeDetect.Vehicle
                    CheckAreaPeopleImage(_DetectItemSelected.ItemImage, _DetectItemSelected)
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Collapses the box to zero size at the canvas origin; without a rectangle it does nothing.
    ''' </summary>
    Public Sub ResetEyeMask()
        If _ItemRectangle IsNot Nothing Then
            _ItemRectangle.Width = 0
            _ItemRectangle.Height = 0
            Canvas.SetLeft(_ItemRectangle, 0)
            Canvas.SetTop(_ItemRectangle, 0)
        End If
    End Sub

    ''' <summary>
    ''' Turns the image another 90 degrees and restarts detection. SetupMetadataOnImage writes the
    ''' rotated temp copy; in file mode the preview is reloaded from the original at the new angle,
    ''' in check-area mode only the mask is cleared. StopTracking comes first so StartTracking
    ''' builds a new timer and empties the list.
    ''' </summary>
    Public Sub RotateImage()
        Try
            SetupMetadataOnImage()
            If IsCheckArea Then
                ResetEyeMask()
            Else
                If Not String.IsNullOrEmpty(_OriginalFileName) AndAlso File.Exists(_OriginalFileName) Then
                    ' If the temp copy could not be written, _CurrenRotation is unchanged and this
                    ' reloads the same angle.
                    PreviewImage = LoadImageFile(_OriginalFileName, _CurrenRotation)
                End If
            End If
            StopTracking()
            StartTracking(_OriginalFileName)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Steps the angle 0, 90, 180, 270 and back to 0, and writes the original at that angle to
    ''' temp_image under C:\Temp with the original extension. The new angle and path are stored only
    ''' after the write succeeds; a failure is logged and both stay as they were.
    ''' </summary>
    Private Sub SetupMetadataOnImage()
        Try
            If Not String.IsNullOrEmpty(_OriginalFileName) AndAlso File.Exists(_OriginalFileName) Then
                Dim rotationFilename = System.IO.Path.Combine("C:\Temp\", "temp_image" & System.IO.Path.GetExtension(_OriginalFileName))
                Dim newRotation As Rotation = Rotation.Rotate0
                Select Case _CurrenRotation
                    Case Rotation.Rotate0
                        newRotation = Rotation.Rotate90
                    Case Rotation.Rotate90
                        newRotation = Rotation.Rotate180
                    Case Rotation.Rotate180
                        newRotation = Rotation.Rotate270
                    Case Rotation.Rotate270
                        newRotation = Rotation.Rotate0
                End Select

                ' At 0 degrees the file is copied unchanged, over a temp file left there.
                If newRotation = Rotation.Rotate0 Then
                    File.Copy(_OriginalFileName, rotationFilename, True)
                Else
                    ' The encoder is saved inside this Using because the decoder, opened with
                    ' BitmapCacheOption.None, reads pixels from mstream only when they are needed.
                    Using mstream As Stream = File.Open(_OriginalFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Dim decoder = BitmapDecoder.Create(mstream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.None)
                        ' JpegBitmapEncoder.Rotation turns the pixels while encoding, so the
                        ' output is JPEG data whatever extension the path has.
                        Dim enc = New JpegBitmapEncoder()
                        enc = New JpegBitmapEncoder With {
                            .QualityLevel = 100
                        }

                        ' With metadata present, the frame is re-encoded with a clone of its
                        ' metadata after SkipMetadataImage has blanked many EXIF and GPS values;
                        ' without it, the frame is written as decoded.
                        If decoder.Frames(0) IsNot Nothing AndAlso decoder.Frames(0).Metadata IsNot Nothing Then
                            Dim baseFrame = DirectCast(decoder.Frames(0).Clone(), BitmapFrame)
                            Dim baseMetadata = CType(decoder.Frames(0).Metadata.Clone(), BitmapMetadata)
                            SkipMetadataImage(baseMetadata)
                            DirectCast(enc, JpegBitmapEncoder).Rotation = newRotation
                            enc.Frames.Add(BitmapFrame.Create(baseFrame, baseFrame.Thumbnail, baseMetadata, baseFrame.ColorContexts))
                        Else
                            DirectCast(enc, JpegBitmapEncoder).Rotation = newRotation
                            enc.Frames.Add(BitmapFrame.Create(decoder.Frames(0), decoder.Frames(0).Thumbnail,
                                CType(decoder.Frames(0).Metadata, BitmapMetadata), decoder.Frames(0).ColorContexts))
                        End If
                        Using outStream As Stream = File.Open(rotationFilename, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                            enc.Save(outStream)
                        End Using
                    End Using
                End If
                _CurrenRotation = newRotation
                _RotationFileName = rotationFilename
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Bỏ đi thông tin metadata trong file ảnh để lấy đúng kích thước ảnh
    ''' </summary>
    Private Sub SkipMetadataImage(metadata As BitmapMetadata)
        Try
            ' Tries every tag number from 270 to 42016 except the listed ones, each under four
            ' query paths: under app1 or directly under ifd, in the main EXIF directory and in its
            ' sub-directory. Each query goes through ClearMetadataInfo, so an absent tag is
            ' skipped and a failing one is logged without ending the loop.
            For i As Integer = 270 To 42016
                Select Case i
                    ' These numbers are left as they are.
                    Case 274, 277, 282, 283, 284, 296, 530, 531
                    Case Else
                        Dim query = "/app1/ifd/exif:{uint=" & i & "}"
                        ClearMetadataInfo(query, metadata)
                        query = "/app1/ifd/exif/subifd:{uint=" & i & "}"
                        ClearMetadataInfo(query, metadata)
                        query = "/ifd/exif:{uint=" & i & "}"
                        ClearMetadataInfo(query, metadata)
                        query = "/ifd/exif/subifd:{uint=" & i & "}"
                        ClearMetadataInfo(query, metadata)
                End Select
            Next
            ' GPS entries 0 to 4 are blanked the same way, under both path styles.
            For i As Integer = 0 To 4
                Dim query = "/app1/ifd/gps/{ulong=" & i & "}"
                ClearMetadataInfo(query, metadata)
                query = "/ifd/gps/{ulong=" & i & "}"
                ClearMetadataInfo(query, metadata)
            Next

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Blanks one metadata value in place: strings become empty, values whose text parses as an
    ''' unsigned integer become 0, and other values, or a query that returns Nothing, are left
    ''' unchanged. Exceptions are logged here so the caller's loop goes on.
    ''' </summary>
    Private Sub ClearMetadataInfo(query As String, metadata As BitmapMetadata)
        Try
            Dim tempMetadata As Object = metadata.GetQuery(query)
            If tempMetadata IsNot Nothing Then
                If TypeOf tempMetadata Is String Then
                    metadata.SetQuery(query, String.Empty)
                Else
                    Dim value As ULong
                    If ULong.TryParse(tempMetadata.ToString(), value) Then
                        metadata.SetQuery(query, 0)
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the file to the fixed temp path first, over a copy left there. If that copy fails,
    ''' the exception is logged and tracking is not started.
    ''' </summary>
    Public Sub TrackingImage(imageFile As String, imageCanvas As Canvas, imageRectangle As Rectangle)
        ' Stored before the existence check, so a missing file still replaces the name even though
        ' tracking is not started.
        _OriginalFileName = imageFile
        Try
            If Not String.IsNullOrEmpty(_OriginalFileName) AndAlso File.Exists(_OriginalFileName) Then
                Dim rotationFilename = System.IO.Path.Combine("C:\Temp\", "temp_image" & System.IO.Path.GetExtension(imageFile))
                ' With _RotationFileName set, the tick detects on this copy and deletes it
                ' afterwards; in check-area mode CheckAreaItemImage reads it as well.
                File.Copy(imageFile, rotationFilename, True)
                _RotationFileName = rotationFilename
                SetImageControl(imageCanvas, imageRectangle)
                StartTracking(imageFile)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Keeps a second Dispose from running the cleanup again.
    ''' </summary>
    Private _DisposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the disposing path frees anything; the flag is set in both cases.
        If Not _DisposedValue Then
            If disposing Then
                StopTracking()
                If _StopWatchTraking IsNot Nothing Then
                    _StopWatchTraking.Stop()
                    _StopWatchTraking = Nothing
                End If

                _OriginalFileName = Nothing
                If (_ImageCanvas IsNot Nothing) Then
                    ' Removes every child from the canvas, not only the mask rectangle.
                    _ImageCanvas.Children.Clear()
                    _ImageCanvas = Nothing
                End If

                _ItemRectangle = Nothing
                _ImageSource = Nothing
                If Eye IsNot Nothing Then
                    Eye.Dispose()
                    Eye = Nothing
                End If
                PreviewImage = Nothing
                If DetectImageList IsNot Nothing Then
                    For Each image In DetectImageList
                        image.Dispose()
                    Next
                    DetectImageList.Clear()
                    DetectImageList = Nothing
                End If

                If DetectItemSelected IsNot Nothing Then
                    DetectItemSelected.Dispose()
                    DetectItemSelected = Nothing
                End If

                ' The bitmap kept by CheckAreaPeopleImage for drawing is released only here.
                If _Bitmap IsNot Nothing Then
                    _Bitmap.Dispose()
                    _Bitmap = Nothing
                End If

            End If
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Cleanup has already run, so a finalizer that a derived class adds is skipped.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
