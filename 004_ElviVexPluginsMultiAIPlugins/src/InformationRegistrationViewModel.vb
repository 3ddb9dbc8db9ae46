' Backs a face-registration form that either creates a new watchlist face entry or edits an
' existing one, then saves it to one or several AI servers. DetectFaceList is a fixed grid of ten
' slots: face images, then one plus-icon slot, then empty placeholders.
' InsertImageIntoDetectImageList and DeleteFaceImage keep that shape and keep the representative
' image in step as faces come and go. Property setters validate or truncate input, keep the
' similarity text and slider in sync, and keep a typed category and a chosen category mutually
' exclusive. CreateFaceRegisteredItemRequest turns the form into a request that SaveData,
' SaveDataAsync or SaveDataChanged send, while DeleteData removes the entry from each server; an
' empty _MatchingListId is what marks a new entry throughout.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Windows.Media
Imports System.Windows.Threading
''' <summary>
''' Implements IDisposable so the owner can stop the message timer and release the face, gender and
''' matching-status items through Dispose(Boolean).
''' </summary>
Public Class InformationRegistrationViewModel
    Implements INotifyPropertyChanged, IDisposable
    ''' <summary>
    ''' Slot in DetectFaceList where the next inserted face goes, normally the plus icon's index.
    ''' The constructors take it from the padded grid, so it is -1 when ten faces already fill it,
    ''' and InsertImageIntoDetectImageList then inserts nothing.
    ''' </summary>
    Dim InsertIndex As Integer = 0
    ''' <summary>
    ''' True only when built by the single-argument constructor. InsertImageIntoDetectImageList uses
    ''' it to make the first added face representative, and DeleteFaceImage uses it to always offer
    ''' delete on the new representative.
    ''' </summary>
    Private _IsNewFaceRegistered As Boolean
    ''' <summary>
    ''' Id of the entry being edited. Nothing or empty means a new registration, which makes the
    ''' save methods call the create API instead of the update API and makes DeleteData send
    ''' nothing.
    ''' </summary>
    Public _MatchingListId As String
    Private _MatchingStatus As String
    ''' <summary>
    ''' Created by the first CreateCategoryList call and left assigned after its single tick, so
    ''' later calls do not start it again; StopTimerMessage clears it on disposal.
    ''' </summary>
    Private _TimerMessage As DispatcherTimer = Nothing
    ''' <summary>
    ''' Id actually sent by the last SaveData call: the existing id, or a newly generated GUID for a
    ''' new entry.
    ''' </summary>
    Private _SaveMatchingListID As String
    ''' <summary>
    ''' Raises no change notification, so bindings only see it when they read it again.
    ''' </summary>
    Public Property SaveMatchingListID() As String
        Get
            Return Me._SaveMatchingListID
        End Get

        Set(ByVal value As String)
            Me._SaveMatchingListID = value
        End Set
    End Property
#Region "Public Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter here passes its own property name as a literal string, so renaming a property
    ''' means updating that string too or bindings stop refreshing.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
#Region "Properties"
    '0.FaceImage
    Private _DetectFaceList As ObservableCollection(Of BaseDetectItem)
    Public Property DetectFaceList() As ObservableCollection(Of BaseDetectItem)
        Get
            Return Me._DetectFaceList
        End Get
        Set(ByVal value As ObservableCollection(Of BaseDetectItem))
            Me._DetectFaceList = value
            OnPropertyChanged("DetectFaceList")
        End Set
    End Property
    '1.First Name
    Private _FirstName As String
    Public Property FirstName() As String
        Get
            Return Me._FirstName
        End Get
        Set(ByVal value As String)
            ' ValidateInformationInput returns False only for text over 50 characters, after
            ' showing a message, so the value is cut to its first 50; for example 60 typed
            ' characters store the first 50. Null or empty passes validation, so Substring never
            ' runs on it.
            If Not ValidateInformationInput(Constants.PeopleWatchlistProperties.WatchlistName, value) Then
                value = value.Substring(0, 50)
            End If
            Me._FirstName = value
            OnPropertyChanged("FirstName")
            ' The save button depends on the names, so it is recomputed after each change.
            AllowSaveFaceRegistered()
        End Set
    End Property
    '2.LastName

    Private _LastName As String

    Public Property LastName() As String
        Get
            Return Me._LastName
        End Get

        Set(ByVal value As String)
            ' Same 50-character limit and truncation as FirstName.
            If Not ValidateInformationInput(Constants.PeopleWatchlistProperties.WatchlistName, value) Then
                value = value.Substring(0, 50)
            End If
            Me._LastName = value
            OnPropertyChanged("LastName")
            AllowSaveFaceRegistered()
        End Set
    End Property
    '3.Age
    Private _Age As String
    Public Property Age() As String
        Get
            Return Me._Age
        End Get
        Set(ByVal value As String)
            ' Accepts only digits: the pattern finds any non-digit, so "42" is stored while "4a"
            ' or "-1" is dropped and the previous age kept, with no notification. An empty string
            ' contains no non-digit and is stored, while Nothing is ignored.
            If value IsNot Nothing AndAlso Not Regex.IsMatch(value, "[^0-9]+") Then
                Me._Age = value
                OnPropertyChanged("Age")
            End If
        End Set
    End Property
    '4.Gender
    Private _GenderList As ObservableCollection(Of FaceMatchingGenderItem)
    Public Property GenderList() As ObservableCollection(Of FaceMatchingGenderItem)
        Get
            Return Me._GenderList
        End Get
        Set(ByVal value As ObservableCollection(Of FaceMatchingGenderItem))
            Me._GenderList = value
            OnPropertyChanged("GenderList")
        End Set
    End Property
    '5.Matching Status
    Private _MatchingStatusList As ObservableCollection(Of FaceMatchingMatchingStatusItem)

    Public Property MatchingStatusList() As ObservableCollection(Of FaceMatchingMatchingStatusItem)
        Get
            Return Me._MatchingStatusList
        End Get
        Set(ByVal value As ObservableCollection(Of FaceMatchingMatchingStatusItem))
            Me._MatchingStatusList = value
            OnPropertyChanged("MatchingStatusList")
        End Set
    End Property
    '6. Remarks
    Private _Remarks As String
    Public Property Remarks() As String
        Get
            Return Me._Remarks
        End Get
        Set(ByVal value As String)
            ' Remarks are limited to 100 characters; longer text shows the message and keeps the
            ' first 100.
            If Not ValidateInformationInput(Constants.PeopleWatchlistProperties.Remarks, value) Then
                value = value.Substring(0, 100)
            End If
            Me._Remarks = value
            OnPropertyChanged("Remarks")
        End Set
    End Property
    '7.Category Name
    Private _CategoryName As String
    Public Property CategoryName() As String
        Get
            Return Me._CategoryName
        End Get
        Set(ByVal value As String)
            ' Categories are limited to 20 characters and truncated the same way.
            If Not ValidateInformationInput(Constants.PeopleWatchlistProperties.Category, value) Then
                value = value.Substring(0, 20)
            End If
            Me._CategoryName = value
            OnPropertyChanged("CategoryName")
            ' Typing a category name resets the list selection to -1, so a typed name and a chosen
            ' item are never both active; CreateFaceRegisteredItemRequest prefers the typed name
            ' on that basis.
            ChangedSelectionCategory()
        End Set
    End Property
    '8.Category List
    Private _CagegoryList As ObservableCollection(Of String)
    Public Property CategoryList() As ObservableCollection(Of String)
        Get
            Return Me._CagegoryList
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            Me._CagegoryList = value
            OnPropertyChanged("CategoryList")
        End Set
    End Property
    '9.Category Item Selected
    Private _CategoryItemSelected As Integer
    Public Property CategoryItemSelected() As Integer
        Get
            Return Me._CategoryItemSelected
        End Get

        Set(ByVal value As Integer)
            Me._CategoryItemSelected = value
            OnPropertyChanged("CategoryItemSelected")
            ' Choosing a list item clears the typed name. Each helper writes the other field
            ' directly, so the two setters never trigger each other in a loop. Setting -1 also
            ' clears the name.
            ChangedNameCategory()
        End Set
    End Property
    '10. Similarity
    Private _Similarity As String
    Public Property Similarity() As String
        Get
            Return Me._Similarity
        End Get
        Set(ByVal value As String)
            Dim similarityValue As Integer
            ' Only whole numbers from 0 to 100, after trimming, are accepted. ChangeSliderValue
            ' moves the slider without going through the SliderValue setter, so Similarity is not
            ' written back. The untrimmed text is stored: " 75" moves the slider to 75 and keeps "
            ' 75". Values such as "150" or "abc" are ignored.
            If value IsNot Nothing AndAlso Integer.TryParse(value.ToString().Trim(), similarityValue) AndAlso similarityValue >= 0 AndAlso similarityValue <= 100 Then
                ChangeSliderValue(similarityValue)
                Me._Similarity = value
                OnPropertyChanged("Similarity")
            End If
            ' Blank or whitespace text shows the invalid-similarity message and leaves the old
            ' value; Nothing is ignored without a message.
            If value IsNot Nothing AndAlso String.IsNullOrEmpty(value.Trim()) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.SimilarityInvalidMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            End If

        End Set
    End Property
    '11. Similarity Slider
    Private _SliderValue As Integer
    Public Property SliderValue() As Integer
        Get
            Return Me._SliderValue
        End Get
        Set(ByVal value As Integer)
            Me._SliderValue = value
            OnPropertyChanged("SliderValue")
            ' Dragging the slider rewrites the Similarity text through ChangeSimilarityValue,
            ' which sets the field directly and so skips the range check and the slider update.
            ChangeSimilarityValue(Me._SliderValue)
        End Set
    End Property
    '12. IsExpiredDate registered
    Private _IsExpiredDate As Boolean
    Public Property IsExpiredDate() As Boolean
        Get
            Return Me._IsExpiredDate
        End Get
        Set(ByVal value As Boolean)
            Me._IsExpiredDate = value
            If Me._IsExpiredDate Then
                Dim expired = ExpiredDate
                ' Nothing here means the default DateTime, that is, no date was ever set; turning
                ' the option on then proposes a date 30 days from now, while a date already loaded
                ' or chosen is kept.
                If expired.Equals(Nothing) Then
                    expired = DateTime.Now
                    ExpiredDate = expired.AddDays(30)
                End If
            End If
            OnPropertyChanged("IsExpiredDate")
        End Set
    End Property
    '13. ExpiredDate
    Private _ExpiredDate As DateTime
    Public Property ExpiredDate() As DateTime

        Get
            Return Me._ExpiredDate
        End Get
        Set(ByVal value As DateTime)
            Me._ExpiredDate = value
            OnPropertyChanged("ExpiredDate")
        End Set
    End Property
    '14. Disable matching
    Private _IsDisableMatching As Boolean
    Public Property IsDisableMatching() As Boolean
        Get
            Return Me._IsDisableMatching
        End Get
        Set(ByVal value As Boolean)
            Me._IsDisableMatching = value
            OnPropertyChanged("IsDisableMatching")
        End Set
    End Property
    '15.Delete registration
    Private _IsDeleteRegistration As Boolean

    Public Property IsDeleteRegistration() As Boolean
        Get
            Return Me._IsDeleteRegistration
        End Get
        Set(ByVal value As Boolean)
            Me._IsDeleteRegistration = value
            OnPropertyChanged("IsDeleteRegistration")
        End Set
    End Property
    '16.Representative Image Base64
    Private _RepresentativeImage As ImageSource
    Public Property RepresentativeImage() As ImageSource
        Get
            Return Me._RepresentativeImage
        End Get
        Set(ByVal value As ImageSource)
            Me._RepresentativeImage = value
            OnPropertyChanged("RepresentativeImage")
        End Set
    End Property
    Private _Base64RepresentativeImage As String
    Public Property Base64RepresentativeImage() As String
        Get
            Return Me._Base64RepresentativeImage
        End Get
        Set(ByVal value As String)
            Me._Base64RepresentativeImage = value
            OnPropertyChanged("Base64RepresentativeImage")
            ' Setting the Base64 text also rebuilds RepresentativeImage, so the picture is changed
            ' through this property to keep both in step; Nothing or empty clears the image.
            If Not String.IsNullOrEmpty(Me._Base64RepresentativeImage) Then
                Me.RepresentativeImage = BaseViewModel.Base64ToImage(Me._Base64RepresentativeImage)
            Else
                Me.RepresentativeImage = Nothing
            End If
        End Set
    End Property
    Private _IsVisbleSaveButton As Boolean
    Public Property IsVisibleSaveButton() As Boolean
        Get
            Return Me._IsVisbleSaveButton
        End Get
        Set(ByVal value As Boolean)
            Me._IsVisbleSaveButton = value
            OnPropertyChanged("IsVisibleSaveButton")
        End Set
    End Property
    Private _HasRepresentiveImage As Boolean = False
    Public Property HasRepresentiveImage() As Boolean
        Get
            Return Me._HasRepresentiveImage
        End Get
        Set(ByVal value As Boolean)
            ' Raises no change notification; setting it only recomputes whether the save button is
            ' shown.
            Me._HasRepresentiveImage = value
            AllowSaveFaceRegistered()
        End Set
    End Property
    ''' <summary>
    ''' Visibility flags for the maximize and restore buttons; maximize starts visible and restore
    ''' hidden.
    ''' </summary>
    Private _IsVisbleMaximize As Boolean = True
    Public Property IsVisbleMaximize() As Boolean
        Get
            Return Me._IsVisbleMaximize
        End Get
        Set(ByVal value As Boolean)
            Me._IsVisbleMaximize = value
            OnPropertyChanged("IsVisbleMaximize")
        End Set
    End Property
    Private _IsVisbleRestore As Boolean = False
    Public Property IsVisbleRestore() As Boolean
        Get
            Return Me._IsVisbleRestore
        End Get
        Set(ByVal value As Boolean)
            Me._IsVisbleRestore = value
            OnPropertyChanged("IsVisbleRestore")
        End Set
    End Property

    ''' <summary>
    ''' Per-server results of the last SaveData or DeleteData run; each run replaces it with a new
    ''' collection, then adds one item as each server answers.
    ''' </summary>
    Private _MessageDataResult As ObservableCollection(Of MessageItem)
    Public Property MessageDataResult() As ObservableCollection(Of MessageItem)
        Get
            Return Me._MessageDataResult
        End Get
        Set(ByVal value As ObservableCollection(Of MessageItem))
            Me._MessageDataResult = value
            OnPropertyChanged("MessageDataResult")
        End Set
    End Property
    ''' <summary>
    ''' True while SaveData or DeleteData runs; both set it back to False when they finish,
    ''' including after an exception.
    ''' </summary>
    Private _IsChangeData As Boolean = True
    Public Property IsChangeData() As Boolean
        Get
            Return Me._IsChangeData
        End Get
        Set(ByVal value As Boolean)
            Me._IsChangeData = value
            OnPropertyChanged("IsChangeData")
        End Set
    End Property
    Private _IsVisibleDelete As Boolean = False
    Public Property IsVisibleDelete() As Boolean
        Get
            Return Me._IsVisibleDelete
        End Get
        Set(ByVal value As Boolean)
            Me._IsVisibleDelete = value
            OnPropertyChanged("IsVisibleDelete")
        End Set
    End Property

    Private _MessageQueue As Queue(Of MessageItem)
    Public Property MessageQueue() As Queue(Of MessageItem)
        Get
            Return Me._MessageQueue
        End Get
        Set(ByVal value As Queue(Of MessageItem))
            Me._MessageQueue = value
        End Set
    End Property

    ''' <summary>
    ''' Address of the server that was current when this instance was built; SaveMatchingDataAsync
    ''' compares each target server with it to choose between a direct update and an existence
    ''' check.
    ''' </summary>
    Private _CurrentServerIPAddress As String

    Public Property CurrentServerIPAddress() As String
        Get
            Return _CurrentServerIPAddress
        End Get
        Set(value As String)
            _CurrentServerIPAddress = value
        End Set
    End Property
    ''' <summary>
    ''' The id of the entry being edited, shown in the File Id field; empty for a new registration.
    ''' </summary>
    Public ReadOnly Property MatchingListId() As String
        Get
            Return Me._MatchingListId
        End Get
    End Property
    Private _NotUseNameFlag As Boolean
    ''' <summary>
    ''' The "no Japanese" check box: while it is on, the second name field is disabled.
    ''' </summary>
    Public Property NotUseNameFlag() As Boolean
        Get
            Return Me._NotUseNameFlag
        End Get
        Set(ByVal value As Boolean)
            Me._NotUseNameFlag = value
            OnPropertyChanged("NotUseNameFlag")
            ' IsNotCheckedNoUseName is computed from this flag, so its change is raised here too,
            ' or bindings to it would go stale.
            OnPropertyChanged("IsNotCheckedNoUseName")
        End Set
    End Property
    ''' <summary>
    ''' Inverse of NotUseNameFlag, for enabling controls while the box is clear.
    ''' </summary>
    Public ReadOnly Property IsNotCheckedNoUseName() As Boolean
        Get
            Return Not Me._NotUseNameFlag
        End Get
    End Property

#End Region
#Region "Contructor"
    ''' <summary>
    ''' Builds the form for an existing entry, optionally adding one newly detected face.
    ''' InsertIndex is taken after CreateUIAddRegistration has padded the grid, so it points at the
    ''' plus icon, or is -1 when ten faces fill it.
    ''' </summary>
    Sub New(ByVal detectfaceItem As BaseDetectItem, registeredFaceItem As FaceRegisteredItem)
        '-- Add item registered
        Me.CurrentServerIPAddress = RequestAPI.ClientAPI.ServerIPAddress
        _IsNewFaceRegistered = False
        ' Hidden before CreateUIAddRegistration runs, so the names loaded there can still turn it
        ' on through AllowSaveFaceRegistered.
        Me.IsVisibleSaveButton = False
        Me.CreateUIAddRegistration(detectfaceItem, registeredFaceItem)
        InsertIndex = Me.DetectFaceList.ToList().FindIndex(Function(a) a.IsPlusIcon = True)
    End Sub
    ''' <summary>
    ''' Converts each stored image into a registered grid item and appends the new face as an
    ''' unregistered item when fewer than ten are stored. It then pads the grid and only after that
    ''' loads the text fields, because LoadDataByItem sets checks on GenderList and
    ''' MatchingStatusList, which CreateDetectFaceList creates.
    ''' </summary>
    Sub CreateUIAddRegistration(ByVal detectFaceItem As BaseDetectItem, registeredFaceItem As FaceRegisteredItem)
        Dim listDetectFace As List(Of BaseDetectItem) = New List(Of BaseDetectItem)()
        If registeredFaceItem IsNot Nothing Then
            '-- Load data from item selected.
            Me._MatchingListId = registeredFaceItem.MatchingListId
            Me._MatchingStatus = registeredFaceItem.MatchingStatus
            If registeredFaceItem.ImageIdList IsNot Nothing Then
                For Each imageIdItem In registeredFaceItem.ImageIdList
                    ' Deleting a stored image is offered only when the entry holds more than one
                    ' image.
                    Dim detectFaceItemConvert As BaseDetectItem = New BaseDetectItem() With {
                .ItemImage = BaseViewModel.Base64ToImage(imageIdItem.Base64ThumbnailResponse),
                .Base64DetectItem = imageIdItem.Base64ThumbnailResponse,
                .ItemCoordinateX = imageIdItem.FaceCoordinateX,
                .ItemCoordinateY = imageIdItem.FaceCoordinateY,
                .ItemWidth = imageIdItem.FaceWidth,
                .ItemHeight = imageIdItem.FaceHeight,
                .IsDetectItem = True,
                .IsRegisteredItem = True,
                .ImageId = imageIdItem.ImageId,
                .IsShowDeleteMenuItem = IIf(registeredFaceItem.ImageIdList.Count > 1, True, False)
            }
                    '-- Add RepresentiveImage
                    If "yes".Equals(imageIdItem.ImageRepresentive) Then
                        ' The image the server marks "yes" becomes the representative. If several
                        ' are marked, each gets the flag, but the last one supplies the displayed
                        ' picture.
                        SetRepresentiveImage(detectFaceItemConvert)
                        detectFaceItemConvert.IsRepresentiveImage = True
                    End If
                    listDetectFace.Add(detectFaceItemConvert)

                Next
            End If
        End If
        ' With ten stored images the grid is already full, so the newly detected face is dropped.
        If detectFaceItem IsNot Nothing AndAlso listDetectFace.Count < 10 Then
            Dim detectFaceItemNew As BaseDetectItem = New BaseDetectItem() With {
                .ItemImage = BaseViewModel.Base64ToImage(detectFaceItem.Base64DetectItem),
                .Base64DetectItem = detectFaceItem.Base64DetectItem,
                .ItemCoordinateX = detectFaceItem.ItemCoordinateX,
                .ItemCoordinateY = detectFaceItem.ItemCoordinateY,
                .ItemWidth = detectFaceItem.ItemWidth,
                .ItemHeight = detectFaceItem.ItemHeight,
                .IsDetectItem = True,
                .IsRegisteredItem = False,
                .IsShowDeleteMenuItem = True,
                .IsRepresentiveImage = False
            }
            '-- Add item to ListDetectFace
            If detectFaceItemNew IsNot Nothing Then
                listDetectFace.Add(detectFaceItemNew)
            End If
        End If
        '-- Create DetectFaceList.
        CreateDetectFaceList(listDetectFace)
        ' A non-empty id means registeredFaceItem was given, so the remaining fields are loaded
        ' from it.
        If Not String.IsNullOrEmpty(_MatchingListId) Then
            LoadDataByItem(registeredFaceItem)
        End If
    End Sub
    ''' <summary>
    ''' Builds the form for a brand-new registration from the face just detected, or an empty form
    ''' when none is given; InsertIndex comes from the padded grid as in the other constructor.
    ''' </summary>
    Sub New(ByVal detectfaceItem As BaseDetectItem)
        ' -- New registration
        _IsNewFaceRegistered = True
        Me.CurrentServerIPAddress = RequestAPI.ClientAPI.ServerIPAddress
        CreateUINewRegistration(detectfaceItem)
        InsertIndex = Me.DetectFaceList.ToList().FindIndex(Function(a) a.IsPlusIcon = True)
    End Sub
    ''' <summary>
    ''' Create UI for NewRegistration
    ''' </summary>
    Sub CreateUINewRegistration(ByVal detectFaceItem As BaseDetectItem)
        Dim listDetectFace As List(Of BaseDetectItem) = New List(Of BaseDetectItem)()
        If detectFaceItem IsNot Nothing Then
            Dim firstDetectFaceItem As BaseDetectItem = New BaseDetectItem() With {
               .ItemImage = BaseViewModel.Base64ToImage(detectFaceItem.Base64DetectItem),
               .Base64DetectItem = detectFaceItem.Base64DetectItem,
               .ItemCoordinateX = detectFaceItem.ItemCoordinateX,
               .ItemCoordinateY = detectFaceItem.ItemCoordinateY,
               .ItemWidth = detectFaceItem.ItemWidth,
               .ItemHeight = detectFaceItem.ItemHeight,
               .IsDetectItem = True,
               .IsRepresentiveImage = True,
               .IsRegisteredItem = True,
               .IsShowDeleteMenuItem = True
           }
            ' The only face of a new registration is both registered and representative; together
            ' with a name, that lets the save button appear.
            SetRepresentiveImage(firstDetectFaceItem)
            listDetectFace.Add(firstDetectFaceItem)
        Else
            ' Without a face the default icon is shown as representative, but HasRepresentiveImage
            ' stays False, so the form cannot be saved until a face is added.
            Base64RepresentativeImage = BaseViewModel.ConvertBitmapToBase64(My.Resources.RepresentiveIconDefault)
            HasRepresentiveImage = False
        End If

        '-- Create DetectFaceList.
        CreateDetectFaceList(listDetectFace)
        '-- Init exprired date.
        IsExpiredDate = False
        ' The date is prefilled 30 days ahead even though expiry starts unchecked, so checking it
        ' later shows that value; the next lines also set Similarity to 50, which moves the
        ' slider, and CategoryItemSelected to -1, which clears CategoryName.
        ExpiredDate = DateTime.Now.AddDays(30)
        '-- Init Registed to disable matching.
        IsDisableMatching = True
        IsDeleteRegistration = False
        '-- Init Similarity
        Similarity = 50
        '-- Init Category Item Selected
        CategoryItemSelected = -1
    End Sub
    ''' <summary>
    '''  Create Category List.
    ''' </summary>
    ''' <param name="faceCategoryList"></param>
    Public Sub CreateCategoryList(ByVal faceCategoryList As List(Of String))
        ' The list is filled only on the first call with a non-null list; later calls keep the
        ' existing collection.
        If faceCategoryList IsNot Nothing AndAlso CategoryList Is Nothing Then
            CategoryList = New ObservableCollection(Of String)(faceCategoryList)
        End If
        ' Runs on every call, even with no list, but InitTimerMessage creates the timer only once.
        InitTimerMessage()
    End Sub
    Private Sub InitTimerMessage()
        If _TimerMessage Is Nothing Then
            ' Ticks once, one second after start, because the tick handler stops it.
            _TimerMessage = New DispatcherTimer
            AddHandler _TimerMessage.Tick, AddressOf StartTimeShowMessage
            _TimerMessage.Interval = TimeSpan.FromMilliseconds(1000)
            _TimerMessage.Start()
        End If
    End Sub
    Private Sub StopTimerMessage()
        If _TimerMessage IsNot Nothing Then
            ' Detaching the handler and dropping the timer means no tick can call into this
            ' instance after disposal.
            RemoveHandler _TimerMessage.Tick, AddressOf StartTimeShowMessage
            _TimerMessage.Stop()
            _TimerMessage = Nothing
        End If

    End Sub
    Private Sub StartTimeShowMessage(sender As Object, e As EventArgs)
        Dim timeStart As DispatcherTimer = DirectCast(sender, DispatcherTimer)
        If timeStart IsNot Nothing Then
            ' Stopped before the check, so the warning is shown at most once.
            timeStart.Stop()
            ' Counts only registered items, so in edit mode this warns when the entry already has
            ' ten stored images; a newly detected face is not registered and does not count.
            If Me.DetectFaceList.Where(Function(a) a.IsRegisteredItem).Count = 10 Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.FaceregisteredAddItemMessageInvalid, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Create DetectFaceList with Plus Icon if List has less than 10 items.
    ''' </summary>
    ''' <param name="items"></param>
    Private Sub CreateDetectFaceList(ByVal items As List(Of BaseDetectItem))
        ' Pads to exactly ten slots: one plus icon right after the faces, then empty placeholders.
        ' For example, three faces plus the icon make four, so six empty items follow. With ten
        ' faces neither is added and no plus icon exists.
        If items.Count < 10 Then
            items.Add(New BaseDetectItem() With {.ItemImage = BaseViewModel.BitmapToImageSource(My.Resources.PlusIconFaceRegistered), .IsPlusIcon = True})
            Dim NumberItemDetect As Integer = 10 - items.Count
            If NumberItemDetect > 0 Then
                For index As Integer = 1 To NumberItemDetect
                    items.Add(New BaseDetectItem() With {.IsEmptyIcon = True})
                Next
            End If
        End If
        Me.DetectFaceList = New ObservableCollection(Of BaseDetectItem)(items)
        ' The gender and matching-status choices are rebuilt on each call, with Arbitrary and On
        ' checked by default; LoadDataByItem then moves the checks to the stored values.
        Dim genderList As List(Of FaceMatchingGenderItem) = New List(Of FaceMatchingGenderItem)({
                                                              New FaceMatchingGenderItem() With {.IsChecked = False, .GenderName = My.Resources.Male},
                                                              New FaceMatchingGenderItem() With {.IsChecked = False, .GenderName = My.Resources.Female},
                                                              New FaceMatchingGenderItem() With {.IsChecked = True, .GenderName = My.Resources.Arbitrary}
                                                              })
        Me.GenderList = New ObservableCollection(Of FaceMatchingGenderItem)(genderList)
        Dim matchingStatusList As List(Of FaceMatchingMatchingStatusItem) = New List(Of FaceMatchingMatchingStatusItem)({
                                                          New FaceMatchingMatchingStatusItem() With {.IsChecked = True, .MatchingName = My.Resources.DisplayTextFaceOn},
                                                          New FaceMatchingMatchingStatusItem() With {.IsChecked = False, .MatchingName = My.Resources.DisplayTextFaceOff}
                                                          })
        Me.MatchingStatusList = New ObservableCollection(Of FaceMatchingMatchingStatusItem)(matchingStatusList)
    End Sub

    ''' <summary>
    ''' Set representive image.
    ''' </summary>
    ''' <param name="item"></param>
    Private Sub SetRepresentiveImage(ByVal item As BaseDetectItem)
        ' Only updates the view model; callers set the item's IsRepresentiveImage flag themselves.
        ' Setting HasRepresentiveImage also re-evaluates the save button.
        Me.Base64RepresentativeImage = item.Base64DetectItem
        Me.HasRepresentiveImage = True
    End Sub
#End Region
#Region "Load Data"
    ''' <summary>
    ''' LoadDataByItem
    ''' </summary>
    ''' <param name="item"></param>
    Public Sub LoadDataByItem(ByVal item As FaceRegisteredItem)
        If item IsNot Nothing Then

            ' Names go through the setters, so over-long stored names are truncated and bring up
            ' the length message.
            Me.LastName = item.LastName
            Me.FirstName = item.FirstName
            Me.Age = item.Age

            Dim genderDisplayText As String = My.Resources.Arbitrary
            Dim genderValue As String = item.Gender
            ' The stored gender is compared with the lower-cased enum names; any other value,
            ' including Nothing, leaves Arbitrary checked.
            If genderValue = Constants.GenderValue.Male.ToString().ToLower() Then
                genderDisplayText = My.Resources.Male
            ElseIf genderValue = Constants.GenderValue.Female.ToString().ToLower() Then
                genderDisplayText = My.Resources.Female
            End If
            For Each genderItem As FaceMatchingGenderItem In Me.GenderList
                If genderItem.GenderName.Equals(genderDisplayText) Then
                    genderItem.IsChecked = True
                Else
                    genderItem.IsChecked = False
                End If
            Next

            Dim matchingStatusDisplayText As String = String.Empty
            Dim matchingStatusValue As String = item.MatchingStatus
            ' Only "enable" and "disable" are mapped to display texts; any other status is
            ' compared as an empty display name.
            If matchingStatusValue = "enable".ToLower() Then
                matchingStatusDisplayText = My.Resources.DisplayTextFaceOn
            ElseIf matchingStatusValue = "disable".ToLower() Then
                matchingStatusDisplayText = My.Resources.DisplayTextFaceOff
            End If
            For Each matchingItem As FaceMatchingMatchingStatusItem In Me.MatchingStatusList
                If matchingItem.MatchingName.Equals(matchingStatusDisplayText) Then
                    matchingItem.IsChecked = True
                Else
                    matchingItem.IsChecked = False
                End If
            Next
            Me.Remarks = item.Remarks
            ' Setting the name also resets CategoryItemSelected to -1, so a loaded entry shows its
            ' category as typed text.
            Me.CategoryName = item.Category
            ' Parsed with the invariant culture and rounded to one decimal away from zero, then
            ' turned into a whole number, where Convert.ToInt32 rounds halves to even. So 72.45
            ' becomes 72.5 and then 72, while 73.45 becomes 73.5 and then 74. The Similarity
            ' setter turns it into text and moves the slider.
            Me.Similarity = Convert.ToInt32(Math.Round(Convert.ToDecimal(item.Similarity, System.Globalization.CultureInfo.InvariantCulture), 1, MidpointRounding.AwayFromZero))

            Dim parsedExpiredDate As DateTime = DateTime.MinValue

            If Not String.IsNullOrEmpty(item.ExpiredDate) AndAlso DateTime.TryParse(item.ExpiredDate, parsedExpiredDate) Then
                ' ToLocalTime treats a parsed value without zone information as UTC, the form in
                ' which CreateFaceRegisteredItemRequest sends the date.
                Me.ExpiredDate = parsedExpiredDate.ToLocalTime()
            End If
            ' Expiry counts as on whenever a date string exists, even one that failed to parse. If
            ' ExpiredDate still holds the default, the IsExpiredDate setter then substitutes a
            ' date 30 days from now.
            Me.IsExpiredDate = item.ExpiredDate IsNot Nothing

            ' "physical" turns deletion on and disable-matching off; every other value, including
            ' Nothing, selects disable-matching. This mirrors the "physical" and "stop-matching"
            ' values that CreateFaceRegisteredItemRequest writes.
            If "physical".Equals(item.DeleteType) Then
                Me.IsDeleteRegistration = True
                Me.IsDisableMatching = False
            Else
                Me.IsDeleteRegistration = False
                Me.IsDisableMatching = True
            End If

        End If
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Lets the user pick an image file and opens NewRegistrationControl on it, but only when no
    ''' such window is already open. Faces that control raises through OnHandleInsertDetectImage are
    ''' put into the grid by InsertImageIntoDetectImageList while the handler is attached.
    ''' </summary>
    Public Sub OpenDialogWindow()
        Using openFileDialog = New OpenFileDialog()
            openFileDialog.InitialDirectory = "C:\"
            openFileDialog.Filter = "Image Files (*.bmp;*.jpg;*.jpeg,*.png)|*.BMP;*.JPG;*.JPEG;*.PNG"
            Dim result As DialogResult = openFileDialog.ShowDialog()
            If result = DialogResult.OK AndAlso Not Utilities.IsWindowActivated(Of NewRegistrationControl)() Then
                Dim newRegistFace As NewRegistrationControl = New NewRegistrationControl(openFileDialog.FileName)
                AddHandler newRegistFace.OnHandleInsertDetectImage, AddressOf InsertImageIntoDetectImageList
                Utilities.OpenSubWindowDialog(newRegistFace)
                ' The handler is removed and the control disposed once OpenSubWindowDialog
                ' returns, so no later event from it can reach this grid.
                RemoveHandler newRegistFace.OnHandleInsertDetectImage, AddressOf InsertImageIntoDetectImageList
                newRegistFace.Dispose()
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Opens NewRegistrationControl on an existing item without subscribing to its insert event, so
    ''' nothing comes back into the grid from this window.
    ''' </summary>
    Public Sub CheckTheFaceArea(ByVal item As BaseDetectItem)
        If Not Utilities.IsWindowActivated(Of NewRegistrationControl)() Then
            Utilities.OpenSubWindowDialog(New NewRegistrationControl(item))
        End If
    End Sub
    ''' <summary>
    ''' Steps the similarity by one for the up and down buttons. A result outside 0 to 100, such as
    ''' 100 plus one, is ignored. Assigning the integer goes through the Similarity setter, which
    ''' also moves the slider.
    ''' </summary>
    Public Sub SetSimilarityValue(ByVal isUpValue As Boolean)
        If Not String.IsNullOrEmpty(Similarity) Then
            Dim ValueCurrent As Integer = IIf(isUpValue, CInt(Similarity) + 1, CInt(Similarity) - 1)
            If ValueCurrent >= 0 AndAlso ValueCurrent <= 100 Then
                Me.Similarity = ValueCurrent
            End If
        End If
    End Sub
    ''' <summary>
    ''' Makes the chosen face the representative and counts it as registered. Other detected faces
    ''' lose the flag only when their image data differs, so a duplicate of the chosen image keeps
    ''' it.
    ''' </summary>
    Public Sub SetAsRePresentativeFaceImage(ByVal detectFaceItem As BaseDetectItem)
        Me.Base64RepresentativeImage = detectFaceItem.Base64DetectItem
        detectFaceItem.IsRepresentiveImage = True
        detectFaceItem.IsRegisteredItem = True
        ' Counted after the chosen item is marked; with more than one registered image, every
        ' detected face offers delete.
        Dim currentNumberRegister As Integer = Me.DetectFaceList.Where(Function(a) a.IsRegisteredItem).Count()
        For Each itemDetectFace As BaseDetectItem In Me.DetectFaceList
            If itemDetectFace.IsDetectItem Then
                If Not itemDetectFace.Base64DetectItem.Equals(detectFaceItem.Base64DetectItem) Then
                    itemDetectFace.IsRepresentiveImage = False
                End If
                If currentNumberRegister > 1 Then
                    itemDetectFace.IsShowDeleteMenuItem = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes one face, keeps the grid at ten slots, then repairs InsertIndex, the representative
    ''' and the save button.
    ''' </summary>
    Public Sub DeleteFaceImage(ByVal item As BaseDetectItem)
        If Me.DetectFaceList IsNot Nothing Then
            ' Found by Equals, so an item that is not in the list leaves everything unchanged.
            Dim index As Integer = Me.DetectFaceList.ToList().FindIndex(Function(a) a.Equals(item))
            If index >= 0 AndAlso index <= Me.DetectFaceList.Count - 1 Then
                Me.DetectFaceList.RemoveAt(index)
                ' Check current list contain plus icon.
                If Me.DetectFaceList.FirstOrDefault(Function(a) a.IsDetectItem = False AndAlso a.IsPlusIcon = True) Is Nothing Then
                    Me.DetectFaceList.Add(New BaseDetectItem() With {.ItemImage = BaseViewModel.BitmapToImageSource(My.Resources.PlusIconFaceRegistered), .IsPlusIcon = True})
                    Me.InsertIndex = Me.DetectFaceList.Count - 1
                Else
                    ' Otherwise an empty slot is appended and InsertIndex follows the plus icon,
                    ' which moved up one. With three faces, the icon at 3 and six empties,
                    ' deleting a face puts the icon at 2.
                    Me.DetectFaceList.Add(New BaseDetectItem() With {.IsEmptyIcon = True})
                    Dim PlusItemIndex As Integer = Me.DetectFaceList.ToList().FindIndex(Function(a) a.IsDetectItem = False AndAlso a.IsPlusIcon = True)
                    If PlusItemIndex <> -1 Then
                        Me.InsertIndex = PlusItemIndex
                    End If

                End If
                ' Registered items decide whether an edited entry's representative may be deleted;
                ' detected items supply the fallback representative.
                Dim listDetectFaceNew As List(Of BaseDetectItem) = Me.DetectFaceList.Where(Function(a) a.IsRegisteredItem).ToList()
                Dim listDetectFaceOld As List(Of BaseDetectItem) = Me.DetectFaceList.Where(Function(a) a.IsDetectItem).ToList()
                If listDetectFaceOld IsNot Nothing Then
                    Dim itemOld As BaseDetectItem = listDetectFaceOld.FirstOrDefault()
                    If itemOld IsNot Nothing Then
                        Dim newIndex As Integer = -1
                        ' If the deleted face was the representative, the first remaining detected
                        ' face takes over, located by its image data.
                        If listDetectFaceOld.Where(Function(a) a.IsRepresentiveImage).Any() = False Then
                            Me.Base64RepresentativeImage = itemOld.Base64DetectItem
                            newIndex = Me.DetectFaceList.ToList().FindIndex(Function(a) a.Base64DetectItem.Equals(Me.Base64RepresentativeImage))
                        Else
                            newIndex = Me.DetectFaceList.ToList().FindIndex(Function(a) a.IsRepresentiveImage)
                        End If
                        If newIndex > -1 Then
                            ' A new registration always offers delete on the representative; an
                            ' edited entry does so only while more than one registered image
                            ' remains.
                            If Me._IsNewFaceRegistered Then
                                Me.DetectFaceList(newIndex).IsShowDeleteMenuItem = True
                            Else
                                Me.DetectFaceList(newIndex).IsShowDeleteMenuItem = IIf(Not listDetectFaceNew Is Nothing AndAlso listDetectFaceNew.Count > 1, True, False)
                            End If
                            Me.DetectFaceList(newIndex).IsRepresentiveImage = True
                        End If
                    Else
                        ' No detected face remains, so the default icon is shown; the line below
                        ' then sets HasRepresentiveImage to False, which hides the save button.
                        Me.Base64RepresentativeImage = BaseViewModel.ConvertBitmapToBase64(My.Resources.RepresentiveIconDefault)
                    End If
                End If
                Me.HasRepresentiveImage = Me.DetectFaceList.Where(Function(a) a.IsRepresentiveImage).Any()
            End If
        End If
    End Sub

#End Region
#Region "PrivatedFunctions"
    Private Sub ChangeSliderValue(ByVal value As Integer)
        ' Writes the field directly so the SliderValue setter, which would rewrite Similarity,
        ' does not run.
        _SliderValue = value
        OnPropertyChanged("SliderValue")
    End Sub
    Private Sub ChangeSimilarityValue(ByVal value As Integer)
        ' Writes the field directly, skipping the Similarity setter's range check and slider
        ' update, so the two setters never call each other.
        _Similarity = value.ToString()
        OnPropertyChanged("Similarity")
    End Sub
    ''' <summary>
    ''' Puts a face from NewRegistrationControl into the InsertIndex slot and moves the plus icon
    ''' one slot on.
    ''' </summary>
    Private Sub InsertImageIntoDetectImageList(ByVal itemDetectFace As BaseDetectItem)
        If Me.DetectFaceList IsNot Nothing AndAlso itemDetectFace IsNot Nothing Then
            ' An index past the grid is reset to 0 and the face is dropped.
            If InsertIndex > 10 Then
                InsertIndex = 0
                Exit Sub
            End If

            Dim Representive = Me.DetectFaceList.Where(Function(i) i.IsRepresentiveImage = True)
            ' A new registration with no representative yet takes the first inserted face as its
            ' picture; edited entries keep theirs.
            If Not Representive.Any() AndAlso Me._IsNewFaceRegistered = True Then
                Me.Base64RepresentativeImage = itemDetectFace.Base64DetectItem
            End If
            ' -1 means the grid is full, so the face is not inserted.
            If Not InsertIndex = -1 Then

                ' The incoming object replaces the slot item and is marked as a detected face, not
                ' as a registered one.
                Me.DetectFaceList(InsertIndex) = itemDetectFace
                Me.DetectFaceList(InsertIndex).IsPlusIcon = False
                Me.DetectFaceList(InsertIndex).IsEmptyIcon = False
                Me.DetectFaceList(InsertIndex).IsDetectItem = True
                Me.DetectFaceList(InsertIndex).IsShowDeleteMenuItem = True

                ' The flags are reset only when this face became the representative, matching by
                ' image data so exactly the faces with that image are flagged.
                If Me.Base64RepresentativeImage.Equals(Me.DetectFaceList(InsertIndex).Base64DetectItem) Then
                    For Each itemNew In Me.DetectFaceList.Where(Function(a) a.IsDetectItem).ToList()
                        If itemNew.Base64DetectItem.Equals(Me.Base64RepresentativeImage) Then
                            itemNew.IsRepresentiveImage = True
                        Else
                            itemNew.IsRepresentiveImage = False
                        End If
                    Next
                End If
                ' The next slot becomes the plus icon and InsertIndex advances, for example from 3
                ' to 4; at index 9 no plus icon follows and InsertIndex stays put.
                If Not (InsertIndex + 1 >= 10) Then
                    Me.DetectFaceList(InsertIndex + 1).ItemImage = BaseViewModel.BitmapToImageSource(My.Resources.PlusIconFaceRegistered)
                    Me.DetectFaceList(InsertIndex + 1).Base64DetectItem = String.Empty
                    Me.DetectFaceList(InsertIndex + 1).IsPlusIcon = True
                    Me.DetectFaceList(InsertIndex + 1).IsEmptyIcon = False
                    InsertIndex = InsertIndex + 1
                End If
                ' Recomputing this also re-evaluates the save button.
                Me.HasRepresentiveImage = Me.DetectFaceList.Where(Function(a) a.IsRepresentiveImage).Any()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Returns False, after showing the matching length message, when text exceeds its limit: 50
    ''' for names, 100 for remarks, 20 for categories. Null, empty and other property kinds are
    ''' always valid; the setters truncate on False.
    ''' </summary>
    Public Function ValidateInformationInput(ByVal propertyNameChange As Constants.PeopleWatchlistProperties, ByVal value As String) As Boolean
        Dim message As String = String.Empty
        ' Check value is null or empty
        If String.IsNullOrEmpty(value) Then
            Return True
        Else
            Select Case propertyNameChange
                Case Constants.PeopleWatchlistProperties.WatchlistName
                    If value.Length > 50 Then
                        message = My.Resources.NameConditonSearchInvalidMessage
                    End If
                Case Constants.PeopleWatchlistProperties.Remarks
                    If value.Length > 100 Then
                        message = My.Resources.RemarkConditionSearchInvalidMsg
                    End If
                Case Constants.PeopleWatchlistProperties.Category
                    If value.Length > 20 Then
                        message = My.Resources.CategoryConditionSearchInvalidMsg
                    End If
            End Select
            If Not String.IsNullOrEmpty(message) Then
                Utilities.ShowMessageBox(New MessageBoxUI(message, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Saves through the shared RequestAPI instance, creating or updating according to
    ''' _MatchingListId. On success, newCategory receives the category sent. On failure the first
    ''' error detail is shown, with codes X0001 and 00002 mapped to the two-line registration
    ''' message. Exceptions are logged and give False.
    ''' </summary>
    Public Function SaveDataChanged(ByRef newCategory As String) As Boolean
        Try
            If Me.DetectFaceList.Where(Function(a) a.IsDetectItem).ToList() Is Nothing Then
                Return False
            End If
            Dim messageText = String.Empty
            Dim setMatchingRequest = New SetMatchingRequest()
            ' Get section face
            setMatchingRequest.SectionFace = CreateFaceRegisteredItemRequest()

            ' Nothing means building the request threw, so nothing is sent.
            If setMatchingRequest.SectionFace Is Nothing Then
                Return False
            End If
            Dim response As SetMatchingResponse = Nothing
            If Not String.IsNullOrEmpty(_MatchingListId) Then
                response = RequestAPI.GetInstance().UpdateMatchingList(setMatchingRequest, _MatchingListId)
            Else
                response = RequestAPI.GetInstance().SetMatchingList(setMatchingRequest)
            End If
            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing Then
                If "true".Equals(response.StatusBody.Status) Then
                    newCategory = setMatchingRequest.SectionFace.Category
                    Return True
                Else
                    If response.StatusBody.Details IsNot Nothing Then
                        For Each itemError In response.StatusBody.Details
                            If itemError.Code = "X0001" OrElse itemError.Code = "00002" Then
                                messageText = $"{My.Resources.FaceRegisteredInvalidMessage1}{Environment.NewLine}{My.Resources.FaceRegisteredInvalidMessage2}"
                            Else
                                messageText = itemError.Message
                            End If
                            ' Only the first error detail is used.
                            Exit For
                        Next
                    End If
                End If
            End If
            If Not String.IsNullOrEmpty(messageText) Then
                Utilities.ShowMessageBox(New MessageBoxUI(messageText, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            End If
        Catch ex As Exception
            ' Write the exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds the request body from every detected face and the form fields. Faces without an
    ''' ImageId get a new GUID on each call, so SaveData builds the request once and sends the same
    ''' ids to every server. Any exception is logged and gives Nothing.
    ''' </summary>
    Public Function CreateFaceRegisteredItemRequest()
        Dim responseFaceRegistered As SectionFaceSetRequest = Nothing
        Try
            Dim listDetectFace As List(Of BaseDetectItem) = Me.DetectFaceList.Where(Function(a) a.IsDetectItem).ToList()
            If listDetectFace IsNot Nothing Then
                responseFaceRegistered = New SectionFaceSetRequest()
                For Each itemDetectFace As BaseDetectItem In listDetectFace
                    Dim imageIDListRequest = New ImageIDListRequest()
                    '-- Check if imageId is null or empty then set new value to ImageID.
                    imageIDListRequest.ImageId = If(String.IsNullOrEmpty(itemDetectFace.ImageId), Guid.NewGuid().ToString(), itemDetectFace.ImageId)
                    ' Only the representative face is marked "yes"; the field is left unset for
                    ' the others.
                    If itemDetectFace.IsRepresentiveImage Then
                        imageIDListRequest.ImageRepresentive = "yes"
                    End If
                    imageIDListRequest.Image = itemDetectFace.Base64DetectItem
                    imageIDListRequest.FaceCoordinateX = itemDetectFace.ItemCoordinateX
                    imageIDListRequest.FaceCoordinateY = itemDetectFace.ItemCoordinateY
                    imageIDListRequest.FaceWidth = itemDetectFace.ItemWidth
                    imageIDListRequest.FaceHeight = itemDetectFace.ItemHeight
                    responseFaceRegistered.ImageIDList.Add(imageIDListRequest)
                Next
                responseFaceRegistered.MatchingListId = _MatchingListId
                If IsExpiredDate Then
                    ' Sent as UTC text in a fixed format with the en-US culture, and omitted when
                    ' expiry is off; LoadDataByItem converts it back with ToLocalTime.
                    responseFaceRegistered.ExpireDate = ExpiredDate.ToUniversalTime().ToString("yyyy-MM-dd HH:mm", New CultureInfo("en-US"))
                End If
                '-- Check delete type.
                Dim deleteType As String = "physical"
                ' With disable-matching on, "stop-matching" is sent; otherwise "physical".
                If IsDisableMatching Then
                    deleteType = "stop-matching"
                End If
                responseFaceRegistered.DeleteType = deleteType
                '-- Check firstName value.
                If Not String.IsNullOrWhiteSpace(FirstName) Then
                    responseFaceRegistered.FirstName = FirstName.Trim()
                End If
                '-- Check lastName value.
                If Not String.IsNullOrWhiteSpace(LastName) Then
                    responseFaceRegistered.LastName = LastName.Trim()
                End If
                '-- Check age value.
                If Not String.IsNullOrWhiteSpace(Age) Then
                    responseFaceRegistered.Age = Age.Trim()
                End If
                '-- Check gender value.
                Dim genderValueSelected As String = Constants.GenderValue.Unknown.ToString().ToLower()
                ' Gender defaults to the lower-cased Unknown name, which is also what Arbitrary
                ' yields, because it matches neither case below.
                Dim genderItemSelected As FaceMatchingGenderItem = Me.GenderList.FirstOrDefault(Function(a) a.IsChecked)
                If genderItemSelected IsNot Nothing Then
                    ' Matched against the display texts, so the mapping holds only while the Male
                    ' and Female resources differ from each other and from Arbitrary.
                    Select Case genderItemSelected.GenderName
                        Case My.Resources.Male
                            genderValueSelected = Constants.GenderValue.Male.ToString().ToLower()
                        Case My.Resources.Female
                            genderValueSelected = Constants.GenderValue.Female.ToString().ToLower()
                    End Select
                End If
                '-- Check matchingStatus
                Dim matchingStatusSelected As String = String.Empty
                ' With nothing checked, or an unmatched text, the status is sent empty.
                Dim matchingStatusItemSelected As FaceMatchingMatchingStatusItem = Me.MatchingStatusList.FirstOrDefault(Function(a) a.IsChecked)
                If matchingStatusItemSelected IsNot Nothing Then
                    Select Case matchingStatusItemSelected.MatchingName
                        Case My.Resources.DisplayTextFaceOn
                            matchingStatusSelected = "enable"
                        Case My.Resources.DisplayTextFaceOff
                            matchingStatusSelected = "disable"
                    End Select
                End If
                '-- Assign values.
                responseFaceRegistered.Gender = genderValueSelected
                responseFaceRegistered.MatchingStatus = matchingStatusSelected
                '-- Check remarks value.
                If Not String.IsNullOrWhiteSpace(Remarks) Then
                    responseFaceRegistered.Remarks = Remarks.Trim()
                End If
                '-- Check similarity value.
                responseFaceRegistered.Similarity = Me.Similarity
                '-- Check category value.
                ' -- Category Input.
                If Not String.IsNullOrWhiteSpace(CategoryName) Then
                    ' A typed name wins; the list choice is used only when the name is blank and
                    ' an item is selected, and the two category setters keep these mutually
                    ' exclusive.
                    responseFaceRegistered.Category = CategoryName.Trim()
                Else
                    ' -- Category Selected
                    If Not CategoryItemSelected = -1 Then
                        Dim category As String = CategoryList(CategoryItemSelected)
                        responseFaceRegistered.Category = category
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failed build returns Nothing rather than a partly filled request.
            responseFaceRegistered = Nothing
            ' Write the exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return responseFaceRegistered
    End Function
    Private Sub ChangedNameCategory()
        ' Writes the field without the setter, so CategoryItemSelected keeps the value just
        ' chosen.
        _CategoryName = String.Empty
        OnPropertyChanged("CategoryName")
    End Sub
    Private Sub ChangedSelectionCategory()
        ' Writes the field without the setter, so CategoryName keeps the text just typed.
        _CategoryItemSelected = -1
        OnPropertyChanged("CategoryItemSelected")
    End Sub
    Private Sub AllowSaveFaceRegistered()
        ' Saving needs a representative face and at least one name that is not blank. FirstName of
        ' spaces with LastName Nothing hides the button, while LastName "A" alone shows it.
        If Me.HasRepresentiveImage AndAlso (Not String.IsNullOrWhiteSpace(Me.FirstName) OrElse Not String.IsNullOrWhiteSpace(Me.LastName)) Then
            Me.IsVisibleSaveButton = True
        Else
            Me.IsVisibleSaveButton = False
        End If
    End Sub
#End Region
#Region "IDisposable Support"
    ''' <summary>
    ''' Makes any Dispose call after the first do nothing.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' The timer goes first, so no tick can run against the lists about to be cleared.
                StopTimerMessage()
                If Me.DetectFaceList IsNot Nothing Then
                    For Each itemDetectFaceItem In Me.DetectFaceList
                        itemDetectFaceItem.Dispose()
                    Next
                    Me.DetectFaceList.Clear()
                    Me.DetectFaceList = Nothing
                End If
                ' Cleared through the setters so bound controls are notified; FirstName and
                ' LastName also re-evaluate the save button.
                Me.FirstName = Nothing
                Me.LastName = Nothing
                Me.Age = Nothing
                If Me.GenderList IsNot Nothing Then
                    For Each itemGenderItem In Me.GenderList
                        itemGenderItem.Dispose()
                    Next
                    Me.GenderList.Clear()
                    Me.GenderList = Nothing
                End If
                If Me.MatchingStatusList IsNot Nothing Then
                    For Each itemMatchingItem In Me.MatchingStatusList
                        itemMatchingItem.Dispose()
                    Next
                    Me.MatchingStatusList.Clear()
                    Me.MatchingStatusList = Nothing
                End If
                Me.Remarks = Nothing
                Me.CategoryName = Nothing
                If Me.CategoryList IsNot Nothing Then
                    Me.CategoryList.Clear()
                    Me.CategoryList = Nothing
                End If
                ' Nothing becomes 0 for an Integer, and setting the selection also clears
                ' CategoryName.
                Me.CategoryItemSelected = Nothing
                Me.Similarity = Nothing
                ' Nothing becomes 0; the slider setter then writes "0" into Similarity.
                Me.SliderValue = Nothing
                Me.RepresentativeImage = Nothing
                Me.Base64RepresentativeImage = Nothing
            End If
        End If
        Me._DisposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#Region "Save Data "
    ''' <summary>
    ''' Saves to one given server, creating or updating according to _MatchingListId, without
    ''' checking whether the id exists there. It returns a MessageItem coded "Success" or "Error",
    ''' using the first error detail with X0001 and 00002 mapped to the two-line message. It returns
    ''' Nothing when no client is available, the response is empty, a failure has no details, or an
    ''' exception was logged.
    ''' </summary>
    Public Async Function SaveDataAsync(server As AIServerConnection) As Task(Of MessageItem)
        Try
            If Me.DetectFaceList.Where(Function(a) a.IsDetectItem).ToList() IsNot Nothing Then
                ' 2. Get section face
                Dim request = New SetMatchingRequest()
                request.SectionFace = CreateFaceRegisteredItemRequest()
                If request.SectionFace IsNot Nothing Then
                    ' Utilities.GetClientRequest supplies the API client for this server; Nothing
                    ' skips the call.
                    Dim defaultClientApi As DefaultClientApi = Utilities.GetClientRequest(server)
                    If defaultClientApi IsNot Nothing Then
                        Dim response As SetMatchingResponse = Nothing
                        If String.IsNullOrEmpty(_MatchingListId) Then
                            response = Await RequestAPI.SetMatchingListAsync(defaultClientApi, request)
                        Else
                            response = Await RequestAPI.UpdateMatchingListAsync(defaultClientApi, request, _MatchingListId)
                        End If
                        If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing Then
                            If "true".Equals(response.StatusBody.Status) Then
                                Return New MessageItem() With {
                                    .ServerID = server.AIServer.ServerName,
                                    .Code = "Success",
                                    .Message = "-"
                                }
                            Else
                                If response.StatusBody.Details IsNot Nothing Then
                                    For Each itemError In response.StatusBody.Details
                                        If itemError.Code = "X0001" OrElse itemError.Code = "00002" Then
                                            Return New MessageItem() With {
                                                .ServerID = server.AIServer.ServerName,
                                                .Code = "Error",
                                                .Message = $"{My.Resources.FaceRegisteredInvalidMessage1}{Environment.NewLine}{My.Resources.FaceRegisteredInvalidMessage2}"
                                            }
                                        Else
                                            Return New MessageItem() With {
                                                .ServerID = server.AIServer.ServerName,
                                                .Code = "Error",
                                                .Message = itemError.Message
                                            }
                                        End If
                                    Next
                                End If
                            End If
                        End If

                    End If
                End If

            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)

        End Try
        Return Nothing
    End Function

#End Region
#Region "DeleteData"
    ''' <summary>
    ''' Deletes the face entry with this id from one server and always returns an item. That item
    ''' reports success, the first error detail, an unexpected error when the response is empty or
    ''' the id is blank, or the exception message after logging.
    ''' </summary>
    Private Async Function DeleteMatchingDataAsync(server As AIServerConnection, matchingListID As String) As Task(Of MessageItem)
        Try
            If Not String.IsNullOrEmpty(matchingListID) Then
                Dim clientApi As DefaultClientApi = Utilities.GetClientRequest(server)
                ' The system type is sent as the lower-cased Face enum name.
                Dim response = Await RequestAPI.DeleteMatchingListAsync(clientApi, Constants.SystemType.Face.ToString().ToLower(), matchingListID)
                If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing Then
                    ' If success then.
                    If "true".Equals(response.StatusBody.Status) Then
                        Return New MessageItem() With {
                            .ServerID = server.AIServer.ServerName,
                            .IPAddress = server.AIServer.IPAddress,
                            .Code = My.Resources.SuccessText,
                            .Message = "-"
                        }
                    Else
                        ' If error then.
                        If response.StatusBody.Details IsNot Nothing Then
                            For Each itemError As ItemDetails In response.StatusBody.Details
                                Return New MessageItem() With {
                                .ServerID = server.AIServer.ServerName,
                                .IPAddress = server.AIServer.IPAddress,
                                .Code = My.Resources.ErrorText,
                                 .Message = itemError.Message
                             }
                            Next
                        End If
                    End If
                End If
                ' Reached when the response or its status is missing, or a failure carried no
                ' details.
                Return New MessageItem() With {
                              .ServerID = server.AIServer.ServerName,
                              .IPAddress = server.AIServer.IPAddress,
                              .Code = My.Resources.ErrorText,
                              .Message = My.Resources.UnexpectedlyError
                          }
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return New MessageItem() With {
                .ServerID = server.AIServer.ServerName,
                .IPAddress = server.AIServer.IPAddress,
                .Code = My.Resources.ErrorText,
                .Message = ex.Message
            }
        End Try
        Return New MessageItem() With {
            .ServerID = server.AIServer.ServerName,
            .IPAddress = server.AIServer.IPAddress,
            .Code = My.Resources.ErrorText,
            .Message = My.Resources.UnexpectedlyError
        }
    End Function
    ''' <summary>
    ''' Deletes the entry from each server in turn and collects one result per server in
    ''' MessageDataResult. The task's value is always Nothing, so callers read the results from that
    ''' property. An entry with no id, or a null server list, yields an empty result list.
    ''' </summary>
    Public Async Function DeleteData(servers As List(Of AIServerConnection)) As Task(Of ObservableCollection(Of MessageItem))
        Try
            Me.IsChangeData = True
            Me.MessageDataResult = New ObservableCollection(Of MessageItem)()
            If Not String.IsNullOrEmpty(Me._MatchingListId) AndAlso servers IsNot Nothing Then
                For Each itemServer As AIServerConnection In servers
                    ' Delete matching data.
                    Dim MatchingResponseMeessageItem = Await DeleteMatchingDataAsync(itemServer, Me._MatchingListId)
                    If MatchingResponseMeessageItem IsNot Nothing Then
                        Me.MessageDataResult.Add(MatchingResponseMeessageItem)
                    End If
                    ' A 100 ms pause separates consecutive server calls.
                    Await Task.Delay(100)
                Next
            End If
        Catch ex As Exception
            ' An exception ends the loop, so later servers are skipped and one "Exception" entry
            ' is added after the results already collected.
            Me.MessageDataResult.Add(New MessageItem() With
                {
                    .ServerID = "Exception",
                    .Code = My.Resources.ErrorText,
                    .Message = ex.Message
                })
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Me.IsChangeData = False
        Return Nothing
    End Function
#End Region
#Region "SaveData"
    ''' <summary>
    ''' Saves the shared request to one server. A new entry is created. An existing one is updated
    ''' directly on the server matching CurrentServerIPAddress. Any other server is first asked
    ''' whether the id exists there, then updated or sent a create with the request, which carries
    ''' the same id. Success items carry the id and category sent.
    ''' </summary>
    Private Async Function SaveMatchingDataAsync(server As AIServerConnection, itemRequest As SetMatchingRequest) As Task(Of MessageItem)
        Try
            Dim defaultClientApi As DefaultClientApi = Utilities.GetClientRequest(server)
            If defaultClientApi IsNot Nothing Then
                Dim response As SetMatchingResponse = Nothing
                If String.IsNullOrEmpty(_MatchingListId) Then
                    response = Await RequestAPI.SetMatchingListAsync(defaultClientApi, itemRequest)

                Else
                    ' This is the server that was current when the form was built, so the entry is
                    ' updated there without asking.
                    If defaultClientApi.ServerIPAddress.Equals(Me.CurrentServerIPAddress) Then

                        response = Await RequestAPI.UpdateMatchingListAsync(defaultClientApi, itemRequest, Me._MatchingListId)
                    Else
                        If RequestAPI.IsMatchingListIdExistAsync(defaultClientApi, _MatchingListId) Then
                            response = Await RequestAPI.UpdateMatchingListAsync(defaultClientApi, itemRequest, Me._MatchingListId)
                        Else
                            response = Await RequestAPI.SetMatchingListAsync(defaultClientApi, itemRequest)
                        End If
                    End If
                End If
                If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing Then
                    ' If success then.
                    If "true".Equals(response.StatusBody.Status) Then
                        Return New MessageItem() With {
                            .ServerID = server.AIServer.ServerName,
                            .IPAddress = server.AIServer.IPAddress,
                            .Code = My.Resources.SuccessText,
                            .Message = "-",
                            .MatchingListID = itemRequest.SectionFace.MatchingListId,
                            .CategoryID = itemRequest.SectionFace.Category
                        }
                    End If

                    ' If error then.
                    If response.StatusBody.Details IsNot Nothing Then
                        For Each itemError As ItemDetails In response.StatusBody.Details
                            If itemError.Code = "X0001" OrElse itemError.Code = "00002" Then
                                Return New MessageItem() With
                                    {
                                        .ServerID = server.AIServer.ServerName,
                                        .IPAddress = server.AIServer.IPAddress,
                                        .Code = My.Resources.ErrorText,
                                        .Message = $"{My.Resources.FaceRegisteredInvalidMessage1}{Environment.NewLine}{My.Resources.FaceRegisteredInvalidMessage2}"
                                    }
                            End If
                            Return New MessageItem() With {
                                    .ServerID = server.AIServer.ServerName,
                                    .IPAddress = server.AIServer.IPAddress,
                                    .Code = My.Resources.ErrorText,
                                    .Message = itemError.Message
                                }
                        Next

                    End If
                Else
                    ' A missing response or status gives an unexpected-error item; a failure
                    ' without details reaches the same result through the final return.
                    Return New MessageItem() With {
                                    .ServerID = server.AIServer.ServerName,
                                    .IPAddress = server.AIServer.IPAddress,
                                    .Code = My.Resources.ErrorText,
                                    .Message = My.Resources.UnexpectedlyError
                                }
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return New MessageItem() With {
                                    .ServerID = server.AIServer.ServerName,
                                    .IPAddress = server.AIServer.IPAddress,
                                    .Code = My.Resources.ErrorText,
                                    .Message = ex.Message
                                }
        End Try

        Return New MessageItem() With {
                                    .ServerID = server.AIServer.ServerName,
                                    .IPAddress = server.AIServer.IPAddress,
                                    .Code = My.Resources.ErrorText,
                                    .Message = My.Resources.UnexpectedlyError
                                }
    End Function
    ''' <summary>
    ''' Builds one request and fixes its MatchingListId, either the existing id or a new GUID. It
    ''' then saves that request to each server in turn with a 100 ms pause, so every server receives
    ''' the same entry id and image ids. Results go to MessageDataResult, and the task's value is
    ''' always Nothing.
    ''' </summary>
    Public Async Function SaveData(servers As List(Of AIServerConnection)) As Task(Of ObservableCollection(Of MessageItem))
        Try
            Me.IsChangeData = True
            Me.MessageDataResult = New ObservableCollection(Of MessageItem)()
            Dim listDetectFace As List(Of BaseDetectItem) = Me.DetectFaceList.Where(Function(a) a.IsDetectItem).ToList()

            '-- Get section face
            Dim request As New SetMatchingRequest()
            request.SectionFace = CreateFaceRegisteredItemRequest()
            '----Add matchinglistId
            request.SectionFace.MatchingListId = IIf(String.IsNullOrEmpty(Me._MatchingListId), $"{Guid.NewGuid()}", Me._MatchingListId)
            ' The chosen id is published through SaveMatchingListID before any server call, so it
            ' is set even if every server fails.
            Me.SaveMatchingListID = request.SectionFace.MatchingListId
            If listDetectFace IsNot Nothing AndAlso request.SectionFace IsNot Nothing AndAlso servers IsNot Nothing Then
                For Each itemServer As AIServerConnection In servers
                    ' Save matching data.
                    Dim MatchingResponseMeessageItem = Await SaveMatchingDataAsync(itemServer, request)
                    If MatchingResponseMeessageItem IsNot Nothing Then
                        Me.MessageDataResult.Add(MatchingResponseMeessageItem)
                    End If
                    Await Task.Delay(100)
                Next
            End If
        Catch ex As Exception
            ' Any exception stops the loop and adds one entry with ServerID "-" after the results
            ' already gathered; unlike DeleteData, it is not logged.
            Me.MessageDataResult.Add(New MessageItem() With
                {
                   .ServerID = "-",
                   .Code = My.Resources.ErrorText,
                   .Message = ex.Message
               })
        End Try
        ' Set back even after an exception, marking the run as finished.
        Me.IsChangeData = False
        Return Nothing
    End Function

#End Region
End Class
