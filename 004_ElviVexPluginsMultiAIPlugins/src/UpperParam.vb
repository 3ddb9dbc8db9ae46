' Keeps the upper-garment part of a people feature filter: a two-item sleeve style list and an
' eleven-item color list, each item calling back into this object when its selection changes. On a
' summary change, ItemSummarySelectionChanged rebuilds FilterDataItemList from the selected
' styles, the picked colors, the similar colors and the exclusion flag, then passes it to the base
' class. WatchlistItemSelectionChanged instead reports only the first selected style and color
' values. Color items use a three-state IsSelect: True when picked, False when not, and Nothing
' when pulled in as a similar color. The shared Utilities.CurrentTagUpper holds the anchor color
' across calls, and Dispose unwires every item before releasing it.
Imports Newtonsoft.Json
Imports System.Drawing
Imports ElviVex.Plugins.FaceMatching.Common

''' <summary>
''' Handlers are attached only when the constructor builds the lists. Assigning new collections
''' through UpperTypeList or UpperColorList wires none of their items to this class.
''' </summary>
Public Class UpperParam : Inherits FeatureParam
    Private _UpperTypeList As ObjectModel.ObservableCollection(Of UpperTypeItem)
    Private _UpperColorList As ObjectModel.ObservableCollection(Of UpperColorItem)
    ''' <summary>
    ''' Both similarity values start at 1. This class only stores them and raises change
    ''' notifications; no method here reads them.
    ''' </summary>
    Private _UpperTypeSimilary As Double = 1
    Private _UpperColorSimilarity As Double = 1
    ''' <summary>
    ''' Cleared and refilled on every ItemSummarySelectionChanged call, then handed to the base
    ''' class. It has no JsonIgnore, so Newtonsoft.Json serializes it together with the two
    ''' similarity values.
    ''' </summary>
    Private _FilterDataItemList As List(Of FilterDataItem)
    ''' <summary>
    ''' Newtonsoft.Json skips both item lists. Their fixed contents are rebuilt by the constructor
    ''' instead of being restored from JSON.
    ''' </summary>
    <JsonIgnore>
    Public Property UpperTypeList As ObjectModel.ObservableCollection(Of UpperTypeItem)
        Get
            Return _UpperTypeList
        End Get
        Set(value As ObjectModel.ObservableCollection(Of UpperTypeItem))
            _UpperTypeList = value
            OnPropertyChanged("UpperTypeList")
        End Set
    End Property
    <JsonIgnore>
    Public Property UpperColorList As ObjectModel.ObservableCollection(Of UpperColorItem)
        Get
            Return _UpperColorList
        End Get
        Set(value As ObjectModel.ObservableCollection(Of UpperColorItem))
            _UpperColorList = value
            OnPropertyChanged("UpperColorList")
        End Set
    End Property
    Public Property UpperTypeSimilarity As Double
        Get
            Return _UpperTypeSimilary
        End Get
        Set(value As Double)
            _UpperTypeSimilary = value
            OnPropertyChanged("UpperTypeSimilarity")
        End Set
    End Property
    Public Property UpperColorSimilarity As Double
        Get
            Return _UpperColorSimilarity
        End Get
        Set(value As Double)
            _UpperColorSimilarity = value
            OnPropertyChanged("UpperColorSimilarity")
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other properties, this setter raises no change notification.
    ''' </summary>
    Public Property FilterDataItemList As List(Of FilterDataItem)
        Get
            Return _FilterDataItemList
        End Get
        Set(value As List(Of FilterDataItem))
            _FilterDataItemList = value
        End Set
    End Property
    ''' <summary>
    ''' Builds and wires both item lists, then makes sure FilterDataItemList exists.
    ''' ItemSummarySelectionChanged clears that list without checking it for Nothing.
    ''' </summary>
    Public Sub New()
        GetUpperTypeList()
        GetUpperColorList()
        If FilterDataItemList Is Nothing Then
            FilterDataItemList = New List(Of FilterDataItem)()
        End If

    End Sub
    ''' <summary>
    ''' Creates the sleeve style list only if the field is still empty, so an existing list is kept
    ''' and only rewired. Items start unselected with the "disable" icon. Each item is tagged as a
    ''' Style and has its three selection events wired here. Exceptions are logged under this
    ''' method's name and are not rethrown.
    ''' </summary>
    Private Sub GetUpperTypeList()
        Try
            If _UpperTypeList Is Nothing Then
                _UpperTypeList = New ObjectModel.ObservableCollection(Of UpperTypeItem) From {
                        New UpperTypeItem() With {.IsSelect = False, .UpperType = "short-sleeves", .DisplayStr = My.Resources.DisplayTextShortShirt, .ValueRequest = "short-sleeves", .DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage("short-sleeves", "disable"), .ToolTipText = My.Resources.DisplayTextShortShirtTooltip},
                        New UpperTypeItem() With {.IsSelect = False, .UpperType = "long-sleeves", .DisplayStr = My.Resources.DisplayTextLongShirt, .ValueRequest = "long-sleeves", .DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage("long-sleeves", "disable"), .ToolTipText = My.Resources.DisplayTextLongShirtTooltip}
                   }
            End If
            For Each item As UpperTypeItem In _UpperTypeList
                item.ItemType = Constants.FeatureItemType.Style
                ' The three events route to the summary rebuild, to the watchlist toggle in
                ' SelectionOnlyItem, and to the watchlist value report.
                AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Undoes the constructor's wiring. For each item it detaches the same three handlers, then
    ''' disposes the item. It then clears the collection and sets the property to Nothing, which
    ''' raises PropertyChanged. Each list is handled on its own, so a missing style list does not
    ''' stop the color list from being released.
    ''' </summary>
    Private Sub RemoveHandlerUpperParam()
        If UpperTypeList IsNot Nothing Then
            For Each item As UpperTypeItem In UpperTypeList
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                item.Dispose()
            Next
            UpperTypeList.Clear()
            UpperTypeList = Nothing
        End If
        If UpperColorList IsNot Nothing Then
            For Each item As UpperColorItem In UpperColorList
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                item.Dispose()
            Next
            UpperColorList.Clear()
            UpperColorList = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Same pattern as the style list, for the eleven colors. UpperColor holds a System.Drawing
    ''' color name, for example SaddleBrown for brown and OrangeRed for red. ValueRequest holds the
    ''' Constants.ColorValue member name, which is the value used in filter entries and similarity
    ''' lookups. Each item is tagged as a Color.
    ''' </summary>
    Private Sub GetUpperColorList()
        Try
            If _UpperColorList Is Nothing Then
                _UpperColorList = New ObjectModel.ObservableCollection(Of UpperColorItem) From {
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.Black.Name, .DisplayStr = My.Resources.DisplayTextBlackColorName, .ValueRequest = Constants.ColorValue.black.ToString, .ToolTipText = My.Resources.DisplayTextBlackColorName},
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.Gray.Name, .DisplayStr = My.Resources.DisplayTextGrayColorName, .ValueRequest = Constants.ColorValue.gray.ToString, .ToolTipText = My.Resources.DisplayTextGrayColorName},
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.White.Name, .DisplayStr = My.Resources.DisplayTextWhiteColorName, .ValueRequest = Constants.ColorValue.white.ToString, .ToolTipText = My.Resources.DisplayTextWhiteColorName},
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.SaddleBrown.Name, .DisplayStr = My.Resources.DisplayTextBrownColorName, .ValueRequest = Constants.ColorValue.brown.ToString, .ToolTipText = My.Resources.DisplayTextBrownColorName},
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.Orange.Name, .DisplayStr = My.Resources.DisplayTextOrangeColorName, .ValueRequest = Constants.ColorValue.orange.ToString, .ToolTipText = My.Resources.DisplayTextOrangeColorName},
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.Yellow.Name, .DisplayStr = My.Resources.DisplayTextYellowColorName, .ValueRequest = Constants.ColorValue.yellow.ToString, .ToolTipText = My.Resources.DisplayTextYellowColorName},
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.Green.Name, .DisplayStr = My.Resources.DisplayTextGreenColorName, .ValueRequest = Constants.ColorValue.green.ToString, .ToolTipText = My.Resources.DisplayTextGreenColorName},
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.Blue.Name, .DisplayStr = My.Resources.DisplayTextBlueColorName, .ValueRequest = Constants.ColorValue.blue.ToString, .ToolTipText = My.Resources.DisplayTextBlueColorName},
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.DarkViolet.Name, .DisplayStr = My.Resources.DisplayTextPurpleColorName, .ValueRequest = Constants.ColorValue.purple.ToString, .ToolTipText = My.Resources.DisplayTextPurpleColorName},
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.HotPink.Name, .DisplayStr = My.Resources.DisplayTextPinkColorName, .ValueRequest = Constants.ColorValue.pink.ToString, .ToolTipText = My.Resources.DisplayTextPinkColorName},
                        New UpperColorItem() With {.IsSelect = False, .UpperColor = Color.OrangeRed.Name, .DisplayStr = My.Resources.DisplayTextRedColorName, .ValueRequest = Constants.ColorValue.red.ToString, .ToolTipText = My.Resources.DisplayTextRedColorName}
                }
            End If
            For Each item As UpperColorItem In _UpperColorList
                item.ItemType = Constants.FeatureItemType.Color
                AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the filter from scratch on each call. Style entries are added first, then colors,
    ''' then the optional exclusion entry, then a placeholder if the list is still empty. The
    ''' similar-color pass comes last and may remove, add or reset entries and rewrite the colors'
    ''' IsSelect. The finished list, with every entry in the Top category, goes to the base class.
    ''' </summary>
    Public Overrides Sub ItemSummarySelectionChanged()
        ' Selected styles get their normal icon, requested with no state argument. Unselected
        ' styles get the "disable" variant, which keeps the icons in step with IsSelect.
        If _UpperTypeList IsNot Nothing Then
            For Each it As UpperTypeItem In _UpperTypeList
                If it.IsSelect Then
                    it.DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage(it.UpperType, String.Empty)
                Else
                    it.DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage(it.UpperType, "disable")
                End If
            Next
        End If
        FilterDataItemList.Clear()
        If _UpperTypeList IsNot Nothing AndAlso _UpperTypeList.Where(Function(a) a.IsSelect.Value).Any Then
            For Each item As UpperTypeItem In _UpperTypeList
                If item.IsSelect Then
                    FilterDataItemList.Add(New FilterDataItem With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest, .Category = Constants.FeatureCategory.Top})
                End If
            Next
        End If

        ' True when at least one color is explicitly picked. A Nothing value counts as not picked.
        Dim isExistsChecked As Boolean = UpperColorList.Any(Function(a) If(a.IsSelect.HasValue, a.IsSelect, False))
        For Each item As UpperColorItem In _UpperColorList
            If If(item.IsSelect, False) Then
                ' Fills the item's ListUpperSimilarColors before the entry is added, so the
                ' similar-color pass below can read it when this item is the anchor.
                GetSimmilarityColors(item)
                FilterDataItemList.Add(New FilterDataItem With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest, .Category = Constants.FeatureCategory.Top})
            ElseIf isExistsChecked Then
                If item.IsSelect Is Nothing Then
                    FilterDataItemList.Add(New FilterDataItem With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest, .Category = Constants.FeatureCategory.Top, .IncludeSimilarColor = True})
                End If
            End If
        Next
        ' The exclude entry carries the value "yes". It is added only when exclusion is on and
        ' similar colors are off.
        If IsExcluded AndAlso Not IsIncludeSimilar Then
            FilterDataItemList.Add(New FilterDataItem With {.DisplayText = My.Resources.ExcludeSelectedColor, .ValueText = "yes", .Category = Constants.FeatureCategory.Top})
        End If
        ' With nothing selected and no exclusion, a single Top entry with an empty value is passed
        ' on instead of an empty list.
        If FilterDataItemList.Count = 0 Then
            FilterDataItemList.Add(New FilterDataItem With {.ValueText = String.Empty, .Category = Constants.FeatureCategory.Top})
        End If
        Dim itUpper As UpperColorItem = Nothing
        ' Utilities.IsResetColor is set to True while the branches below rewrite the colors'
        ' IsSelect values, and back to False when they finish.
        If IsIncludeSimilar Then
            Utilities.IsResetColor = True
            If UpperColorList.Where(Function(a) If(a.IsSelect, False)).Count > 0 Then
                ' The anchor is sticky: it is seeded from the first picked color only when it is
                ' empty. Example: gray is picked first, so the anchor becomes gray's display text.
                ' If blue is then picked too, the loop below deselects blue and removes its entry.
                If String.IsNullOrEmpty(Utilities.CurrentTagUpper) Then
                    Utilities.CurrentTagUpper = UpperColorList.FirstOrDefault(Function(a) If(a.IsSelect, False)).DisplayStr
                End If

                For Each it As UpperColorItem In UpperColorList
                    ' The anchor is matched by display string, not by ValueRequest.
                    If Not it.DisplayStr.Equals(Utilities.CurrentTagUpper) Then
                        Dim itemRemove As FilterDataItem = FilterDataItemList.FirstOrDefault(Function(a) a.DisplayText.Equals(it.DisplayStr))
                        If itemRemove IsNot Nothing Then
                            FilterDataItemList.Remove(itemRemove)
                        End If
                        ' Every non-anchor color loses its entry and both selection flags,
                        ' including colors that were only similar. The similar colors are re-added
                        ' below from the anchor's list.
                        it.IsSelect = False
                        it.IsSelectSimilarColor = False
                    Else
                        ' Re-adds the anchor entry if this call did not add it, for example when
                        ' the anchor text came from an earlier call and that color is no longer
                        ' picked.
                        itUpper = it
                        If Not FilterDataItemList.Any(Function(a) String.Equals(a.DisplayText, it.DisplayStr)) Then
                            FilterDataItemList.Add(New FilterDataItem With {.DisplayText = it.DisplayStr, .ValueText = it.ValueRequest, .Category = Constants.FeatureCategory.Top})
                        End If
                    End If
                Next
                ' Similar colors come from the anchor's ListUpperSimilarColors, which
                ' GetSimmilarityColors fills when the anchor is picked. Example with gray as the
                ' anchor: black, white and blue get IsSelect Nothing and IsSelectSimilarColor
                ' True, and each gets an entry with IncludeSimilarColor True.
                If itUpper IsNot Nothing AndAlso itUpper.ListUpperSimilarColors IsNot Nothing AndAlso itUpper.ListUpperSimilarColors.Count > 0 Then
                    For Each it As String In itUpper.ListUpperSimilarColors
                        For Each col As UpperColorItem In UpperColorList
                            If col.ValueRequest.Equals(it) Then
                                ' Nothing is the third IsSelect state, marking a color that is
                                ' included only by similarity. The earlier loop recognizes this
                                ' state on the next call.
                                col.IsSelect = Nothing
                                col.IsSelectSimilarColor = True
                                FilterDataItemList.Add(New FilterDataItem With {.DisplayText = col.DisplayStr, .ValueText = col.ValueRequest, .Category = Constants.FeatureCategory.Top, .IncludeSimilarColor = True})
                            End If

                        Next
                    Next
                End If
            Else
                ' No color is explicitly picked, so every color still in the similar state goes
                ' back to unselected.
                For Each it As UpperColorItem In UpperColorList
                    If If(it.IsSelect, Nothing) Is Nothing Then
                        it.IsSelect = False
                        it.IsSelectSimilarColor = False
                    End If
                Next
            End If
            Utilities.IsResetColor = False
        Else
            ' With similar colors off, each color in the Nothing state is reset to unselected, and
            ' the first entry with its display text is taken out of the list.
            Utilities.IsResetColor = True
            For Each it As UpperColorItem In UpperColorList
                If If(it.IsSelect, Nothing) Is Nothing Then
                    it.IsSelect = False
                    it.IsSelectSimilarColor = False
                    If FilterDataItemList IsNot Nothing AndAlso FilterDataItemList.Count > 0 Then
                        Dim itemRemove As FilterDataItem = FilterDataItemList.FirstOrDefault(Function(a) a.DisplayText.Equals(it.DisplayStr))
                        FilterDataItemList.Remove(itemRemove)
                    End If
                End If
            Next
            Utilities.IsResetColor = False
        End If
        ' The similar-color checkbox stays enabled only while fewer than two colors are explicitly
        ' picked. Picking black and white, for instance, gives a count of 2 and disables it.
        If UpperColorList.Where(Function(a) If(a.IsSelect, False)).ToList.Count < 2 Then
            IsEnabledCheckboxSimilar = True
        Else
            IsEnabledCheckboxSimilar = False
        End If
        ' Hands over the finished list. The same list object is cleared and refilled on the next
        ' call.
        MyBase.DataItemSelectionChanged(FilterDataItemList)
    End Sub
    ''' <summary>
    ''' Watchlist mode reports single values instead of a filter list. These are the ValueRequest of
    ''' the first selected style and of the first picked color, or empty strings when none is
    ''' selected, plus "yes" or "no" for exclusion. The base class then handles the change.
    ''' </summary>
    Public Overrides Sub WatchlistItemSelectionChanged()
        ItemChanged = String.Empty
        ItemColorChanged = String.Empty
        Dim itemChange As UpperTypeItem = UpperTypeList.FirstOrDefault(Function(a) a.IsSelect)
        If itemChange IsNot Nothing Then
            ItemChanged = itemChange.ValueRequest
        End If
        Dim colorItemChange As UpperColorItem = UpperColorList.FirstOrDefault(Function(a) If(a.IsSelect, False))
        If colorItemChange IsNot Nothing Then
            ItemColorChanged = colorItemChange.ValueRequest
        End If
        ColorExcludedValue = "no"
        If IsExcluded Then
            ColorExcludedValue = "yes"
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub

    ''' <summary>
    ''' Handles the items' "other item" event and acts only for the people watchlist control; other
    ''' control types ignore the event. It finds the first item of the given kind whose IsSelect is
    ''' True and flips it. IsFlagNotRaiseChange is set just before the flip and cleared right after.
    ''' </summary>
    Private Sub SelectionOnlyItem(featureItemType As Constants.FeatureItemType)
        If ItemControlType = Constants.ControlParmeterType.PeopleWatchlist Then
            Select Case featureItemType
                Case Constants.FeatureItemType.Style
                    Dim item As UpperTypeItem = UpperTypeList.FirstOrDefault(Function(a) If(a.IsSelect, Nothing))
                    If item IsNot Nothing Then
                        item.IsFlagNotRaiseChange = True
                        ' Not applied to a True value gives False, so the previously selected item
                        ' is cleared.
                        item.IsSelect = Not item.IsSelect
                        item.IsFlagNotRaiseChange = False
                    End If
                Case Constants.FeatureItemType.Color
                    Dim item As UpperColorItem = UpperColorList.FirstOrDefault(Function(a) If(a.IsSelect, False))
                    If item IsNot Nothing Then
                        item.IsFlagNotRaiseChange = True
                        item.IsSelect = Not item.IsSelect
                        item.IsFlagNotRaiseChange = False
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Sets the color's ListUpperSimilarColors from a fixed table keyed by ValueRequest. Each of
    ''' the eleven color values has a branch, and any other value leaves the list unchanged. The
    ''' relation is not symmetric: green lists black, but black lists only gray.
    ''' </summary>
    Private Sub GetSimmilarityColors(ByVal upperColorItem As UpperColorItem)
        'White:Grey, Blue, Brown, Yellow, Orange
        'Brown: White, Orange, yellow
        'Grey: White, Black, Blue
        'Purple: Pink, Blue, Black
        'Orange: Brown, Red, Yellow
        'Pink: Red, Purple
        'Blue: green, black, purple
        'Yellow: Green, White, Brown, Orange
        'Green: Blue, Black, Yellow
        'Red: Orange, Pink
        If upperColorItem.ValueRequest = Constants.ColorValue.black.ToString Then
            ' Each branch replaces the whole list rather than appending to it, so picking the same
            ' color again yields the same neighbours.
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
                New String() {
                            Constants.ColorValue.gray.ToString
                            })
        ElseIf upperColorItem.ValueRequest = Constants.ColorValue.brown.ToString Then
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
               New String() {
                               Constants.ColorValue.white.ToString,
                               Constants.ColorValue.orange.ToString,
                               Constants.ColorValue.yellow.ToString
                           })
        ElseIf upperColorItem.ValueRequest = Constants.ColorValue.white.ToString Then
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
               New String() {
                               Constants.ColorValue.gray.ToString,
                               Constants.ColorValue.blue.ToString,
                                Constants.ColorValue.brown.ToString,
                               Constants.ColorValue.yellow.ToString,
                               Constants.ColorValue.orange.ToString
                           })

        ElseIf upperColorItem.ValueRequest = Constants.ColorValue.gray.ToString Then
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
              New String() {
                                Constants.ColorValue.black.ToString,
                                Constants.ColorValue.white.ToString,
                                Constants.ColorValue.blue.ToString
                            })
        ElseIf upperColorItem.ValueRequest = Constants.ColorValue.green.ToString Then
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
                 New String() {
                                Constants.ColorValue.blue.ToString,
                                Constants.ColorValue.black.ToString,
                                Constants.ColorValue.yellow.ToString
                            })
        ElseIf upperColorItem.ValueRequest = Constants.ColorValue.red.ToString Then
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
                  New String() {
                                Constants.ColorValue.pink.ToString,
                                Constants.ColorValue.orange.ToString
                            })
        ElseIf upperColorItem.ValueRequest = Constants.ColorValue.blue.ToString Then
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
                  New String() {
                                Constants.ColorValue.green.ToString,
                                Constants.ColorValue.black.ToString,
                                Constants.ColorValue.purple.ToString
                            })
        ElseIf upperColorItem.ValueRequest = Constants.ColorValue.yellow.ToString Then
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
                  New String() {
                                Constants.ColorValue.green.ToString,
                                Constants.ColorValue.white.ToString,
                                Constants.ColorValue.brown.ToString,
                                Constants.ColorValue.orange.ToString
                            })
        ElseIf upperColorItem.ValueRequest = Constants.ColorValue.orange.ToString Then
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
                  New String() {
                                Constants.ColorValue.red.ToString,
                                Constants.ColorValue.brown.ToString,
                                Constants.ColorValue.yellow.ToString
                            })
        ElseIf upperColorItem.ValueRequest = Constants.ColorValue.purple.ToString Then
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
                  New String() {
                               Constants.ColorValue.pink.ToString,
                                Constants.ColorValue.blue.ToString,
                                Constants.ColorValue.black.ToString
                            })
        ElseIf upperColorItem.ValueRequest = Constants.ColorValue.pink.ToString Then
            upperColorItem.ListUpperSimilarColors = New List(Of String)(
                  New String() {
                                Constants.ColorValue.red.ToString,
                                Constants.ColorValue.purple.ToString
                            })
        End If

    End Sub
    ''' <summary>
    ''' Disposal runs in order: first the item lists are unwired and disposed, then every filter
    ''' entry is disposed and the list dropped, and only then does the base class dispose. The
    ''' disposing flag is not checked here, so this cleanup runs whichever way Dispose is called.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandlerUpperParam()
        If FilterDataItemList IsNot Nothing Then
            For Each item As FilterDataItem In FilterDataItemList
                item.Dispose()
            Next
            FilterDataItemList.Clear()
            FilterDataItemList = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
