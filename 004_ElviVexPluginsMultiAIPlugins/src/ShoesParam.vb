' Holds the shoe-colour filter state: seven fixed colour entries have their events hooked to
' ShoesParam. On a selection change, ShoesParam rebuilds a list of FilterDataItem entries and
' passes it to the FeatureParam base. Picked colours go into the list directly. With
' IsIncludeSimilar on, one tagged colour is kept and its related colours are added in a third,
' Nothing selection state marked as similar. The count of picked colours drives the similar
' checkbox and the exclude option, and Dispose unhooks the colour events before disposing the
' entries.
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
''' <summary>
''' A minimum and maximum Double pair whose setters each raise PropertyChanged with their own
''' property name; JSON reads and writes them under the names "min" and "max".
''' </summary>
Public Class VehicleSpeedItem
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public, so code outside the class can raise a notification for any name; the sender is
    ''' always this instance.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Private _MinValue As Double
    <Newtonsoft.Json.JsonProperty(PropertyName:="min")>
    Public Property MinValue() As Double
        Get
            Return _MinValue
        End Get
        Set(value As Double)
            _MinValue = value
            OnPropertyChanged("MinValue")
        End Set
    End Property

    Private _MaxValue As Double
    <Newtonsoft.Json.JsonProperty(PropertyName:="max")>
    Public Property MaxValue() As Double
        Get
            Return _MaxValue
        End Get
        Set(value As Double)
            _MaxValue = value
            OnPropertyChanged("MaxValue")
        End Set
    End Property
End Class

''' <summary>
''' ShoesColorList is marked JsonIgnore, so Newtonsoft never fills it from JSON and its entries come
''' from the constructor instead.
''' </summary>
Public Class ShoesParam
    Inherits FeatureParam

    ''' <summary>
    ''' Whether picking every colour may switch exclusion off, and whether the exclude option is
    ''' enabled (False while every colour is picked).
    ''' </summary>
    Public Property IsFlagNotChangeExcluded As Boolean
    Public Property IsEnabledExcluded As Boolean

    Private _ShoesColorList As ObservableCollection(Of ShoesColorItem)
    <Newtonsoft.Json.JsonIgnore>
    Public Property ShoesColorList() As ObservableCollection(Of ShoesColorItem)
        Get
            Return _ShoesColorList
        End Get
        Set
            _ShoesColorList = Value
            OnPropertyChanged("ShoesColorList")
        End Set
    End Property

    Private _ShoesColorSimilarity As Double
    Public Property ShoesColorSimilarity() As Double
        Get
            Return _ShoesColorSimilarity
        End Get
        Set(value As Double)
            _ShoesColorSimilarity = value
            OnPropertyChanged("ShoesColorSimilarity")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other properties, this setter raises no PropertyChanged;
    ''' ItemSummarySelectionChanged clears and refills the same list in place.
    ''' </summary>
    Private _FilterDataItemList As List(Of FilterDataItem)
    Public Property FilterDataItemList() As List(Of FilterDataItem)
        Get
            Return _FilterDataItemList
        End Get
        Set(value As List(Of FilterDataItem))
            _FilterDataItemList = value
        End Set
    End Property

    ''' <summary>
    ''' The colour list is built and hooked first, then an empty filter list is created, because
    ''' ItemSummarySelectionChanged calls Clear on FilterDataItemList with no null check.
    ''' </summary>
    Public Sub New()
        Similarity = 1

        ShoesColorSimilarity = 1
        GetShoesColorList()
        If FilterDataItemList Is Nothing Then FilterDataItemList = New List(Of FilterDataItem)
    End Sub

    Private Sub GetShoesColorList()
        Try
            ' Each of the seven entries starts unselected and carries a display hex colour, a
            ' localized label and tooltip, and a ColorValue name that is sent as ValueRequest.
            If _ShoesColorList Is Nothing Then
                _ShoesColorList = New ObservableCollection(Of ShoesColorItem)({
                    New ShoesColorItem() With {.IsSelect = False, .ShoesColor = "#000000", .DisplayStr = My.Resources.Resources.DisplayTextBlackColorName, .ValueRequest = Constants.ColorValue.black.ToString, .ToolTipText = My.Resources.Resources.DisplayTextBlackColorName},
                    New ShoesColorItem() With {.IsSelect = False, .ShoesColor = "#FEFEFE", .DisplayStr = My.Resources.Resources.DisplayTextWhiteColorName, .ValueRequest = Constants.ColorValue.white.ToString, .ToolTipText = My.Resources.Resources.DisplayTextWhiteColorName},
                    New ShoesColorItem() With {.IsSelect = False, .ShoesColor = "#81481F", .DisplayStr = My.Resources.Resources.DisplayTextBrownColorName, .ValueRequest = Constants.ColorValue.brown.ToString, .ToolTipText = My.Resources.Resources.DisplayTextBrownColorName},
                    New ShoesColorItem() With {.IsSelect = False, .ShoesColor = "#FEFE54", .DisplayStr = My.Resources.Resources.DisplayTextYellowColorName, .ValueRequest = Constants.ColorValue.yellow.ToString, .ToolTipText = My.Resources.Resources.DisplayTextYellowColorName},
                    New ShoesColorItem() With {.IsSelect = False, .ShoesColor = "#377E22", .DisplayStr = My.Resources.Resources.DisplayTextGreenColorName, .ValueRequest = Constants.ColorValue.green.ToString, .ToolTipText = My.Resources.Resources.DisplayTextGreenColorName},
                    New ShoesColorItem() With {.IsSelect = False, .ShoesColor = "#0000F4", .DisplayStr = My.Resources.Resources.DisplayTextBlueColorName, .ValueRequest = Constants.ColorValue.blue.ToString, .ToolTipText = My.Resources.Resources.DisplayTextBlueColorName},
                    New ShoesColorItem() With {.IsSelect = False, .ShoesColor = "#D00404", .DisplayStr = My.Resources.Resources.DisplayTextRedColorName, .ValueRequest = Constants.ColorValue.red.ToString, .ToolTipText = My.Resources.Resources.DisplayTextRedColorName}
                })
            End If
            ' Each entry, new or already present, is tagged as a colour item and gets its three
            ' events hooked to this instance; RemoveHandlerShoesParam detaches the same three
            ' handlers.
            For Each itemColor As ShoesColorItem In _ShoesColorList
                itemColor.ItemType = Constants.FeatureItemType.Color
                AddHandler itemColor.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                AddHandler itemColor.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                AddHandler itemColor.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
            Next
        Catch ex As Exception
            ' A failure is logged with the method name and swallowed, so the list keeps whatever
            ' was built before it.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Handlers are detached before each item is disposed. Setting the list to Nothing goes through
    ''' the property, which raises PropertyChanged.
    ''' </summary>
    Private Sub RemoveHandlerShoesParam()
        If ShoesColorList IsNot Nothing Then
            For Each itemColor As ShoesColorItem In ShoesColorList
                RemoveHandler itemColor.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler itemColor.OnHandleOtherItemSelectionChanged, AddressOf SelectionOnlyItem
                RemoveHandler itemColor.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                itemColor.Dispose()
            Next
            ShoesColorList.Clear()
            ShoesColorList = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the filter list from scratch on each selection change. IsSelect is a nullable
    ''' Boolean: True means picked, False means not picked, and Nothing marks a colour added as
    ''' similar to the tagged one.
    ''' </summary>
    Public Overrides Sub ItemSummarySelectionChanged()
        FilterDataItemList.Clear()

        Dim IsAnySelect As Boolean = ShoesColorList.Any(Function(a) If(a.IsSelect, False))
        Dim shoesColor As ShoesColorItem

        If _ShoesColorList IsNot Nothing Then
            ' When at least one colour is True, each True colour has its similar list refreshed
            ' and gets an entry. Colours still in the Nothing state also get an entry, and the
            ' blocks below either keep or remove it.
            If _ShoesColorList.Where(Function(x) If(x.IsSelect Is Nothing, False, If(x.IsSelect, False))).Any() Then
                For Each colorItem As ShoesColorItem In _ShoesColorList
                    If colorItem.IsSelect Then
                        GetSimmilarityColors(colorItem)
                        FilterDataItemList.Add(New FilterDataItem() With {
                                               .DisplayText = colorItem.DisplayStr,
                                               .ValueText = colorItem.ValueRequest,
                                               .Category = Constants.FeatureCategory.Shoes})
                    ElseIf IsAnySelect Then
                        If colorItem.IsSelect Is Nothing Then
                            FilterDataItemList.Add(New FilterDataItem() With {
                                               .DisplayText = colorItem.DisplayStr,
                                               .ValueText = colorItem.ValueRequest,
                                               .Category = Constants.FeatureCategory.Shoes})
                        End If
                    End If
                Next
            End If
        End If


        shoesColor = Nothing

        ' IsResetColor stays True while this block rewrites IsSelect values and is set back to
        ' False afterwards.
        If IsIncludeSimilar Then
            Utilities.IsResetColor = True
            If ShoesColorList.Where(Function(a) If(a.IsSelect Is Nothing, False, a.IsSelect)).Count() > 0 Then
                ' CurrentTagShoes lives in Utilities and survives between calls; when it is empty,
                ' it takes the label of the first True colour.
                If String.IsNullOrEmpty(Utilities.CurrentTagShoes) Then
                    Utilities.CurrentTagShoes = ShoesColorList.FirstOrDefault(Function(a) If(a.IsSelect Is Nothing, False, a.IsSelect)).DisplayStr
                End If

                ' Every colour other than the tagged one loses its entry, its selection and its
                ' similar mark. The tagged colour's entry is added if it is missing. This also
                ' removes the Nothing-state entries added above, so the loop below does not
                ' duplicate them.
                For Each colorItem As ShoesColorItem In ShoesColorList
                    If Not colorItem.DisplayStr.Equals(Utilities.CurrentTagShoes) Then
                        Dim item As FilterDataItem = FilterDataItemList.FirstOrDefault(Function(a) a.DisplayText.Equals(colorItem.DisplayStr))
                        If item IsNot Nothing Then FilterDataItemList.Remove(item)
                        colorItem.IsSelect = False
                        colorItem.IsSelectSimilarColor = False
                    Else
                        shoesColor = colorItem
                        If Not FilterDataItemList.Any(Function(a) colorItem.DisplayStr.Equals(a.DisplayText)) Then
                            FilterDataItemList.Add(New FilterDataItem() With {
                                               .DisplayText = colorItem.DisplayStr,
                                               .ValueText = colorItem.ValueRequest,
                                               .Category = Constants.FeatureCategory.Shoes})
                        End If
                    End If
                Next
                ' Example: with white tagged, its list is blue, brown and yellow. Each of those is
                ' set to Nothing, marked similar and added with IncludeSimilarColor, which gives
                ' four entries in all. A value with no matching entry adds nothing.
                If shoesColor IsNot Nothing Then
                    For Each colorsilimmarity In shoesColor.ListShoesSimilarColors
                        For Each source In ShoesColorList
                            If source.ValueRequest.Equals(colorsilimmarity) Then
                                source.IsSelect = Nothing
                                source.IsSelectSimilarColor = True
                                FilterDataItemList.Add(New FilterDataItem() With {
                                                    .DisplayText = source.DisplayStr,
                                                    .ValueText = source.ValueRequest,
                                                    .Category = Constants.FeatureCategory.Shoes,
                                                    .IncludeSimilarColor = True})
                            End If
                        Next
                    Next
                End If

            Else
                ' With no colour picked, leftover similar marks are cleared back to False.
                For Each colorItem As ShoesColorItem In ShoesColorList
                    If colorItem.IsSelect Is Nothing Then
                        colorItem.IsSelect = False
                        colorItem.IsSelectSimilarColor = False
                    End If
                Next
            End If
            Utilities.IsResetColor = False
        Else
            ' With include-similar off, each Nothing colour is reset to False and its entry from
            ' the first pass is removed.
            Utilities.IsResetColor = True
            For Each colorItem As ShoesColorItem In ShoesColorList
                If colorItem.IsSelect Is Nothing Then
                    colorItem.IsSelect = False
                    colorItem.IsSelectSimilarColor = False

                    Dim it As FilterDataItem = FilterDataItemList.FirstOrDefault(Function(a) a.DisplayText.Equals(colorItem.DisplayStr))
                    FilterDataItemList.Remove(it)
                End If
            Next
            Utilities.IsResetColor = False
        End If

        ' Only True colours count, not Nothing ones. Example: with all seven True, the exclude
        ' option is disabled, and if IsFlagNotChangeExcluded is set, IsExcluded is switched off.
        Dim countSelectItem As Integer = ShoesColorList.Where(Function(a) (If(a.IsSelect, False)) = True).Count

        IsEnabledCheckboxSimilar = IIf(countSelectItem = 1, True, False)
        If countSelectItem = ShoesColorList.Count AndAlso IsExcluded AndAlso IsFlagNotChangeExcluded Then
            IsExcluded = False
        End If
        IsEnabledExcluded = IIf(countSelectItem = ShoesColorList.Count, False, True)

        ' The exclusion entry, with the literal value "yes", is added only when similar mode is
        ' off.
        If IsExcluded AndAlso Not IsIncludeSimilar Then
            FilterDataItemList.Add(New FilterDataItem() With {
                                   .DisplayText = My.Resources.Resources.ExcludeSelectedColor,
                                   .ValueText = "yes",
                                   .Category = Constants.FeatureCategory.Shoes})
        End If

        ' An empty result gets a placeholder entry with an empty ValueText, so the base always
        ' receives at least one shoes entry.
        If FilterDataItemList.Count = 0 Then
            FilterDataItemList.Add(New FilterDataItem() With {.ValueText = String.Empty,
                                   .Category = Constants.FeatureCategory.Shoes})
        End If

        'Special case, for Reset IsEnabledCheckboxSimilar when only 1 of item selected for Shoes Color.
        Dim lists = _ShoesColorList.Where(Function(a) If(a.IsSelect Is Nothing, False, a.IsSelect)).ToList
        If lists IsNot Nothing AndAlso lists.Count = 1 Then
            IsEnabledCheckboxSimilar = True
        Else
            IsEnabledCheckboxSimilar = False
        End If

        MyBase.DataItemSelectionChanged(FilterDataItemList)
    End Sub

    ''' <summary>
    ''' ItemColorChanged gets the ValueRequest of the first True colour, or stays empty if none is
    ''' True. ColorExcludedValue mirrors IsExcluded as "yes" or "no" before the base call.
    ''' </summary>
    Public Overrides Sub WatchlistItemSelectionChanged()
        ItemChanged = String.Empty
        ItemColorChanged = String.Empty
        Dim color As ShoesColorItem = ShoesColorList.FirstOrDefault(Function(a) (If(a.IsSelect, False)))
        If color IsNot Nothing Then
            ItemColorChanged = color.ValueRequest
        End If
        ColorExcludedValue = "no"
        If IsExcluded Then
            ColorExcludedValue = "yes"
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub

    Private Sub SelectionOnlyItem(featureItemType As Constants.FeatureItemType)
        Dim currentParameterType As Constants.ControlParmeterType = ItemControlType
    End Sub

    ''' <summary>
    ''' A fixed table of related colours: black and red get empty lists, and a value not in the
    ''' table leaves the existing list unchanged. Brown lists orange, but none of the seven entries
    ''' has that value, so the matching loop in ItemSummarySelectionChanged adds nothing for it.
    ''' </summary>
    Private Sub GetSimmilarityColors(colorItem As ShoesColorItem)
        Select Case colorItem.ValueRequest
            Case Constants.ColorValue.black.ToString
                colorItem.ListShoesSimilarColors = New List(Of String)({})
            Case Constants.ColorValue.white.ToString
                colorItem.ListShoesSimilarColors = New List(Of String)({Constants.ColorValue.blue.ToString, Constants.ColorValue.brown.ToString,
                                                                        Constants.ColorValue.yellow.ToString})
            Case Constants.ColorValue.brown.ToString
                colorItem.ListShoesSimilarColors = New List(Of String)({Constants.ColorValue.orange.ToString, Constants.ColorValue.white.ToString,
                                                                        Constants.ColorValue.yellow.ToString})
            Case Constants.ColorValue.green.ToString
                colorItem.ListShoesSimilarColors = New List(Of String)({Constants.ColorValue.blue.ToString, Constants.ColorValue.black.ToString,
                                                                        Constants.ColorValue.yellow.ToString})
            Case Constants.ColorValue.red.ToString
                colorItem.ListShoesSimilarColors = New List(Of String)({})
            Case Constants.ColorValue.blue.ToString
                colorItem.ListShoesSimilarColors = New List(Of String)({Constants.ColorValue.green.ToString, Constants.ColorValue.black.ToString})
            Case Constants.ColorValue.yellow.ToString
                colorItem.ListShoesSimilarColors = New List(Of String)({Constants.ColorValue.green.ToString, Constants.ColorValue.white.ToString,
                                                                                Constants.ColorValue.brown.ToString})
        End Select
    End Sub

    ''' <summary>
    ''' Colour items are unhooked and disposed first, then the filter items are disposed and the
    ''' list is set to Nothing, and only then does the base dispose run.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandlerShoesParam()
        If FilterDataItemList IsNot Nothing Then
            For Each it As FilterDataItem In FilterDataItemList
                it.Dispose()
            Next
            FilterDataItemList.Clear()
            FilterDataItemList = Nothing
        End If

        MyBase.Dispose(disposing)
    End Sub
End Class


''' <summary>
''' Each member names a fixed column position; positions 3 through 5 have no member.
''' </summary>
Public Enum LPRImportIndexColumn
    LicensePlateNumber = 0
    Country = 1
    State = 2
    FirstName = 6
    LastName = 7
End Enum
