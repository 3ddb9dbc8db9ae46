' Defines search-filter parameter objects built on FeatureParam, plus the thumbnail holders they
' own. MaskParam and PeopleFeatureParam turn the user's current choices into a fresh
' FilterDataItemList whenever a choice changes, then pass that list to the base
' DataItemSelectionChanged. MaskParam learns of choices through events raised by its MaskItem
' entries, while PeopleFeatureParam reacts to its own Boolean property setters.
' RelationThumbnailParam owns either a people or a vehicle thumbnail item, chosen at construction.
' Each Dispose releases the class's own children first and then calls the base Dispose.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Media.Imaging
Imports Newtonsoft.Json
Imports ElviVex.Plugins.FaceMatching.Common
Imports ElviVex.Plugins.FaceMatching.Common.ImageHelper

''' <summary>
''' Keeps a two-entry mask choice (mask or no mask) and reflects the selection both as icons and as
''' filter items of category FaceMask.
''' </summary>
Public Class MaskParam
    Inherits FeatureParam
    ''' <summary>
    ''' Excluded from JSON through the Masklist property, so only FilterDataItemList and the base
    ''' members carry the mask choice when serialized.
    ''' </summary>
    Private _MaskList As ObservableCollection(Of MaskItem)

    <JsonIgnore>
    Public Property Masklist As ObservableCollection(Of MaskItem)
        Get
            Return Me._MaskList
        End Get
        Set(value As ObservableCollection(Of MaskItem))
            Me._MaskList = value
            Me.OnPropertyChanged("Masklist")
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt from scratch by ItemSummarySelectionChanged, so outside edits to it last only until
    ''' the next selection change.
    ''' </summary>
    Private _FilterDataItemList As List(Of FilterDataItem)
    Public Property FilterDataItemList As List(Of FilterDataItem)
        Get
            Return Me._FilterDataItemList
        End Get
        Set(value As List(Of FilterDataItem))
            Me._FilterDataItemList = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        ' Similarity starts at 1.0 here, as in PeopleFeatureParam.
        Similarity = 1.0
        If Me._MaskList Is Nothing Then
            ' Both entries start unselected with the "disable" icon variant; "have-mask" sends
            ' request value "yes" and "no-mask" sends "none".
            Me._MaskList = New ObservableCollection(Of MaskItem)({New MaskItem With {.IsSelect = False, .MaskType = "have-mask", .DisplayStr = My.Resources.DisplayTextMask, .ValueRequest = "yes", .DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage("have-mask", "disable")}, New MaskItem With {.IsSelect = False, .MaskType = "no-mask", .DisplayStr = My.Resources.DisplayTextNoMask, .ValueRequest = "none", .DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage("no-mask", "disable")}})
        End If

        ' Each MaskItem event is routed back to this instance, so selection changes inside an item
        ' drive the summary, single-selection and watchlist logic below; RemoveHandlerMaskParam
        ' detaches these same three handlers.
        For Each maskItem As MaskItem In Me._MaskList
            AddHandler maskItem.OnHandleItemSelectionChanged, AddressOf Me.ItemSummarySelectionChanged
            AddHandler maskItem.OnHandleOtherItemSelectionChanged, AddressOf Me.SelectionOnlyItem
            AddHandler maskItem.OnHandleWatchlistItemSelectionChanged, AddressOf Me.WatchlistItemSelectionChanged

        Next
        ' Starts empty; the first ItemSummarySelectionChanged call adds at least a placeholder
        ' entry.
        If FilterDataItemList Is Nothing Then
            FilterDataItemList = New List(Of FilterDataItem)
        End If
    End Sub

    ''' <summary>
    ''' Handlers are detached before each item is disposed so the items no longer hold delegates
    ''' pointing at this param; the list is then cleared and set to Nothing through the property,
    ''' which raises a Masklist change.
    ''' </summary>
    Private Sub RemoveHandlerMaskParam()
        If Me.Masklist IsNot Nothing Then
            For Each maskItem As MaskItem In Me.Masklist
                RemoveHandler maskItem.OnHandleItemSelectionChanged, AddressOf Me.ItemSummarySelectionChanged
                RemoveHandler maskItem.OnHandleOtherItemSelectionChanged, AddressOf Me.SelectionOnlyItem
                RemoveHandler maskItem.OnHandleWatchlistItemSelectionChanged, AddressOf Me.WatchlistItemSelectionChanged

                maskItem.Dispose()
            Next
            Masklist.Clear()
            Masklist = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Refreshes icons first, then rebuilds the filter list, then hands it to the base. Example:
    ''' with only "no-mask" selected, its icon uses the empty variant, "have-mask" keeps "disable",
    ''' and the list holds one FaceMask entry whose ValueText is "none".
    ''' </summary>
    Public Overrides Sub ItemSummarySelectionChanged()
        If Me._MaskList IsNot Nothing Then
            For Each maskItem As MaskItem In Me._MaskList
                ' A selected item gets the feature image with an empty variant string; an
                ' unselected one gets the "disable" variant.
                If maskItem.IsSelect.GetValueOrDefault() Then
                    maskItem.DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage(maskItem.MaskType, String.Empty)
                Else
                    maskItem.DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage(maskItem.MaskType, "disable")
                End If
            Next
        End If

        'update filter tab
        Me.FilterDataItemList.Clear()
        ' The Any() check reads IsSelect.Value, so every item is expected to carry a non-null
        ' IsSelect here; when nothing is selected the loop is skipped and the list stays empty.
        If Me._MaskList IsNot Nothing AndAlso Me._MaskList.Where(Function(a) a.IsSelect.Value).Any() Then
            For Each maskItem As MaskItem In Me._MaskList
                If maskItem.IsSelect IsNot Nothing AndAlso maskItem.IsSelect.GetValueOrDefault Then
                    Me.FilterDataItemList.Add(New FilterDataItem With {.DisplayText = maskItem.DisplayStr, .ValueText = maskItem.ValueRequest, .Category = Constants.FeatureCategory.FaceMask})
                End If
            Next
        End If

        ' A placeholder with empty ValueText keeps the list non-empty, so the base always receives
        ' at least one FaceMask entry, for example when both entries are unselected.
        If Me.FilterDataItemList.Count = 0 Then
            Me.FilterDataItemList.Add(New FilterDataItem With {.ValueText = String.Empty, .Category = Constants.FeatureCategory.FaceMask})
        End If
        MyBase.DataItemSelectionChanged(Me.FilterDataItemList)
    End Sub

    ''' <summary>
    ''' ItemChanged becomes the request value of the first selected entry, or an empty string when
    ''' none is selected, before the base handler runs; selecting "have-mask" gives ItemChanged =
    ''' "yes".
    ''' </summary>
    Public Overrides Sub WatchlistItemSelectionChanged()
        ItemChanged = String.Empty
        Dim mask = Me.Masklist.FirstOrDefault(Function(a) a.IsSelect.Value)
        If mask IsNot Nothing Then
            ItemChanged = mask.ValueRequest
        End If

        MyBase.WatchlistItemSelectionChanged()
    End Sub

    ''' <summary>
    ''' Acts only when ItemControlType is PeopleWatchlist: it finds the currently selected entry and
    ''' flips it, which turns that selected entry off.
    ''' </summary>
    Private Sub SelectionOnlyItem(featureItemType As Constants.FeatureItemType)
        Select Case ItemControlType
            Case Constants.ControlParmeterType.PeopleWatchlist
                Dim mask = Me.Masklist.FirstOrDefault(Function(a) a.IsSelect.Value)
                If mask IsNot Nothing Then
                    ' IsFlagNotRaiseChange is set just before the toggle and cleared right after,
                    ' so the flag is on only for this one assignment.
                    mask.IsFlagNotRaiseChange = True
                    mask.IsSelect = Not mask.IsSelect
                    mask.IsFlagNotRaiseChange = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Mask items are released before the filter items, and the base Dispose runs last after both
    ''' lists are set to Nothing.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)

        RemoveHandlerMaskParam()

        If Me.FilterDataItemList IsNot Nothing Then
            For Each filterDataItem As FilterDataItem In Me.FilterDataItemList
                filterDataItem.Dispose()
            Next
            Me.FilterDataItemList.Clear()
            Me.FilterDataItemList = Nothing
        End If

        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' Builds PeopleFeature filter items from two on/off flags instead of a selectable list.
''' </summary>
Public Class PeopleFeatureParam
    Inherits FeatureParam

    Private _IsWithRecognizableFace As Boolean

    ''' <summary>
    ''' Each setter rebuilds the filter list immediately, so FilterDataItemList must already exist
    ''' when either flag is assigned; the constructor creates it.
    ''' </summary>
    Public Property IsWithRecognizableFace As Boolean
        Get
            Return Me._IsWithRecognizableFace
        End Get
        Set(value As Boolean)
            Me._IsWithRecognizableFace = value
            Me.OnPropertyChanged("IsWithRecognizableFace")
            Me.ItemSummarySelectionChanged()
        End Set
    End Property

    Private _IsColorImageOnly As Boolean
    Public Property IsColorImageOnly As Boolean
        Get
            Return Me._IsColorImageOnly
        End Get
        Set(value As Boolean)
            Me._IsColorImageOnly = value
            Me.OnPropertyChanged("IsColorImageOnly")
            Me.ItemSummarySelectionChanged()
        End Set
    End Property
    Private _FilterDataItemList As List(Of FilterDataItem)
    Public Property FilterDataItemList As List(Of FilterDataItem)
        Get
            Return Me._FilterDataItemList
        End Get
        Set(value As List(Of FilterDataItem))
            Me._FilterDataItemList = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        Me.Similarity = 1.0
        If Me.FilterDataItemList Is Nothing Then
            Me.FilterDataItemList = New List(Of FilterDataItem)
        End If
    End Sub

    ''' <summary>
    ''' Restores only Similarity to 1.0; the two flags and the filter list keep their values.
    ''' </summary>
    Public Sub Reset()
        MyBase.Similarity = 1.0
    End Sub

    ''' <summary>
    ''' Example: with both flags True the list holds two PeopleFeature entries, one per resource
    ''' text; with both False it holds one placeholder with an empty ValueText.
    ''' </summary>
    Public Overrides Sub ItemSummarySelectionChanged()
        'update filter tab
        Me.FilterDataItemList.Clear()
        If Me._IsWithRecognizableFace Then
            ' These entries set only ValueText and Category, using the display resource strings as
            ' the value.
            Me.FilterDataItemList.Add(New FilterDataItem With {.ValueText = My.Resources.DisplayTextRecognizableFaceOnly, .Category = Constants.FeatureCategory.PeopleFeature})
        End If
        If Me._IsColorImageOnly Then
            Me.FilterDataItemList.Add(New FilterDataItem With {.ValueText = My.Resources.DisplayTextWithBlackWhiteImageOnly, .Category = Constants.FeatureCategory.PeopleFeature})
        End If

        If Me.FilterDataItemList.Count = 0 Then
            Me.FilterDataItemList.Add(New FilterDataItem With {.ValueText = String.Empty, .Category = Constants.FeatureCategory.PeopleFeature})
        End If
        MyBase.DataItemSelectionChanged(Me.FilterDataItemList)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)

        If Me.FilterDataItemList IsNot Nothing Then
            For Each filterDataItem As FilterDataItem In Me.FilterDataItemList
                filterDataItem.Dispose()
            Next
            Me.FilterDataItemList.Clear()
            Me.FilterDataItemList = Nothing
        End If

        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' Holds a people thumbnail in RelationThumbnailItem1 or a vehicle thumbnail in
''' RelationThumbnailItem2; the constructor fills one of them and leaves the other Nothing.
''' </summary>
Public Class RelationThumbnailParam
    Inherits FeatureParam
    Private _RelationThumbnailItem1 As PeopleRelationThumbnailItem
    Public Property RelationThumbnailItem1 As PeopleRelationThumbnailItem
        Get
            Return Me._RelationThumbnailItem1
        End Get
        Set(value As PeopleRelationThumbnailItem)
            Me._RelationThumbnailItem1 = value
            Me.OnPropertyChanged("RelationThumbnailItem1")
        End Set
    End Property


    Private _RelationThumbnailItem2 As VehicleRelationThumbnailItem
    Public Property RelationThumbnailItem2 As VehicleRelationThumbnailItem
        Get
            Return Me._RelationThumbnailItem2
        End Get
        Set(value As VehicleRelationThumbnailItem)
            Me._RelationThumbnailItem2 = value
            Me.OnPropertyChanged("RelationThumbnailItem2")
        End Set
    End Property


    ''' <summary>
    ''' Defaults to People, so a parameterless construction creates only RelationThumbnailItem1.
    ''' </summary>
    Public Sub New(Optional _systemTypeDetect As Constants.SystemTypeDetect = Constants.SystemTypeDetect.People)
        Select Case _systemTypeDetect
            Case Constants.SystemTypeDetect.People
                Me._RelationThumbnailItem1 = New PeopleRelationThumbnailItem()
            Case Constants.SystemTypeDetect.Vehicle
                Me._RelationThumbnailItem2 = New VehicleRelationThumbnailItem()
        End Select
    End Sub

    ''' <summary>
    ''' Each item is checked for Nothing before disposing, because at most one of them is created by
    ''' the constructor.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If _RelationThumbnailItem1 IsNot Nothing Then
            Me._RelationThumbnailItem1.Dispose()
            Me._RelationThumbnailItem1 = Nothing
        End If

        If Me._RelationThumbnailItem2 IsNot Nothing Then
            Me._RelationThumbnailItem2.Dispose()
            Me._RelationThumbnailItem2 = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub


End Class


''' <summary>
''' Holds the people thumbnail image, its base64 text and string-valued upper-body and whole-body
''' box values; only Base64RelationThumbnaiItem and IsSearchByImage lack JsonIgnore.
''' </summary>
Public Class PeopleRelationThumbnailItem
    Implements IDisposable, INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _RelationThumbnaiItem As BitmapImage
    <JsonIgnore>
    Public Property RelationThumbnaiItem As BitmapImage
        Get
            Return Me._RelationThumbnaiItem
        End Get
        Set(value As BitmapImage)
            ' Setting the image also raises IsDisableButton, whose value is computed from the
            ' image and has no setter of its own to notify bindings.
            Me._RelationThumbnaiItem = value
            Me.OnPropertyChanged("RelationThumbnaiItem")
            Me.OnPropertyChanged("IsDisableButton")
        End Set
    End Property

    ''' <summary>
    ''' Recomputed on every read: True when there is no image, or when the image bytes equal those
    ''' of the PeopleSearch resource image; any other image gives False.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property IsDisableButton As Boolean
        Get
            If RelationThumbnaiItem Is Nothing Then
                Return True
            ElseIf Utilities.ToBytes(RelationThumbnaiItem).SequenceEqual(Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.PeopleSearch))) Then
                Return True
            End If
            Return False
        End Get
    End Property

    Private _Base64RelationThumbnaiItem As String
    Public Property Base64RelationThumbnaiItem As String
        Get
            Return Me._Base64RelationThumbnaiItem
        End Get
        Set(value As String)
            Me._Base64RelationThumbnaiItem = value
        End Set
    End Property


    Private _Upperbody1CoordinateX As String
    <JsonIgnore>
    Public Property Upperbody1CoordinateX As String
        Get
            Return Me._Upperbody1CoordinateX
        End Get
        Set(value As String)
            Me._Upperbody1CoordinateX = value
        End Set
    End Property

    Private _Upperbody1CoordinateY As String
    <JsonIgnore>
    Public Property Upperbody1CoordinateY As String
        Get
            Return Me._Upperbody1CoordinateY
        End Get
        Set(value As String)
            Me._Upperbody1CoordinateY = value
        End Set
    End Property

    Private _Upperbody1Width As String
    <JsonIgnore>
    Public Property Upperbody1Width As String
        Get
            Return Me._Upperbody1Width
        End Get
        Set(value As String)
            Me._Upperbody1Width = value
        End Set
    End Property

    Private _Upperbody1Height As String
    <JsonIgnore>
    Public Property Upperbody1Height As String
        Get
            Return Me._Upperbody1Height
        End Get
        Set(value As String)
            Me._Upperbody1Height = value
        End Set
    End Property


    Private _Wholebody1CoordinateX As String
    <JsonIgnore>
    Public Property Wholebody1CoordinateX As String
        Get
            Return Me._Wholebody1CoordinateX
        End Get
        Set(value As String)
            Me._Wholebody1CoordinateX = value
        End Set
    End Property

    Private _Wholebody1CoordinateY As String
    <JsonIgnore>
    Public Property Wholebody1CoordinateY As String
        Get
            Return Me._Wholebody1CoordinateY
        End Get
        Set(value As String)
            Me._Wholebody1CoordinateY = value
        End Set
    End Property

    Private _Wholebody1Width As String
    <JsonIgnore>
    Public Property Wholebody1Width As String
        Get
            Return Me._Wholebody1Width
        End Get
        Set(value As String)
            Me._Wholebody1Width = value
        End Set
    End Property

    Private _Wholebody1Height As String
    <JsonIgnore>
    Public Property Wholebody1Height As String
        Get
            Return Me._Wholebody1Height
        End Get
        Set(value As String)
            Me._Wholebody1Height = value
        End Set
    End Property


    Private _IsSearchByImage As Boolean
    Public Property IsSearchByImage As Boolean
        Get
            Return Me._IsSearchByImage
        End Get
        Set(value As Boolean)
            Me._IsSearchByImage = value
            Me.OnPropertyChanged("IsSearchByImage")
        End Set
    End Property

    Public Sub New()
        Me.Resetconfig()
    End Sub

    ''' <summary>
    ''' Restores the PeopleRegisterRev resource image, which raises both change notifications,
    ''' clears the base64 text and empties the upper-body box values.
    ''' </summary>
    Public Sub Resetconfig()
        RelationThumbnaiItem = BaseViewModel.BitmapToImageSource(My.Resources.PeopleRegisterRev)
        Base64RelationThumbnaiItem = Nothing
        Upperbody1CoordinateX = String.Empty
        Upperbody1CoordinateY = String.Empty
        Upperbody1Height = String.Empty
        Upperbody1Width = String.Empty
    End Sub

    Private _DisposedValue As Boolean
    ''' <summary>
    ''' The _DisposedValue flag makes repeated calls do nothing; references are cleared only when
    ''' disposing is True, and setting the image to Nothing goes through its setter, so listeners
    ''' see IsDisableButton turn True.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Me._DisposedValue Then
            Return
        End If

        If disposing Then

            Me.Base64RelationThumbnaiItem = Nothing
            Me.RelationThumbnaiItem = Nothing
            Me.Upperbody1CoordinateX = Nothing
            Me.Upperbody1CoordinateY = Nothing
            Me.Upperbody1Height = Nothing
            Me.Upperbody1Width = Nothing

        End If
        Me._DisposedValue = True
    End Sub

    ''' <summary>
    ''' Standard IDisposable entry point that runs the managed cleanup path.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' Vehicle counterpart of PeopleRelationThumbnailItem, holding one vehicle box instead of body
''' boxes; again only Base64RelationThumbnaiItem and IsSearchByImage lack JsonIgnore.
''' </summary>
Public Class VehicleRelationThumbnailItem
    Implements IDisposable, INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _RelationThumbnaiItem As BitmapImage
    <JsonIgnore>
    Public Property RelationThumbnaiItem As BitmapImage
        Get
            Return Me._RelationThumbnaiItem
        End Get
        Set(value As BitmapImage)
            Me._RelationThumbnaiItem = value
            Me.OnPropertyChanged("RelationThumbnaiItem")
            Me.OnPropertyChanged("IsDisableButton")
        End Set
    End Property

    ''' <summary>
    ''' True when there is no image or when its bytes match the VehicleIcon resource image; both
    ''' images are converted to bytes on every read.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property IsDisableButton As Boolean
        Get
            If RelationThumbnaiItem Is Nothing Then
                Return True
            ElseIf Utilities.ToBytes(RelationThumbnaiItem).SequenceEqual(Utilities.ToBytes(BaseViewModel.BitmapToImageSource(My.Resources.VehicleIcon))) Then
                Return True
            End If
            Return False
        End Get
    End Property

    Private _Base64RelationThumbnaiItem As String
    Public Property Base64RelationThumbnaiItem As String
        Get
            Return Me._Base64RelationThumbnaiItem
        End Get
        Set(value As String)
            Me._Base64RelationThumbnaiItem = value
        End Set
    End Property


    ''' <summary>
    ''' Box values are kept as strings: empty after Resetconfig and Nothing after Dispose.
    ''' </summary>
    Private _Vehicle1CoordinateX As String
    <JsonIgnore>
    Public Property Vehicle1CoordinateX As String
        Get
            Return Me._Vehicle1CoordinateX
        End Get
        Set(value As String)
            Me._Vehicle1CoordinateX = value
        End Set
    End Property

    Private _Vehicle1CoordinateY As String
    <JsonIgnore>
    Public Property Vehicle1CoordinateY As String
        Get
            Return Me._Vehicle1CoordinateY
        End Get
        Set(value As String)
            Me._Vehicle1CoordinateY = value
        End Set
    End Property

    Private _Vehicle1Width As String
    <JsonIgnore>
    Public Property Vehicle1Width As String
        Get
            Return Me._Vehicle1Width
        End Get
        Set(value As String)
            Me._Vehicle1Width = value
        End Set
    End Property

    Private _Vehicle1Height As String
    <JsonIgnore>
    Public Property Vehicle1Height As String
        Get
            Return Me._Vehicle1Height
        End Get
        Set(value As String)
            Me._Vehicle1Height = value
        End Set
    End Property

    Private _IsSearchByImage As Boolean
    Public Property IsSearchByImage As Boolean
        Get
            Return Me._IsSearchByImage
        End Get
        Set(value As Boolean)
            Me._IsSearchByImage = value
            Me.OnPropertyChanged("IsSearchByImage")
        End Set
    End Property

    Public Sub New()
        Me.Resetconfig()
    End Sub

    ''' <summary>
    ''' Restores the VehicleRegister resource image, which also raises IsDisableButton, and blanks
    ''' the base64 text and all four vehicle box values.
    ''' </summary>
    Public Sub Resetconfig()
        RelationThumbnaiItem = BaseViewModel.BitmapToImageSource(My.Resources.VehicleRegister)
        Base64RelationThumbnaiItem = Nothing
        Vehicle1CoordinateX = String.Empty
        Vehicle1CoordinateY = String.Empty
        Vehicle1Width = String.Empty
        Vehicle1Height = String.Empty
    End Sub

    Private _DisposedValue As Boolean
    ''' <summary>
    ''' Same guard as the people item: a second call returns at once, and clearing the image through
    ''' its setter notifies IsDisableButton listeners.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Me._DisposedValue Then
            Return
        End If

        If disposing Then

            Me.Base64RelationThumbnaiItem = Nothing
            Me.RelationThumbnaiItem = Nothing
            Me.Vehicle1CoordinateX = Nothing
            Me.Vehicle1CoordinateY = Nothing
            Me.Vehicle1Width = Nothing
            Me.Vehicle1Height = Nothing

        End If
        Me._DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
