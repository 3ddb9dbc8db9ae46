' Holds the hair filter for a people search: two fixed sets of selectable items, hair types (long,
' short, hat) and hair colours (black, gray, white, brown, gold), whose selection is turned into a
' list of FilterDataItem entries. The constructor builds both sets and subscribes each item's
' three selection events to this class's handlers. ItemSummarySelectionChanged rebuilds the filter
' list and hands it to the base class. WatchlistItemSelectionChanged records the first selected
' values, and SelectionOnlyItem clears an earlier pick in watchlist mode. A colour's IsSelect is
' tri-state: True picked, False not picked, Nothing added only as a similar colour.
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Public Class HairParam
    Inherits FeatureParam
    ''' <summary>
    ''' Both backing lists are created once by GetHairTypeList and GetHairColorList, and are
    ''' replaced only through the setters or emptied by RemoveHandlerHairParam.
    ''' </summary>
    Private _HairTypeList As ObservableCollection(Of HairTypeItem)
    Private _HairColorList As ObservableCollection(Of HairColorItem)
    ''' <summary>
    ''' Both similarity values start at 1.0 and are set only through their properties.
    ''' </summary>
    Private _HairTypesimilarity As Double = 1.0
    Private _HairColorSimilarity As Double = 1.0
    ''' <summary>
    ''' Excluded from Newtonsoft.Json output because the constructor rebuilds the items, so
    ''' serialization carries the similarity values and filter entries but not these item objects.
    ''' </summary>
    <JsonIgnore>
    Public Property HairTypeList As ObservableCollection(Of HairTypeItem)
        Get
            Return _HairTypeList
        End Get
        Set(value As ObservableCollection(Of HairTypeItem))
            _HairTypeList = value
            ' The notification is raised for any assignment, including the Nothing assigned during
            ' disposal.
            OnPropertyChanged("HairTypeList")
        End Set
    End Property
    <JsonIgnore>
    Public Property HairColorList As ObservableCollection(Of HairColorItem)
        Get
            Return _HairColorList
        End Get
        Set(value As ObservableCollection(Of HairColorItem))
            _HairColorList = value
            OnPropertyChanged("HairColorList")
        End Set
    End Property

    Public Property HairTypeSimilarity As Double
        Get
            Return _HairTypesimilarity
        End Get
        Set(value As Double)
            _HairTypesimilarity = value
            OnPropertyChanged("HairTypeSimilarity")
        End Set
    End Property
    Public Property HairColorSimilarity As Double
        Get
            Return _HairColorSimilarity
        End Get
        Set(value As Double)
            _HairColorSimilarity = value
            OnPropertyChanged("HairColorSimilarity")
        End Set
    End Property
    ''' <summary>
    ''' Rebuilt from scratch by every ItemSummarySelectionChanged call; unlike the other properties,
    ''' its setter raises no change notification.
    ''' </summary>
    Private _FilterDataItemList As List(Of FilterDataItem)
    Public Property FilterDataItemList() As List(Of FilterDataItem)
        Get
            Return _FilterDataItemList
        End Get
        Set(ByVal value As List(Of FilterDataItem))
            _FilterDataItemList = value
        End Set
    End Property
    ''' <summary>
    ''' The type list is built before the colour list, and the filter list is made non-null so that
    ''' ItemSummarySelectionChanged can call Clear on it without a check.
    ''' </summary>
    Public Sub New()
        GetHairTypeList()
        GetHairColorList()
        If FilterDataItemList Is Nothing Then
            FilterDataItemList = New List(Of FilterDataItem)
        End If
    End Sub
    ''' <summary>
    ''' Builds the three hair-type items only if the field is still Nothing, then tags each as a
    ''' Style item and attaches the handlers.
    ''' </summary>
    Private Sub GetHairTypeList()
        Try

            If _HairTypeList Is Nothing Then
                ' Every type starts unselected and shows the "disable" icon variant;
                ' ItemSummarySelectionChanged swaps in the active icon once an item is selected.
                _HairTypeList = New ObservableCollection(Of HairTypeItem)({New HairTypeItem() With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextLongHair, .HairType = "long-hair", .ValueRequest = "long-hair", .DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage("long-hair", "disable"), .ToolTipText = My.Resources.DisplayTextLongHairTooltip},
                                                                         New HairTypeItem() With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextShortHair, .HairType = "short-hair", .ValueRequest = "short-hair", .DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage("short-hair", "disable"), .ToolTipText = My.Resources.DisplayTextShortHairTooltip},
                                                                         New HairTypeItem() With {.IsSelect = False, .DisplayStr = My.Resources.DisplayTextNoHair, .HairType = "hat", .ValueRequest = "hat", .DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage("hat", "disable"), .ToolTipText = My.Resources.DisplayTextHatTooltip}
                                                                        })
            End If
            ' Each pass adds the three handlers again, so running this twice on the same list
            ' would deliver every event twice.
            For Each item In _HairTypeList
                item.ItemType = FeatureItemType.Style
                AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
            Next
        Catch ex As Exception
            ' Failures are logged and swallowed, so construction continues and the list may be
            ' left Nothing.
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Detaches the same three handlers that GetHairTypeList and GetHairColorList attached, then
    ''' disposes and drops each item.
    ''' </summary>
    Private Sub RemoveHandlerHairParam()
        If HairTypeList IsNot Nothing Then
            For Each item In HairTypeList
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                ' Handlers are removed before Dispose so a disposed item can no longer call back
                ' into this object.
                item.Dispose()
            Next
            HairTypeList.Clear()
            HairTypeList = Nothing
        End If
        If HairColorList IsNot Nothing Then
            For Each item In HairColorList
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                item.Dispose()

            Next
            HairColorList.Clear()
            HairColorList = Nothing
        End If
    End Sub
    ''' <summary>
    ''' HairColor holds a System.Drawing colour name such as "SaddleBrown", while ValueRequest holds
    ''' the ColorValue name such as "brown"; the filter and the similarity table use ValueRequest.
    ''' </summary>
    Private Sub GetHairColorList()
        Try
            If _HairColorList Is Nothing Then
                _HairColorList = New ObservableCollection(Of HairColorItem)({New HairColorItem() With {.IsSelect = False, .HairColor = Color.Black.Name, .DisplayStr = My.Resources.DisplayTextBlackColorName, .ValueRequest = ColorValue.black.ToString, .ToolTipText = My.Resources.DisplayTextBlackColorName},
                                                                        New HairColorItem() With {.IsSelect = False, .HairColor = Color.Gray.Name, .DisplayStr = My.Resources.DisplayTextGrayColorName, .ValueRequest = ColorValue.gray.ToString, .ToolTipText = My.Resources.DisplayTextGrayColorName},
                                                                        New HairColorItem() With {.IsSelect = False, .HairColor = Color.White.Name, .DisplayStr = My.Resources.DisplayTextWhiteColorName, .ValueRequest = ColorValue.white.ToString, .ToolTipText = My.Resources.DisplayTextWhiteColorName},
                                                                        New HairColorItem() With {.IsSelect = False, .HairColor = Color.SaddleBrown.Name, .DisplayStr = My.Resources.DisplayTextBrownColorName, .ValueRequest = ColorValue.brown.ToString, .ToolTipText = My.Resources.DisplayTextBrownColorName},
                                                                         New HairColorItem() With {.IsSelect = False, .HairColor = Color.Gold.Name, .DisplayStr = My.Resources.DisplayTextGoldColorName, .ValueRequest = ColorValue.gold.ToString, .ToolTipText = My.Resources.DisplayTextGoldColorName}
                                                                       })
            End If
            For Each item In _HairColorList
                item.ItemType = FeatureItemType.Color
                AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
            Next

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes the whole filter from the current item states on every call. The order is:
    ''' refresh icons, list selected types, list selected and similar colours, add the exclude flag
    ''' or an empty placeholder, apply or undo similar-colour expansion, then pass the list to the
    ''' base class.
    ''' </summary>
    Public Overrides Sub ItemSummarySelectionChanged()
        If _HairTypeList IsNot Nothing Then
            For Each item In _HairTypeList
                ' An unset nullable IsSelect tests as False here, so such an item gets the
                ' "disable" icon.
                If item.IsSelect Then
                    item.DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage(item.HairType, String.Empty)
                Else
                    item.DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage(item.HairType, "disable")
                End If
            Next
        End If
        ' Clearing first means entries are never accumulated across calls; everything below
        ' re-adds what is still selected.
        FilterDataItemList.Clear()
        If _HairTypeList.Any(Function(a) a.IsSelect) Then
            For Each item In _HairTypeList
                If item.IsSelect Then
                    FilterDataItemList.Add(New FilterDataItem With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest, .Category = FeatureCategory.Hair})
                End If
            Next
        End If

        ' Each selected colour has its similarity list recomputed before its entry is added, so
        ' the IsIncludeSimilar step below sees current data.
        If _HairColorList.Any(Function(x) x.IsSelect IsNot Nothing AndAlso CBool(x.IsSelect)) Then
            For Each item In _HairColorList
                If item.IsSelect IsNot Nothing AndAlso CBool(item.IsSelect) Then
                    GetSimmilarityColors(item)
                    FilterDataItemList.Add(New FilterDataItem With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest, .Category = FeatureCategory.Hair})
                ElseIf item.IsSelect Is Nothing Then
                    FilterDataItemList.Add(New FilterDataItem With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest, .Category = FeatureCategory.Hair})
                End If
            Next

        End If
        If IsExcluded Then
            ' The exclusion flag is appended as its own entry with value "yes" rather than
            ' altering the colour entries.
            FilterDataItemList.Add(New FilterDataItem With {.DisplayText = My.Resources.ExcludeSelectedColor, .ValueText = "yes", .Category = FeatureCategory.Hair})
        End If
        ' With nothing selected and no exclusion, a single entry with an empty value and no
        ' display text is sent, so the base class always receives at least one item.
        If FilterDataItemList.Count = 0 Then
            FilterDataItemList.Add(New FilterDataItem With {.ValueText = String.Empty, .Category = FeatureCategory.Hair})
        End If
        ' Every colour named in a selected colour's similarity list that is currently False is
        ' changed to Nothing, flagged as a similar colour and added to the filter. A colour that
        ' is already Nothing fails the False test, so it is not added twice.
        If IsIncludeSimilar Then
            If HairColorList.Any(Function(x) x.IsSelect IsNot Nothing AndAlso CBool(x.IsSelect)) Then
                For Each item In HairColorList.Where(Function(x) x.IsSelect IsNot Nothing AndAlso CBool(x.IsSelect)).ToList
                    For Each itemColor In _HairColorList.Where(Function(x) item.ListHairSimilarColors.Contains(x.HairColor) AndAlso x.IsSelect IsNot Nothing AndAlso Not CBool(x.IsSelect)).ToList
                        itemColor.IsSelectSimilarColor = True
                        itemColor.IsSelect = Nothing
                        FilterDataItemList.Add(New FilterDataItem With {.DisplayText = itemColor.DisplayStr, .ValueText = itemColor.ValueRequest, .Category = FeatureCategory.Hair})
                    Next
                Next
            End If
        Else
            ' Turning similarity off reverts each flagged colour to unselected and removes its
            ' filter entry.
            If _HairColorList.Any(Function(a) a.IsSelectSimilarColor) Then
                For Each item In _HairColorList.Where(Function(x) x.IsSelectSimilarColor).ToList
                    item.IsSelect = False
                    item.IsSelectSimilarColor = False
                    ' The entry is located by display text; when none matches, FirstOrDefault
                    ' yields Nothing and List.Remove simply returns False.
                    Dim _itemDelete = FilterDataItemList.FirstOrDefault(Function(a) String.Equals(a.DisplayText, item.DisplayStr))
                    FilterDataItemList.Remove(_itemDelete)
                Next
            End If
        End If
        ' The base class receives the finished list only after all additions and removals are
        ' done.
        MyBase.DataItemSelectionChanged(FilterDataItemList)
    End Sub

    ''' <summary>
    ''' Records only the first selected type and the first selected colour as single values, with
    ''' the exclusion sent as the string "yes" or "no", before the base class continues. Both values
    ''' are reset to empty strings first, so no selection yields empty strings.
    ''' </summary>
    Public Overrides Sub WatchlistItemSelectionChanged()
        ItemChanged = String.Empty
        ItemColorChanged = String.Empty
        Dim _hairTypeItem = HairTypeList.FirstOrDefault(Function(a) CBool(a.IsSelect))
        If _hairTypeItem IsNot Nothing Then
            ItemChanged = _hairTypeItem.ValueRequest
        End If
        Dim _hairColorItem = HairColorList.FirstOrDefault(Function(a) a.IsSelect IsNot Nothing AndAlso CBool(a.IsSelect))
        If _hairColorItem IsNot Nothing Then
            ItemColorChanged = _hairColorItem.ValueRequest
        End If
        ColorExcludedValue = "no"
        If IsExcluded Then
            ColorExcludedValue = "yes"
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub

    ''' <summary>
    ''' Acts only when the control type is PeopleWatchlist. It finds the first selected item of the
    ''' given kind, Style or Color, and turns its IsSelect back to False.
    ''' </summary>
    Private Sub SelectionOnlyItem(ByVal featureItemType As Constants.FeatureItemType)
        Select Case ItemControlType
            Case ControlParmeterType.PeopleWatchlist
                Select Case featureItemType
                    Case FeatureItemType.Style
                        Dim _hairItem = HairTypeList.FirstOrDefault(Function(a) CBool(a.IsSelect))
                        If _hairItem IsNot Nothing Then
                            ' IsFlagNotRaiseChange is held True only while IsSelect is flipped and
                            ' is reset straight afterwards.
                            _hairItem.IsFlagNotRaiseChange = True
                            ' The found item passed the CBool test and so is True, which means
                            ' this line sets it to False; the Nothing branch keeps the value
                            ' unchanged.
                            _hairItem.IsSelect = If(_hairItem.IsSelect Is Nothing, Nothing, Not _hairItem.IsSelect)
                            _hairItem.IsFlagNotRaiseChange = False
                        End If
                    Case FeatureItemType.Color
                        Dim _hairColorItem = HairColorList.FirstOrDefault(Function(a) CBool(a.IsSelect))
                        If _hairColorItem IsNot Nothing Then
                            _hairColorItem.IsFlagNotRaiseChange = True
                            _hairColorItem.IsSelect = If(_hairColorItem.IsSelect Is Nothing, Nothing, Not _hairColorItem.IsSelect)
                            _hairColorItem.IsFlagNotRaiseChange = False
                        End If
                End Select
        End Select

    End Sub

    ''' <summary>
    ''' Sets the similar-colour names for one colour, keyed on its ValueRequest, and leaves the list
    ''' untouched when no branch matches. For example, brown gets white and gray, and gray gets
    ''' black, white and blue.
    ''' </summary>
    Private Sub GetSimmilarityColors(ByVal hairColorItem As HairColorItem)
        If hairColorItem.ValueRequest = ColorValue.black.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.gray.ToString})
        ElseIf hairColorItem.ValueRequest = ColorValue.brown.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.white.ToString, ColorValue.gray.ToString})
        ElseIf hairColorItem.ValueRequest = ColorValue.white.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.gray.ToString, ColorValue.blue.ToString, ColorValue.brown.ToString, ColorValue.yellow.ToString})
        ElseIf hairColorItem.ValueRequest = ColorValue.gray.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.black.ToString, ColorValue.white.ToString, ColorValue.blue.ToString})
        ElseIf hairColorItem.ValueRequest = ColorValue.green.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.blue.ToString, ColorValue.black.ToString, ColorValue.yellow.ToString})
        ElseIf hairColorItem.ValueRequest = ColorValue.red.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.pink.ToString})
        ElseIf hairColorItem.ValueRequest = ColorValue.blue.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.green.ToString, ColorValue.black.ToString, ColorValue.purple.ToString})
        ElseIf hairColorItem.ValueRequest = ColorValue.yellow.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.green.ToString, ColorValue.white.ToString, ColorValue.brown.ToString})
        ElseIf hairColorItem.ValueRequest = ColorValue.purple.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.pink.ToString, ColorValue.blue.ToString, ColorValue.black.ToString})
        ElseIf hairColorItem.ValueRequest = ColorValue.orange.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.pink.ToString})
        ElseIf hairColorItem.ValueRequest = ColorValue.pink.ToString Then
            hairColorItem.ListHairSimilarColors = New List(Of String)({ColorValue.orange.ToString, ColorValue.purple.ToString, ColorValue.red.ToString})
        End If
    End Sub
    ''' <summary>
    ''' Teardown runs in a fixed order: handlers are detached and items disposed first, then the
    ''' filter entries are disposed and dropped, and the base class is disposed last.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandlerHairParam()
        If _FilterDataItemList IsNot Nothing Then
            For Each item In _FilterDataItemList
                item.Dispose()
            Next
            _FilterDataItemList.Clear()
            _FilterDataItemList = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
