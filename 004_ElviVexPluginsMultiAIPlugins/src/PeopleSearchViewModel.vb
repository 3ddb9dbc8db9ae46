' Holds the people-search filter state. There is one parameter object per feature group (gender,
' age, hair, tops, bottoms, glasses, beard, face mask, direction), plus overall people options and
' a flat PeopleFeatureItemList of chips that mirrors them. The constructor builds the parameter
' objects, hooks their change events, then fills the chip list. From then on, two change handlers
' keep chip Selected flags in step with the groups and drive the base-class button check. The same
' parameter objects are read to fill a ThumbnailSearchRequest, written to and read back from a
' UserPresetData preset, reset to defaults, and prefilled from attributes detected on a thumbnail.
' Dispose must unhook the events before it releases the objects.
Imports System.ComponentModel.DataAnnotations
Imports System.Collections.ObjectModel
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.Linq
Imports System.Collections.Generic
Imports System.Globalization

''' <summary>
''' Specializes the base filter view model for people search. FilterType,
''' IsDisplayFilterItemSelected, IsCheckChangeStatusButton, ResetDefaultConfig and the disposing
''' chain come from ParentFilterControlViewModel, while this class owns the per-feature parameter
''' objects and keeps them in step with the chip list.
''' </summary>
Public Class PeopleSearchViewModel
    Inherits ParentFilterControlViewModel


#Region "properties region"
    ''' <summary>
    ''' Overall people options. Its Similarity is stored in presets, and its IsWithRecognizableFace
    ''' and IsColorImageOnly flags become the FaceRecognition and DayNight request fields. Like the
    ''' feature groups below, its OnHandleDataItemChanged event feeds PeopleDataItemChanged once
    ''' AddHandlerPeopleSearch has run.
    ''' </summary>
    Private _PeopleFeatureParam As PeopleFeatureParam
    Public Property PeopleFeatureParam As PeopleFeatureParam
        Get
            Return _PeopleFeatureParam
        End Get
        Set(value As PeopleFeatureParam)
            _PeopleFeatureParam = value
            OnPropertyChanged("PeopleFeatureParam")
        End Set
    End Property

    ''' <summary>
    ''' Gender group. GenderList supplies the Gender chips, the preset values and the request
    ''' values, and Similarity is the threshold sent as GenderSimilarity.
    ''' </summary>
    Private _GenderParam As GenderParam
    Public Property GenderParam As GenderParam
        Get
            Return _GenderParam
        End Get
        Set(value As GenderParam)
            _GenderParam = value
            OnPropertyChanged("GenderParam")
        End Set
    End Property

    ''' <summary>
    ''' Age group, built the same way as gender: one AgeList and one Similarity, with chips of
    ''' category Age.
    ''' </summary>
    Private _AgeParam As AgeParam
    Public Property AgeParam As AgeParam
        Get
            Return _AgeParam
        End Get
        Set(value As AgeParam)
            _AgeParam = value
            OnPropertyChanged("AgeParam")
        End Set
    End Property

    ''' <summary>
    ''' Hair group with two lists, HairTypeList and HairColorList, each with its own similarity,
    ''' plus IsExcluded for the colors. Both lists produce chips of category Hair, which matters
    ''' wherever PeopleDataItemChanged and ClearFeatureItemSelected match by category.
    ''' </summary>
    Private _HairParam As HairParam
    Public Property HairParam As HairParam
        Get
            Return _HairParam
        End Get
        Set(value As HairParam)
            _HairParam = value
            OnPropertyChanged("HairParam")
        End Set
    End Property

    ''' <summary>
    ''' Tops group: UpperTypeList and UpperColorList with separate similarities, plus IsExcluded and
    ''' IsIncludeSimilar for the color side. A color item whose IsSelect is Nothing is treated as a
    ''' similar-color pick when presets are saved and requests are built.
    ''' </summary>
    Private _UpperParam As UpperParam
    Public Property UpperParam As UpperParam
        Get
            Return _UpperParam
        End Get
        Set(value As UpperParam)
            _UpperParam = value
            OnPropertyChanged("UpperParam")
        End Set
    End Property

    ''' <summary>
    ''' Bottoms group, laid out like UpperParam: LowerTypeList and LowerColorList, two similarities,
    ''' IsExcluded and IsIncludeSimilar.
    ''' </summary>
    Private _LowerParam As LowerParam
    Public Property LowerParam As LowerParam
        Get
            Return _LowerParam
        End Get
        Set(value As LowerParam)
            _LowerParam = value
            OnPropertyChanged("LowerParam")
        End Set
    End Property

    ''' <summary>
    ''' The glasses, beard and mask groups each hold one list and one Similarity; their chips use
    ''' the categories Sunglasses, Beard and FaceMask.
    ''' </summary>
    Private _GlassesParam As GlassesParam
    Public Property GlassesParam As GlassesParam
        Get
            Return _GlassesParam
        End Get
        Set(value As GlassesParam)
            _GlassesParam = value
            OnPropertyChanged("GlassesParam")
        End Set
    End Property

    Private _BeardParam As BeardParam
    Public Property BeardParam As BeardParam
        Get
            Return _BeardParam
        End Get
        Set(value As BeardParam)
            _BeardParam = value
            OnPropertyChanged("BeardParam")
        End Set
    End Property

    Private _MaskParam As MaskParam
    Public Property MaskParam As MaskParam
        Get
            Return _MaskParam
        End Get
        Set(value As MaskParam)
            _MaskParam = value
            OnPropertyChanged("MaskParam")
        End Set
    End Property

    ''' <summary>
    ''' Copy of PeopleFeatureParam.IsWithRecognizableFace, taken each time SetParameterSearchRequest
    ''' builds a request. The setter raises no PropertyChanged, so bindings are not refreshed when
    ''' it changes.
    ''' </summary>
    Private _IsRecognizableFace As Boolean
    Public Property IsRecognizableFace As Boolean
        Get
            Return _IsRecognizableFace
        End Get
        Set(value As Boolean)
            _IsRecognizableFace = value
        End Set
    End Property

    ''' <summary>
    ''' Set True at the start of ResetPeopleFeatureValue's work and back to False as its last step.
    ''' If a step in between throws, the catch only logs, and the flag stays True.
    ''' </summary>
    Private _IsResetPeopleFeature As Boolean
    Public Property IsResetPeopleFeature As Boolean
        Get
            Return _IsResetPeopleFeature
        End Get
        Set(value As Boolean)
            _IsResetPeopleFeature = value
        End Set
    End Property

    ''' <summary>
    ''' Owns the direction chips. It appends them to PeopleFeatureItemList, reports selections
    ''' through OnHandleSetDirectionItem, and supplies the direction list for both requests and
    ''' presets. Code outside the constructor checks it for Nothing because ReleaseMemoryObject
    ''' clears it.
    ''' </summary>
    Private _DirectionSearchModel As DirectionSearchViewModel
    Public Property DirectionSearchModel As DirectionSearchViewModel
        Get
            Return _DirectionSearchModel
        End Get
        Set(value As DirectionSearchViewModel)
            _DirectionSearchModel = value
            OnPropertyChanged("DirectionSearchModel")
        End Set
    End Property

    ''' <summary>
    ''' Flat chip list shown to the user: one FilterDataItem per feature value, plus the direction
    ''' chips and two PeopleFeature chips. Feature chips carry Category and ValueText, which the
    ''' change handlers and ClearFeatureItemSelected use to map a chip back to its parameter item.
    ''' </summary>
    Private _PeopleFeatureItemList As ObservableCollection(Of FilterDataItem)
    Public Property PeopleFeatureItemList As ObservableCollection(Of FilterDataItem)
        Get
            Return _PeopleFeatureItemList
        End Get
        Set(value As ObservableCollection(Of FilterDataItem))
            _PeopleFeatureItemList = value
            OnPropertyChanged("PeopleFeatureItemList")
        End Set
    End Property
    ''' <summary>
    ''' Number of selected chips. AddPeopleFeatureItems and both change handlers recompute it before
    ''' IsCheckChangeStatusButton is called.
    ''' </summary>
    Public Property SelectedFilterItemCound As Integer = 0

    Private _RegistrationViewModel As NewRegistrationViewModel
    Public Property RegistrationViewModel As NewRegistrationViewModel
        Get
            Return _RegistrationViewModel
        End Get
        Set(value As NewRegistrationViewModel)
            _RegistrationViewModel = value
            OnPropertyChanged("RegistrationViewModel")
        End Set
    End Property

    ''' <summary>
    ''' Holds the reference thumbnail and may be Nothing. ResetPeopleFeatureValue and
    ''' ClearImageWatchlist check it before putting back the default PeopleSearch image.
    ''' </summary>
    Private _RelationThumbnailParam As RelationThumbnailParam
    Public Property RelationThumbnailParam As RelationThumbnailParam
        Get
            Return _RelationThumbnailParam
        End Get
        Set(value As RelationThumbnailParam)
            _RelationThumbnailParam = value
            OnPropertyChanged("RelationThumbnailParam")
        End Set
    End Property

    Private _DisplayTooltipSimilarColor As Boolean
    Public Property DisplayTooltipSimilarColor() As Boolean
        Get
            Return _DisplayTooltipSimilarColor
        End Get
        Set(ByVal value As Boolean)
            _DisplayTooltipSimilarColor = value
            OnPropertyChanged("DisplayTooltipSimilarColor")
        End Set
    End Property

    ''' <summary>
    ''' Attribute rows shown for the analysed thumbnail. Both Nothing and empty occur:
    ''' ResetPeopleFeatureValue sets Nothing, ClearImageWatchlist and SetAttributeThumbnailItem set
    ''' an empty collection, and ParseFeatureItemAttribute creates one when it finds Nothing.
    ''' </summary>
    Private _PeopleAttributes As ObservableCollection(Of AttributeItem)
    Public Property PeopleAttributes As ObservableCollection(Of AttributeItem)
        Get
            Return _PeopleAttributes
        End Get
        Set(ByVal value As ObservableCollection(Of AttributeItem))
            _PeopleAttributes = value
            OnPropertyChanged("PeopleAttributes")
        End Set
    End Property


    ''' <summary>
    ''' Starts True and turns False only when ParseFeatureItemAttribute ends with no attribute rows.
    ''' The reset and clear paths set it back to True.
    ''' </summary>
    Private _IsHasPeopleAttribute As Boolean = True
    Public Property IsHasPeopleAttribute() As Boolean
        Get
            Return _IsHasPeopleAttribute
        End Get
        Set(ByVal value As Boolean)
            _IsHasPeopleAttribute = value
            OnPropertyChanged("IsHasPeopleAttribute")
        End Set
    End Property

    Private _IsOpenPeoplePopup As Boolean
    Public Property IsOpenPeoplePopup() As Boolean
        Get
            Return _IsOpenPeoplePopup
        End Get
        Set(ByVal value As Boolean)
            _IsOpenPeoplePopup = value
            OnPropertyChanged("IsOpenPeoplePopup")
        End Set
    End Property
#End Region

#Region "Construction region"
    ''' <summary>
    ''' Order matters here. The parameter objects must exist before AddHandlerPeopleSearch
    ''' subscribes to their events and before AddPeopleFeatureItems reads their lists through the
    ''' properties. DirectionSearchModel must exist before the chip list asks it for direction
    ''' chips.
    ''' </summary>
    Public Sub New()
        _PeopleFeatureParam = New PeopleFeatureParam()
        _GenderParam = New GenderParam()
        _AgeParam = New AgeParam()
        _HairParam = New HairParam()
        _UpperParam = New UpperParam()
        _LowerParam = New LowerParam()
        _GlassesParam = New GlassesParam()
        _BeardParam = New BeardParam()
        _MaskParam = New MaskParam()
        _DirectionSearchModel = New DirectionSearchViewModel()
        AddHandlerPeopleSearch()
        AddPeopleFeatureItems()

        FilterType = Constants.SystemType.People
    End Sub

    ''' <summary>
    ''' Rebuilds the chip list from the current parameter lists in a fixed order: gender, age, hair
    ''' types then hair colors, top types then colors, bottom types then colors, glasses, beard,
    ''' mask, direction chips, and finally the recognizable-face and black-and-white chips. Every
    ''' chip built here starts unselected with ExcludeColorItem False; PeopleDataItemChanged changes
    ''' those flags later.
    ''' </summary>
    Private Sub AddPeopleFeatureItems()
        ' Reuses the existing collection when there is one, so anything already holding it keeps
        ' the same instance. The Clear below stops a second call from duplicating every chip.
        If _PeopleFeatureItemList Is Nothing Then
            _PeopleFeatureItemList = New ObservableCollection(Of FilterDataItem)
        End If

        _PeopleFeatureItemList.Clear()

        'Gender
        For Each item As GenderItem In GenderParam.GenderList
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                       .DisplayText = item.DisplayStr,
                                       .ValueText = item.ValueRequest,
                                       .Selected = False,
                                       .IsDirectionItem = False,
                                       .Category = Constants.FeatureCategory.Gender,
                                       .ExcludeColorItem = False
                                       })
        Next
        'Age
        For Each item As AgeItem In AgeParam.AgeList
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                       .DisplayText = item.DisplayStr,
                                       .ValueText = item.ValueRequest,
                                       .Selected = False,
                                       .IsDirectionItem = False,
                                       .Category = Constants.FeatureCategory.Age,
                                       .ExcludeColorItem = False
                                       })
        Next
        'hair style feature
        For Each item As HairTypeItem In HairParam.HairTypeList
            ' Type names are title-cased with the current culture before the group suffix is
            ' appended. For example, a DisplayStr of "long hair" gives "Long Hair-" followed by
            ' DisplayHairPrefix. ValueText keeps the raw ValueRequest, which is what matching
            ' uses.
            Dim featurehairStyle = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(item.DisplayStr)
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                         .DisplayText = String.Format("{0}-{1}", featurehairStyle, My.Resources.Resources.DisplayHairPrefix),
                                         .ValueText = item.ValueRequest,
                                         .Selected = False,
                                         .IsDirectionItem = False,
                                         .Category = Constants.FeatureCategory.Hair,
                                         .ExcludeColorItem = False
                                         })
        Next
        ' Color chips are not title-cased and are flagged IsColorItem, which is what lets
        ' PeopleDataItemChanged set ExcludeColorItem on them.
        For Each hairColorItem As HairColorItem In HairParam.HairColorList
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                         .DisplayText = String.Format("{0}-{1}", hairColorItem.DisplayStr, My.Resources.Resources.DisplayHairPrefix),
                                         .IsColorItem = True,
                                         .ValueText = hairColorItem.ValueRequest,
                                         .Selected = False,
                                         .IsDirectionItem = False,
                                         .Category = Constants.FeatureCategory.Hair,
                                         .ExcludeColorItem = False
                                         })
        Next
        'upper garment
        For Each item As UpperTypeItem In UpperParam.UpperTypeList
            ' Top types get the same title-casing with DisplayTopPrefix as suffix and category
            ' Top; top colors below skip the title-casing, as the hair colors do.
            Dim featureupperStyle = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(item.DisplayStr)
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                         .DisplayText = String.Format("{0}-{1}", featureupperStyle, My.Resources.Resources.DisplayTopPrefix),
                                         .ValueText = item.ValueRequest,
                                         .Selected = False,
                                         .IsDirectionItem = False,
                                         .Category = Constants.FeatureCategory.Top,
                                         .ExcludeColorItem = False
                                         })
        Next
        For Each upperColorItem As UpperColorItem In UpperParam.UpperColorList
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                         .DisplayText = String.Format("{0}-{1}", upperColorItem.DisplayStr, My.Resources.Resources.DisplayTopPrefix),
                                         .IsColorItem = True,
                                         .ValueText = upperColorItem.ValueRequest,
                                         .Selected = False,
                                         .IsDirectionItem = False,
                                         .Category = Constants.FeatureCategory.Top,
                                         .ExcludeColorItem = False
                                         })
        Next
        'lower garment
        For Each item As LowerTypeItem In LowerParam.LowerTypeList
            ' Bottom types follow the same pattern with DisplayBottomPrefix and category Bottom.
            Dim featureLowerStyle = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(item.DisplayStr)
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                         .DisplayText = String.Format("{0}-{1}", featureLowerStyle, My.Resources.Resources.DisplayBottomPrefix),
                                         .ValueText = item.ValueRequest,
                                         .Selected = False,
                                         .IsDirectionItem = False,
                                         .Category = Constants.FeatureCategory.Bottom,
                                         .ExcludeColorItem = False
                                         })
        Next
        For Each lowerColorItem As LowerColorItem In LowerParam.LowerColorList
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                         .DisplayText = String.Format("{0}-{1}", lowerColorItem.DisplayStr, My.Resources.Resources.DisplayBottomPrefix),
                                         .IsColorItem = True,
                                         .ValueText = lowerColorItem.ValueRequest,
                                         .Selected = False,
                                         .IsDirectionItem = False,
                                         .Category = Constants.FeatureCategory.Bottom,
                                         .ExcludeColorItem = False
                                         })
        Next

        'glasses
        For Each item As GlassesItem In GlassesParam.GlassesList
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                         .DisplayText = item.DisplayStr,
                                         .ValueText = item.ValueRequest,
                                         .Selected = False,
                                         .IsDirectionItem = False,
                                         .Category = Constants.FeatureCategory.Sunglasses,
                                         .ExcludeColorItem = False
                                         })
        Next
        'beard
        For Each item As BeardItem In BeardParam.BeardList
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                         .DisplayText = item.DisplayStr,
                                         .ValueText = item.ValueRequest,
                                         .Selected = False,
                                         .IsDirectionItem = False,
                                         .Category = Constants.FeatureCategory.Beard,
                                         .ExcludeColorItem = False
                                         })
        Next
        'mask
        For Each item As MaskItem In MaskParam.Masklist
            _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                         .DisplayText = item.DisplayStr,
                                         .ValueText = item.ValueRequest,
                                         .Selected = False,
                                         .IsDirectionItem = False,
                                         .Category = Constants.FeatureCategory.FaceMask,
                                         .ExcludeColorItem = False
                                         })
        Next

        'direction item
        DirectionSearchModel.InitializeFilterDataItem(PeopleFeatureItemList)

        'recognizable item
        _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                           .DisplayText = My.Resources.Resources.DisplayTextRecognizableFaceOnly,
                                           .ValueText = My.Resources.Resources.DisplayTextRecognizableFaceOnly,
                                           .Selected = False,
                                           .IsDirectionItem = False,
                                           .Category = Constants.FeatureCategory.PeopleFeature,
                                           .ExcludeColorItem = False
                                           })

        ' Like the recognizable-face chip before it, the black-and-white chip uses the same
        ' resource text for DisplayText and ValueText, and ClearFeatureItemSelected recognises
        ' both chips by DisplayText. DirectionSearchModel appends the direction chips just before
        ' these two.
        _PeopleFeatureItemList.Add(New FilterDataItem() With {
                                           .DisplayText = My.Resources.Resources.DisplayTextWithBlackWhiteImageOnly,
                                           .ValueText = My.Resources.Resources.DisplayTextWithBlackWhiteImageOnly,
                                           .Selected = False,
                                           .IsDirectionItem = False,
                                           .Category = Constants.FeatureCategory.PeopleFeature,
                                           .ExcludeColorItem = False
                                           })

        ' Counts selected chips after the rebuild. The feature and PeopleFeature chips added here
        ' are all unselected, so any non-zero count can only come from the direction chips.
        SelectedFilterItemCound = _PeopleFeatureItemList.Where(Function(a) a.Selected = True).Count()
    End Sub

#End Region

#Region "Event region"
    ''' <summary>
    ''' Subscribes PeopleDataItemChanged to every feature group and DirectionItemSelectionChanged to
    ''' the direction model. It hooks whatever instances the fields hold at call time, and
    ''' RemoveHandlerPeopleSearch unhooks through the same fields. An exception stops the remaining
    ''' subscriptions and is only logged.
    ''' </summary>
    Public Sub AddHandlerPeopleSearch()
        Try
            AddHandler _PeopleFeatureParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            AddHandler _GenderParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            AddHandler _AgeParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            AddHandler _HairParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            AddHandler _UpperParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            AddHandler _LowerParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            AddHandler _GlassesParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            AddHandler _BeardParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            AddHandler _MaskParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            AddHandler _DirectionSearchModel.OnHandleSetDirectionItem, AddressOf DirectionItemSelectionChanged
        Catch ex As Exception
            Call Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors a group's new selection onto the chip list. A non-direction chip whose Category
    ''' appears anywhere in listItemChanged is selected if some changed item has the same ValueText,
    ''' and deselected otherwise. Chips of categories absent from the list keep their state. Because
    ''' hair types and hair colors share the Hair category, a Hair change list that carries only
    ''' colors deselects every hair-type chip.
    ''' </summary>
    Private Sub PeopleDataItemChanged(ByVal listItemChanged As List(Of FilterDataItem))

        For Each itemData In PeopleFeatureItemList
            If Not itemData.IsDirectionItem Then
                ' The category test runs once per chip, so the cost grows with chips times changed
                ' items; the lists are small enough that this is a plain linear scan.
                Dim itemReplace = listItemChanged.Where(Function(a) a.Category.Equals(itemData.Category)).Any()
                If itemReplace Then
                    Dim itemSelected = listItemChanged.FirstOrDefault(Function(a) a.ValueText.Equals(itemData.ValueText))
                    If itemSelected IsNot Nothing Then
                        itemData.Selected = True
                        itemData.IncludeSimilarColor = itemSelected.IncludeSimilarColor
                        If itemData.IsColorItem Then

                            ' A changed item in the same category with ValueText "yes" acts as the
                            ' exclude marker. For example, with a Hair list ["black", "yes"] the
                            ' black color chip is selected with ExcludeColorItem True. With only
                            ' ["black"], it is selected with ExcludeColorItem False, and the other
                            ' Hair chips are deselected.
                            Dim itemExcludeColor = listItemChanged.FirstOrDefault(Function(a) a.Category.Equals(itemSelected.Category) AndAlso "yes".Equals(a.ValueText))
                            If itemExcludeColor IsNot Nothing Then
                                itemData.ExcludeColorItem = True
                            Else
                                itemData.ExcludeColorItem = False
                            End If
                        End If
                    Else
                        itemData.Selected = False
                    End If
                End If
            End If

        Next
        ' Both handlers end with this same tail, recomputed over the whole list, so direction and
        ' feature selections count together toward the any-selected flag and the button check.
        IsDisplayFilterItemSelected = PeopleFeatureItemList.Where(Function(a) a.Selected = True).Any()

        'check enable status for next button (common function)
        SelectedFilterItemCound = PeopleFeatureItemList.Where(Function(a) a.Selected = True).Count()
        IsCheckChangeStatusButton(SelectedFilterItemCound, PeopleFeatureItemList)
    End Sub

    ''' <summary>
    ''' Direction chips are matched by DisplayText, not ValueText. Each direction chip is selected
    ''' exactly when listItemChanged contains an item with the same text, so the list has to carry
    ''' the full current direction selection rather than only the latest change.
    ''' </summary>
    Private Sub DirectionItemSelectionChanged(ByVal listItemChanged As List(Of FilterDataItem))

        For Each itemData In PeopleFeatureItemList
            If itemData.IsDirectionItem Then
                Dim selectedExcludeColorItem = listItemChanged.Where(Function(m) m.DisplayText.Equals(itemData.DisplayText)).FirstOrDefault
                If selectedExcludeColorItem IsNot Nothing Then
                    itemData.Selected = True
                Else
                    itemData.Selected = False
                End If
            End If
        Next

        IsDisplayFilterItemSelected = PeopleFeatureItemList.Where(Function(a) a.Selected = True).Any()

        'check enable status for next button (common function)
        SelectedFilterItemCound = PeopleFeatureItemList.Where(Function(a) a.Selected = True).Count()
        IsCheckChangeStatusButton(SelectedFilterItemCound, PeopleFeatureItemList)
    End Sub

    ''' <summary>
    ''' Mirror of AddHandlerPeopleSearch. Each field is checked for Nothing, so a partly released
    ''' object can still be unhooked. Dispose calls it before ReleaseMemoryObject because once the
    ''' fields are cleared, the null checks would skip every unsubscription.
    ''' </summary>
    Private Sub RemoveHandlerPeopleSearch()
        Try
            If _PeopleFeatureParam IsNot Nothing Then
                RemoveHandler _PeopleFeatureParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            End If
            If _GenderParam IsNot Nothing Then
                RemoveHandler _GenderParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            End If
            If _AgeParam IsNot Nothing Then
                RemoveHandler _AgeParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            End If
            If _HairParam IsNot Nothing Then
                RemoveHandler _HairParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            End If
            If _UpperParam IsNot Nothing Then
                RemoveHandler _UpperParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            End If
            If _LowerParam IsNot Nothing Then
                RemoveHandler _LowerParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            End If
            If _GlassesParam IsNot Nothing Then
                RemoveHandler _GlassesParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            End If
            If _BeardParam IsNot Nothing Then
                RemoveHandler _BeardParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            End If
            If _MaskParam IsNot Nothing Then
                RemoveHandler _MaskParam.OnHandleDataItemChanged, AddressOf PeopleDataItemChanged
            End If
            If _DirectionSearchModel IsNot Nothing Then
                RemoveHandler _DirectionSearchModel.OnHandleSetDirectionItem, AddressOf DirectionItemSelectionChanged
            End If
        Catch ex As Exception
            Call Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region

#Region "Reset region"
    ''' <summary>
    ''' Sets one threshold on all eleven group similarities, types and colors alike;
    ''' PeopleFeatureParam.Similarity is not touched. If an assignment throws, the earlier ones stay
    ''' applied and the exception is only logged.
    ''' </summary>
    Public Sub ApplyToAllThresholdFilters(ByVal value As Double)
        Try
            Me.GenderParam.Similarity = value
            Me.AgeParam.Similarity = value
            Me.HairParam.HairTypeSimilarity = value
            Me.HairParam.HairColorSimilarity = value
            Me.UpperParam.UpperTypeSimilarity = value
            Me.UpperParam.UpperColorSimilarity = value
            Me.LowerParam.LowerTypeSimilarity = value
            Me.LowerParam.LowerColorSimilarity = value
            Me.GlassesParam.Similarity = value
            Me.BeardParam.Similarity = value
            Me.MaskParam.Similarity = value
        Catch ex As Exception
            Call Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Returns every group to its defaults. It runs the base config first, then resets the
    ''' thumbnail and attribute rows, sets all similarities to 1 and unselects every item. It also
    ''' gives type icons their "disable" image, turns off the exclude and similar-color flags,
    ''' clears direction and turns off both people flags. isDeselectAll is only forwarded to
    ''' ResetDefaultConfig.
    ''' </summary>
    Public Sub ResetPeopleFeatureValue(Optional isDeselectAll As Boolean = False)
        Try
            Call ResetDefaultConfig(isDeselectAll)
            IsResetPeopleFeature = True
            Me.PeopleFeatureParam.Reset()
            If Me.RelationThumbnailParam IsNot Nothing Then
                Me.RelationThumbnailParam.RelationThumbnailItem1.RelationThumbnaiItem = BaseViewModel.BitmapToImageSource(My.Resources.Resources.PeopleSearch)
            End If
            Me.PeopleAttributes = Nothing
            Me.IsHasPeopleAttribute = True
            ' Reset uses 1 for every group threshold, whereas ClearImageWatchlist sets
            ' PeopleFeatureParam.Similarity to 0; these defaults belong to different fields.
            Me.GenderParam.Similarity = 1
            Me.AgeParam.Similarity = 1
            Me.HairParam.HairTypeSimilarity = 1
            Me.HairParam.HairColorSimilarity = 1
            Me.UpperParam.UpperColorSimilarity = 1
            Me.UpperParam.UpperTypeSimilarity = 1
            Me.LowerParam.LowerColorSimilarity = 1
            Me.LowerParam.LowerTypeSimilarity = 1
            Me.GlassesParam.Similarity = 1
            Me.BeardParam.Similarity = 1
            Me.MaskParam.Similarity = 1
            For Each itemGender In GenderParam.GenderList
                itemGender.IsSelect = False
            Next
            For Each itemAge In AgeParam.AgeList
                itemAge.IsSelect = False
            Next
            For Each itemHair In HairParam.HairTypeList
                itemHair.IsSelect = False
                ' Type items also get their icon switched to the "disable" image from
                ' FeatureUtils, keyed by HairType here and by UpperType or LowerType below. Color,
                ' gender, age, glasses, beard and mask items have no icon reset.
                itemHair.DisplayIcon = RecordingSearchViewModel.FeatureUtils.GetFeatureImage(itemHair.HairType, "disable")
            Next
            For Each itemHairColor In HairParam.HairColorList
                itemHairColor.IsSelect = False
            Next
            ' HairParam has only IsExcluded reset here; the top and bottom groups reset both
            ' IsExcluded and IsIncludeSimilar.
            HairParam.IsExcluded = False
            For Each itemUpper In UpperParam.UpperTypeList
                itemUpper.IsSelect = False
                itemUpper.DisplayIcon = RecordingSearchViewModel.FeatureUtils.GetFeatureImage(itemUpper.UpperType, "disable")
            Next

            UpperParam.IsIncludeSimilar = False
            For Each itemUpperColor In UpperParam.UpperColorList
                itemUpperColor.IsSelect = False
            Next
            UpperParam.IsExcluded = False
            For Each itemLower In LowerParam.LowerTypeList
                itemLower.IsSelect = False
                itemLower.DisplayIcon = RecordingSearchViewModel.FeatureUtils.GetFeatureImage(itemLower.LowerType, "disable")
            Next

            LowerParam.IsIncludeSimilar = False
            For Each itemLowerColor In LowerParam.LowerColorList
                itemLowerColor.IsSelect = False
            Next
            LowerParam.IsExcluded = False
            For Each itemGlasses In GlassesParam.GlassesList
                itemGlasses.IsSelect = False
            Next
            For Each itemBeard In BeardParam.BeardList
                itemBeard.IsSelect = False
            Next
            For Each itemMask In MaskParam.Masklist
                itemMask.IsSelect = False
            Next
            ' DirectionSearchModel clears the direction selection itself, and this class does not
            ' touch the direction chips directly.
            DirectionSearchModel.ResetDirectionValue()

            Me.PeopleFeatureParam.IsWithRecognizableFace = False
            Me.PeopleFeatureParam.IsColorImageOnly = False


            IsResetPeopleFeature = False
        Catch ex As Exception
            Call Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Applies a saved preset. The people-level similarity and flags are set only when PeoplePreset
    ''' is present, then every feature group goes through RestorePeopleFeaturePreset. Only the exact
    ''' lowercase string "yes" turns a flag on; "Yes", "no", empty or Nothing all give False.
    ''' </summary>
    Public Sub RestorePresetPeopleSearch(ByVal presetData As UserPresetData)
        If presetData.PeoplePreset IsNot Nothing Then
            Me.PeopleFeatureParam.Similarity = presetData.PeoplePreset.ItemSimilarity
            Me.PeopleFeatureParam.IsWithRecognizableFace = IIf("yes".Equals(presetData.PeoplePreset.RecognizableFace), True, False)
            Me.PeopleFeatureParam.IsColorImageOnly = IIf("yes".Equals(presetData.PeoplePreset.ColorOnlyImage), True, False)
        End If
        Call RestorePeopleFeaturePreset(presetData)
    End Sub
    ''' <summary>
    ''' Each group is restored only if its preset section is not Nothing. A missing section leaves
    ''' that group's current selection and similarity as they are, rather than clearing them.
    ''' </summary>
    Private Sub RestorePeopleFeaturePreset(ByVal presetData As UserPresetData)
        'Gender
        If presetData.GenderPreset IsNot Nothing Then
            ' RestoreFeatureItem clears the whole list first, so a present section with an empty
            ' or Nothing select list unselects every gender.
            RestoreFeatureItem(presetData.GenderPreset.ItemSelectList, Me.GenderParam.GenderList)
            Me.GenderParam.Similarity = presetData.GenderPreset.ItemSimilarity
        End If

        'Age
        If presetData.AgePreset IsNot Nothing Then
            RestoreFeatureItem(presetData.AgePreset.ItemSelectList, Me.AgeParam.AgeList)
            Me.AgeParam.Similarity = presetData.AgePreset.ItemSimilarity
        End If

        ' Hair
        If presetData.HairPreset IsNot Nothing Then
            RestoreFeatureItem(presetData.HairPreset.ItemSelectList, Me.HairParam.HairTypeList)
            ' Hair colors pass through the same routine as types, so any "+similarColor" entries
            ' in ItemColorSelectList restore nothing.
            RestoreFeatureItem(presetData.HairPreset.ItemColorSelectList, Me.HairParam.HairColorList)
            Me.HairParam.HairTypeSimilarity = presetData.HairPreset.ItemSimilarity
            Me.HairParam.HairColorSimilarity = presetData.HairPreset.ItemColorSimilarity
            Me.HairParam.IsExcluded = IIf("yes".Equals(presetData.HairPreset.ExcludeColorSelect), True, False)
        End If

        'Upper
        If presetData.UpperPreset IsNot Nothing Then
            RestoreFeatureItem(presetData.UpperPreset.ItemSelectList, Me.UpperParam.UpperTypeList)
            ' IsIncludeSimilar is forced False before the colors are restored. It receives the
            ' saved value only at the end, after the color selection and CurrentTagUpper are
            ' settled.
            Me.UpperParam.IsIncludeSimilar = False
            RestoreFeatureItem(presetData.UpperPreset.ItemColorSelectList, Me.UpperParam.UpperColorList)
            Me.UpperParam.UpperTypeSimilarity = presetData.UpperPreset.ItemSimilarity
            Me.UpperParam.UpperColorSimilarity = presetData.UpperPreset.ItemColorSimilarity
            Me.UpperParam.IsExcluded = IIf("yes".Equals(presetData.UpperPreset.ExcludeColorSelect), True, False)

            Dim similarColor As Boolean = IIf("yes".Equals(presetData.UpperPreset.IncludeSimilarSelect), True, False)

            If similarColor Then
                ' When the saved flag is "yes", CurrentTagUpper follows the first upper color
                ' restored as selected. If none is restored, it keeps its old value.
                Dim upperColorItem = Me.UpperParam.UpperColorList.Where(Function(a) If(a.IsSelect.HasValue, a.IsSelect, False)).FirstOrDefault()
                If upperColorItem IsNot Nothing Then Utilities.CurrentTagUpper = upperColorItem.DisplayStr
            End If
            Me.UpperParam.IsIncludeSimilar = similarColor
        End If

        'Lower
        If presetData.LowerPreset IsNot Nothing Then
            RestoreFeatureItem(presetData.LowerPreset.ItemSelectList, Me.LowerParam.LowerTypeList)
            ' Same ordering as the tops group: IsIncludeSimilar off, colors restored, then the
            ' saved flag applied last.
            Me.LowerParam.IsIncludeSimilar = False
            RestoreFeatureItem(presetData.LowerPreset.ItemColorSelectList, Me.LowerParam.LowerColorList)
            Me.LowerParam.LowerTypeSimilarity = presetData.LowerPreset.ItemSimilarity
            Me.LowerParam.LowerColorSimilarity = presetData.LowerPreset.ItemColorSimilarity
            Me.LowerParam.IsExcluded = IIf("yes".Equals(presetData.LowerPreset.ExcludeColorSelect), True, False)

            Dim similarColor As Boolean = IIf("yes".Equals(presetData.LowerPreset.IncludeSimilarSelect), True, False)
            If similarColor Then
                ' The same rule applies here: CurrentTagLower keeps its old value if no lower
                ' color is restored as selected.
                Dim lowerColorItem = Me.LowerParam.LowerColorList.Where(Function(a) If(a.IsSelect.HasValue, a.IsSelect, False)).FirstOrDefault()
                If lowerColorItem IsNot Nothing Then Utilities.CurrentTagLower = lowerColorItem.DisplayStr
            End If
            Me.LowerParam.IsIncludeSimilar = similarColor
        End If

        ' Glasses
        If presetData.GlassesPreset IsNot Nothing Then
            RestoreFeatureItem(presetData.GlassesPreset.ItemSelectList, Me.GlassesParam.GlassesList)
            Me.GlassesParam.Similarity = presetData.GlassesPreset.ItemSimilarity
        End If

        ' Beard
        If presetData.BeardPreset IsNot Nothing Then
            RestoreFeatureItem(presetData.BeardPreset.ItemSelectList, Me.BeardParam.BeardList)
            Me.BeardParam.Similarity = presetData.BeardPreset.ItemSimilarity

        End If

        ' Mask
        If presetData.FaceMaskPreset IsNot Nothing Then
            RestoreFeatureItem(presetData.FaceMaskPreset.ItemSelectList, Me.MaskParam.Masklist)
            Me.MaskParam.Similarity = presetData.FaceMaskPreset.ItemSimilarity
        End If

        ' dirctionSearch
        If DirectionSearchModel IsNot Nothing AndAlso presetData.PeoplePreset IsNot Nothing Then
            ' Direction is stored inside PeoplePreset, so a preset without that section restores
            ' no direction even when DirectionSearchModel exists.
            DirectionSearchModel.RestoreDirectionItemFromPreset(presetData.PeoplePreset.ItemDirectionSelectList)
        End If
    End Sub
    ''' <summary>
    ''' Clears IsSelect and IsSelectSimilarColor on every item, then selects the items named by
    ''' presetList. Only entries without a "+" are used. An entry such as "blue+similarColor",
    ''' written by AddNewPresetPeopleSearch, splits into two parts and selects nothing, so
    ''' similar-color picks come back unselected. A Nothing presetList leaves the whole list
    ''' cleared.
    ''' </summary>
    Private Sub RestoreFeatureItem(ByVal presetList As List(Of String), ByVal FeatureParamList As IEnumerable(Of FeatureItem))
        'unselect all featureItem
        For Each i In FeatureParamList
            i.IsSelect = False
            i.IsSelectSimilarColor = False
        Next

        If presetList IsNot Nothing Then
            For Each itemPreset As String In presetList
                ' Split is the Visual Basic string function: "red" yields one part and
                ' "red+similarColor" yields two.
                Dim itemData = Split(itemPreset, "+")

                If itemData.Count = 1 Then
                    'if feature has no color attribute
                    For Each itemParam In FeatureParamList
                        ' The entry text is compared with each item's ValueRequest using
                        ' case-sensitive Equals, so "Red" does not select an item whose value is
                        ' "red".
                        If Not String.IsNullOrEmpty(presetList.FirstOrDefault(Function(a) itemData(0).Equals(itemParam.ValueRequest))) Then
                            itemParam.IsSelect = True
                        End If
                    Next
                End If

            Next
        End If
    End Sub

#End Region

#Region "Save Preset "
    ''' <summary>
    ''' Writes the current filter state into userPresetData. Every section object (PeoplePreset,
    ''' GenderPreset, AgePreset, HairPreset, UpperPreset, LowerPreset, GlassesPreset, BeardPreset,
    ''' FaceMaskPreset) must already exist. Flags are stored as "yes"/"no" strings, which
    ''' RestorePresetPeopleSearch reads back.
    ''' </summary>
    Public Sub AddNewPresetPeopleSearch(ByRef userPresetData As UserPresetData)
        userPresetData.PeoplePreset.ItemSimilarity = Me.PeopleFeatureParam.Similarity
        userPresetData.PeoplePreset.RecognizableFace = IIf(Me.PeopleFeatureParam.IsWithRecognizableFace, "yes", "no")
        userPresetData.PeoplePreset.ColorOnlyImage = IIf(Me.PeopleFeatureParam.IsColorImageOnly, "yes", "no")

        'Gender
        userPresetData.GenderPreset.ItemSelectList = Me.GenderParam.GenderList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest).ToList()
        ' The select list above reads IsSelect.Value, so every gender item must have a non-Nothing
        ' IsSelect, or Value throws. The same holds for the age, type, glasses, beard and mask
        ' lists below.
        userPresetData.GenderPreset.ItemSimilarity = Me.GenderParam.Similarity

        'Age
        userPresetData.AgePreset.ItemSelectList = Me.AgeParam.AgeList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest).ToList()
        userPresetData.AgePreset.ItemSimilarity = Me.AgeParam.Similarity

        ' Hair
        userPresetData.HairPreset.ItemSelectList = Me.HairParam.HairTypeList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest).ToList()
        ' Hair colors use If(a.IsSelect, a.IsSelect, False), which treats a Nothing IsSelect as
        ' unselected. Hair colors therefore never produce "+similarColor" entries.
        userPresetData.HairPreset.ItemColorSelectList = Me.HairParam.HairColorList.Where(Function(a) If(a.IsSelect, a.IsSelect, False)).Select(Function(a) a.ValueRequest).ToList()
        userPresetData.HairPreset.ItemSimilarity = Me.HairParam.HairTypeSimilarity
        userPresetData.HairPreset.ItemColorSimilarity = Me.HairParam.HairColorSimilarity
        userPresetData.HairPreset.ExcludeColorSelect = IIf(Me.HairParam.IsExcluded, "yes", "no")

        'Upper
        userPresetData.UpperPreset.ItemSelectList = Me.UpperParam.UpperTypeList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest).ToList()
        ' Top colors are appended to the existing ItemColorSelectList instead of replacing it, so
        ' the list must be non-Nothing and any entries already in it are kept. True writes the
        ' plain value, False writes nothing, and Nothing writes the value plus "+similarColor".
        ' For example, red True, blue Nothing and green False give ["red", "blue+similarColor"].
        For Each ColorItem In Me.UpperParam.UpperColorList
            If ColorItem.IsSelect.HasValue Then
                If ColorItem.IsSelect Then
                    userPresetData.UpperPreset.ItemColorSelectList.Add(ColorItem.ValueRequest)
                End If
            End If

            If ColorItem.IsSelect Is Nothing Then
                userPresetData.UpperPreset.ItemColorSelectList.Add(String.Format("{0}{1}{2}", ColorItem.ValueRequest, "+", "similarColor"))
            End If
        Next
        userPresetData.UpperPreset.ItemSimilarity = Me.UpperParam.UpperTypeSimilarity
        userPresetData.UpperPreset.ItemColorSimilarity = Me.UpperParam.UpperColorSimilarity
        userPresetData.UpperPreset.ExcludeColorSelect = IIf(Me.UpperParam.IsExcluded, "yes", "no")
        userPresetData.UpperPreset.IncludeSimilarSelect = IIf(Me.UpperParam.IsIncludeSimilar, "yes", "no")

        'Lower
        userPresetData.LowerPreset.ItemSelectList = Me.LowerParam.LowerTypeList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest).ToList()
        ' Bottom colors follow the same three-way rule and the same append behaviour as the tops
        ' loop.
        For Each ColorItem In Me.LowerParam.LowerColorList
            If ColorItem.IsSelect.HasValue Then
                If ColorItem.IsSelect Then
                    userPresetData.LowerPreset.ItemColorSelectList.Add(ColorItem.ValueRequest)
                End If
            End If

            If ColorItem.IsSelect Is Nothing Then
                userPresetData.LowerPreset.ItemColorSelectList.Add(String.Format("{0}{1}{2}", ColorItem.ValueRequest, "+", "similarColor"))
            End If
        Next
        userPresetData.LowerPreset.ItemSimilarity = Me.LowerParam.LowerTypeSimilarity
        userPresetData.LowerPreset.ItemColorSimilarity = Me.LowerParam.LowerColorSimilarity
        userPresetData.LowerPreset.ExcludeColorSelect = IIf(Me.LowerParam.IsExcluded, "yes", "no")
        userPresetData.LowerPreset.IncludeSimilarSelect = IIf(Me.LowerParam.IsIncludeSimilar, "yes", "no")

        ' Glasses
        userPresetData.GlassesPreset.ItemSelectList = Me.GlassesParam.GlassesList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest).ToList()
        userPresetData.GlassesPreset.ItemSimilarity = Me.GlassesParam.Similarity

        ' Beard
        userPresetData.BeardPreset.ItemSelectList = Me.BeardParam.BeardList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest).ToList()
        userPresetData.BeardPreset.ItemSimilarity = Me.BeardParam.Similarity

        ' Mask
        userPresetData.FaceMaskPreset.ItemSelectList = Me.MaskParam.Masklist.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest).ToList()
        userPresetData.FaceMaskPreset.ItemSimilarity = Me.MaskParam.Similarity

        'dirctionSearch
        If DirectionSearchModel IsNot Nothing Then
            ' The direction selection is stored in PeoplePreset.ItemDirectionSelectList, which is
            ' where RestorePeopleFeaturePreset looks for it.
            userPresetData.PeoplePreset.ItemDirectionSelectList = DirectionSearchModel.SetDirectionParameter()
        End If
    End Sub

#End Region

#Region "load attribute thumbnail "

    ''' <summary>
    ''' Prefills the filter from attributes detected on a thumbnail. For each non-empty attribute,
    ''' it clears the matching list (type lists also get their "disable" icons) and selects the item
    ''' whose ValueRequest equals the value, ignoring case. It also records a HighScoreAttribute
    ''' with a fixed key; empty attributes leave that group untouched. ParseFeatureItemAttribute
    ''' then turns the recorded keys into display rows.
    ''' </summary>
    Public Sub ParseAttributeThumbnailItem(ByVal attributeItem As PeopleAttributeResponseItem)
        Try
            ' The order of additions matters. Each hair or garment type is added before its color,
            ' so the color can merge into the row the type created.
            Dim highScoreAttributes = New List(Of HighScoreAttribute)
            'gender
            If Not String.IsNullOrEmpty(attributeItem.Gender) Then
                For Each itemParam In GenderParam.GenderList
                    itemParam.IsSelect = False
                Next

                ' The list was cleared just above, so if no item matches the detected value, the
                ' group ends with nothing selected.
                UpdateFilterItemSearch(Me.GenderParam.GenderList.Cast(Of FeatureItem).ToList(), attributeItem.Gender)
                ' The key strings recorded here are the cases ParseFeatureItemAttribute switches
                ' on; a new key needs a matching case there, or it produces no row.
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "gender", .AttributeValue = attributeItem.Gender})
            End If

            'age
            If Not String.IsNullOrEmpty(attributeItem.Age) Then
                For Each itemParam In AgeParam.AgeList
                    itemParam.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.AgeParam.AgeList.Cast(Of FeatureItem).ToList(), attributeItem.Age)
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "age", .AttributeValue = attributeItem.Age})
            End If

            'hair style
            If Not String.IsNullOrEmpty(attributeItem.HairStyle) Then
                For Each itemParam In HairParam.HairTypeList
                    itemParam.IsSelect = False
                    itemParam.DisplayIcon = RecordingSearchViewModel.FeatureUtils.GetFeatureImage(itemParam.HairType, "disable")
                Next
                UpdateFilterItemSearch(Me.HairParam.HairTypeList.Cast(Of FeatureItem).ToList(), attributeItem.HairStyle)
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "hair_style", .AttributeValue = attributeItem.HairStyle})
            End If
            'hair color
            If Not String.IsNullOrEmpty(attributeItem.HairColor) Then
                For Each itemParam In HairParam.HairColorList
                    itemParam.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.HairParam.HairColorList.Cast(Of FeatureItem).ToList(), attributeItem.HairColor)
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "hair_color", .AttributeValue = attributeItem.HairColor})
            End If

            'upper type
            If Not String.IsNullOrEmpty(attributeItem.UpperGarment) Then
                For Each itemParam In UpperParam.UpperTypeList
                    itemParam.IsSelect = False
                    itemParam.DisplayIcon = RecordingSearchViewModel.FeatureUtils.GetFeatureImage(itemParam.UpperType, "disable")
                Next
                UpdateFilterItemSearch(Me.UpperParam.UpperTypeList.Cast(Of FeatureItem).ToList(), attributeItem.UpperGarment)
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "upper_garment", .AttributeValue = attributeItem.UpperGarment})
            End If
            'upper color
            If Not String.IsNullOrEmpty(attributeItem.UpperColor) Then
                For Each itemParam In UpperParam.UpperColorList
                    itemParam.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.UpperParam.UpperColorList.Cast(Of FeatureItem).ToList(), attributeItem.UpperColor)
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "upper_color", .AttributeValue = attributeItem.UpperColor})
            End If

            'lower type
            If Not String.IsNullOrEmpty(attributeItem.LowerGarment) Then
                For Each itemParam In LowerParam.LowerTypeList
                    itemParam.IsSelect = False
                    itemParam.DisplayIcon = RecordingSearchViewModel.FeatureUtils.GetFeatureImage(itemParam.LowerType, "disable")
                Next
                UpdateFilterItemSearch(Me.LowerParam.LowerTypeList.Cast(Of FeatureItem).ToList(), attributeItem.LowerGarment)
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "lower_garment", .AttributeValue = attributeItem.LowerGarment})
            End If
            'lower color
            If Not String.IsNullOrEmpty(attributeItem.LowerColor) Then
                For Each itemParam In LowerParam.LowerColorList
                    itemParam.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.LowerParam.LowerColorList.Cast(Of FeatureItem).ToList(), attributeItem.LowerColor)
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "lower_color", .AttributeValue = attributeItem.LowerColor})
            End If

            'sunglasses
            If Not String.IsNullOrEmpty(attributeItem.Sunglasses) Then
                For Each itemParam In GlassesParam.GlassesList
                    itemParam.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.GlassesParam.GlassesList.Cast(Of FeatureItem).ToList(), attributeItem.Sunglasses)
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "sunglasses", .AttributeValue = attributeItem.Sunglasses})
            End If

            'face mask
            If Not String.IsNullOrEmpty(attributeItem.FaceMask) Then
                For Each itemParam In MaskParam.Masklist
                    itemParam.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.MaskParam.Masklist.Cast(Of FeatureItem).ToList(), attributeItem.FaceMask)
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "face_mask", .AttributeValue = attributeItem.FaceMask})
            End If

            'beard
            If Not String.IsNullOrEmpty(attributeItem.Beard) Then
                For Each itemParam In BeardParam.BeardList
                    itemParam.IsSelect = False
                Next
                UpdateFilterItemSearch(Me.BeardParam.BeardList.Cast(Of FeatureItem).ToList(), attributeItem.Beard)
                highScoreAttributes.Add(New HighScoreAttribute() With {.AttributeItem = "beard", .AttributeValue = attributeItem.Beard})
            End If

            'setAttributes
            ParseFeatureItemAttribute(highScoreAttributes)

        Catch ex As Exception
            Call Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the recorded attributes into PeopleAttributes rows. Each key picks a resource title.
    ''' Style and color keys of one group share a title, so CreateNewFeatureItemAttribute merges
    ''' them into one row and returns Nothing for the second key, which keeps that row from being
    ''' added twice.
    ''' </summary>
    Private Sub ParseFeatureItemAttribute(ByVal attributes As List(Of HighScoreAttribute))
        'add highscore attribute
        'setdetail attributes
        Try
            Me.IsHasPeopleAttribute = True
            ' The collection must exist before CreateNewFeatureItemAttribute runs, because that
            ' method searches _PeopleAttributes directly. Rows already present are kept, and new
            ' rows are appended after them.
            If Me.PeopleAttributes Is Nothing Then Me.PeopleAttributes = New ObservableCollection(Of AttributeItem)
            ' A Nothing list still leaves an existing collection and IsHasPeopleAttribute True.
            If attributes Is Nothing Then Return

            Dim itemAttribute As AttributeItem = Nothing
            For Each highScoreItem In attributes
                Select Case highScoreItem.AttributeItem
                    Case "gender"
                        itemAttribute = CreateNewFeatureItemAttribute(highScoreItem, My.Resources.Resources.DisplayTextGender)
                    Case "age"
                        itemAttribute = CreateNewFeatureItemAttribute(highScoreItem, My.Resources.Resources.DisplayTextAge)
                    Case "hair_style", "hair_color"
                        itemAttribute = CreateNewFeatureItemAttribute(highScoreItem, My.Resources.Resources.DisplayTextHair)
                    Case "upper_garment", "upper_color"
                        itemAttribute = CreateNewFeatureItemAttribute(highScoreItem, My.Resources.Resources.DisplayTextTops)
                    Case "lower_garment", "lower_color"
                        itemAttribute = CreateNewFeatureItemAttribute(highScoreItem, My.Resources.Resources.FeatureBottoms)
                    Case "sunglasses"
                        itemAttribute = CreateNewFeatureItemAttribute(highScoreItem, My.Resources.Resources.DisplayTextSungGlasses)
                    Case "beard"
                        itemAttribute = CreateNewFeatureItemAttribute(highScoreItem, My.Resources.Resources.DisplayTextBeard)
                    Case "face_mask"
                        itemAttribute = CreateNewFeatureItemAttribute(highScoreItem, My.Resources.Resources.DisplayTextMask)
                End Select

                If itemAttribute IsNot Nothing Then
                    PeopleAttributes.Add(itemAttribute)
                End If
            Next

            ' The flag is reported from the whole collection, so rows left from an earlier call
            ' also keep it True.
            If (PeopleAttributes Is Nothing) OrElse (PeopleAttributes.Count = 0) Then
                IsHasPeopleAttribute = False
            End If
        Catch ex As Exception
            Call Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Builds or updates one attribute row for a group title. A new row gets the title "{title}:"
    ''' and its type key, plus translated text and the raw value for non-color keys; color keys add
    ''' a swatch. If a row whose title contains featureTitle already exists, it can still receive a
    ''' swatch, but Nothing is returned. For example, hair_style "short-hair" creates and returns
    ''' the "Hair:" row, then hair_color "brown" finds it, adds a SaddleBrown swatch and returns
    ''' Nothing.
    ''' </summary>
    Private Function CreateNewFeatureItemAttribute(ByVal highScore As HighScoreAttribute, ByVal featureTitle As String) As AttributeItem
        Dim attributeItem As AttributeItem = Nothing
        Try
            Dim isBreakItemEvent As Boolean = True
            ' The lookup matches the stored "Title:" text with Contains, which finds the row
            ' created earlier for the same featureTitle.
            attributeItem = _PeopleAttributes.FirstOrDefault(Function(a) a.FeatureItemTitle.Contains(featureTitle))

            If attributeItem Is Nothing Then
                attributeItem = New AttributeItem With {
                .FeatureItemTitle = String.Format("{0}:", featureTitle)
                }
                ' add new feature item
                attributeItem.FeatureItemColor = Nothing
                attributeItem.FeatureItemType = highScore.AttributeItem
                ' Color keys get no FeatureItemText here, so a row created by a color alone shows
                ' only its swatch.
                If Not highScore.AttributeItem.Equals("hair_color") AndAlso Not highScore.AttributeItem.Equals("upper_color") AndAlso Not highScore.AttributeItem.Equals("lower_color") Then
                    attributeItem.FeatureItemText = GetFeatureTextMultiLanguage(highScore.AttributeValue)
                    attributeItem.FeatureItemTypeValueRequest = highScore.AttributeValue
                End If

                isBreakItemEvent = False
            End If

            If (attributeItem IsNot Nothing) Then
                ' A swatch is added only when the row has none yet, so a second color for the same
                ' row is ignored.
                If attributeItem.FeatureItemColor Is Nothing OrElse attributeItem.FeatureItemColor.Content Is Nothing Then
                    Select Case highScore.AttributeItem
                        Case "hair_color", "upper_color", "lower_color"
                            Dim featureColorValue = highScore.AttributeValue
                            ' Four color names are remapped to other named colors before
                            ' conversion: brown to SaddleBrown, purple to DarkViolet, pink to
                            ' HotPink and red to OrangeRed. Any other value goes to BrushConverter
                            ' unchanged and must be a color it accepts; otherwise ConvertFrom
                            ' throws, and the catch below returns Nothing.
                            Select Case highScore.AttributeValue
                                Case Constants.ColorValue.brown.ToString
                                    featureColorValue = System.Drawing.Color.SaddleBrown.Name
                                Case Constants.ColorValue.purple.ToString
                                    featureColorValue = System.Drawing.Color.DarkViolet.Name
                                Case Constants.ColorValue.pink.ToString
                                    featureColorValue = System.Drawing.Color.HotPink.Name
                                Case Constants.ColorValue.red.ToString
                                    featureColorValue = System.Drawing.Color.OrangeRed.Name
                            End Select
                            ' set control color
                            Dim dataTemplate = New System.Windows.Controls.WrapPanel With {.Orientation = System.Windows.Controls.Orientation.Horizontal}
                            ' The swatch is a ColorSelection inside a horizontal WrapPanel, hosted
                            ' in a ContentControl created on first use. These are WPF elements, so
                            ' this runs on the UI thread. FeatureItemColorValueRequest keeps the
                            ' original, unmapped value.
                            Dim item = New ColorSelection With {.BG = New System.Windows.Media.BrushConverter().ConvertFrom(featureColorValue)}
                            dataTemplate.Children.Add(item)

                            If attributeItem.FeatureItemColor Is Nothing Then
                                attributeItem.FeatureItemColor = New System.Windows.Controls.ContentControl()
                            End If
                            attributeItem.FeatureItemColor.Content = dataTemplate
                            attributeItem.FeatureItemColorValueRequest = highScore.AttributeValue
                    End Select
                End If
            End If

            ' Only a row created in this call is returned; an existing row, updated or not, yields
            ' Nothing so the caller skips adding it.
            If isBreakItemEvent Then
                attributeItem = Nothing
            End If
        Catch ex As Exception
            Call Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            attributeItem = Nothing
        End Try

        Return attributeItem
    End Function

    ''' <summary>
    ''' Maps a detected value to display text by lowercase comparison. For example, "Long-Hair"
    ''' matches "long-hair" and returns DisplayTextLongHair, and the gender cases compare against
    ''' the lowercased enum names. An unmatched value is returned unchanged, and a Nothing value
    ''' throws on ToLower.
    ''' </summary>
    Private Function GetFeatureTextMultiLanguage(ByVal value As String) As String
        Dim result As String = value
        Select Case value.ToLower()
            Case Constants.GenderValue.Male.ToString().ToLower()
                result = My.Resources.Resources.Male
            Case Constants.GenderValue.Female.ToString().ToLower()
                result = My.Resources.Resources.Female
            Case "long-hair".ToLower()
                result = My.Resources.Resources.DisplayTextLongHair
            Case "short-hair".ToLower()
                result = My.Resources.Resources.DisplayTextShortHair
            Case "hat".ToLower()
                result = My.Resources.Resources.DisplayTextNoHair
            Case "long-sleeves".ToLower()
                result = My.Resources.Resources.DisplayTextLongSleeves
            Case "short-sleeves".ToLower()
                result = My.Resources.Resources.DisplayTextShortShirt
            Case "long".ToLower()
                result = My.Resources.Resources.DisplayTextLongPants
            Case "short".ToLower()
                result = My.Resources.Resources.DisplayTextShortPants
            Case "yes".ToLower()
                result = My.Resources.Resources.DisplayTextYes
            Case "none".ToLower()
                result = My.Resources.Resources.DisplayTextNone
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Selects the first item whose ValueRequest equals attributeValue, ignoring case via ToLower
    ''' on both sides. Other items are not touched, so callers clear the list first; with no match,
    ''' nothing is selected.
    ''' </summary>
    Private Sub UpdateFilterItemSearch(ByVal lstFeatureItem As List(Of FeatureItem), ByVal attributeValue As String)
        Dim itemSet = lstFeatureItem.FirstOrDefault(Function(a) a.ValueRequest.ToLower().Equals(attributeValue.ToLower()))
        If itemSet IsNot Nothing Then
            itemSet.IsSelect = True
        End If
    End Sub

#End Region

#Region "Set search parameter region"
    ''' <summary>
    ''' Declared without a return type, so it returns Object. CInt rounds to the nearest integer
    ''' with ties to even before Get3StepSimilarityText is called, so 1.5 and 2.5 both become 2.
    ''' </summary>
    Private Function SetSimilarityValueRequest(ByVal similarityValue As Double)
        Return Utilities.Get3StepSimilarityText(CInt(similarityValue))
    End Function
    ''' <summary>
    ''' Fills request.SectionPeople from the current selection. A group's values and similarity are
    ''' written only when at least one item is selected, so unselected groups leave whatever the
    ''' request already held. Values are lowercased, and type lists send HairType, UpperType or
    ''' LowerType instead of ValueRequest. Direction, FaceRecognition and DayNight are written
    ''' independently of the groups.
    ''' </summary>
    Public Sub SetParameterSearchRequest(ByRef request As ThumbnailSearchRequest)
        'People search
        'Gender
        Dim itemGender As List(Of String) = Me.GenderParam.GenderList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest.ToLower()).ToList()
        ' Where and ToList never return Nothing, so only the Count test decides whether the group
        ' is sent.
        If (itemGender IsNot Nothing) AndAlso (itemGender.Count > 0) Then
            request.SectionPeople.Gender = itemGender
            request.SectionPeople.GenderSimilarity = Me.SetSimilarityValueRequest(Me.GenderParam.Similarity)
        End If

        'Age
        Dim itemAge As List(Of String) = Me.AgeParam.AgeList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest.ToLower()).ToList()
        If (itemAge IsNot Nothing) AndAlso (itemAge.Count > 0) Then
            request.SectionPeople.Age = itemAge
            request.SectionPeople.AgeSimilarity = Me.SetSimilarityValueRequest(Me.AgeParam.Similarity)
        End If
        ' Hair
        Dim ListHairTypeValueRequest As List(Of String) = Me.HairParam.HairTypeList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.HairType.ToLower()).ToList()
        If (ListHairTypeValueRequest IsNot Nothing) AndAlso (ListHairTypeValueRequest.Count > 0) Then
            request.SectionPeople.HairStyle = ListHairTypeValueRequest
            request.SectionPeople.HairStyleSimilarity = Me.SetSimilarityValueRequest(Me.HairParam.HairTypeSimilarity)
        End If
        Dim ListHairColorValueRequest As List(Of String) = Me.HairParam.HairColorList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest.ToLower()).ToList()
        If (ListHairColorValueRequest IsNot Nothing) AndAlso (ListHairColorValueRequest.Count > 0) Then
            request.SectionPeople.HairColor = ListHairColorValueRequest
            request.SectionPeople.HairColorSimilarity = Me.SetSimilarityValueRequest(Me.HairParam.HairColorSimilarity)
            ' The exclude flag travels only with a color selection; with no hair color selected,
            ' IsExcluded is not sent.
            request.SectionPeople.ExcludeHairColorSelect = Utilities.GetYesNoText(Me.HairParam.IsExcluded)
        End If

        ' Upper 
        Dim ListUpperTypeValueRequest As List(Of String) = Me.UpperParam.UpperTypeList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.UpperType.ToLower()).ToList()
        If (ListUpperTypeValueRequest IsNot Nothing) AndAlso (ListUpperTypeValueRequest.Count > 0) Then
            request.SectionPeople.UpperGarment = ListUpperTypeValueRequest
            request.SectionPeople.UpperGarmentSimilarity = Me.SetSimilarityValueRequest(Me.UpperParam.UpperTypeSimilarity)
        End If
        ' The top-color filter keeps items with IsSelect True and also those with IsSelect
        ' Nothing, the similar-color state; only False is left out. For example, red True, blue
        ' Nothing and green False send ["red", "blue"].
        Dim ListUpperColorValueRequest As List(Of String) = Me.UpperParam.UpperColorList.Where(Function(a) If(a.IsSelect.HasValue, If(a.IsSelect.HasValue, a.IsSelect, False), True)).Select(Function(a) a.ValueRequest.ToLower()).ToList()
        If (ListUpperColorValueRequest IsNot Nothing) AndAlso (ListUpperColorValueRequest.Count > 0) Then
            request.SectionPeople.UpperColor = ListUpperColorValueRequest
            request.SectionPeople.UpperColorSimilarity = Me.SetSimilarityValueRequest(Me.UpperParam.UpperColorSimilarity)
            request.SectionPeople.ExcludeUpperColorSelect = Utilities.GetYesNoText(Me.UpperParam.IsExcluded)
        End If

        'Bottom
        Dim ListLowerTypeValueRequest As List(Of String) = Me.LowerParam.LowerTypeList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.LowerType.ToLower()).ToList()
        If (ListLowerTypeValueRequest IsNot Nothing) AndAlso (ListLowerTypeValueRequest.Count > 0) Then
            request.SectionPeople.LowerGarment = ListLowerTypeValueRequest
            request.SectionPeople.LowerGarmentSimilarity = Me.SetSimilarityValueRequest(Me.LowerParam.LowerTypeSimilarity)
        End If
        ' Bottom colors use the same True-or-Nothing rule as top colors.
        Dim ListLowerColorValueRequest As List(Of String) = Me.LowerParam.LowerColorList.Where(Function(a) If(a.IsSelect.HasValue, If(a.IsSelect.HasValue, a.IsSelect, False), True)).Select(Function(a) a.ValueRequest.ToLower()).ToList()
        If (ListLowerColorValueRequest IsNot Nothing) AndAlso (ListLowerColorValueRequest.Count > 0) Then
            request.SectionPeople.LowerColor = ListLowerColorValueRequest
            request.SectionPeople.LowerColorSimilarity = Me.SetSimilarityValueRequest(Me.LowerParam.LowerColorSimilarity)
            request.SectionPeople.ExcludeLowerColorSelect = Utilities.GetYesNoText(Me.LowerParam.IsExcluded)
        End If

        'Glasses 
        Dim ListGlassesValueRequest As List(Of String) = Me.GlassesParam.GlassesList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest.ToLower()).ToList()
        If (ListGlassesValueRequest IsNot Nothing) AndAlso (ListGlassesValueRequest.Count > 0) Then
            request.SectionPeople.Sunglasses = ListGlassesValueRequest
            request.SectionPeople.SunglassesSimilarity = Me.SetSimilarityValueRequest(Me.GlassesParam.Similarity)
        End If

        'Beard
        Dim ListBeardValueRequest As List(Of String) = Me.BeardParam.BeardList.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest.ToLower()).ToList()
        If (ListBeardValueRequest IsNot Nothing) AndAlso (ListBeardValueRequest.Count > 0) Then
            request.SectionPeople.Bread = ListBeardValueRequest
            request.SectionPeople.BeardSimilarity = Me.SetSimilarityValueRequest(Me.BeardParam.Similarity)
        End If

        'Mask
        Dim ListMaskValueRequest As List(Of String) = Me.MaskParam.Masklist.Where(Function(a) a.IsSelect.Value).Select(Function(a) a.ValueRequest.ToLower()).ToList()
        If (ListMaskValueRequest IsNot Nothing) AndAlso (ListMaskValueRequest.Count > 0) Then
            request.SectionPeople.FaceMask = ListMaskValueRequest
            request.SectionPeople.FaceMaskSimilarity = Me.SetSimilarityValueRequest(Me.MaskParam.Similarity)
        End If

        'dirctionSearch
        If DirectionSearchModel IsNot Nothing Then
            ' Direction is assigned whenever the model exists, even if no direction is selected.
            request.SectionPeople.Direction = DirectionSearchModel.SetDirectionParameter()
        End If

        ' FaceRecognition is only ever set to "yes"; when the flag is off, the field keeps
        ' whatever the request already had.
        If Me.PeopleFeatureParam.IsWithRecognizableFace Then
            request.SectionPeople.FaceRecognition = "yes"
        End If

        Me.IsRecognizableFace = Me.PeopleFeatureParam.IsWithRecognizableFace
        ' DayNight is always written: IsColorImageOnly True sends the monochrome value, and False
        ' sends the color value.
        If Me.PeopleFeatureParam.IsColorImageOnly Then
            request.SectionPeople.DayNight = Constants.ColorImageOnlyParameter.monochrome.ToString()
        Else
            request.SectionPeople.DayNight = Constants.ColorImageOnlyParameter.color.ToString()
        End If
    End Sub
#End Region

#Region "ReSet Data "
    ''' <summary>
    ''' Direction chips are unchecked through DirectionSearchModel, which owns their state; once the
    ''' model has been released, this does nothing.
    ''' </summary>
    Public Sub ClearDirectionItemSelected(ByVal itemSelected As FilterDataItem)
        'set Check DirectionView SelectedNumber
        If DirectionSearchModel IsNot Nothing Then
            DirectionSearchModel.UncheckedDirectionItem(itemSelected)
        End If
    End Sub
    ''' <summary>
    ''' Unselects the parameter item behind a removed chip by comparing the chip's ValueText with
    ''' ValueRequest, case-sensitively. An empty ValueText clears nothing, and only the parameter
    ''' items are changed here.
    ''' </summary>
    Public Sub ClearFeatureItemSelected(ByVal itemSelected As FilterDataItem)
        Select Case itemSelected.Category
            Case Constants.FeatureCategory.Gender
                For Each itemGender In GenderParam.GenderList
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemGender.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemGender.IsSelect = False
                    End If
                Next
            Case Constants.FeatureCategory.Age
                For Each itemAge In AgeParam.AgeList
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemAge.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemAge.IsSelect = False
                    End If
                Next
            ' Hair chips for types and colors share the Hair category, so both lists are searched;
            ' a value present in both lists is cleared in both.
            Case Constants.FeatureCategory.Hair
                For Each itemHairType In HairParam.HairTypeList
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemHairType.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemHairType.IsSelect = False
                    End If
                Next
                For Each itemHairColor In HairParam.HairColorList
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemHairColor.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemHairColor.IsSelect = False
                    End If
                Next
            Case Constants.FeatureCategory.Top
                For Each itemUpperType In UpperParam.UpperTypeList
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemUpperType.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemUpperType.IsSelect = False
                    End If
                Next
                For Each itemUpperColor In UpperParam.UpperColorList
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemUpperColor.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemUpperColor.IsSelect = False
                    End If
                Next

                ' After a top color is removed, CurrentTagUpper moves to the first color still
                ' selected; if none remains, it keeps its previous value.
                Dim upperColorItem = UpperParam.UpperColorList.Where(Function(a) If(a.IsSelect.HasValue, a.IsSelect, False)).FirstOrDefault()
                If upperColorItem IsNot Nothing Then
                    Utilities.CurrentTagUpper = upperColorItem.DisplayStr
                End If
            Case Constants.FeatureCategory.Bottom
                For Each itemLowerType In LowerParam.LowerTypeList
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemLowerType.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemLowerType.IsSelect = False
                    End If
                Next
                For Each itemLowerColor In LowerParam.LowerColorList
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemLowerColor.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemLowerColor.IsSelect = False
                    End If
                Next

                ' Same rule for bottoms: CurrentTagLower follows the first remaining selected
                ' color and is left unchanged when none is selected.
                Dim lowerColorItem = LowerParam.LowerColorList.Where(Function(a) If(a.IsSelect.HasValue, a.IsSelect, False)).FirstOrDefault()
                If lowerColorItem IsNot Nothing Then
                    Utilities.CurrentTagLower = lowerColorItem.DisplayStr
                End If
            Case Constants.FeatureCategory.Sunglasses
                For Each itemGlass In GlassesParam.GlassesList
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemGlass.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemGlass.IsSelect = False
                    End If
                Next
            Case Constants.FeatureCategory.Beard
                For Each itemBeardCode In BeardParam.BeardList
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemBeardCode.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemBeardCode.IsSelect = False
                    End If

                Next
            Case Constants.FeatureCategory.FaceMask
                For Each itemMaskCode In MaskParam.Masklist
                    If Not (String.IsNullOrEmpty(itemSelected.ValueText)) AndAlso (itemMaskCode.ValueRequest.Equals(itemSelected.ValueText)) Then
                        itemMaskCode.IsSelect = False
                    End If
                Next
            ' The two PeopleFeature chips are told apart by their resource DisplayText, matching
            ' how AddPeopleFeatureItems created them.
            Case Constants.FeatureCategory.PeopleFeature
                If (itemSelected.DisplayText.Equals(My.Resources.Resources.DisplayTextRecognizableFaceOnly)) Then
                    Me.PeopleFeatureParam.IsWithRecognizableFace = False
                End If
                If (itemSelected.DisplayText.Equals(My.Resources.Resources.DisplayTextWithBlackWhiteImageOnly)) Then
                    Me.PeopleFeatureParam.IsColorImageOnly = False
                End If
            Case Else
                ' do nothing
        End Select
    End Sub
    ''' <summary>
    ''' Drops the reference image: the default thumbnail goes back, PeopleAttributes becomes an
    ''' empty collection with IsHasPeopleAttribute True, and PeopleFeatureParam.Similarity is set to
    ''' 0. Feature selections made from the image are not cleared.
    ''' </summary>
    Public Sub ClearImageWatchlist()
        If Me.RelationThumbnailParam IsNot Nothing AndAlso Me.RelationThumbnailParam.RelationThumbnailItem1 IsNot Nothing Then
            Me.RelationThumbnailParam.RelationThumbnailItem1.RelationThumbnaiItem = BaseViewModel.BitmapToImageSource(My.Resources.Resources.PeopleSearch)
        End If
        Me.PeopleAttributes = New ObservableCollection(Of AttributeItem)
        Me.IsHasPeopleAttribute = True
        If Me.PeopleFeatureParam IsNot Nothing Then
            Me.PeopleFeatureParam.Similarity = 0
        End If
    End Sub
#End Region

#Region "dispose region"
    ''' <summary>
    ''' Disposes and clears every parameter object, the direction model and each chip. The
    ''' assignments go through the property setters, so most of them raise PropertyChanged with the
    ''' new value Nothing. It must run after RemoveHandlerPeopleSearch.
    ''' </summary>
    Private Sub ReleaseMemoryObject()
        If Me.PeopleFeatureParam IsNot Nothing Then
            Me.PeopleFeatureParam.Dispose()
            Me.PeopleFeatureParam = Nothing
        End If

        If Me.GenderParam IsNot Nothing Then
            Me.GenderParam.Dispose()
            Me.GenderParam = Nothing
        End If

        If Me.AgeParam IsNot Nothing Then
            Me.AgeParam.Dispose()
            Me.AgeParam = Nothing
        End If

        If Me.HairParam IsNot Nothing Then
            Me.HairParam.Dispose()
            Me.HairParam = Nothing
        End If

        If Me.UpperParam IsNot Nothing Then
            Me.UpperParam.Dispose()
            Me.UpperParam = Nothing
        End If

        If Me.LowerParam IsNot Nothing Then
            Me.LowerParam.Dispose()
            Me.LowerParam = Nothing
        End If

        If Me.GlassesParam IsNot Nothing Then
            Me.GlassesParam.Dispose()
            Me.GlassesParam = Nothing
        End If

        If Me.BeardParam IsNot Nothing Then
            Me.BeardParam.Dispose()
            Me.BeardParam = Nothing
        End If

        If Me.MaskParam IsNot Nothing Then
            Me.MaskParam.Dispose()
            Me.MaskParam = Nothing
        End If

        If DirectionSearchModel IsNot Nothing Then
            DirectionSearchModel.Dispose()
            DirectionSearchModel = Nothing
        End If

        ' Each chip, including the direction chips appended by DirectionSearchModel, is disposed
        ' before the list is cleared and released.
        If PeopleFeatureItemList IsNot Nothing Then
            For Each item In PeopleFeatureItemList
                item.Dispose()
            Next
            PeopleFeatureItemList.Clear()
            PeopleFeatureItemList = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Unhook, then release, then let the base class finish. Reversing the first two steps would
    ''' leave the fields Nothing, and the null checks in RemoveHandlerPeopleSearch would skip every
    ''' unsubscription.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Call RemoveHandlerPeopleSearch()
        Call ReleaseMemoryObject()
        Call MyBase.Dispose(disposing)
    End Sub
#End Region

    ''' <summary>
    ''' Async Sub, so the caller cannot await it or observe its exceptions; they are caught and
    ''' logged here. It clears PeopleAttributes before the request so the old rows disappear at
    ''' once, asks RequestAPI for the people attributes of the whole-body image, and hands the
    ''' single result to ParseAttributeThumbnailItem.
    ''' </summary>
    Public Async Sub SetAttributeThumbnailItem(ByVal relationThumbnailItem As PeopleRelationThumbnailItem)
        Try
            Dim attributeRequest As New ThumbnailAttributeRequest()
            ' The request type is "people", with offsets fixed at "0" and width and height taken
            ' from the whole-body box; the upper-body box is sent as all zeros.
            attributeRequest.RequestType = "people"
            attributeRequest.Base64Image = relationThumbnailItem.Base64RelationThumbnaiItem
            attributeRequest.CoordinateX = CStr(0)
            attributeRequest.CoordinateY = CStr(0)
            attributeRequest.Width = relationThumbnailItem.Wholebody1Width
            attributeRequest.Height = relationThumbnailItem.Wholebody1Height
            attributeRequest.Upperbody1CoordinateX = CStr(0)
            attributeRequest.Upperbody1CoordinateY = CStr(0)
            attributeRequest.Upperbody1Width = CStr(0)
            attributeRequest.Upperbody1Height = CStr(0)
            Me.PeopleAttributes = New ObservableCollection(Of AttributeItem)
            Dim attributeResults = New System.Collections.Concurrent.ConcurrentBag(Of PeopleAttributeResponseItem)
            ' Await resumes on the captured synchronization context, and the swatches built
            ' afterwards are WPF elements, so this method is meant to be started from the UI
            ' thread.
            Dim attributeResult As PeopleAttributeResponseItem = Await RequestAPI.GetInstance().GetPeopleAttributeThumbnail(attributeRequest)
            attributeResults.Add(attributeResult)
            ' The bag always holds exactly one entry here, even when the API returns Nothing. A
            ' Nothing result reaches ParseAttributeThumbnailItem, whose own handler logs the
            ' exception raised when its fields are read.
            If attributeResults IsNot Nothing AndAlso attributeResults.Count > 0 Then
                ParseAttributeThumbnailItem(attributeResults.ToList().FirstOrDefault())
            End If
        Catch ex As Exception
            Call Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
End Class
