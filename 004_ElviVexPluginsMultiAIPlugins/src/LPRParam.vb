' Holds the state of a vehicle and license-plate search filter and turns it into a list of
' FilterDataItem entries, which it hands to the base class through DataItemSelectionChanged.
' Nearly every filter setter raises OnPropertyChanged and then calls ItemSummarySelectionChanged,
' so the summary is rebuilt from scratch after each edit. Item events from the type, color and
' direction lists feed the same method or, in watchlist mode, the single-value watchlist path. The
' constructor builds the fixed lists first, then copies countries and brands from
' AIPluginViewModel and subscribes to its data-change event. Dispose detaches everything the
' constructor attached, and PopupHeight follows whether the state and model lists are shown.
Imports System.Collections.ObjectModel
Imports System.ComponentModel


''' <summary>
''' Inherits FeatureParam and overrides ItemSummarySelectionChanged and
''' WatchlistItemSelectionChanged. Each override finishes by calling the base version with the
''' values it has just built.
''' </summary>
Public Class LPRParam
    Inherits FeatureParam
#Region "Event"
    ''' <summary>
    ''' Carries the data list and the data type received from AIPluginViewModel.AIAppDataChanged.
    ''' LPRParam_DataLPRItemChanged passes both on unchanged.
    ''' </summary>
    Public Delegate Sub DataLPRItem(data As List(Of DataItem), type As Constants.LPRDataType)
    ''' <summary>
    ''' Raised only after GetBrandParams has merged the new data, so handlers already see the
    ''' updated VehicleBrands and SelectVehicleBrand.
    ''' </summary>
    Public Event DataLPRParamChanged As DataLPRItem
#End Region


#Region "Properties"
    ''' <summary>
    ''' The colour kept (its request value) when similar colours are included.
    ''' </summary>
    Public Property ColorIncludedValue As String

    ''' <summary>
    ''' The raw text is stored untrimmed, but the getter trims it. A value made only of spaces
    ''' therefore reads back as empty and adds no licenseplate entry to the summary.
    ''' </summary>
    Private _LicensePlate As String = String.Empty
    Public Property LicensePlate As String
        Get
            Return _LicensePlate.Trim()
        End Get
        Set(ByVal value As String)
            _LicensePlate = value
            OnPropertyChanged("LicensePlate")
            ' For non-blank text the summary gets only a "licenseplate" marker; the plate text
            ' itself is not copied into any FilterDataItem.
            ItemSummarySelectionChanged()
        End Set
    End Property

    'Country List
    Private _Countries As New ObservableCollection(Of DataItem)()
    ''' <summary>
    ''' Countries and the other option lists below are marked JsonIgnore, so Newtonsoft.Json skips
    ''' them while the selected items and typed texts are still written. The constructor rebuilds
    ''' the lists.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property Countries() As ObservableCollection(Of DataItem)
        Get
            Return _Countries
        End Get
        Set(ByVal value As ObservableCollection(Of DataItem))
            _Countries = value
            OnPropertyChanged("Countries")
        End Set
    End Property

    'Selected Country
    Private _SelectCountry As DataItem
    Public Property SelectCountry() As DataItem
        Get
            Return _SelectCountry
        End Get
        Set(ByVal value As DataItem)
            _SelectCountry = value
            ' A country whose lowercased ValueText appears in AppConstant.CountryCodeSupport shows
            ' a state list loaded from Utilities.GetStates. In that branch SelectState is left as
            ' it is, and ItemSummarySelectionChanged emits it only if a state with the same
            ' ValueText exists in the new list.
            If _SelectCountry IsNot Nothing AndAlso AppConstant.CountryCodeSupport.Any(Function(x) x.Equals(_SelectCountry.ValueText.ToLower())) Then
                IsShowState = True
                States = New ObservableCollection(Of DataItem)(Utilities.GetStates(_SelectCountry.ValueText.ToLower()))
            Else
                ' For any other country, or Nothing, the state list is hidden and SelectState is
                ' cleared. That setter rebuilds the summary once before this setter rebuilds it
                ' again.
                IsShowState = False
                SelectState = Nothing
            End If
            OnPropertyChanged("SelectCountry")
            ItemSummarySelectionChanged()
        End Set
    End Property

    'Is show State list
    Private _IsShowState As Boolean = False
    Public Property IsShowState() As Boolean
        Get
            Return _IsShowState
        End Get
        Set(ByVal value As Boolean)
            _IsShowState = value
            OnPropertyChanged("IsShowState")
            ' Showing or hiding the state list changes how tall the popup must be, so the height
            ' is recomputed on every assignment.
            CalculatePopupHeight()
        End Set
    End Property

    'Countries Text search
    Private _CountryText As String = String.Empty
    ''' <summary>
    ''' Free-text country, used only when no SelectCountry is set. The summary then sends it with
    ''' the placeholder value "country_code" and the typed text as DisplayText.
    ''' </summary>
    Public Property CountryText() As String
        Get
            Return _CountryText
        End Get
        Set(ByVal value As String)
            _CountryText = value
            OnPropertyChanged("CountryText")
            ItemSummarySelectionChanged()
        End Set
    End Property

    'State List/ Provinces List
    Private _States As New ObservableCollection(Of DataItem)()
    <Newtonsoft.Json.JsonIgnore()>
    Public Property States() As ObservableCollection(Of DataItem)
        Get
            Return _States
        End Get
        Set(ByVal value As ObservableCollection(Of DataItem))
            _States = value
            OnPropertyChanged("States")
        End Set
    End Property

    'Selected State/Provinces
    Private _SelectState As DataItem
    Public Property SelectState() As DataItem
        Get
            Return _SelectState
        End Get
        Set(ByVal value As DataItem)
            _SelectState = value
            OnPropertyChanged("SelectState")
            ItemSummarySelectionChanged()
        End Set
    End Property

    'State text search
    Private _StateText As String = String.Empty
    ''' <summary>
    ''' Free-text state, handled like CountryText but only when SelectState is Nothing, and sent
    ''' with the value "issuing_entity".
    ''' </summary>
    Public Property StateText() As String
        Get
            Return _StateText
        End Get
        Set(ByVal value As String)
            _StateText = value
            OnPropertyChanged("StateText")
            ItemSummarySelectionChanged()
        End Set
    End Property

    'Vehicle brands
    Private _VehicleBrands As ObservableCollection(Of DataItem) = New ObservableCollection(Of DataItem)()
    <Newtonsoft.Json.JsonIgnore()>
    Public Property VehicleBrands() As ObservableCollection(Of DataItem)
        Get
            Return _VehicleBrands
        End Get
        Set(ByVal value As ObservableCollection(Of DataItem))
            _VehicleBrands = value
            OnPropertyChanged("VehicleBrands")
        End Set
    End Property

    'Vehicle selected brand
    Private _SelectVehicleBrand As DataItem
    Public Property SelectVehicleBrand() As DataItem
        Get
            Return _SelectVehicleBrand
        End Get
        Set(ByVal value As DataItem)
            _SelectVehicleBrand = value
            OnPropertyChanged("SelectVehicleBrand")
            ' The previous model is captured before VehicleModels is replaced so it can be put
            ' back afterwards.
            Dim selectedModel = SelectVehicleModel
            If value IsNot Nothing AndAlso value.Models IsNot Nothing AndAlso value.Models.Any Then
                ' Blank model names are dropped, and each remaining name becomes a DataItem whose
                ' display text and value text are both the name.
                Dim models = value.Models.Where(Function(x) Not String.IsNullOrEmpty(x)).Select(Function(x) New DataItem With {.DisplayText = x, .ValueText = x}).ToList()
                ' Names that differ only by case collapse to the first one seen, and the result is
                ' sorted by display text. For example, Models {"Civic", "civic", "", "Accord"}
                ' yields Accord, Civic.
                models = models.GroupBy(Function(x) x.DisplayText.ToLower()). _
                    Select(Function(x) x.FirstOrDefault()).OrderBy(Function(x) x.DisplayText).ToList()
                VehicleModels = New ObservableCollection(Of DataItem)(models)
                ' Restoring the old selection keeps the user's choice when the list is rebuilt. If
                ' the new list has no model with that ValueText, the summary simply omits the
                ' model.
                SelectVehicleModel = selectedModel
                IsShowVehicleModel = True
            Else
                ' A brand with no models gives an empty list and hides the model picker.
                ' SelectVehicleModel itself is not cleared here.
                VehicleModels = New ObservableCollection(Of DataItem)()
                IsShowVehicleModel = False
            End If
            ItemSummarySelectionChanged()
        End Set
    End Property

    'Vehicle brand text
    Private _VehicleBrandText As String = String.Empty
    ''' <summary>
    ''' Trimmed on read like LicensePlate. It is used only when no SelectVehicleBrand is set and is
    ''' then sent as "vehicle_brand".
    ''' </summary>
    Public Property VehicleBrandText() As String
        Get
            Return _VehicleBrandText.Trim()
        End Get
        Set(ByVal value As String)
            _VehicleBrandText = value
            OnPropertyChanged("VehicleBrandText")
            ItemSummarySelectionChanged()
        End Set
    End Property

    'IsShowModels
    Private _IsShowVehicleModel As Boolean = False
    Public Property IsShowVehicleModel() As Boolean
        Get
            Return _IsShowVehicleModel
        End Get
        Set(ByVal value As Boolean)
            _IsShowVehicleModel = value
            OnPropertyChanged("IsShowVehicleModel")
            ' The model picker's visibility feeds the popup height in the same way as IsShowState.
            CalculatePopupHeight()
        End Set
    End Property

    'Vehicle Model
    Private _VehicleModels As New ObservableCollection(Of DataItem)()
    <Newtonsoft.Json.JsonIgnore()>
    Public Property VehicleModels() As ObservableCollection(Of DataItem)
        Get
            Return _VehicleModels
        End Get
        Set(ByVal value As ObservableCollection(Of DataItem))
            _VehicleModels = value
            OnPropertyChanged("VehicleModels")
        End Set
    End Property

    'Vehicle selected model
    Private _SelectVehicleModel As DataItem
    Public Property SelectVehicleModel() As DataItem
        Get
            Return _SelectVehicleModel
        End Get
        Set(ByVal value As DataItem)
            _SelectVehicleModel = value
            OnPropertyChanged("SelectVehicleModel")
            ItemSummarySelectionChanged()
        End Set
    End Property

    'MODEL TEXT
    Private _VehicleModelText As String = String.Empty
    ''' <summary>
    ''' Free-text model, trimmed on read and sent as "vehicle_model" only when SelectVehicleModel is
    ''' Nothing.
    ''' </summary>
    Public Property VehicleModelText() As String
        Get
            Return _VehicleModelText.Trim()
        End Get
        Set(ByVal value As String)
            _VehicleModelText = value
            OnPropertyChanged("VehicleModelText")
            ItemSummarySelectionChanged()
        End Set
    End Property

    'Vehicle range speed
    Private _VehicleSpeed As VehicleSpeedItem
    ''' <summary>
    ''' Holds the speed range, whose MinValue and MaxValue are read by ItemSummarySelectionChanged.
    ''' Assigning a new item rebuilds the summary directly, and changes inside the item reach it
    ''' through VehicleSpeed_Change.
    ''' </summary>
    Public Property VehicleSpeed() As VehicleSpeedItem
        Get
            Return _VehicleSpeed
        End Get
        Set(ByVal value As VehicleSpeedItem)
            _VehicleSpeed = value
            OnPropertyChanged("VehicleSpeed")
            ItemSummarySelectionChanged()
        End Set
    End Property

    'Vehicle type
    Private _VehicleTypeList As ObservableCollection(Of VehicleTypeItem)
    <Newtonsoft.Json.JsonIgnore()>
    Public Property VehicleTypeList() As ObservableCollection(Of VehicleTypeItem)
        Get
            Return _VehicleTypeList
        End Get
        Set(ByVal value As ObservableCollection(Of VehicleTypeItem))
            _VehicleTypeList = value
            OnPropertyChanged("VehicleTypeList")
        End Set
    End Property

    'Vehicle Color
    Private _VehicleColorList As ObservableCollection(Of VehicleColorItem)
    <Newtonsoft.Json.JsonIgnore()>
    Public Property VehicleColorList() As ObservableCollection(Of VehicleColorItem)
        Get
            Return _VehicleColorList
        End Get
        Set(ByVal value As ObservableCollection(Of VehicleColorItem))
            _VehicleColorList = value
            OnPropertyChanged("VehicleColorList")
        End Set
    End Property

    'Direction movement items
    Private _DirectionItems As New ObservableCollection(Of DirectionItem)()
    <Newtonsoft.Json.JsonIgnore()>
    Public Property DirectionItems() As ObservableCollection(Of DirectionItem)
        Get
            Return _DirectionItems
        End Get
        Set(ByVal value As ObservableCollection(Of DirectionItem))
            _DirectionItems = value
        End Set
    End Property

    'Get Color image only 
    Private _IsColorImageOnly As Boolean
    ''' <summary>
    ''' When set, the summary gets an OtherType entry with the value "blackwhiteimageonly".
    ''' </summary>
    Public Property IsColorImageOnly As Boolean
        Get
            Return _IsColorImageOnly
        End Get
        Set(value As Boolean)
            _IsColorImageOnly = value
            OnPropertyChanged("IsColorImageOnly")
            ItemSummarySelectionChanged()
        End Set
    End Property

    ''' <summary>
    ''' Backing store for VehicleSpeedUnitLocal, declared as a private auto-property rather than a
    ''' field.
    ''' </summary>
    Private Property _VehicleSpeedUnitLocal As String
    <Newtonsoft.Json.JsonIgnore()>
    Public Property VehicleSpeedUnitLocal As String
        Get
            Return _VehicleSpeedUnitLocal
        End Get
        Set(ByVal value As String)
            ' Zeroing the cached maximum makes MaxValueVehicleSpeed recompute for the new unit on
            ' its next read. Both notifications are raised so listeners pick up the new cap
            ' together with the unit.
            _VehicleSpeedUnitLocal = value
            _MaxValueVehicleSpeed = 0
            OnPropertyChanged("VehicleSpeedUnitLocal")
            'Set max value
            OnPropertyChanged("MaxValueVehicleSpeed")
        End Set
    End Property

    Private _MaxValueVehicleSpeed As Integer = 0
    Public ReadOnly Property MaxValueVehicleSpeed As Integer
        Get
            ' The cap is computed lazily and cached: "mph" gives 100 and "km/h" gives 160,
            ' compared case-sensitively. Any other unit leaves the cache at 0, so it is recomputed
            ' on every read and the summary never emits "maxspeed".
            If _MaxValueVehicleSpeed = 0 Then
                If VehicleSpeedUnitLocal.Equals("mph") Then
                    _MaxValueVehicleSpeed = 100
                ElseIf VehicleSpeedUnitLocal.Equals("km/h") Then
                    _MaxValueVehicleSpeed = 160
                End If
            End If
            Return _MaxValueVehicleSpeed
        End Get
    End Property

    ''' <summary>
    ''' 584 is the height with neither the state list nor the model list shown. Each shown list adds
    ''' 45, giving 629 for one and 674 for both.
    ''' </summary>
    Private _PopupHeight As Double = 584.0
    Public Property PopupHeight() As Double
        Get
            Return _PopupHeight
        End Get
        Set(value As Double)
            _PopupHeight = value
            OnPropertyChanged("PopupHeight")
        End Set
    End Property

    'Is used config plugin in web server
    Private _ServerName As String = Nothing
    ''' <summary>
    ''' Limits GetBrandParams to brands whose ServerName matches; Nothing accepts all brands. The
    ''' constructor writes the field directly, and changing the value later does not refilter
    ''' VehicleBrands.
    ''' </summary>
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(value As String)
            _ServerName = value
            OnPropertyChanged("ServerName")
        End Set
    End Property

    ''' <summary>
    ''' While True, CalculatePopupHeight leaves PopupHeight untouched even when the state or model
    ''' list is shown or hidden.
    ''' </summary>
    Public IsClickClearAllFilter As Boolean = False

    ''' <summary>
    ''' The six IsVisible flags start True and are overwritten by GetLPRAttributeSetting.
    ''' SetDefaultPoupHeight adjusts the height only when all six are True.
    ''' </summary>
    Private _IsVisibleCountry As Boolean = True
    Public Property IsVisibleCountry As Boolean
        Get
            Return _IsVisibleCountry
        End Get
        Set(value As Boolean)
            _IsVisibleCountry = value
            OnPropertyChanged("IsVisibleCountry")
        End Set
    End Property

    Private _IsVisibleDirection As Boolean = True
    Public Property IsVisibleDirection As Boolean
        Get
            Return _IsVisibleDirection
        End Get
        Set(value As Boolean)
            _IsVisibleDirection = value
            OnPropertyChanged("IsVisibleDirection")
        End Set
    End Property

    Private _IsVisibleSpeed As Boolean = True
    Public Property IsVisibleSpeed As Boolean
        Get
            Return _IsVisibleSpeed
        End Get
        Set(value As Boolean)
            _IsVisibleSpeed = value
            OnPropertyChanged("IsVisibleSpeed")
        End Set
    End Property

    Private _IsVisibleVehicleType As Boolean = True
    Public Property IsVisibleVehicleType As Boolean
        Get
            Return _IsVisibleVehicleType
        End Get
        Set(value As Boolean)
            _IsVisibleVehicleType = value
            OnPropertyChanged("IsVisibleVehicleType")
        End Set
    End Property

    Private _IsVisibleVehicleColor As Boolean = True
    Public Property IsVisibleVehicleColor As Boolean
        Get
            Return _IsVisibleVehicleColor
        End Get
        Set(value As Boolean)
            _IsVisibleVehicleColor = value
            OnPropertyChanged("IsVisibleVehicleColor")
        End Set
    End Property

    Private _IsVisibleBrandModel As Boolean = True
    Public Property IsVisibleBrandModel As Boolean
        Get
            Return _IsVisibleBrandModel
        End Get
        Set(value As Boolean)
            _IsVisibleBrandModel = value
            OnPropertyChanged("IsVisibleBrandModel")
        End Set
    End Property
#End Region


#Region "Constructors"
    ''' <summary>
    ''' Order matters here. The type, color and direction lists must exist before VehicleSpeed is
    ''' assigned, because that setter calls ItemSummarySelectionChanged, which iterates all three
    ''' lists.
    ''' </summary>
    Public Sub New(Optional serverName As String = Nothing)
        _ServerName = serverName
        'Set Vehicle Type
        GetVehicleTypeList()

        'Set Vehicle Color
        GetVehicleColorList()
        'Set Direction movements items
        GetDirectionMovements()
        VehicleSpeed = New VehicleSpeedItem()
        ' The shared country list is copied into a new collection owned by this instance. States
        ' starts empty until a supported country is chosen.
        If AIPluginViewModel.Countries IsNot Nothing AndAlso AIPluginViewModel.Countries.Any Then
            Countries = New ObservableCollection(Of DataItem)(AIPluginViewModel.Countries)
            States = New ObservableCollection(Of DataItem)()
        End If
#Region "Get Brand/Model"
        ' Fills VehicleBrands from the current application data, filtered by the server name
        ' passed in.
        GetBrandParams(AIPluginViewModel.AppDataItems)
        ' Applies the stored attribute settings to the six visibility flags.
        GetLPRAttributeSetting()
#End Region
        ' Changes made inside the speed item, as opposed to replacing it, reach the summary
        ' through this handler. RemoveHandlerLPRParam detaches it.
        AddHandler VehicleSpeed.PropertyChanged, AddressOf VehicleSpeed_Change
        ' While this subscription exists, AIPluginViewModel holds a reference to this instance
        ' through the event. Dispose must run for the instance to stop receiving brand updates.
        AddHandler AIPluginViewModel.AIAppDataChanged, AddressOf LPRParam_DataLPRItemChanged
    End Sub

    ''' <summary>
    ''' Any property change on the speed item, such as moving either end of the range, rebuilds the
    ''' summary.
    ''' </summary>
    Private Sub VehicleSpeed_Change(sender As Object, e As PropertyChangedEventArgs)
        ItemSummarySelectionChanged()
    End Sub

    ''' <summary>
    ''' Reads the backing fields rather than the properties. With the model list shown and the state
    ''' list hidden the height is 629; with both shown it is 674; with neither it is 584. Exceptions
    ''' are logged, not rethrown.
    ''' </summary>
    Private Sub CalculatePopupHeight()
        Try
            If Not IsClickClearAllFilter Then
                If _IsShowVehicleModel AndAlso _IsShowState Then
                    PopupHeight = 674.0
                ElseIf (_IsShowVehicleModel AndAlso Not _IsShowState) OrElse (Not _IsShowVehicleModel AndAlso _IsShowState) Then
                    PopupHeight = 629.0
                Else
                    PopupHeight = 584.0
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub


    ''' <summary>
    ''' Handler for AIPluginViewModel.AIAppDataChanged. It merges the brand data first, then
    ''' re-raises the same arguments on DataLPRParamChanged.
    ''' </summary>
    Public Sub LPRParam_DataLPRItemChanged(data As List(Of DataItem), type As Constants.LPRDataType)
        'Get Brand/ Model
        GetBrandParams(data)
        RaiseEvent DataLPRParamChanged(data, type)
    End Sub

    Public Sub GetBrandParams(data As List(Of DataItem))
        ' The whole merge runs synchronously on the application's dispatcher thread, so
        ' VehicleBrands, an ObservableCollection, is only modified there. A Nothing data list
        ' changes nothing.
        System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                 If data IsNot Nothing Then
                                                                     ' An empty or missing list is filled in one step
                                                                     ' with the items whose ServerName matches, or with
                                                                     ' all items when _ServerName is Nothing.
                                                                     If VehicleBrands Is Nothing OrElse (VehicleBrands IsNot Nothing AndAlso VehicleBrands.Count = 0) Then
                                                                         VehicleBrands = New ObservableCollection(Of DataItem)(data.Where(Function(x) _ServerName Is Nothing OrElse (_ServerName IsNot Nothing AndAlso x.ServerName.Equals(_ServerName))))
                                                                     Else
                                                                         ' Otherwise the list is updated in place. Walking
                                                                         ' backwards lets RemoveAt drop brands whose
                                                                         ' DisplayText no longer appears in data without
                                                                         ' skipping the next index. This presence check
                                                                         ' ignores the server name.
                                                                         For i = VehicleBrands.Count() - 1 To 0 Step -1
                                                                             If Not data.Any(Function(p) p.DisplayText.Equals(VehicleBrands(i).DisplayText)) Then
                                                                                 VehicleBrands.RemoveAt(i)
                                                                             End If
                                                                         Next
                                                                         ' New brands are appended only when they pass the
                                                                         ' server filter and no entry with the same
                                                                         ' DisplayText exists yet. For example, existing {A,
                                                                         ' B} and data {B, C} end as {B, C}, and B keeps its
                                                                         ' old instance.
                                                                         For Each item In data
                                                                             If (_ServerName Is Nothing OrElse (_ServerName IsNot Nothing AndAlso item.ServerName.Equals(_ServerName))) AndAlso Not VehicleBrands.Any(Function(p) p.DisplayText.Equals(item.DisplayText)) Then
                                                                                 VehicleBrands.Add(item)
                                                                             End If
                                                                         Next
                                                                     End If
                                                                     ' The selection is re-pointed to the list's instance
                                                                     ' with the same DisplayText, or to Nothing if that
                                                                     ' brand is gone. The setter then rebuilds the model
                                                                     ' list and the summary.
                                                                     If SelectVehicleBrand IsNot Nothing Then
                                                                         SelectVehicleBrand = VehicleBrands.FirstOrDefault(Function(p) p.DisplayText.Equals(SelectVehicleBrand.DisplayText))
                                                                     End If
                                                                 End If
                                                             End Sub)
    End Sub

    Private Sub GetDirectionMovements()
        ' The three directions are added only to an empty list, so the values towards, away and
        ' stopped each appear once. These values become the OtherType entries the summary emits
        ' for checked directions.
        If DirectionItems IsNot Nothing AndAlso DirectionItems.Count = 0 Then
            DirectionItems.Add(New DirectionItem() With {.DirectionValue = "towards", .DirectionText = My.Resources.Resources.LPRTowardsIn})
            DirectionItems.Add(New DirectionItem() With {.DirectionValue = "away", .DirectionText = My.Resources.Resources.LPRAwayOut})
            DirectionItems.Add(New DirectionItem() With {.DirectionValue = "stopped", .DirectionText = My.Resources.Resources.LPRStopped})

            ' Each direction reports checks to HandleDirectionItemChecked and watchlist changes to
            ' WatchlistItemSelectionChanged. RemoveHandlerLPRParam detaches both handlers.
            For Each item In DirectionItems
                'Item Selection Changed
                AddHandler item.OnHandleDirectionItemChecked, AddressOf HandleDirectionItemChecked
                AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
            Next
        End If
    End Sub

    Private Sub HandleDirectionItemChecked(directionValue As String, state As Boolean)
        ' In watchlist mode, directions act like radio buttons: every other checked direction is
        ' unchecked, with IsFlagNotRaiseChange set only for the duration of that change. In any
        ' other mode the summary is rebuilt instead.
        If ItemControlType = Constants.ControlParmeterType.LPRWatchlist Then
            For Each item In DirectionItems
                If Not item.DirectionValue = directionValue AndAlso item.IsCheckedDirection = True Then
                    item.IsFlagNotRaiseChange = True
                    item.IsCheckedDirection = False
                    item.IsFlagNotRaiseChange = False
                End If
            Next
        Else
            ItemSummarySelectionChanged()
        End If
    End Sub

    ''' <summary>
    ''' Builds the five vehicle types only when the list is Nothing. Each starts unselected with its
    ''' disable icon, and the motorcycle's initial icon is requested with the key "two-wheels".
    ''' </summary>
    Private Sub GetVehicleTypeList()
        Try
            If _VehicleTypeList Is Nothing Then
                _VehicleTypeList = New ObservableCollection(Of VehicleTypeItem)(
                {
                    New VehicleTypeItem() With {.IsSelect = False, .VehicleType = "car", .DisplayStr = My.Resources.Resources.VehicleCarName, .ToolTipText = My.Resources.Resources.VehicleCarName,
                                               .ValueRequest = "car",
                                               .PathData = "M9.93589 12.3848C7.60871 12.3848 5.72168 14.2712 5.72168 16.599C5.72168 16.7784 5.73635 16.9551 5.75892 17.1283C6.0202 19.2055 7.78815 20.8121 9.93532 20.8121C12.1406 20.8121 13.9486 19.1169 14.132 16.9579C14.1416 16.8399 14.1495 16.7197 14.1495 16.5984C14.1501 14.2712 12.2636 12.3848 9.93589 12.3848ZM44.929 12.3848C42.6019 12.3848 40.7148 14.2712 40.7148 16.599C40.7148 16.7784 40.7295 16.9551 40.7521 17.1283C41.0134 19.2055 42.7813 20.8121 44.9279 20.8121C47.1332 20.8121 48.9412 19.1169 49.1252 16.9579C49.1348 16.8399 49.1427 16.7197 49.1427 16.5984C49.1438 14.2712 47.2568 12.3848 44.929 12.3848ZM55.048 10.2036V7.0853C55.048 6.58364 54.6835 6.15872 54.188 6.08141C52.999 5.89519 50.8913 5.54363 49.9445 5.25189C48.5867 4.83317 43.341 2.61208 41.5245 2.19506C39.7074 1.77804 31.5149 -0.448693 23.6683 2.27124C22.3405 2.73115 16.3673 5.58652 12.8551 7.0712C11.8208 7.09377 1.58263 9.22796 1.03752 10.6906C0.492399 12.1539 0.321416 12.8638 0.22097 13.2351C0.120524 13.6064 0.22097 15.3834 0.981649 16.6209C1.757 17.0593 3.24958 17.3539 4.97522 17.5514C4.95547 17.4459 4.93402 17.3421 4.92048 17.2354C4.89057 17.0074 4.87646 16.7992 4.87646 16.6006C4.87646 13.8101 7.14609 11.5393 9.93712 11.5393C12.7282 11.5393 14.9978 13.8095 14.9978 16.6006C14.9978 16.7439 14.9882 16.8861 14.9775 17.0261C14.9509 17.3392 14.8945 17.6434 14.8127 17.9363C14.8166 17.9363 14.8262 17.9363 14.8262 17.9363L39.9467 17.4307C39.9354 17.3658 39.9208 17.3014 39.9123 17.2354C39.8824 17.0086 39.8683 16.7998 39.8683 16.6006C39.8683 13.8101 42.1379 11.5399 44.9289 11.5399C47.72 11.5399 49.9902 13.8095 49.9902 16.6006C49.9902 16.6113 49.989 16.6203 49.9885 16.6305L50.0957 16.6214L54.3906 15.8128C54.3906 15.8128 56.0355 14.937 56.0355 12.5274C56.0361 10.9203 55.048 10.2036 55.048 10.2036ZM30.129 7.24726L20.7475 7.53449C20.9201 6.12881 20.0878 5.81337 20.0878 5.81337C23.8173 2.42812 31.3338 2.31356 31.3338 2.31356L30.129 7.24726ZM40.6577 6.81783L32.1086 7.10505L32.8833 2.31413C37.3018 2.25657 39.826 3.23169 39.826 3.23169L41.0883 5.26882L40.6577 6.81783ZM45.4774 6.78848H43.0955L40.7142 3.51835C42.5007 4.22937 43.9307 4.93023 44.7822 5.37321C45.2991 5.64182 45.5813 6.21571 45.4774 6.78848Z",
                                               .DisplayIcon = FilterFeatureUtils.GetInstance().GetFeatureImage("car", "disable")
                                               },
                    New VehicleTypeItem() With {.IsSelect = False, .VehicleType = "van", .DisplayStr = My.Resources.Resources.VanVehicleName, .ToolTipText = My.Resources.Resources.VanVehicleName,
                                               .ValueRequest = "van",
                                               .PathData = "",
                                               .DisplayIcon = FilterFeatureUtils.GetInstance().GetFeatureImage("van", "disable")
                                               },
                    New VehicleTypeItem() With {.IsSelect = False, .VehicleType = "truck", .DisplayStr = My.Resources.Resources.VehicleTruckName, .ToolTipText = My.Resources.Resources.VehicleTruckName,
                                               .ValueRequest = "truck",
                                               .PathData = "",
                                               .DisplayIcon = FilterFeatureUtils.GetInstance().GetFeatureImage("truck", "disable")
                                               },
                    New VehicleTypeItem() With {.IsSelect = False, .VehicleType = "bus", .DisplayStr = My.Resources.Resources.VehicleBusName, .ToolTipText = My.Resources.Resources.VehicleBusName,
                                               .ValueRequest = "bus",
                                               .PathData = "",
                                               .DisplayIcon = FilterFeatureUtils.GetInstance().GetFeatureImage("bus", "disable")
                                               },
                    New VehicleTypeItem() With {.IsSelect = False, .VehicleType = "motorcycle", .DisplayStr = My.Resources.Resources.MotorcycleVehicleName, .ToolTipText = My.Resources.Resources.MotorcycleVehicleName,
                                               .ValueRequest = "motorcycle",
                                               .PathData = "",
                                               .DisplayIcon = FilterFeatureUtils.GetInstance().GetFeatureImage("two-wheels", "disable")
                                               }
                    }
                )
            End If
            ' Handlers are attached to every item in the list, whether it was just built or
            ' already present. Each item is tagged as a Style item, so OtherItemSelectionChanged
            ' can tell types apart from colors.
            For Each typeItem In _VehicleTypeList
                typeItem.ItemType = Constants.FeatureItemType.Style
                AddHandler typeItem.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                AddHandler typeItem.OnHandleOtherItemSelectionChanged, AddressOf OtherItemSelectionChanged
                AddHandler typeItem.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Builds twelve colors only when the list is Nothing. VehicleColor is the swatch hex,
    ''' DisplayStr and ToolTipText hold the localized name, and ValueRequest holds the name of a
    ''' Constants.ColorValue member, which is what the summary and the similarity lookup compare.
    ''' </summary>
    Private Sub GetVehicleColorList()
        Try
            If _VehicleColorList Is Nothing Then
                _VehicleColorList = New ObservableCollection(Of VehicleColorItem)(
                {
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#000000", .DisplayStr = My.Resources.Resources.Black, .ValueRequest = Constants.ColorValue.black.ToString(), .ToolTipText = My.Resources.Resources.Black},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#808080", .DisplayStr = My.Resources.Resources.Gray, .ValueRequest = Constants.ColorValue.gray.ToString(), .ToolTipText = My.Resources.Resources.Gray},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#FEFEFE", .DisplayStr = My.Resources.Resources.White, .ValueRequest = Constants.ColorValue.white.ToString(), .ToolTipText = My.Resources.Resources.White},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#C7A167", .DisplayStr = My.Resources.Resources.Beige, .ValueRequest = Constants.ColorValue.beige.ToString(), .ToolTipText = My.Resources.Resources.Beige},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#81481F", .DisplayStr = My.Resources.Resources.Brown, .ValueRequest = Constants.ColorValue.brown.ToString(), .ToolTipText = My.Resources.Resources.Brown},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#EA5428", .DisplayStr = My.Resources.Resources.Orange, .ValueRequest = Constants.ColorValue.orange.ToString(), .ToolTipText = My.Resources.Resources.Orange},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#E18C0B", .DisplayStr = My.Resources.Resources.Golden, .ValueRequest = Constants.ColorValue.golden.ToString(), .ToolTipText = My.Resources.Resources.Golden},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#FEFE54", .DisplayStr = My.Resources.Resources.Yellow, .ValueRequest = Constants.ColorValue.yellow.ToString(), .ToolTipText = My.Resources.Resources.Yellow},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#377E22", .DisplayStr = My.Resources.Resources.Green, .ValueRequest = Constants.ColorValue.green.ToString(), .ToolTipText = My.Resources.Resources.Green},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#0000F4", .DisplayStr = My.Resources.Resources.Blue, .ValueRequest = Constants.ColorValue.blue.ToString(), .ToolTipText = My.Resources.Resources.Blue},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#8719CA", .DisplayStr = My.Resources.Resources.Violet, .ValueRequest = Constants.ColorValue.violet.ToString(), .ToolTipText = My.Resources.Resources.Violet},
                    New VehicleColorItem() With {.IsSelect = False, .VehicleColor = "#D00404", .DisplayStr = My.Resources.Resources.Red, .ValueRequest = Constants.ColorValue.red.ToString(), .ToolTipText = My.Resources.Resources.Red}
                    }
                )
            End If
            ' Colors get ItemType Color and the same three handlers as the vehicle types.
            For Each colorItem In _VehicleColorList
                colorItem.ItemType = Constants.FeatureItemType.Color
                'Item Selection Changed
                AddHandler colorItem.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                AddHandler colorItem.OnHandleOtherItemSelectionChanged, AddressOf OtherItemSelectionChanged
                AddHandler colorItem.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region


#Region "Methods"


    ''' <summary>
    ''' Rebuilds the whole summary from current state on every call, in a fixed order: types, colors
    ''' with similar-color trimming, black-and-white flag, directions, plate, country, state, brand,
    ''' model, then minimum and maximum speed. It also updates the type icons and whether the
    ''' include-similar checkbox is enabled.
    ''' </summary>
    Public Overrides Sub ItemSummarySelectionChanged()
        'Handle Filter Selection Changed Event
        For Each typeItem In _VehicleTypeList
            ' IsSelect is a nullable Boolean. GetValueOrDefault treats Nothing as unselected, so
            ' only True shows the selected icon.
            If typeItem.IsSelect.GetValueOrDefault Then
                typeItem.DisplayIcon = FilterFeatureUtils.GetInstance.GetFeatureImage(typeItem.VehicleType, "selected")
            Else
                typeItem.DisplayIcon = FilterFeatureUtils.GetInstance.GetFeatureImage(typeItem.VehicleType, "disable")
            End If
        Next
        ' Each call starts from an empty list, so an entry appears only if the current state
        ' produces it now.
        Dim dataItems = New List(Of FilterDataItem)()
        'add style
        If _VehicleTypeList.Where(Function(x) x.IsSelect.Value).Any() Then
            For Each typeItem In _VehicleTypeList
                If typeItem.IsSelect.GetValueOrDefault Then
                    dataItems.Add(New FilterDataItem() With {
                                      .DisplayText = typeItem.DisplayStr,
                                      .ValueText = typeItem.ValueRequest,
                                      .Category = Constants.FeatureCategory.LPRType})
                End If
            Next
        End If
        'add color
        If _VehicleColorList.Where(Function(x) (If(x.IsSelect, False))).Any() Then
            For Each item In _VehicleColorList
                If item.IsSelect.GetValueOrDefault Then
                    GetSimmilarityColors(item)
                    dataItems.Add(New FilterDataItem() With {
                                      .DisplayText = item.DisplayStr,
                                      .ValueText = item.ValueRequest,
                                      .Category = Constants.FeatureCategory.LPRColor})
                Else
                    'get Simmilarity color is true, but has state.
                    If item.IsSelect Is Nothing Then
                        dataItems.Add(New FilterDataItem() With {
                                      .DisplayText = item.DisplayStr,
                                      .ValueText = item.ValueRequest,
                                      .IncludeSimilarColor = True,
                                      .Category = Constants.FeatureCategory.LPRColor})
                    End If

                End If
            Next
        End If

        If _IsColorImageOnly Then
            dataItems.Add(New FilterDataItem() With {.ValueText = "blackwhiteimageonly", .Category = Constants.FeatureCategory.OtherType})
        End If

        Dim defaultColorItem As New VehicleColorItem

        ' The next branch trims the color entries just added according to IsIncludeSimilar.
        ' Utilities.IsResetColor stays True while selections are cleared and is set back to False
        ' at the end.
        If IsIncludeSimilar Then

            If VehicleColorList.Where(Function(x) (If(x.IsSelect, False))).Count > 0 Then
                ' With similar colors included and a color selected, only the color whose
                ' ValueRequest equals Utilities.CurrentTag survives; every other color loses its
                ' entry and is reset to unselected. For example, red and blue True with CurrentTag
                ' "blue" leaves only the blue entry and sets ColorIncludedValue to "blue".
                Utilities.IsResetColor = True
                For Each item In VehicleColorList
                    If Not item.ValueRequest.Equals(Utilities.CurrentTag) Then
                        Dim countrycode = dataItems.FirstOrDefault(Function(a) a.ValueText.Equals(item.ValueRequest))

                        If countrycode IsNot Nothing Then
                            dataItems.Remove(countrycode)
                        End If
                        item.IsSelect = False
                        item.IsSelectSimilarColor = False

                    Else
                        Dim itemfriend = item
                        ColorIncludedValue = itemfriend.ValueRequest
                    End If

                Next
            Else
                Utilities.IsResetColor = False
                For Each item In VehicleColorList
                    ' With similar colors included but no color True, any color still True or
                    ' Nothing is reset, and its entry is removed if present.
                    If item.IsSelect Is Nothing OrElse item.IsSelect = True Then
                        Dim itemfriend = item
                        item.IsSelect = False
                        item.IsSelectSimilarColor = False
                        ' The removal search runs only when the list is non-empty and its first
                        ' entry has a DisplayText.
                        If dataItems IsNot Nothing AndAlso dataItems.Count > 0 AndAlso dataItems.FirstOrDefault IsNot Nothing AndAlso dataItems.FirstOrDefault.DisplayText IsNot Nothing Then
                            Dim countrycode = dataItems.FirstOrDefault(Function(a) a.ValueText.Equals(itemfriend.ValueRequest))

                            If countrycode IsNot Nothing Then
                                dataItems.Remove(countrycode)
                            End If
                        End If
                    End If
                Next
            End If
            Utilities.IsResetColor = False
        Else
            ' Without similar colors, only the Nothing (similar) states are reset and their
            ' IncludeSimilarColor entries removed. Plain True selections stay.
            Utilities.IsResetColor = True
            For Each item In VehicleColorList
                If item.IsSelect Is Nothing Then
                    Dim itemfriend = item
                    item.IsSelect = False
                    item.IsSelectSimilarColor = False
                    If dataItems IsNot Nothing AndAlso dataItems.Count > 0 AndAlso dataItems.FirstOrDefault IsNot Nothing AndAlso dataItems.FirstOrDefault.DisplayText IsNot Nothing Then
                        Dim countrycode = dataItems.FirstOrDefault(Function(a) a.ValueText.Equals(itemfriend.ValueRequest))

                        If countrycode IsNot Nothing Then
                            dataItems.Remove(countrycode)
                        End If
                    End If
                End If
            Next
            Utilities.IsResetColor = False
        End If


        ' The include-similar checkbox is enabled only when exactly one color is True after the
        ' trimming above. Zero selections or two selections disable it.
        If VehicleColorList.Where(Function(a) (If(a.IsSelect, False))).ToList.Count() <> 1 Then
            IsEnabledCheckboxSimilar = False
        Else
            IsEnabledCheckboxSimilar = True
        End If

        'add direction
        For Each item In DirectionItems
            ' Each checked direction adds its raw value, for example "away", with no display text.
            If item.IsCheckedDirection Then
                dataItems.Add(New FilterDataItem() With {.ValueText = item.DirectionValue, .Category = Constants.FeatureCategory.OtherType})
            End If
        Next

        'License plate
        If Not String.IsNullOrWhiteSpace(LicensePlate) Then
            dataItems.Add(New FilterDataItem() With {.ValueText = "licenseplate", .Category = Constants.FeatureCategory.OtherType})
        End If

        'Select country item
        If SelectCountry IsNot Nothing Then
            ' The selected country is looked up in Countries by ValueText and emitted only if
            ' found. If SelectCountry is set but missing from the list, nothing is emitted and
            ' CountryText is ignored.
            Dim country = Countries.FirstOrDefault(Function(p) p.ValueText = SelectCountry.ValueText)
            If country IsNot Nothing Then
                dataItems.Add(New FilterDataItem() With {.ValueText = country.ValueText, .DisplayText = country.DisplayText, .Category = Constants.FeatureCategory.Country})
            End If
        ElseIf Not String.IsNullOrWhiteSpace(CountryText) Then
            dataItems.Add(New FilterDataItem() With {.ValueText = "country_code", .DisplayText = CountryText, .Category = Constants.FeatureCategory.Country})
        End If

        'Select countryState
        If SelectState IsNot Nothing Then
            ' States are matched by ValueText, so a state kept from a previous country that is not
            ' in the current list is left out.
            Dim state = States.FirstOrDefault(Function(p) p.ValueText = SelectState.ValueText)
            If state IsNot Nothing Then
                dataItems.Add(New FilterDataItem() With {.ValueText = state.ValueText, .DisplayText = state.DisplayText, .Category = Constants.FeatureCategory.State})
            End If
        ElseIf Not String.IsNullOrWhiteSpace(StateText) Then
            dataItems.Add(New FilterDataItem() With {.ValueText = "issuing_entity", .DisplayText = StateText, .Category = Constants.FeatureCategory.State})
        End If

        'Select Vehicle Brand
        If SelectVehicleBrand IsNot Nothing Then
            ' Brands are matched by DisplayText, and the DisplayText also serves as the request
            ' value.
            Dim vehicleBrand = VehicleBrands.FirstOrDefault(Function(p) p.DisplayText = SelectVehicleBrand.DisplayText)
            If vehicleBrand IsNot Nothing Then
                dataItems.Add(New FilterDataItem() With {.ValueText = vehicleBrand.DisplayText, .DisplayText = vehicleBrand.DisplayText, .Category = Constants.FeatureCategory.LPRBrand})
            End If
        ElseIf Not String.IsNullOrWhiteSpace(VehicleBrandText) Then
            dataItems.Add(New FilterDataItem() With {.ValueText = "vehicle_brand", .DisplayText = VehicleBrandText, .Category = Constants.FeatureCategory.LPRBrand})
        End If

        'If has value vehicle model
        If SelectVehicleModel IsNot Nothing Then
            ' Models are matched by ValueText, which the brand setter makes equal to the model
            ' name.
            Dim vehicleMfm = VehicleModels.FirstOrDefault(Function(p) p.ValueText = SelectVehicleModel.ValueText)
            If vehicleMfm IsNot Nothing Then
                dataItems.Add(New FilterDataItem() With {.ValueText = vehicleMfm.ValueText, .DisplayText = vehicleMfm.DisplayText, .Category = Constants.FeatureCategory.LPRModel})
            End If
        ElseIf Not String.IsNullOrWhiteSpace(VehicleModelText) Then
            dataItems.Add(New FilterDataItem() With {.ValueText = "vehicle_model", .DisplayText = VehicleModelText, .Category = Constants.FeatureCategory.LPRModel})
        End If


        'Add min speed limmit
        If VehicleSpeed.MinValue > 0 Then
            ' A positive MinValue adds a "minspeed" marker. The speed numbers themselves are not
            ' placed in the entry.
            dataItems.Add(New FilterDataItem() With {.ValueText = "minspeed", .Category = Constants.FeatureCategory.OtherType})
        End If

        'Add max speed limmit
        If VehicleSpeed.MaxValue > 0 AndAlso VehicleSpeed.MaxValue < MaxValueVehicleSpeed Then
            ' "maxspeed" is added only when MaxValue is above 0 and below the unit cap. With km/h,
            ' MaxValue 120 adds it, while MaxValue 160 counts as no upper limit. With an unknown
            ' unit the cap is 0, so it is never added.
            dataItems.Add(New FilterDataItem() With {.ValueText = "maxspeed", .Category = Constants.FeatureCategory.OtherType})
        End If
        ' Hands the freshly built list to FeatureParam.DataItemSelectionChanged.
        MyBase.DataItemSelectionChanged(dataItems)
    End Sub

    ''' <summary>
    ''' Fills ListVehicleSimilarColors for one color by comparing its ValueRequest with
    ''' Constants.ColorValue names. The mapping is one-directional: black lists only gray, while
    ''' gray lists black, white and blue. A color with no branch here, such as beige, keeps whatever
    ''' list it already had.
    ''' </summary>
    Private Sub GetSimmilarityColors(ByVal colorItem As VehicleColorItem)
        Dim colorValueRequest As String = colorItem.ValueRequest

        '************ Black *************'
        If colorValueRequest = Constants.ColorValue.black.ToString() Then
            colorItem.ListVehicleSimilarColors = New List(Of String)(New String() {Constants.ColorValue.gray.ToString()})

        ElseIf colorValueRequest = Constants.ColorValue.gray.ToString() Then
            colorItem.ListVehicleSimilarColors = New List(Of String)(New String() {Constants.ColorValue.black.ToString(), Constants.ColorValue.white.ToString(), Constants.ColorValue.blue.ToString()})

        ElseIf colorValueRequest = Constants.ColorValue.white.ToString() Then
            colorItem.ListVehicleSimilarColors = New List(Of String)(New String() {Constants.ColorValue.gray.ToString(), Constants.ColorValue.blue.ToString(), Constants.ColorValue.brown.ToString(), Constants.ColorValue.yellow.ToString(), Constants.ColorValue.orange.ToString()})

        ElseIf colorValueRequest = Constants.ColorValue.brown.ToString() Then
            colorItem.ListVehicleSimilarColors = New List(Of String)(New String() {Constants.ColorValue.white.ToString(), Constants.ColorValue.gray.ToString()})

        ElseIf colorValueRequest = Constants.ColorValue.green.ToString() Then
            colorItem.ListVehicleSimilarColors = New List(Of String)(New String() {Constants.ColorValue.blue.ToString(), Constants.ColorValue.black.ToString(), Constants.ColorValue.yellow.ToString()})

        ElseIf colorValueRequest = Constants.ColorValue.red.ToString() Then
            colorItem.ListVehicleSimilarColors = New List(Of String)(New String() {Constants.ColorValue.pink.ToString()})

        ElseIf colorValueRequest = Constants.ColorValue.blue.ToString() Then
            colorItem.ListVehicleSimilarColors = New List(Of String)(New String() {Constants.ColorValue.green.ToString(), Constants.ColorValue.black.ToString(), Constants.ColorValue.purple.ToString()})

        ElseIf colorValueRequest = Constants.ColorValue.yellow.ToString() Then
            colorItem.ListVehicleSimilarColors = New List(Of String)(New String() {Constants.ColorValue.green.ToString(), Constants.ColorValue.white.ToString(), Constants.ColorValue.brown.ToString()})

        ElseIf colorValueRequest = Constants.ColorValue.purple.ToString() Then
            colorItem.ListVehicleSimilarColors = New List(Of String)(New String() {Constants.ColorValue.pink.ToString(), Constants.ColorValue.blue.ToString(), Constants.ColorValue.black.ToString()})

        ElseIf colorValueRequest = Constants.ColorValue.pink.ToString() Then
            colorItem.ListVehicleSimilarColors = New List(Of String)(New String() {Constants.ColorValue.red.ToString(), Constants.ColorValue.purple.ToString()})

        End If


    End Sub

    ''' <summary>
    ''' Publishes the watchlist selection to the base class as single values: the first selected
    ''' type's ValueRequest, the first True color's ValueRequest, and "yes" or "no" from IsExcluded.
    ''' Both values are reset to empty first, so a cleared selection is sent as empty.
    ''' </summary>
    Public Overrides Sub WatchlistItemSelectionChanged()
        ItemChanged = String.Empty
        ItemColorChanged = String.Empty
        'Handle Filter Selection Changed Event
        Dim vehicleTypeItemSelected = VehicleTypeList.FirstOrDefault(Function(a) a.IsSelect.Value)
        If vehicleTypeItemSelected IsNot Nothing Then
            ItemChanged = vehicleTypeItemSelected.ValueRequest
        End If

        Dim vehicleColorItemSelected = VehicleColorList.FirstOrDefault(Function(a) (If(a.IsSelect, False)))
        If vehicleColorItemSelected IsNot Nothing Then
            ItemColorChanged = vehicleColorItemSelected.ValueRequest
        End If

        ColorExcludedValue = "no"
        If IsExcluded Then
            ColorExcludedValue = "yes"
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub

    ''' <summary>
    ''' In watchlist mode, flips the first item in list order whose IsSelect is True in the reported
    ''' category, which sets it to False. The IsFlagNotRaiseChange bracket surrounds the change, as
    ''' in HandleDirectionItemChecked. Other modes do nothing here.
    ''' </summary>
    Private Sub OtherItemSelectionChanged(featureItemType As Constants.FeatureItemType)
        If ItemControlType = Constants.ControlParmeterType.LPRWatchlist Then
            Select Case featureItemType
                Case Constants.FeatureItemType.Style
                    Dim item = VehicleTypeList.FirstOrDefault(Function(a) a.IsSelect.Value)
                    If item IsNot Nothing Then
                        item.IsFlagNotRaiseChange = True
                        item.IsSelect = Not item.IsSelect
                        item.IsFlagNotRaiseChange = False
                    End If
                Case Constants.FeatureItemType.Color
                    Dim item = VehicleColorList.FirstOrDefault(Function(a) (If(a.IsSelect, False)))
                    If item IsNot Nothing Then
                        item.IsFlagNotRaiseChange = True
                        item.IsSelect = Not item.IsSelect
                        item.IsFlagNotRaiseChange = False
                    End If

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Undoes the subscriptions made by the constructor and the list builders, disposes the type
    ''' and color items, and clears and drops both lists; direction items are only unsubscribed.
    ''' Removing the AIAppDataChanged handler ends the reference AIPluginViewModel holds to this
    ''' instance.
    ''' </summary>
    Private Sub RemoveHandlerLPRParam()
        If VehicleTypeList IsNot Nothing Then
            For Each item In VehicleTypeList
                'Select type changed
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf OtherItemSelectionChanged
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                item.Dispose()
            Next
            VehicleTypeList.Clear()
            ' ItemSummarySelectionChanged iterates these lists, so it must not run on this
            ' instance once they are set to Nothing.
            VehicleTypeList = Nothing
        End If

        If VehicleColorList IsNot Nothing Then
            For Each colorItem In VehicleColorList
                'Item Selection Changed
                RemoveHandler colorItem.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler colorItem.OnHandleOtherItemSelectionChanged, AddressOf OtherItemSelectionChanged
                RemoveHandler colorItem.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                colorItem.Dispose()
            Next
            VehicleColorList.Clear()
            VehicleColorList = Nothing
        End If

        If DirectionItems IsNot Nothing Then
            For Each item In DirectionItems
                'Item Selection Changed
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                RemoveHandler item.OnHandleDirectionItemChecked, AddressOf HandleDirectionItemChecked
            Next
        End If
        RemoveHandler AIPluginViewModel.AIAppDataChanged, AddressOf LPRParam_DataLPRItemChanged
        RemoveHandler VehicleSpeed.PropertyChanged, AddressOf VehicleSpeed_Change

    End Sub

    ''' <summary>
    ''' Reads only AttributeSettings entries of Type 3. With no settings at all, the six flags keep
    ''' their current values. Otherwise each flag is True only if a checked entry with its exact
    ''' lowercase name exists; for example, only "direction" checked leaves IsVisibleDirection True
    ''' and the other five False.
    ''' </summary>
    Public Sub GetLPRAttributeSetting()
        Try
            If AIPluginViewModel.AttributeSettings Is Nothing OrElse (AIPluginViewModel.AttributeSettings IsNot Nothing AndAlso AIPluginViewModel.AttributeSettings.Count = 0) Then

            Else
                Dim listLPRAttributes = AIPluginViewModel.AttributeSettings.Where(Function(x) x.Type = 3).ToList()
                'Visibility Country
                IsVisibleCountry = listLPRAttributes.Any(Function(x) x.IsChecked = True AndAlso "countrystate".Equals(x.Name))
                'Visibility Direction
                IsVisibleDirection = listLPRAttributes.Any(Function(x) x.IsChecked = True AndAlso "direction".Equals(x.Name))
                'Visibility Speed
                IsVisibleSpeed = listLPRAttributes.Any(Function(x) x.IsChecked = True AndAlso "vehiclespeed".Equals(x.Name))
                'Visibility Vehicle Type
                IsVisibleVehicleType = listLPRAttributes.Any(Function(x) x.IsChecked = True AndAlso "vehicletype".Equals(x.Name))
                'Visibility Vehicle color
                IsVisibleVehicleColor = listLPRAttributes.Any(Function(x) x.IsChecked = True AndAlso "vehiclecolor".Equals(x.Name))
                'Visibility Brand/Model
                IsVisibleBrandModel = listLPRAttributes.Any(Function(x) x.IsChecked = True AndAlso "brandmodel".Equals(x.Name))
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same height rules as CalculatePopupHeight but ignores IsClickClearAllFilter. The
    ''' rules apply only when all six sections are visible; otherwise PopupHeight keeps its value.
    ''' </summary>
    Public Sub SetDefaultPoupHeight()
        Try
            If IsVisibleCountry AndAlso IsVisibleDirection AndAlso IsVisibleSpeed AndAlso IsVisibleVehicleType AndAlso IsVisibleVehicleColor AndAlso IsVisibleBrandModel Then
                If IsShowState AndAlso IsShowVehicleModel Then
                    PopupHeight = 674.0
                ElseIf IsShowState OrElse IsShowVehicleModel Then
                    PopupHeight = 629.0
                Else
                    PopupHeight = 584.0
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#End Region


#Region "IDispose"
    ''' <summary>
    ''' Handlers are removed only on an explicit dispose and only while _DisposedValue is False. The
    ''' base Dispose is called in every case.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                RemoveHandlerLPRParam()
                'dispose other managed objects.  
            End If
            'dispose unmanaged objects.
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
