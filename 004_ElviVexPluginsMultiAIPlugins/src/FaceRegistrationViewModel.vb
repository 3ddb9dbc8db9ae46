' Grabs video frames for face tracking and gathers the detected faces for registration.
' Construction starts a background task that sets up the fields on the UI dispatcher and then
' calls StartFaceTracking. That takes a first snapshot, then starts a timer whose ticks take
' further snapshots on the dispatcher until the tracking stopwatch passes FaceTrackingSpan. The
' last tick restores the video's original paused state and appends FaceDetectUtils' tracked faces
' to DetectFaceImageList. Events from ConditionSearchModel and changes to the face selection drive
' the two registration buttons, and those buttons open InformationRegistrationWindow.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Threading
Imports ElviVex.Plugins.MultiAIPlugins.Utilities


Public Class FaceRegistrationViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable

    ''' <summary>
    ''' Set once during construction and never read elsewhere in this class.
    ''' </summary>
    Private _CameraId As String
    Private _VideoController As ASM300VideoPlayer
    Private _FaceTrackingTimer As System.Timers.Timer = Nothing
    ''' <summary>
    ''' Measures time since tracking began; each tick compares it with FaceTrackingSpan to decide
    ''' whether to take another snapshot or finish.
    ''' </summary>
    Private _StopWatchTraking As New Stopwatch
    ''' <summary>
    ''' Stopwatch reading taken at the start of a tick's snapshot work, so the tick can work out how
    ''' long that work took.
    ''' </summary>
    Private _StopWatchTrakingLastElapsed As Int64 = 0
    ''' <summary>
    ''' Lower bound for the shortened timer interval, so the timer is never given a zero or negative
    ''' interval.
    ''' </summary>
    Private Const MinTimerInterval As Integer = 10 'miliseconds
    ''' <summary>
    ''' Must stay below FaceTrackingSpan; with 500 and 5000 ms at most about ten ticks fit, fewer
    ''' when snapshots stretch a tick.
    ''' </summary>
    Private Const FaceTrackInterval As Double = 500 'miliseconds < FaceTrackingSpan
    ''' <summary>
    ''' Once the tracking stopwatch exceeds this value, the next tick ends tracking instead of
    ''' taking another snapshot.
    ''' </summary>
    Private Const FaceTrackingSpan As Double = 5000 'miliseconds
    Private Const FaceListSize As Integer = 88
    Private Const ExcessRegion As Integer = 50
    ''' <summary>
    ''' Raised when the selected face is 75 pixels wide or less, after the warning text has been
    ''' set.
    ''' </summary>
    Public Event OnDisplayWarningMessage()
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Property setters pass literal names here, so renaming a property also means updating its
    ''' string.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Raises no change notification; this class only clears it in Dispose.
    ''' </summary>
    Public Property Base64DetectedFaceImage As String

    Private _PauseImage As Image
    Public Property PauseImage As Image
        Get
            Return _PauseImage
        End Get
        Set(ByVal value As Image)
            _PauseImage = value
            OnPropertyChanged("PauseImage")
        End Set
    End Property

    Private _IsEnableNewRegistrationButton As Boolean
    Public Property IsEnableNewRegistrationButton As Boolean
        Get
            Return _IsEnableNewRegistrationButton
        End Get
        Set(value As Boolean)
            _IsEnableNewRegistrationButton = value
            OnPropertyChanged("IsEnableNewRegistrationButton")
        End Set
    End Property

    Private _IsEnableAddRegistration As Boolean
    Public Property IsEnableAddRegistration As Boolean
        Get
            Return _IsEnableAddRegistration
        End Get
        Set(value As Boolean)
            _IsEnableAddRegistration = value
            OnPropertyChanged("IsEnableAddRegistration")
        End Set
    End Property

    Private _ConditionSearchModel As ConditionSearchViewModel
    Public Property ConditionSearchModel As ConditionSearchViewModel
        Get
            Return _ConditionSearchModel
        End Get
        Set(value As ConditionSearchViewModel)
            _ConditionSearchModel = value
            OnPropertyChanged("ConditionSearchModel")
        End Set
    End Property

    Private _DetectFaceImageList As ObservableCollection(Of BaseDetectItem)
    Public Property DetectFaceImageList As ObservableCollection(Of BaseDetectItem)
        Get
            Return _DetectFaceImageList
        End Get
        Set(ByVal value As ObservableCollection(Of BaseDetectItem))
            _DetectFaceImageList = value
            OnPropertyChanged("DetectFaceImageList")
        End Set
    End Property

    Private _FaceImageSelected As BaseDetectItem
    Public Property FaceImageSelected As BaseDetectItem
        Get
            Return _FaceImageSelected
        End Get
        Set(ByVal value As BaseDetectItem)
            _FaceImageSelected = value
            OnPropertyChanged("FaceImageSelected")
            ' Runs after the notification, so choosing a face in the view also updates each item's
            ' IsSelected flag, the pixel warning and the button states.
            FaceRegisteredItemSelectionChanged()
        End Set
    End Property

    Private _IsShowDetectFaceList As Boolean
    Public Property IsShowDetectFaceList As Boolean
        Get
            Return _IsShowDetectFaceList
        End Get
        Set(ByVal value As Boolean)
            _IsShowDetectFaceList = value
            OnPropertyChanged("IsShowDetectFaceList")
        End Set
    End Property

    Private _IsVideoPausedWhenStart As Boolean
    ''' <summary>
    ''' Has no change notification; it holds the paused state seen at construction so the last tick
    ''' can put the video back the way it was.
    ''' </summary>
    Public Property IsVideoPausedWhenStart As Boolean
        Get
            Return _IsVideoPausedWhenStart
        End Get
        Set(value As Boolean)
            _IsVideoPausedWhenStart = value
        End Set
    End Property

    Private _IsVisbleMaximize As Boolean = True
    Public Property IsVisbleMaximize As Boolean
        Get
            Return _IsVisbleMaximize
        End Get
        Set(value As Boolean)
            _IsVisbleMaximize = value
            OnPropertyChanged("IsVisbleMaximize")
        End Set
    End Property

    Private _IsVisbleRestore As Boolean = False
    Public Property IsVisbleRestore As Boolean
        Get
            Return _IsVisbleRestore
        End Get
        Set(value As Boolean)
            _IsVisbleRestore = value
            OnPropertyChanged("IsVisbleRestore")
        End Set
    End Property

    Private _IsVisibleFaceNotMeetRecommendedPixelMessages As Boolean = False
    Public Property IsVisibleFaceNotMeetRecommendedPixelMessages As Boolean
        Get
            Return _IsVisibleFaceNotMeetRecommendedPixelMessages
        End Get
        Set(value As Boolean)
            _IsVisibleFaceNotMeetRecommendedPixelMessages = value
            OnPropertyChanged("IsVisibleFaceNotMeetRecommendedPixelMessages")
        End Set
    End Property

    Private _FaceNotMeetRecommendedPixelMessages As String
    Public Property FaceNotMeetRecommendedPixelMessages As String
        Get
            Return _FaceNotMeetRecommendedPixelMessages
        End Get
        Set(ByVal value As String)
            _FaceNotMeetRecommendedPixelMessages = value
            OnPropertyChanged("FaceNotMeetRecommendedPixelMessages")
        End Set
    End Property

    ''' <summary>
    ''' The setup lambda runs through Dispatcher.Invoke, which does not return until it finishes, so
    ''' every field is set before StartFaceTracking runs. StartFaceTracking itself runs on the pool
    ''' thread, where WaitForVideoReady is able to poll.
    ''' </summary>
    Public Sub New(asmPlayer As ASM300VideoPlayer, cameraId As String, detectFaceThumbnailItem As DetectFaceThumbnailItem)
        Me._ConditionSearchModel = New ConditionSearchViewModel(Constants.PluginWorkspaceType.RecordingSearch, False)
        AddHandler Me._ConditionSearchModel.OnHandleDisableButton, AddressOf DisableButton
        AddHandler Me._ConditionSearchModel.OnHandleUpdateStatusButton, AddressOf UpdateButtonStatus
        Task.Factory.StartNew(Sub()
                                  System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                        Me.CreateDetectFaceItemFromThumbnail(detectFaceThumbnailItem)
                                                        ' Writes the backing field directly, so no change
                                                        ' notification is raised for this initial value.
                                                        Me._IsShowDetectFaceList = False
                                                        Me._CameraId = cameraId
                                                        Me._VideoController = asmPlayer
                                                        ' Read before any snapshot toggles playback, so it
                                                        ' records the user's own state.
                                                        Me.IsVideoPausedWhenStart = Me._VideoController.IsVideoPaused()

                                                        'Disable Drawning ROI on Video Player when videoPaused
                                                        Me._VideoController.EnableDrawObjectWhenVideoPaused = False
                                                    End Sub)

                                  Me.StartFaceTracking()
                              End Sub)
    End Sub

    'This constructor for Unit of Test
    Public Sub New(cameraId As String, base64thubmnail As String)
        ' This overload takes no controller and starts no tracking; it seeds the list with one
        ' item and shows the list at once.
        Me._ConditionSearchModel = New ConditionSearchViewModel(Constants.PluginWorkspaceType.RecordingSearch, False)
        AddHandler Me._ConditionSearchModel.OnHandleDisableButton, AddressOf DisableButton
        AddHandler Me._ConditionSearchModel.OnHandleUpdateStatusButton, AddressOf UpdateButtonStatus

        Dim detectMockItem As New BaseDetectItem With {.ItemImage = BaseViewModel.Base64ToImage(base64thubmnail), .Base64DetectItem = base64thubmnail, .ItemWidth = DetectPixelWidth}
        Me.DetectFaceImageList = New ObservableCollection(Of BaseDetectItem) From {
            detectMockItem
        }

        Me._CameraId = cameraId
        Me.IsShowDetectFaceList = True
    End Sub

    ''' <summary>
    ''' Replaces the list rather than clearing it, so bindings receive a new collection. If the
    ''' thumbnail is null or blank, or decoding throws, the new list is empty rather than Nothing.
    ''' </summary>
    Public Sub CreateDetectFaceItemFromThumbnail(detectFaceThumbnailItem As DetectFaceThumbnailItem)
        Dim baseDetectList As New List(Of BaseDetectItem)
        Try
            If detectFaceThumbnailItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(detectFaceThumbnailItem.Base64Thumbnail) Then
                Dim base64FaceThumbnail As String = detectFaceThumbnailItem.Base64Thumbnail
                Dim detectItemFromThumbnail As BaseDetectItem = Nothing
                detectItemFromThumbnail = New BaseDetectItem With {.ItemImage = BaseViewModel.Base64ToImage(base64FaceThumbnail), .Base64DetectItem = base64FaceThumbnail, .ItemWidth = DetectPixelWidth}

                If detectItemFromThumbnail IsNot Nothing Then
                    baseDetectList.Add(detectItemFromThumbnail)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try

        Me.DetectFaceImageList = New ObservableCollection(Of BaseDetectItem)(baseDetectList)
    End Sub

    ''' <summary>
    ''' Handles ConditionSearchModel's disable event by turning off both registration buttons.
    ''' </summary>
    Private Sub DisableButton()
        IsEnableNewRegistrationButton = False
        IsEnableAddRegistration = False
    End Sub

    ''' <summary>
    ''' New registration needs exactly one selected detected face, and add registration also needs
    ''' exactly one selected registered item. For example, one face with two registered items
    ''' selected enables only the new-registration button.
    ''' </summary>
    Private Sub UpdateButtonStatus()
        Dim isExistRegistedItemSelected As Boolean = False
        Dim isExistDetectItemSelected As Boolean = False
        If Me.ConditionSearchModel IsNot Nothing AndAlso Me.ConditionSearchModel.FaceRegisteredList IsNot Nothing Then
            If (From fr As FaceRegisteredItem In Me.ConditionSearchModel.FaceRegisteredList Where fr.IsSelected = True).Count = 1 Then
                isExistRegistedItemSelected = True
            End If
        End If

        If Me.DetectFaceImageList IsNot Nothing Then
            If (From detectItem As BaseDetectItem In Me.DetectFaceImageList Where detectItem.IsSelected = True).Count = 1 Then
                isExistDetectItemSelected = True
            End If
        End If

        Me.IsEnableNewRegistrationButton = isExistDetectItemSelected
        Me.IsEnableAddRegistration = If(isExistDetectItemSelected = True, isExistRegistedItemSelected, False)
    End Sub

    ''' <summary>
    ''' The first snapshot calls TrackingFace with True and later ticks pass False. The stopwatch
    ''' starts only after this first snapshot, so its time is not counted in FaceTrackingSpan. If a
    ''' timer already exists, only the stopwatch is reset.
    ''' </summary>
    Public Sub StartFaceTracking()
        Me._StopWatchTraking.Reset()
        GetSnapshot()
        FaceDetectUtils.TrackingFace(Me.PauseImage, True)
        ' Follows TrackingFace because the controller is given the same PauseImage that tracking
        ' has just used.
        DeleteTemporary()

        If _FaceTrackingTimer Is Nothing Then
            _FaceTrackingTimer = New Timers.Timer
            AddHandler _FaceTrackingTimer.Elapsed, AddressOf FaceTracking_Tick
            _FaceTrackingTimer.Interval = FaceTrackInterval
            _FaceTrackingTimer.Start()
        End If

        Me._StopWatchTraking.Start()
        Me._StopWatchTrakingLastElapsed = 0
    End Sub

    ''' <summary>
    ''' Does nothing when no timer exists. Detaching the handler before stopping means a tick that
    ''' has already fired is the last one to reach this object.
    ''' </summary>
    Public Sub StopFaceTracking()
        If _FaceTrackingTimer IsNot Nothing Then
            RemoveHandler _FaceTrackingTimer.Elapsed, AddressOf FaceTracking_Tick
            _FaceTrackingTimer.Stop()
            _FaceTrackingTimer = Nothing
            _StopWatchTraking = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Pauses the video if it is playing and may be changed, stores the current frame as
    ''' PauseImage, and then toggles playback once more if allowed. An exception is only logged, so
    ''' PauseImage can still hold the previous frame.
    ''' </summary>
    Private Sub GetSnapshot()
        Try
            If Not Me._VideoController.IsVideoPaused AndAlso Me._VideoController.CanChangeVideoStatus Then
                Me._VideoController.PlayPause()
            End If

            Me.PauseImage = Me._VideoController.GetImage()
            WaitForVideoReady()

            If Me._VideoController.CanChangeVideoStatus Then
                ' This toggle runs whether or not the video was paused above; the closing tick
                ' reconciles the final state with IsVideoPausedWhenStart.
                Me._VideoController.PlayPause()
                WaitForVideoReady()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Polls every 300 ms and gives up after 3000 ms (10 polls) without raising an error, so
    ''' callers go on even if the controller never became ready. On the UI thread (the tick) it does
    ''' not wait: the controller reports its status on that thread, so no wait there could end it.
    ''' </summary>
    Public Sub WaitForVideoReady()
        Try
            Const maxWaitTime As Int64 = 3000
            Dim waitedTime As Int64 = 0
            Const sleepTime As Int64 = 300

            ' Also exits at once when the controller reports it can change status, which is the
            ' normal end of the wait.
            While Not Me._VideoController.CanChangeVideoStatus AndAlso Not System.Windows.Application.Current.Dispatcher.CheckAccess()
                System.Threading.Thread.Sleep(sleepTime)
                waitedTime += sleepTime
                ' Checked after each sleep, so the total wait is at most maxWaitTime.
                If waitedTime >= maxWaitTime Then
                    Exit While
                End If
            End While
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' The controller is handed the frame that was just captured and processed.
    ''' </summary>
    Private Sub DeleteTemporary()
        Me._VideoController.DeleteTemporary(Me.PauseImage)
    End Sub

    ''' <summary>
    ''' If no model is set, the window gets an empty category list. The update path opens nothing
    ''' when no registered item is selected. Only the update path subscribes to deletion, while both
    ''' paths subscribe to update and category events.
    ''' </summary>
    Public Sub OpenInformationRegistrationWindow(isNewRegistration As Boolean)
        'Avoid blocking popup
        If Not Utilities.IsWindowActivated(Of InformationRegistrationWindow)() Then
            Dim infoWindow As InformationRegistrationWindow = Nothing
            Dim categoryList As New List(Of String)
            If Me.ConditionSearchModel IsNot Nothing Then
                categoryList = Me.ConditionSearchModel.CategoryList.ToList()
            End If

            If isNewRegistration = False Then
                Dim faceRegisteredSelected As FaceRegisteredItem = Me.GetFaceRegisteredItemSelected()
                If faceRegisteredSelected IsNot Nothing Then
                    infoWindow = New InformationRegistrationWindow(Me.FaceImageSelected, faceRegisteredSelected, categoryList, Me._ConditionSearchModel)
                    AddHandler infoWindow.OnHandleUpdateFaceRegisteredItem, AddressOf UpdateRegisteredItemByMatchingListID
                    AddHandler infoWindow.OnHandleDeleteFaceRegisteredItem, AddressOf OnHandleDeleteFaceRegisteredItem
                End If
            Else
                infoWindow = New InformationRegistrationWindow(Me.FaceImageSelected, categoryList, Me._ConditionSearchModel) 'SearchModel: checkExisted Empid
                AddHandler infoWindow.OnHandleUpdateFaceRegisteredItem, AddressOf UpdateRegisteredItemByMatchingListID
            End If

            If infoWindow IsNot Nothing Then
                AddHandler infoWindow.OnHandleUpdateCategoryList, AddressOf UpdateCategoryList
                OpenSubWindowDialog(infoWindow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the first selected registered item and then asks the model to refresh its display
    ''' text.
    ''' </summary>
    Private Sub OnHandleDeleteFaceRegisteredItem()
        If Me.ConditionSearchModel IsNot Nothing AndAlso Me.ConditionSearchModel.FaceRegisteredList IsNot Nothing Then
            Dim faceRegisteredSelected As FaceRegisteredItem = (From fr As FaceRegisteredItem In Me.ConditionSearchModel.FaceRegisteredList Where fr.IsSelected = True).FirstOrDefault()
            Me.ConditionSearchModel.FaceRegisteredList.Remove(faceRegisteredSelected)

            Me.ConditionSearchModel.UpdateDisplayText()
        End If
    End Sub

    ''' <summary>
    ''' Lets a category added in the registration window appear in the model's category list.
    ''' </summary>
    Private Sub UpdateCategoryList(newCategory As String)
        If Me.ConditionSearchModel IsNot Nothing Then
            Me.ConditionSearchModel.InsertNewCategory(newCategory)
        End If
    End Sub

    ''' <summary>
    ''' After the registration window saves, the model reloads the registered item whose
    ''' matching-list id was passed back.
    ''' </summary>
    Private Sub UpdateRegisteredItemByMatchingListID(matchingListId As String)
        If Me.ConditionSearchModel IsNot Nothing Then
            Me.ConditionSearchModel.GetFaceRegisteredByMatchingId(matchingListId)
        End If
    End Sub

    ''' <summary>
    ''' Returns the first selected registered item, or Nothing when there is no model, no list or no
    ''' selection; unlike UpdateButtonStatus it does not require exactly one.
    ''' </summary>
    Public Function GetFaceRegisteredItemSelected() As FaceRegisteredItem
        If Me.ConditionSearchModel IsNot Nothing AndAlso Me.ConditionSearchModel.FaceRegisteredList IsNot Nothing Then
            Dim faceRegisteredSelected As FaceRegisteredItem = (From fr As FaceRegisteredItem In Me.ConditionSearchModel.FaceRegisteredList Where fr.IsSelected = True).FirstOrDefault
            If faceRegisteredSelected IsNot Nothing Then
                Return faceRegisteredSelected
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Does nothing when the selection is Nothing. A width of 60 shows the warning formatted with a
    ''' newline and 60, while a width of 80 or a Nothing width hides it. Afterwards only the item
    ''' equal to the selection stays selected, and the buttons are re-evaluated.
    ''' </summary>
    Private Sub FaceRegisteredItemSelectionChanged()
        If Me.DetectFaceImageList IsNot Nothing AndAlso Me.FaceImageSelected IsNot Nothing Then
            If Me.FaceImageSelected.ItemWidth IsNot Nothing AndAlso CDbl(Me.FaceImageSelected.ItemWidth) <= 75 Then
                Me.IsVisibleFaceNotMeetRecommendedPixelMessages = True
                Me.FaceNotMeetRecommendedPixelMessages = String.Format(My.Resources.FaceNotMeetRecommendedPixelMessages, vbNewLine, Me.FaceImageSelected.ItemWidth)
                RaiseEvent OnDisplayWarningMessage()
            Else
                Me.IsVisibleFaceNotMeetRecommendedPixelMessages = False
            End If

            For Each detectItem As BaseDetectItem In Me.DetectFaceImageList
                If detectItem.Equals(Me.FaceImageSelected) Then
                    detectItem.IsSelected = True
                Else
                    detectItem.IsSelected = False
                End If
            Next

            Me.UpdateButtonStatus()
        End If
    End Sub


    ''' <summary>
    ''' Stops Dispose(Boolean) from releasing anything a second time.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                Me.StopFaceTracking()
                Me.PauseImage = Nothing
                Me.Base64DetectedFaceImage = Nothing

                If Me.FaceImageSelected IsNot Nothing Then
                    Me.FaceImageSelected.Dispose()
                    Me.FaceImageSelected = Nothing
                End If

                If Me.DetectFaceImageList IsNot Nothing Then
                    For Each detectItem As BaseDetectItem In Me.DetectFaceImageList
                        detectItem.Dispose()
                    Next
                    Me.DetectFaceImageList.Clear()
                    Me.DetectFaceImageList = Nothing
                End If

                If Me.ConditionSearchModel IsNot Nothing Then
                    RemoveHandler Me._ConditionSearchModel.OnHandleDisableButton, AddressOf DisableButton
                    RemoveHandler Me._ConditionSearchModel.OnHandleUpdateStatusButton, AddressOf UpdateButtonStatus
                    Me.ConditionSearchModel.Dispose()
                    Me.ConditionSearchModel = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a later call releases nothing.
        Me._DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime this object needs no finalizer call, because cleanup has already run.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The timer raises Elapsed off the UI thread, so all work is marshalled to the dispatcher. The
    ''' timer is stopped at the start of each tick so ticks never overlap, and it is restarted only
    ''' while the tracking span has not run out.
    ''' </summary>
    Private Async Sub FaceTracking_Tick(sender As Object, e As EventArgs)
        Try
            System.Windows.Application.Current.Dispatcher.Invoke(
                Sub()
                    Dim objTimer As Timers.Timer = CType(sender, Timers.Timer)
                    If objTimer IsNot Nothing Then
                        objTimer.Stop()
                    End If

                    ' Once the span has passed, the timer is left stopped; the video is toggled
                    ' back if its paused state now differs from the starting one, and the tracked
                    ' faces are shown.
                    If Me._StopWatchTraking.ElapsedMilliseconds > FaceTrackingSpan Then 'If Elapsed more than 5s => Stop tracking
                        Me._StopWatchTraking.Stop()

                        If Me._VideoController IsNot Nothing Then
                            If Not Me.IsVideoPausedWhenStart.Equals(Me._VideoController.IsVideoPaused()) Then
                                If Me._VideoController.CanChangeVideoStatus Then
                                    Me._VideoController.PlayPause()
                                End If
                            End If
                        End If

                        ' Tracked faces are appended after any item created from the thumbnail, so
                        ' that item stays at the top of the list.
                        Dim threadFaceTrackingItems As List(Of BaseDetectItem) = FaceDetectUtils.GetTrackingface()
                        If threadFaceTrackingItems IsNot Nothing AndAlso threadFaceTrackingItems IsNot Nothing Then
                            If Me.DetectFaceImageList IsNot Nothing Then
                                ' AsPaired Reference To ObservablePropertyChanged
                                For Each face As BaseDetectItem In threadFaceTrackingItems
                                    Me.DetectFaceImageList.Add(face)
                                Next
                            End If
                        End If

                        Me.IsShowDetectFaceList = True
                    Else
                        ' The interval is shortened by the time this tick's snapshot took so ticks
                        ' stay near FaceTrackInterval. For example, a snapshot taking 320 ms gives
                        ' 500 - 320 = 180 ms; one taking 490 ms or more falls to the 10 ms floor.
                        If objTimer IsNot Nothing Then
                            Me._StopWatchTrakingLastElapsed = Me._StopWatchTraking.ElapsedMilliseconds
                            Me.GetSnapshot()
                            FaceDetectUtils.TrackingFace(Me.PauseImage, False)
                            Me.DeleteTemporary()

                            ' The measured time covers GetSnapshot, TrackingFace and
                            ' DeleteTemporary together, including any WaitForVideoReady polling.
                            Dim elapsed As Int64 = Me._StopWatchTraking.ElapsedMilliseconds - Me._StopWatchTrakingLastElapsed
                            Dim newInterval As Double = (FaceTrackInterval - elapsed)
                            If newInterval < MinTimerInterval Then
                                newInterval = MinTimerInterval
                            End If

                            'Refresh Timer Again
                            objTimer.Interval = newInterval
                            ' Restarting here, while still on the dispatcher, means the next tick
                            ' begins only after this one has finished.
                            objTimer.Start()
                        End If

                    End If
                End Sub)
        Catch ex As Exception
            ' Any failure in a tick ends tracking for good, because the timer is released and no
            ' further ticks occur.
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Me.StopFaceTracking()
        End Try
    End Sub
End Class
