' Holds the bottom-clothing filter choices for a people-feature search: a fixed catalog of two
' pant lengths and eleven colors, turned into FilterDataItem entries of category Bottom. The
' constructor builds both catalogs and wires each item's three selection events back to this
' class. After that, each item change flows into ItemSummarySelectionChanged, which rebuilds
' FilterDataItemList from scratch and hands it to the base class, or into
' WatchlistItemSelectionChanged for the watchlist form. Colors use a three-state selection: True
' is chosen, False is not, and Nothing marks a color pulled in as similar to the chosen one. The
' rebuild reads and writes the shared Utilities.IsResetColor and Utilities.CurrentTagLower values,
' and Dispose unhooks the handlers before releasing the items.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports Newtonsoft.Json

Public Class LowerParam
    Inherits FeatureParam

    ''' <summary>
    ''' Catalog of pant lengths, marked JsonIgnore so it is not written to JSON; it is rebuilt by
    ''' the constructor rather than restored from saved data.
    ''' </summary>
    Private _LowerTypeList As ObservableCollection(Of LowerTypeItem)
    <JsonIgnore>
    Public Property LowerTypeList As ObservableCollection(Of LowerTypeItem)
        Get
            Return _LowerTypeList
        End Get
        Set(ByVal value As ObservableCollection(Of LowerTypeItem))
            _LowerTypeList = value
            OnPropertyChanged("LowerTypeList")
        End Set
    End Property

    ''' <summary>
    ''' Catalog of selectable colors, also excluded from JSON and rebuilt by the constructor.
    ''' </summary>
    Private _LowerColorList As ObservableCollection(Of LowerColorItem)
    <JsonIgnore>
    Public Property LowerColorList As ObservableCollection(Of LowerColorItem)
        Get
            Return _LowerColorList
        End Get
        Set(ByVal value As ObservableCollection(Of LowerColorItem))
            _LowerColorList = value
            OnPropertyChanged("LowerColorList")
        End Set
    End Property

    ''' <summary>
    ''' Similarity thresholds start at 1.0 and, unlike the two catalogs, carry no JsonIgnore
    ''' attribute.
    ''' </summary>
    Private _LowerTypeSimilarity As Double = 1.0
    Public Property LowerTypeSimilarity As Double
        Get
            Return _LowerTypeSimilarity
        End Get
        Set(ByVal value As Double)
            _LowerTypeSimilarity = value
            OnPropertyChanged("LowerTypeSimilarity")
        End Set
    End Property

    Private _LowerColorSimilarity As Double = 1.0
    Public Property LowerColorSimilarity As Double
        Get
            Return _LowerColorSimilarity
        End Get
        Set(ByVal value As Double)
            _LowerColorSimilarity = value
            OnPropertyChanged("LowerColorSimilarity")
        End Set
    End Property

    ''' <summary>
    ''' Output of ItemSummarySelectionChanged: the Bottom-category entries passed to the base class.
    ''' This setter raises no PropertyChanged, unlike the others.
    ''' </summary>
    Private _FilterDataItemList As List(Of FilterDataItem)
    Public Property FilterDataItemList As List(Of FilterDataItem)
        Get
            Return _FilterDataItemList
        End Get
        Set(ByVal value As List(Of FilterDataItem))
            _FilterDataItemList = value
        End Set
    End Property

    ''' <summary>
    ''' Catalogs must exist before any item event can fire, because every handler walks both lists.
    ''' </summary>
    Sub New()
        Me.GetLowerTypeList()
        Me.GetLowerColorList()
        ' Creating the list here lets ItemSummarySelectionChanged call Clear on it without a null
        ' check.
        If FilterDataItemList Is Nothing Then
            FilterDataItemList = New List(Of FilterDataItem)
        End If
    End Sub

    ''' <summary>
    ''' Builds the pant-length items only when the field is still Nothing, then tags each one as a
    ''' Style item and subscribes to its events. Subscription runs on every call, so calling this
    ''' twice would attach each handler twice; the constructor calls it once.
    ''' </summary>
    Private Sub GetLowerTypeList()
        Try
            ' Every type starts unselected with the "disable" icon variant;
            ' ItemSummarySelectionChanged swaps icons as selections change.
            If Me._LowerTypeList Is Nothing Then
                Me._LowerTypeList = New ObservableCollection(Of LowerTypeItem)(
                    {New LowerTypeItem With {
                         .IsSelect = False,
                         .LowerType = "long",
                         .DisplayStr = My.Resources.DisplayTextLongPants,
                         .ValueRequest = "long",
                         .DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage("long", "disable"),
                         .ToolTipText = My.Resources.DisplayTextLongPantsTooltip
                     },
                    New LowerTypeItem With {
                         .IsSelect = False,
                         .LowerType = "short",
                         .DisplayStr = My.Resources.DisplayTextShortPants,
                         .ValueRequest = "short",
                         .DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage("short", "disable"),
                         .ToolTipText = My.Resources.DisplayTextShortPantsTooltip
                     }
                    })
            End If
            ' The Style tag is what SelectionOnlyItem receives back to know which catalog raised
            ' the event.
            For Each LowerTypeItem As LowerTypeItem In Me._LowerTypeList
                LowerTypeItem.ItemType = Constants.FeatureItemType.Style
                AddHandler LowerTypeItem.OnHandleItemSelectionChanged, AddressOf Me.ItemSummarySelectionChanged
                AddHandler LowerTypeItem.OnHandleOtherItemSelectionChanged, AddressOf Me.SelectionOnlyItem
                AddHandler LowerTypeItem.OnHandleWatchlistItemSelectionChanged, AddressOf Me.WatchlistItemSelectionChanged
            Next
        Catch ex As Exception
            ' Failures are logged under this method's name and swallowed, so construction
            ' continues, possibly with the list only partly wired.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes exactly the three subscriptions made in GetLowerTypeList and GetLowerColorList, then
    ''' disposes each item. Handlers must be removed before the lists are dropped, or the items
    ''' would keep calling into a disposed parameter object.
    ''' </summary>
    Private Sub RemoveHandlerLowerParam()
        'Remove handler Type
        If Me.LowerTypeList IsNot Nothing Then
            For Each LowerTypeItem As LowerTypeItem In Me.LowerTypeList
                RemoveHandler LowerTypeItem.OnHandleItemSelectionChanged, AddressOf Me.ItemSummarySelectionChanged
                RemoveHandler LowerTypeItem.OnHandleOtherItemSelectionChanged, AddressOf Me.SelectionOnlyItem
                RemoveHandler LowerTypeItem.OnHandleWatchlistItemSelectionChanged, AddressOf Me.WatchlistItemSelectionChanged
                LowerTypeItem.Dispose()
            Next
            ' Clearing and then setting the property to Nothing goes through the setter, so
            ' PropertyChanged is raised for bound views.
            Me.LowerTypeList.Clear()
            Me.LowerTypeList = Nothing
        End If
        'Remove handler Color
        If Me.LowerColorList IsNot Nothing Then
            For Each LowerColorItem As LowerColorItem In Me.LowerColorList
                RemoveHandler LowerColorItem.OnHandleItemSelectionChanged, AddressOf Me.ItemSummarySelectionChanged
                RemoveHandler LowerColorItem.OnHandleOtherItemSelectionChanged, AddressOf Me.SelectionOnlyItem
                RemoveHandler LowerColorItem.OnHandleWatchlistItemSelectionChanged, AddressOf Me.WatchlistItemSelectionChanged
                LowerColorItem.Dispose()
            Next
            Me.LowerColorList.Clear()
            Me.LowerColorList = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds the eleven color items when the field is Nothing and wires them the same way as the
    ''' types, tagged as Color items.
    ''' </summary>
    Private Sub GetLowerColorList()
        Try
            If Me._LowerColorList Is Nothing Then
                ' Each item carries a System.Drawing known color name in LowerColor for display,
                ' and the Constants.ColorValue name in ValueRequest. GetSimmilarityColors and the
                ' filter entries match on ValueRequest. For example, the brown entry shows
                ' SaddleBrown but sends "brown".
                Me._LowerColorList = New ObservableCollection(Of LowerColorItem)(
                    {
                        New LowerColorItem With {
                             .IsSelect = False,
                             .LowerColor = Color.Black.Name,
                             .DisplayStr = My.Resources.DisplayTextBlackColorName,
                             .ValueRequest = Constants.ColorValue.black.ToString(),
                             .ToolTipText = My.Resources.DisplayTextBlackColorName
                        },
                         New LowerColorItem With {
                             .IsSelect = False,
                             .LowerColor = Color.Gray.Name,
                             .DisplayStr = My.Resources.DisplayTextGrayColorName,
                             .ValueRequest = Constants.ColorValue.gray.ToString(),
                             .ToolTipText = My.Resources.DisplayTextGrayColorName
                        },
                    New LowerColorItem With {
                         .IsSelect = False,
                         .LowerColor = Color.White.Name,
                         .DisplayStr = My.Resources.DisplayTextWhiteColorName,
                         .ValueRequest = Constants.ColorValue.white.ToString(),
                         .ToolTipText = My.Resources.DisplayTextWhiteColorName
                     },
                    New LowerColorItem With {
                         .IsSelect = False,
                         .LowerColor = Color.SaddleBrown.Name,
                         .DisplayStr = My.Resources.DisplayTextBrownColorName,
                         .ValueRequest = Constants.ColorValue.brown.ToString(),
                         .ToolTipText = My.Resources.DisplayTextBrownColorName
                    },
                    New LowerColorItem With {
                         .IsSelect = False,
                         .LowerColor = Color.Orange.Name,
                         .DisplayStr = My.Resources.DisplayTextOrangeColorName,
                         .ValueRequest = Constants.ColorValue.orange.ToString(),
                         .ToolTipText = My.Resources.DisplayTextOrangeColorName
                    },
                    New LowerColorItem With {
                         .IsSelect = False,
                         .LowerColor = Color.Yellow.Name,
                         .DisplayStr = My.Resources.DisplayTextYellowColorName,
                         .ValueRequest = Constants.ColorValue.yellow.ToString(),
                         .ToolTipText = My.Resources.DisplayTextYellowColorName
                    },
                    New LowerColorItem With {
                         .IsSelect = False,
                         .LowerColor = Color.Green.Name,
                         .DisplayStr = My.Resources.DisplayTextGreenColorName,
                         .ValueRequest = Constants.ColorValue.green.ToString(),
                         .ToolTipText = My.Resources.DisplayTextGreenColorName
                    },
                    New LowerColorItem With {
                         .IsSelect = False,
                         .LowerColor = Color.Blue.Name,
                         .DisplayStr = My.Resources.DisplayTextBlueColorName,
                         .ValueRequest = Constants.ColorValue.blue.ToString(),
                         .ToolTipText = My.Resources.DisplayTextBlueColorName
                    },
                    New LowerColorItem With {
                         .IsSelect = False,
                         .LowerColor = Color.DarkViolet.Name,
                         .DisplayStr = My.Resources.DisplayTextPurpleColorName,
                         .ValueRequest = Constants.ColorValue.purple.ToString(),
                         .ToolTipText = My.Resources.DisplayTextPurpleColorName
                    },
                    New LowerColorItem With {
                         .IsSelect = False,
                         .LowerColor = Color.HotPink.Name,
                         .DisplayStr = My.Resources.DisplayTextPinkColorName,
                         .ValueRequest = Constants.ColorValue.pink.ToString(),
                         .ToolTipText = My.Resources.DisplayTextPinkColorName
                    },
                    New LowerColorItem With {
                         .IsSelect = False,
                         .LowerColor = Color.OrangeRed.Name,
                         .DisplayStr = My.Resources.DisplayTextRedColorName,
                         .ValueRequest = Constants.ColorValue.red.ToString(),
                         .ToolTipText = My.Resources.DisplayTextRedColorName
                    }
                    })
            End If
            ' The Color tag routes SelectionOnlyItem to the color branch.
            For Each LowerColorItem As LowerColorItem In Me._LowerColorList
                LowerColorItem.ItemType = Constants.FeatureItemType.Color
                AddHandler LowerColorItem.OnHandleItemSelectionChanged, AddressOf Me.ItemSummarySelectionChanged
                AddHandler LowerColorItem.OnHandleOtherItemSelectionChanged, AddressOf Me.SelectionOnlyItem
                AddHandler LowerColorItem.OnHandleWatchlistItemSelectionChanged, AddressOf Me.WatchlistItemSelectionChanged
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole filter from the current item states on every change. The order is: type
    ''' icons, selected types, selected and similar colors, the exclusion entry, an empty
    ''' placeholder, and then the similar-color pass, which may remove and re-add color entries. The
    ''' order matters because the similar-color pass edits entries added earlier.
    ''' </summary>
    Public Overrides Sub ItemSummarySelectionChanged()
        If Me._LowerTypeList IsNot Nothing Then
            For Each lowerType As LowerTypeItem In Me._LowerTypeList
                If lowerType.IsSelect Then
                    ' A selected type gets the enabled icon variant (empty suffix); unselected
                    ' types keep "disable".
                    lowerType.DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage(lowerType.LowerType, String.Empty)
                Else
                    lowerType.DisplayIcon = PeopleFeatureUtils.GetInstance().GetFeatureImage(lowerType.LowerType, "disable")
                End If
            Next
        End If
        ' The list is cleared rather than replaced, so any reference held since the last call sees
        ' the new contents.
        Me.FilterDataItemList.Clear()

        If Me._LowerTypeList IsNot Nothing Then
            ' A Nothing selection counts as unselected in every If(..., False) test here.
            If Me._LowerTypeList.Where(Function(a) If(a.IsSelect, False)).Any() Then
                For Each bottomTypeItem As LowerTypeItem In Me._LowerTypeList
                    If bottomTypeItem.IsSelect Then
                        Me.FilterDataItemList.Add(New FilterDataItem() With {.DisplayText = bottomTypeItem.DisplayStr, .ValueText = bottomTypeItem.ValueRequest, .Category = Constants.FeatureCategory.Bottom})
                    End If
                Next
            End If
        End If

        ' Computed once up front, so the loop below can add similar-color entries (IsSelect
        ' Nothing) only when at least one color is truly selected.
        Dim isHasSelectColor = Me.LowerColorList.Any(Function(a) If(a.IsSelect, False))
        If Me._LowerColorList IsNot Nothing Then
            If Me._LowerColorList.Where(Function(a) If(a.IsSelect, False)).Any() Then
                For Each bottomColorItem As LowerColorItem In Me._LowerColorList
                    If bottomColorItem.IsSelect Then
                        ' Refreshes the selected color's similar list before the similar-color
                        ' pass below reads ListLowerSimilarColors.
                        GetSimmilarityColors(bottomColorItem)
                        Me.FilterDataItemList.Add(New FilterDataItem() With {.DisplayText = bottomColorItem.DisplayStr, .ValueText = bottomColorItem.ValueRequest, .Category = Constants.FeatureCategory.Bottom})
                    Else
                        ' Colors left in the Nothing state from an earlier round are kept as
                        ' IncludeSimilarColor entries here. The similar-color pass below may then
                        ' remove and re-add them.
                        If isHasSelectColor AndAlso bottomColorItem.IsSelect Is Nothing Then
                            Me.FilterDataItemList.Add(New FilterDataItem() With {.DisplayText = bottomColorItem.DisplayStr, .ValueText = bottomColorItem.ValueRequest, .Category = Constants.FeatureCategory.Bottom, .IncludeSimilarColor = True})
                        End If
                    End If
                Next
            End If
        End If

        ' The exclusion entry is added only when similar colors are off; its ValueText "yes"
        ' mirrors ColorExcludedValue in WatchlistItemSelectionChanged.
        If Me.IsExcluded AndAlso Not Me.IsIncludeSimilar Then
            Me.FilterDataItemList.Add(New FilterDataItem() With {.DisplayText = My.Resources.ExcludeSelectedColor, .ValueText = "yes", .Category = Constants.FeatureCategory.Bottom})
        End If

        ' Guarantees the base class always receives at least one Bottom entry; the placeholder
        ' carries an empty ValueText and no DisplayText.
        If Me.FilterDataItemList.Count = 0 Then
            Me.FilterDataItemList.Add(New FilterDataItem() With {.ValueText = String.Empty, .Category = Constants.FeatureCategory.Bottom})
        End If

        Dim lowerColor As LowerColorItem = Nothing
        ' IsResetColor stays True while the code below rewrites item selection states, and is set
        ' back to False after both branches.
        If Me.IsIncludeSimilar Then
            Utilities.IsResetColor = True
            If Me.LowerColorList.Where(Function(a) If(a.IsSelect, False)).Count > 0 Then
                ' The first selected color becomes the anchor only when no anchor is stored yet; a
                ' stored anchor survives later calls. Every other color is deselected, leaving one
                ' true selection in similar mode.
                If String.IsNullOrEmpty(Utilities.CurrentTagLower) Then Utilities.CurrentTagLower = Me.LowerColorList.Where(Function(a) If(a.IsSelect, False)).FirstOrDefault().DisplayStr
                For Each color As LowerColorItem In Me.LowerColorList
                    ' A non-anchor color loses its earlier filter entry, only the first match by
                    ' DisplayText. It is reset to False so it can be re-added below if it is
                    ' similar to the anchor.
                    If Not color.DisplayStr.Equals(Utilities.CurrentTagLower) Then
                        Dim pre = Me.FilterDataItemList.FirstOrDefault(Function(a) a.DisplayText.Equals(color.DisplayStr))
                        If pre IsNot Nothing Then
                            Me.FilterDataItemList.Remove(pre)
                        End If
                        color.IsSelect = False
                        color.IsSelectSimilarColor = False
                    Else
                        ' The anchor's entry is added only if it is missing, so it appears once.
                        lowerColor = color
                        If Not Me.FilterDataItemList.Any(Function(a) String.Equals(a.DisplayText, color.DisplayStr)) Then
                            Me.FilterDataItemList.Add(New FilterDataItem() With {.DisplayText = color.DisplayStr, .ValueText = color.ValueRequest, .Category = Constants.FeatureCategory.Bottom})
                        End If
                    End If
                Next
                ' Example: anchor black has ListLowerSimilarColors {"gray"}. Gray was removed and
                ' reset just above, and is now set to Nothing with IsSelectSimilarColor True and
                ' re-added as an IncludeSimilarColor entry. The result is Black plus similar Gray.
                If lowerColor IsNot Nothing Then
                    For Each itemSimilarity As String In lowerColor.ListLowerSimilarColors
                        For Each color As LowerColorItem In Me.LowerColorList
                            ' Matching is on ValueRequest strings, the same Constants.ColorValue
                            ' names GetSimmilarityColors stores.
                            If color.ValueRequest.Equals(itemSimilarity) Then
                                color.IsSelect = Nothing
                                color.IsSelectSimilarColor = True
                                Me.FilterDataItemList.Add(New FilterDataItem() With {.DisplayText = color.DisplayStr, .ValueText = color.ValueRequest, .Category = Constants.FeatureCategory.Bottom, .IncludeSimilarColor = True})
                            End If
                        Next
                    Next
                End If
            Else
                ' With no true selection left, leftover similar markers (Nothing) are turned back
                ' into plain unselected colors. No entries need removing because none were added
                ' for them above.
                For Each color As LowerColorItem In Me.LowerColorList
                    If color.IsSelect Is Nothing Then
                        color.IsSelect = False
                        color.IsSelectSimilarColor = False
                    End If
                Next
            End If
            Utilities.IsResetColor = False
        Else
            ' With similar colors off, every color still in the Nothing state is reset to
            ' unselected. Its filter entry, added above because a color was selected, is removed.
            ' When no match is found, pre is Nothing and Remove simply returns False.
            Utilities.IsResetColor = True
            For Each color As LowerColorItem In Me.LowerColorList
                If color.IsSelect Is Nothing Then
                    color.IsSelect = False
                    color.IsSelectSimilarColor = False
                    Dim pre = Me.FilterDataItemList.FirstOrDefault(Function(a) a.DisplayText.Equals(color.DisplayStr))
                    Me.FilterDataItemList.Remove(pre)
                End If
            Next
            Utilities.IsResetColor = False
        End If
        'Enable the similar color checkbox while fewer than two colors are selected
        If Me._LowerColorList.Where(Function(a) If(a.IsSelect, False)).ToList().Count < 2 Then
            Me.IsEnabledCheckboxSimilar = True
        Else
            Me.IsEnabledCheckboxSimilar = False
        End If

        ' The base class receives the finished list only after all similar-color edits, so it
        ' never sees an intermediate state.
        MyBase.DataItemSelectionChanged(Me.FilterDataItemList)
    End Sub

    ''' <summary>
    ''' Watchlist form of the change: only the first selected type and the first selected color are
    ''' reported, as ValueRequest strings. Either stays empty when nothing is selected.
    ''' </summary>
    Public Overrides Sub WatchlistItemSelectionChanged()
        Me.ItemChanged = String.Empty
        Me.ItemColorChanged = String.Empty
        ' Both values are reset to empty first, so deselecting everything clears what was reported
        ' before.
        Dim itemType = Me.LowerTypeList.FirstOrDefault(Function(a) a.IsSelect)
        Dim itemColor = Me.LowerColorList.FirstOrDefault(Function(a) If(a.IsSelect, False))
        If itemType IsNot Nothing Then Me.ItemChanged = itemType.ValueRequest
        If itemColor IsNot Nothing Then Me.ItemColorChanged = itemColor.ValueRequest
        ' Exclusion is reported as "yes" or "no" text, defaulting to "no" unless IsExcluded is
        ' set.
        Me.ColorExcludedValue = "no"
        If Me.IsExcluded Then
            Me.ColorExcludedValue = "yes"
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub

    ''' <summary>
    ''' Runs only when the control is a people watchlist. It finds the first selected item in the
    ''' catalog matching the raised item type and flips it. Because only selected items are matched,
    ''' the flip always clears that selection.
    ''' </summary>
    Private Sub SelectionOnlyItem(ByVal featureItemType As Constants.FeatureItemType)
        Select Case Me.ItemControlType
            Case Constants.ControlParmeterType.PeopleWatchlist
                Select Case featureItemType
                    Case Constants.FeatureItemType.Style
                        ' For Style, the type catalog is searched; the local name headType is
                        ' reused as it stands.
                        Dim headType = Me.LowerTypeList.FirstOrDefault(Function(a) a.IsSelect)
                        If headType IsNot Nothing Then
                            ' IsFlagNotRaiseChange is set only around the toggle and cleared right
                            ' after, so it covers just this single change.
                            headType.IsFlagNotRaiseChange = True
                            headType.IsSelect = Not headType.IsSelect
                            headType.IsFlagNotRaiseChange = False
                        End If
                    Case Constants.FeatureItemType.Color
                        Dim headColor = Me.LowerColorList.FirstOrDefault(Function(a) If(a.IsSelect, False))
                        If headColor IsNot Nothing Then
                            headColor.IsFlagNotRaiseChange = True
                            headColor.IsSelect = Not headColor.IsSelect
                            headColor.IsFlagNotRaiseChange = False
                        End If
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Fills a color's ListLowerSimilarColors with ColorValue names, covering all eleven catalog
    ''' colors. The relation is not symmetric: black lists only gray, while gray lists black, white
    ''' and blue. A value matching no branch leaves the list untouched.
    ''' </summary>
    Private Sub GetSimmilarityColors(ByVal lowerColorItem As LowerColorItem)
        ' Comparison is an exact string match against the enum name, the same text stored in
        ' ValueRequest by GetLowerColorList.
        If lowerColorItem.ValueRequest = Constants.ColorValue.black.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.gray.ToString})
        ElseIf lowerColorItem.ValueRequest = Constants.ColorValue.brown.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.white.ToString, Constants.ColorValue.orange.ToString, Constants.ColorValue.yellow.ToString})
        ElseIf lowerColorItem.ValueRequest = Constants.ColorValue.white.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.gray.ToString, Constants.ColorValue.blue.ToString, Constants.ColorValue.brown.ToString, Constants.ColorValue.yellow.ToString, Constants.ColorValue.orange.ToString})
        ElseIf lowerColorItem.ValueRequest = Constants.ColorValue.gray.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.black.ToString, Constants.ColorValue.white.ToString, Constants.ColorValue.blue.ToString})
        ElseIf lowerColorItem.ValueRequest = Constants.ColorValue.green.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.blue.ToString, Constants.ColorValue.black.ToString, Constants.ColorValue.yellow.ToString})
        ElseIf lowerColorItem.ValueRequest = Constants.ColorValue.red.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.pink.ToString, Constants.ColorValue.orange.ToString})
        ElseIf lowerColorItem.ValueRequest = Constants.ColorValue.blue.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.green.ToString, Constants.ColorValue.black.ToString, Constants.ColorValue.purple.ToString})
        ElseIf lowerColorItem.ValueRequest = Constants.ColorValue.yellow.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.green.ToString, Constants.ColorValue.white.ToString, Constants.ColorValue.brown.ToString, Constants.ColorValue.orange.ToString})
        ElseIf lowerColorItem.ValueRequest = Constants.ColorValue.orange.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.red.ToString, Constants.ColorValue.brown.ToString, Constants.ColorValue.yellow.ToString})
        ElseIf lowerColorItem.ValueRequest = Constants.ColorValue.purple.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.pink.ToString, Constants.ColorValue.blue.ToString, Constants.ColorValue.black.ToString})
        ElseIf lowerColorItem.ValueRequest = Constants.ColorValue.pink.ToString Then
            lowerColorItem.ListLowerSimilarColors = New List(Of String)({Constants.ColorValue.red.ToString, Constants.ColorValue.purple.ToString})
        End If
    End Sub


#Region "IDisposeable Support"

    ''' <summary>
    ''' Order matters: handlers are removed and items disposed before the filter entries, and the
    ''' base class is disposed last.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Unhooking first stops item events from reaching ItemSummarySelectionChanged while the
        ' lists are being torn down.
        Me.RemoveHandlerLowerParam()
        If Me.FilterDataItemList IsNot Nothing Then
            ' Each FilterDataItem is disposed, then the list is cleared and dropped so it cannot
            ' be reused after disposal.
            For Each itemFilter As FilterDataItem In Me.FilterDataItemList
                itemFilter.Dispose()
            Next
            Me.FilterDataItemList.Clear()
            Me.FilterDataItemList = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
