' A face-search filter view model that keeps the search in a FaceParam of two face slots plus a
' similarity text, and copies it into a ThumbnailSearchRequest through SetParameterRequestSearch.
' The nested ConditionSearchViewModel feeds it through two events: a picked watchlist person turns
' slot 1 into a watchlist search, and a similarity value goes straight into FaceParam. Similarity
' and SliderValue mirror each other and FaceParam.Similarity. Slot 1 alone is saved to and
' restored from user presets. Base64 and Bitmap helpers turn stored or placeholder pictures into
' frozen WPF images. Dispose disposes FaceParam and leaves it Nothing, so calls that read
' FaceParam need to come before it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.IO.Compression
Imports MediaControl.VideoPlayer.VideoDisplayControl
Imports ElviVex.Plugins.FaceMatching

Public Class FaceSearchViewModel
    Inherits ParentFilterControlViewModel
    ''' <summary>
    ''' Holds the last watchlist person given by SetFaceWatchingImage; AddNewPresetFaceSearch
    ''' prefers its picture when saving a watchlist search.
    ''' </summary>
    Private _FaceRegisteredItem As FaceRegisteredItem
    ''' <summary>
    ''' The field initializer bypasses the FaceParam setter, so the constructor has to call
    ''' WatchFaces on this first instance itself.
    ''' </summary>
    Private _FaceParam As New FaceParam With {
        .Similarity = String.Empty
    }
    Public Property FaceParam() As FaceParam
        Get
            Return _FaceParam
        End Get
        Set(value As FaceParam)
            _FaceParam = value
            OnPropertyChanged("FaceParam")
            ' Hooks the new FaceParam and its two slots so that later changes refresh
            ' SelectedItemsCount; handlers added to the previous instance are not removed here.
            WatchFaces(value)
            OnPropertyChanged("SelectedItemsCount")
        End Set
    End Property

    ''' <summary>
    ''' How many faces the search goes out with (each by picture or by watchlist person): the count
    ''' the Refine button shows. FacesChanged keeps it current.
    ''' </summary>
    Public ReadOnly Property SelectedItemsCount As Integer
        Get
            If _FaceParam Is Nothing Then Return 0
            ' Counts slots that are set and in a search mode: slot 1 searching by image and slot 2
            ' in neither mode gives 1; a Nothing slot counts 0.
            Return {_FaceParam.FaceMatchingItem1, _FaceParam.FaceMatchingItem2}.Count(Function(face) face IsNot Nothing AndAlso (face.IsSearchByImage OrElse face.IsSearchByMachingListId))
        End Get
    End Property

    Private Sub WatchFaces(param As FaceParam)
        If param Is Nothing Then Return
        ' The FaceParam handler catches a whole slot being replaced, and the per-slot handlers
        ' catch mode flags changing inside a slot.
        AddHandler param.PropertyChanged, AddressOf FacesChanged
        For Each face In {param.FaceMatchingItem1, param.FaceMatchingItem2}
            If face IsNot Nothing Then AddHandler face.PropertyChanged, AddressOf FacesChanged
        Next
    End Sub

    ''' <summary>
    ''' A change of either face, or a face put in FaceParam's place (watched from then on), changes
    ''' the count.
    ''' </summary>
    Private Sub FacesChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' A slot raising the event fails this cast, so only the count is refreshed; only FaceParam
        ' itself can announce a new slot.
        Dim param = TryCast(sender, FaceParam)
        If param IsNot Nothing Then
            ' Chooses the new slot by the reported property name, so a slot replaced under another
            ' name is not watched; any name still refreshes the count below.
            Dim face = If(e.PropertyName = "FaceMatchingItem1", param.FaceMatchingItem1, If(e.PropertyName = "FaceMatchingItem2", param.FaceMatchingItem2, Nothing))
            If face IsNot Nothing Then AddHandler face.PropertyChanged, AddressOf FacesChanged
        End If
        OnPropertyChanged("SelectedItemsCount")
    End Sub
    Private _IsChangeBorderLayout As Boolean = False
    Public Property IsChangeBorderLayout() As Boolean
        Get
            Return _IsChangeBorderLayout
        End Get
        Set(value As Boolean)
            _IsChangeBorderLayout = value
            OnPropertyChanged("IsChangeBorderLayout")
        End Set
    End Property

    ''' <summary>
    ''' Created together with this view model; the constructor subscribes to its events, so a
    ''' replacement assigned through ConditionSearchModel gets no such handlers from this class.
    ''' </summary>
    Private _ConditionSearchModel As ConditionSearchViewModel = New ConditionSearchViewModel(Constants.PluginWorkspaceType.RecordingFaceSearch, True)
    Public Property ConditionSearchModel() As ConditionSearchViewModel
        Get
            Return _ConditionSearchModel
        End Get
        Set(value As ConditionSearchViewModel)
            _ConditionSearchModel = value
            OnPropertyChanged("ConditionSearchModel")
        End Set
    End Property

    Private _RegistrationViewModel As NewRegistrationViewModel
    Public Property RegistrationViewModel() As NewRegistrationViewModel
        Get
            Return _RegistrationViewModel
        End Get
        Set(value As NewRegistrationViewModel)
            _RegistrationViewModel = value
            OnPropertyChanged("RegistrationViewModel")
        End Set
    End Property

    Private _SelectedSearchFaceTab As Integer
    Public Property SelectedSearchFaceTab() As Integer
        Get
            Return _SelectedSearchFaceTab
        End Get
        Set(value As Integer)
            _SelectedSearchFaceTab = value
            OnPropertyChanged("SelectedSearchFaceTab")
        End Set
    End Property

    Private _SelectedIndex As Integer
    Public Property SelectedIndex() As Integer
        Get
            Return _SelectedIndex
        End Get
        Set(value As Integer)
            _SelectedIndex = value
            OnPropertyChanged("SelectedIndex")
        End Set
    End Property

    Private _IsActiveTimeline As Visibility
    Public Property IsActiveTimeline() As Visibility
        Get
            Return _IsActiveTimeline
        End Get
        Set(value As Visibility)
            _IsActiveTimeline = value
            OnPropertyChanged("IsActiveTimeline")
        End Set
    End Property

    Private _IsBodyContentWatchlist As Boolean
    Public Property IsBodyContentWatchlist() As Boolean
        Get
            Return _IsBodyContentWatchlist
        End Get
        Set(value As Boolean)
            _IsBodyContentWatchlist = value
            OnPropertyChanged("IsBodyContentWatchlist")
        End Set
    End Property

    Private _IsBodyContentFacePicture As Boolean
    Public Property IsBodyContentFacePicture() As Boolean
        Get
            Return _IsBodyContentFacePicture
        End Get
        Set(value As Boolean)
            _IsBodyContentFacePicture = value
            OnPropertyChanged("IsBodyContentFacePicture")
        End Set
    End Property

    Private _Similarity As String
    Public Property Similarity() As String
        Get
            Return _Similarity
        End Get
        Set(value As String)
            Dim intVal As Integer
            ' Only integer text in 0-100 reaches FaceParam.Similarity, and it also updates the
            ' text and the slider. For example, "150" changes nothing.
            If value IsNot Nothing AndAlso Integer.TryParse(value.ToString.Trim, intVal) Then
                ' The bounds are inclusive, so "0" and "100" are both accepted.
                If intVal >= 0 AndAlso intVal <= 100 Then
                    _FaceParam.Similarity = value
                    ' Writes the backing fields, not SliderValue, so the SliderValue setter does
                    ' not run again and rewrite the text.
                    _Similarity = value
                    _SliderValue = intVal
                    OnPropertyChanged("SliderValue")
                    OnPropertyChanged("Similarity")
                End If
            End If
            ' Whitespace or empty text only brings up the message; non-numeric text such as "abc"
            ' is neither stored nor reported.
            If value IsNot Nothing AndAlso String.IsNullOrEmpty(value.Trim) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.SimilarityInvalidMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
            End If
        End Set
    End Property

    Private _SliderValue As Integer
    Public Property SliderValue() As Integer
        Get
            Return _SliderValue
        End Get
        Set(value As Integer)
            _SliderValue = value
            OnPropertyChanged("SliderValue")
            ' No range check here, unlike Similarity; the slider's own range bounds the value, and
            ' the int becomes text, so 75 gives "75".
            _FaceParam.Similarity = value.ToString
            ' Sets the backing field instead of Similarity, which skips its parsing and its
            ' empty-text message.
            _Similarity = value.ToString
            OnPropertyChanged("Similarity")
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        WatchFaces(_FaceParam)
        ' The nested search model starts at similarity 50, while this class's own Similarity and
        ' SliderValue are left at Nothing and 0 until set.
        _ConditionSearchModel.Similarity = CStr(50)
        ' A watchlist pick in the nested model reaches SetFaceWatchingImage, and its similarity
        ' reaches SetFaceSimilarity.
        AddHandler _ConditionSearchModel.OnHandleSetWatchlistItem, AddressOf SetFaceWatchingImage
        AddHandler _ConditionSearchModel.OnHandleSetFaceSimilarity, AddressOf SetFaceSimilarity
    End Sub

#Region "Save State/Restore State"
    Public Sub AddNewPresetFaceSearch(ByRef userPresetData As UserPresetData)
        ' Expects userPresetData.FacePreset and its FaceMatchingItem1 to exist already; only slot
        ' 1 and the similarity are saved, never slot 2.
        userPresetData.FacePreset.ItemSimilarity = Me.FaceParam.Similarity
        ' Image mode is checked first, so when both flags are set the crop box is saved and the
        ' watchlist id is not.
        If Me.FaceParam.FaceMatchingItem1.IsSearchByImage Then
            userPresetData.FacePreset.FaceMatchingItem1.Base64FaceImageItem = Me.FaceParam.FaceMatchingItem1.Base64FaceImageItem
            userPresetData.FacePreset.FaceMatchingItem1.FaceCoordinatX = Me.FaceParam.FaceMatchingItem1.FaceCoordinatX
            userPresetData.FacePreset.FaceMatchingItem1.FaceCoordinatY = Me.FaceParam.FaceMatchingItem1.FaceCoordinatY
            userPresetData.FacePreset.FaceMatchingItem1.FaceWidth = Me.FaceParam.FaceMatchingItem1.FaceWidth
            userPresetData.FacePreset.FaceMatchingItem1.FaceHeight = Me.FaceParam.FaceMatchingItem1.FaceHeight

        ElseIf Me.FaceParam.FaceMatchingItem1.IsSearchByMachingListId Then
            userPresetData.FacePreset.FaceMatchingItem1.MatchingListId = Me.FaceParam.FaceMatchingItem1.MatchingListId
            ' _FaceRegisteredItem is only set by SetFaceWatchingImage. Without it, the image
            ' restored by RestorePresetFaceSearch is used.
            If _FaceRegisteredItem IsNot Nothing Then
                userPresetData.FacePreset.FaceMatchingItem1.Base64FaceImageItem = _FaceRegisteredItem.Base64FaceImage
            Else
                userPresetData.FacePreset.FaceMatchingItem1.Base64FaceImageItem = Me.FaceParam.FaceMatchingItem1.Base64FaceImageItem
            End If
        End If
        ' Both mode flags are copied whatever branch ran, so a slot in neither mode is saved with
        ' both False and no picture data.
        userPresetData.FacePreset.FaceMatchingItem1.IsSearchByMachingListId = Me.FaceParam.FaceMatchingItem1.IsSearchByMachingListId
        userPresetData.FacePreset.FaceMatchingItem1.IsSearchByImage = Me.FaceParam.FaceMatchingItem1.IsSearchByImage
    End Sub

    Public Sub RestorePresetFaceSearch(ByVal presetData As UserPresetData)
        If presetData.FacePreset IsNot Nothing Then
            ' Goes to FaceParam directly, so the Similarity text and slider on this view model are
            ' not updated by a restore.
            Me.FaceParam.Similarity = presetData.FacePreset.ItemSimilarity
            Me.FaceParam.FaceMatchingItem1.IsSearchByMachingListId = presetData.FacePreset.FaceMatchingItem1.IsSearchByMachingListId
            Me.FaceParam.FaceMatchingItem1.IsSearchByImage = presetData.FacePreset.FaceMatchingItem1.IsSearchByImage
            ' Decoded before the mode is checked; null or invalid Base64 text is caught in
            ' Base64ToImage and gives Nothing.
            Me.FaceParam.FaceMatchingItem1.FaceImageItem = Base64ToImage(presetData.FacePreset.FaceMatchingItem1.Base64FaceImageItem)
            If presetData.FacePreset.FaceMatchingItem1.IsSearchByImage Then
                Me.FaceParam.FaceMatchingItem1.Base64FaceImageItem = presetData.FacePreset.FaceMatchingItem1.Base64FaceImageItem
                Me.FaceParam.FaceMatchingItem1.FaceCoordinatX = presetData.FacePreset.FaceMatchingItem1.FaceCoordinatX
                Me.FaceParam.FaceMatchingItem1.FaceCoordinatY = presetData.FacePreset.FaceMatchingItem1.FaceCoordinatY
                Me.FaceParam.FaceMatchingItem1.FaceWidth = presetData.FacePreset.FaceMatchingItem1.FaceWidth
                Me.FaceParam.FaceMatchingItem1.FaceHeight = presetData.FacePreset.FaceMatchingItem1.FaceHeight
            ElseIf presetData.FacePreset.FaceMatchingItem1.IsSearchByMachingListId Then
                Me.FaceParam.FaceMatchingItem1.MatchingListId = presetData.FacePreset.FaceMatchingItem1.MatchingListId
                Me.FaceParam.FaceMatchingItem1.Base64FaceImageItem = presetData.FacePreset.FaceMatchingItem1.Base64FaceImageItem
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Set image List watch includes Registed faceList
    ''' </summary>
    ''' <param name="faceRegisteredItem"></param>
    Private Sub SetFaceWatchingImage(ByVal faceRegisteredItem As FaceRegisteredItem)
        ' Nothing is ignored, leaving slot 1 and the remembered person as they were.
        If faceRegisteredItem IsNot Nothing Then
            _FaceRegisteredItem = faceRegisteredItem
            ' Turns the image flag off but leaves any earlier crop box and Base64 text in the
            ' slot; SetParameterRequestSearch reads those only in image mode.
            Me.FaceParam.FaceMatchingItem1.IsSearchByMachingListId = True
            Me.FaceParam.FaceMatchingItem1.IsSearchByImage = False
            Me.FaceParam.FaceMatchingItem1.MatchingListId = faceRegisteredItem.MatchingListId
            Me.FaceParam.FaceMatchingItem1.FaceImageItem = Base64ToImage(faceRegisteredItem.Base64FaceImage)
        End If
    End Sub

    Private Sub SetFaceSimilarity(ByVal similarity As String)
        ' Unlike Similarity, this write skips the 0-100 check and does not update the Similarity
        ' text or SliderValue.
        _FaceParam.Similarity = similarity
    End Sub

    ''' <summary>
    ''' Clear condition search view
    ''' </summary>
    Public Sub ClearConditionSearch()
        ' Setting the text to "50" already moves the slider to 50 and writes FaceParam.Similarity;
        ' the assignment below sets all three to 50 again.
        Similarity = "50"
        SliderValue = 50
    End Sub


    Public Function ConvertBitmapToBase64(bmp As Bitmap) As String
        Using stream = New MemoryStream()
            ' Encodes as JPEG, so transparency is lost; bmp must not be Nothing, or Save fails
            ' before any text is returned.
            bmp.Save(stream, ImageFormat.Jpeg)
            Return Convert.ToBase64String(stream.ToArray())
        End Using
    End Function

    Public Function BitmapToImageSource(bitmap As Bitmap) As BitmapImage
        If (bitmap Is Nothing) Then
            Return Nothing
        End If
        Try
            Dim bitmapimage As BitmapImage = Nothing
            Using memory = New MemoryStream()
                ' The copy is taken before the caller's bitmap is disposed, so callers must not
                ' use that bitmap after this call.
                Using bmp = New Bitmap(bitmap)
                    bitmap.Dispose()
                    bitmap = Nothing
                    bmp.Save(memory, ImageFormat.Png)
                    memory.Position = 0
                    bitmapimage = New BitmapImage()
                    bitmapimage.BeginInit()
                    bitmapimage.StreamSource = memory
                    ' OnLoad reads all pixels during EndInit, which is why the memory stream can
                    ' be closed by the end of the Using blocks.
                    bitmapimage.CacheOption = BitmapCacheOption.OnLoad
                    bitmapimage.EndInit()
                End Using
            End Using
            ' A frozen image is read-only and can be used from threads other than the one that
            ' made it.
            bitmapimage.Freeze()
            ' Forces a collection, runs pending finalizers, then collects again so memory those
            ' finalizers freed is also reclaimed.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            Return bitmapimage
        Catch ex As Exception
            ' Any failure in copying, encoding or decoding is logged, and the caller gets Nothing
            ' instead of an exception.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    Public Sub ClearImageWatchlist()
        ' With both flags off, slot 1 drops out of SelectedItemsCount and
        ' SetParameterRequestSearch sends nothing for it.
        Me.FaceParam.FaceMatchingItem1.IsSearchByImage = False
        Me.FaceParam.FaceMatchingItem1.IsSearchByMachingListId = False
        ' An empty similarity makes SetParameterRequestSearch leave the request's similarity
        ' unset.
        Me.FaceParam.Similarity = String.Empty
        Me.FaceParam.FaceMatchingItem1.MatchingListId = String.Empty
        ' The placeholder picture is stored twice: as JPEG Base64 text for saving and as a decoded
        ' image for display.
        Me.FaceParam.FaceMatchingItem1.Base64FaceImageItem = ConvertBitmapToBase64(My.Resources.Resources.gender_unknown_2)
        Me.FaceParam.FaceMatchingItem1.FaceImageItem = BitmapToImageSource(My.Resources.Resources.gender_unknown_2)
    End Sub

    Public Function Base64ToImage(base64 As String) As BitmapSource
        Try
            Dim binaryData As Byte() = Convert.FromBase64String(base64)
            Dim bitmapimage As BitmapImage = Nothing
            Using memory = New MemoryStream(binaryData)
                bitmapimage = New BitmapImage()
                bitmapimage.BeginInit()
                bitmapimage.StreamSource = memory
                bitmapimage.CacheOption = BitmapCacheOption.OnLoad
                ' With only the height given, WPF keeps the aspect ratio: a 400x300 picture
                ' decodes as about 133x100.
                bitmapimage.DecodePixelHeight = 100
                bitmapimage.EndInit()
            End Using
            bitmapimage.Freeze()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            Return bitmapimage
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return Nothing
        End Try
    End Function

    Public Sub ResetFaceFeatureValue()
        ' Skipped once Dispose has cleared FaceParam; otherwise both slots are replaced with fresh
        ' items, and FacesChanged hooks them if FaceParam reports the new slots.
        If FaceParam IsNot Nothing Then
            MyBase.ResetDefaultConfig(False)
            Me.FaceParam.FaceMatchingItem1 = New FaceSearchItem()
            Me.FaceParam.FaceMatchingItem2 = New FaceSearchItem()
        End If
    End Sub

    Public Sub RestoreFaceSearchFromEventMonitor(ByVal faceImageIndex As Constants.ImageFaceSearchIndex, ByVal base64Image As String, ByVal isSearchByImage As Boolean)
        Select Case faceImageIndex
            Case Constants.ImageFaceSearchIndex.FaceImage1
                ' Calls the shared BaseViewModel.Base64ToImage, not this class's method with its
                ' 100-pixel decode height.
                Me.FaceParam.FaceMatchingItem1.FaceImageItem = BaseViewModel.Base64ToImage(base64Image)
                Me.FaceParam.FaceMatchingItem1.Base64FaceImageItem = base64Image
                Me.FaceParam.FaceMatchingItem1.IsSearchByImage = isSearchByImage
            Case Constants.ImageFaceSearchIndex.FaceImage2
                Me.FaceParam.FaceMatchingItem2.FaceImageItem = BaseViewModel.Base64ToImage(base64Image)
                Me.FaceParam.FaceMatchingItem2.Base64FaceImageItem = base64Image
                Me.FaceParam.FaceMatchingItem2.IsSearchByImage = isSearchByImage
        End Select
    End Sub

    Public Sub SetParameterRequestSearch(ByRef request As ThumbnailSearchRequest)
        ' Requires FaceParam and both slots to exist, so it must run before Dispose.
        If FaceParam.FaceMatchingItem2.IsSearchByImage Then
            ' Empty strings are skipped, so the request keeps whatever values it had for those
            ' fields; the thumbnail below is copied even when empty.
            If Not String.IsNullOrEmpty(FaceParam.FaceMatchingItem2.FaceWidth) Then request.SectionFace.Face2Width = FaceParam.FaceMatchingItem2.FaceWidth
            If Not String.IsNullOrEmpty(FaceParam.FaceMatchingItem2.FaceHeight) Then request.SectionFace.Face2Height = FaceParam.FaceMatchingItem2.FaceHeight
            If Not String.IsNullOrEmpty(FaceParam.FaceMatchingItem2.FaceCoordinatX) Then request.SectionFace.Face2CoordinateX = FaceParam.FaceMatchingItem2.FaceCoordinatX
            If Not String.IsNullOrEmpty(FaceParam.FaceMatchingItem2.FaceCoordinatY) Then request.SectionFace.Face2CoordinateY = FaceParam.FaceMatchingItem2.FaceCoordinatY
            request.SectionFace.SearchThumbnail2 = FaceParam.FaceMatchingItem2.Base64FaceImageItem
        End If

        If FaceParam.FaceMatchingItem1.IsSearchByImage Then
            If Not String.IsNullOrEmpty(FaceParam.FaceMatchingItem1.FaceWidth) Then request.SectionFace.Face1Width = FaceParam.FaceMatchingItem1.FaceWidth
            If Not String.IsNullOrEmpty(FaceParam.FaceMatchingItem1.FaceHeight) Then request.SectionFace.Face1Height = FaceParam.FaceMatchingItem1.FaceHeight
            If Not String.IsNullOrEmpty(FaceParam.FaceMatchingItem1.FaceCoordinatX) Then request.SectionFace.Face1CoordinateX = FaceParam.FaceMatchingItem1.FaceCoordinatX
            If Not String.IsNullOrEmpty(FaceParam.FaceMatchingItem1.FaceCoordinatY) Then request.SectionFace.Face1CoordinateY = FaceParam.FaceMatchingItem1.FaceCoordinatY
            request.SectionFace.SearchThumbnail1 = FaceParam.FaceMatchingItem1.Base64FaceImageItem
        End If

        ' Only slot 1 can send a watchlist id; a slot 2 watchlist search contributes nothing here.
        If FaceParam.FaceMatchingItem1.IsSearchByMachingListId AndAlso String.IsNullOrEmpty(FaceParam.FaceMatchingItem1.MatchingListId) = False Then
            request.SectionFace.MatchingListId = FaceParam.FaceMatchingItem1.MatchingListId
        End If

        If String.IsNullOrEmpty(FaceParam.Similarity) = False Then
            ' Integer.Parse normalizes text such as "070" to "70", and text that is not an integer
            ' throws FormatException here, so only integer text should reach FaceParam.Similarity.
            request.SectionFace.Similarity = Integer.Parse(FaceParam.Similarity).ToString
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If Me.FaceParam IsNot Nothing Then
            Me.FaceParam.Dispose()
            ' Going through the property raises FaceParam and SelectedItemsCount changes, and
            ' WatchFaces returns at once for Nothing, so bound views see a count of 0.
            Me.FaceParam = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
