' Holds the vehicle part of a search filter: a fixed set of vehicle types and vehicle colors that
' can be selected, two similarity values, and display strings. Every item raises events that are
' wired in the constructor to three handlers here. ItemSummarySelectionChanged rebuilds the whole
' filter list from the current selections and passes it to the base class.
' WatchlistItemSelectionChanged sends the chosen type and color values to the base class instead.
' Color items use IsSelect in three states: True means chosen, False means not chosen, and Nothing
' means the color was added as similar to a chosen one. Dispose detaches the handlers and disposes
' every item.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports Newtonsoft.Json
Imports ElviVex.Plugins.FaceMatching.Common

Public Class VehicleParam
    Inherits FeatureParam

    ''' <summary>
    ''' Built once by GetVehicleTypeList in the constructor. Its items' IsSelect is read as a plain
    ''' Boolean.
    ''' </summary>
    Private _VehicleTypeList As ObservableCollection(Of VehicleTypeItem)
    ''' <summary>
    ''' Built once by GetVehicleColorList. Items hold a nullable IsSelect, so every test below
    ''' treats Nothing as not chosen through If(x, False).
    ''' </summary>
    Private _VehicleColorList As ObservableCollection(Of VehicleColorItem)
    Private _VehicleTypeSimilarity As Double
    Private _VehicleColorSimilarity As Double
    Private _IsColorImageOnly As Boolean
    Private _ColorTitle As String = String.Empty
    Private _ColorImageTitle As String = String.Empty
    Private _ColorImageText As String = String.Empty
    Private _DirectionTitle As String = String.Empty
    Private _DirectionContent As String = String.Empty

    ''' <summary>
    ''' Both item lists are left out of JSON serialization, so a serialized instance carries only
    ''' the scalar settings.
    ''' </summary>
    <JsonIgnore()>
    Public Property VehicleTypeList As ObservableCollection(Of VehicleTypeItem)
        Get
            Return _VehicleTypeList
        End Get
        Set(value As ObservableCollection(Of VehicleTypeItem))
            _VehicleTypeList = value
            OnPropertyChanged("VehicleTypeList")
        End Set
    End Property
    <JsonIgnore()>
    Public Property VehicleColorList As ObservableCollection(Of VehicleColorItem)
        Get
            Return _VehicleColorList
        End Get
        Set(value As ObservableCollection(Of VehicleColorItem))
            _VehicleColorList = value
            OnPropertyChanged("VehicleColorList")
        End Set
    End Property
    Public Property VehicleTypeSimilarity As Double
        Get
            Return _VehicleTypeSimilarity
        End Get
        Set(value As Double)
            _VehicleTypeSimilarity = value
            OnPropertyChanged("VehicleTypeSimilarity")
        End Set
    End Property
    Public Property VehicleColorSimilarity As Double
        Get
            Return _VehicleColorSimilarity
        End Get
        Set(value As Double)
            _VehicleColorSimilarity = value
            OnPropertyChanged("VehicleColorSimilarity")
        End Set
    End Property

    Public Property IsColorImageOnly As Boolean
        Get
            Return _IsColorImageOnly
        End Get
        Set(value As Boolean)
            ' The setter also reruns the summary, so the black-and-white-only entry is added to or
            ' dropped from the filter list at once.
            _IsColorImageOnly = value
            OnPropertyChanged("IsColorImageOnly")
            ItemSummarySelectionChanged()
        End Set
    End Property
    Public Property ColorTitle As String
        Get
            Return _ColorTitle
        End Get
        Set(value As String)
            _ColorTitle = value
            OnPropertyChanged("ColorTitle")
        End Set
    End Property
    Public Property ColorImageTitle As String
        Get
            Return _ColorImageTitle
        End Get
        Set(value As String)
            _ColorImageTitle = value
            OnPropertyChanged("ColorImageTitle")
        End Set
    End Property
    Public Property ColorImageText As String
        Get
            Return _ColorImageText
        End Get
        Set(value As String)
            _ColorImageText = value
            OnPropertyChanged("ColorImageText")
        End Set
    End Property
    Public Property DirectionTitle As String
        Get
            Return _DirectionTitle
        End Get
        Set(value As String)
            _DirectionTitle = value
            OnPropertyChanged("DirectionTitle")
        End Set
    End Property

    Public Property DirectionContent As String
        Get
            Return _DirectionContent
        End Get
        Set(value As String)
            _DirectionContent = value
            OnPropertyChanged("DirectionContent")
        End Set
    End Property

    ''' <summary>
    ''' Both similarity values start at 1. Both lists exist and have their handlers attached before
    ''' any property is read.
    ''' </summary>
    Public Sub New()
        _VehicleColorSimilarity = 1
        _VehicleTypeSimilarity = 1
        GetVehicleTypeList()
        GetVehicleColorList()
    End Sub

    ''' <summary>
    ''' Builds the seven vehicle types only if the field is still Nothing. Each item then gets three
    ''' event handlers. Exceptions are logged under the method name and not rethrown, so
    ''' construction goes on.
    ''' </summary>
    Private Sub GetVehicleTypeList()
        Try
            If _VehicleTypeList Is Nothing Then
                ' VehicleType is the key passed to GetFeatureImage and is the same string as
                ' ValueRequest. Every item starts unselected, showing its "disable" icon.
                _VehicleTypeList = New ObservableCollection(Of VehicleTypeItem)({
                                            New VehicleTypeItem With {.IsSelect = False, .VehicleType = "sedan", .DisplayStr = My.Resources.VehicleSedanName, .ValueRequest = "sedan", .DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage("sedan", "disable")},
                                            New VehicleTypeItem With {.IsSelect = False, .VehicleType = "van", .DisplayStr = My.Resources.VanVehicleName, .ValueRequest = "van", .DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage("van", "disable")},
                                            New VehicleTypeItem With {.IsSelect = False, .VehicleType = "suv", .DisplayStr = My.Resources.VehicleSUVName, .ValueRequest = "suv", .DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage("suv", "disable")},
                                            New VehicleTypeItem With {.IsSelect = False, .VehicleType = "truck", .DisplayStr = My.Resources.VehicleTruckName, .ValueRequest = "truck", .DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage("truck", "disable")},
                                            New VehicleTypeItem With {.IsSelect = False, .VehicleType = "bus", .DisplayStr = My.Resources.VehicleBusName, .ValueRequest = "bus", .DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage("bus", "disable")},
                                            New VehicleTypeItem With {.IsSelect = False, .VehicleType = "pickup", .DisplayStr = My.Resources.VehiclePickUpTruckName, .ValueRequest = "pickup", .DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage("pickup", "disable")},
                                            New VehicleTypeItem With {.IsSelect = False, .VehicleType = "two-wheels", .DisplayStr = My.Resources.TwoWheelsVehicleName, .ValueRequest = "two-wheels", .DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage("two-wheels", "disable")}
                                                                                                                                    })
            End If
            ' Tagging each item as Style tells OtherItemSelectionChanged which list the item
            ' belongs to.
            For Each item In _VehicleTypeList
                item.ItemType = Constants.FeatureItemType.Style
                AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf OtherItemSelectionChanged
                AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the ten colors the same way as the types, tagging each item as Color.
    ''' </summary>
    Private Sub GetVehicleColorList()
        Try
            If _VehicleColorList Is Nothing Then
                ' VehicleColor holds the System.Drawing color name, for example "SaddleBrown" for
                ' the brown entry. ValueRequest holds the ColorValue name, which is what requests
                ' and the similar-color lookup compare against.
                _VehicleColorList = New ObservableCollection(Of VehicleColorItem)({
                                        New VehicleColorItem With {.IsSelect = False, .VehicleColor = Color.Black.Name, .DisplayStr = My.Resources.DisplayTextBlackColorName, .ValueRequest = Constants.ColorValue.black.ToString(), .ToolTipText = My.Resources.DisplayTextBlackColorName},
                                        New VehicleColorItem With {.IsSelect = False, .VehicleColor = Color.Gray.Name, .DisplayStr = My.Resources.DisplayTextGrayColorName, .ValueRequest = Constants.ColorValue.gray.ToString(), .ToolTipText = My.Resources.DisplayTextGrayColorName},
                                        New VehicleColorItem With {.IsSelect = False, .VehicleColor = Color.White.Name, .DisplayStr = My.Resources.DisplayTextWhiteColorName, .ValueRequest = Constants.ColorValue.white.ToString(), .ToolTipText = My.Resources.DisplayTextWhiteColorName},
                                        New VehicleColorItem With {.IsSelect = False, .VehicleColor = Color.SaddleBrown.Name, .DisplayStr = My.Resources.DisplayTextBrownColorName, .ValueRequest = Constants.ColorValue.brown.ToString(), .ToolTipText = My.Resources.DisplayTextBrownColorName},
                                        New VehicleColorItem With {.IsSelect = False, .VehicleColor = Color.Yellow.Name, .DisplayStr = My.Resources.DisplayTextYellowColorName, .ValueRequest = Constants.ColorValue.yellow.ToString(), .ToolTipText = My.Resources.DisplayTextYellowColorName},
                                        New VehicleColorItem With {.IsSelect = False, .VehicleColor = Color.Green.Name, .DisplayStr = My.Resources.DisplayTextGreenColorName, .ValueRequest = Constants.ColorValue.green.ToString(), .ToolTipText = My.Resources.DisplayTextGreenColorName},
                                        New VehicleColorItem With {.IsSelect = False, .VehicleColor = Color.Blue.Name, .DisplayStr = My.Resources.DisplayTextBlueColorName, .ValueRequest = Constants.ColorValue.blue.ToString(), .ToolTipText = My.Resources.DisplayTextBlueColorName},
                                        New VehicleColorItem With {.IsSelect = False, .VehicleColor = Color.DarkViolet.Name, .DisplayStr = My.Resources.DisplayTextPurpleColorName, .ValueRequest = Constants.ColorValue.purple.ToString(), .ToolTipText = My.Resources.DisplayTextPurpleColorName},
                                        New VehicleColorItem With {.IsSelect = False, .VehicleColor = Color.HotPink.Name, .DisplayStr = My.Resources.DisplayTextPinkColorName, .ValueRequest = Constants.ColorValue.pink.ToString(), .ToolTipText = My.Resources.DisplayTextPinkColorName},
                                        New VehicleColorItem With {.IsSelect = False, .VehicleColor = Color.OrangeRed.Name, .DisplayStr = My.Resources.DisplayTextRedColorName, .ValueRequest = Constants.ColorValue.red.ToString(), .ToolTipText = My.Resources.DisplayTextRedColorName}
                     })
            End If
            For Each item In _VehicleColorList
                item.ItemType = Constants.FeatureItemType.Color
                AddHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                AddHandler item.OnHandleOtherItemSelectionChanged, AddressOf OtherItemSelectionChanged
                AddHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the filter summary from scratch on every call. It refreshes the type icons,
    ''' collects the chosen types and colors, optionally adds the image-only entry, applies or
    ''' undoes the similar-color expansion, and then updates whether the similarity checkbox is
    ''' enabled. The finished list goes to the base class.
    ''' </summary>
    Public Overrides Sub ItemSummarySelectionChanged()

        ' A selected type gets the icon with an empty state string, and an unselected type gets
        ' the "disable" variant.
        For Each item In _VehicleTypeList
            If item.IsSelect Then
                item.DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage(item.VehicleType, String.Empty)
            Else
                item.DisplayIcon = PeopleFeatureUtils.GetInstance.GetFeatureImage(item.VehicleType, "disable")
            End If
        Next

        Dim filterList As List(Of FilterDataItem) = New List(Of FilterDataItem)

        If _VehicleTypeList.Where(Function(x) x.IsSelect).Any() Then
            For Each item In _VehicleTypeList
                If item.IsSelect Then
                    filterList.Add(New FilterDataItem() With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest})
                End If
            Next
        End If

        ' For a color item, IsSelect = Nothing is not True, so it falls to the Else branch below.
        ' It is listed as a similar color only while at least one color is truly chosen.
        Dim hasSelectColor As Boolean = VehicleColorList.Any(Function(a) CBool(If(a.IsSelect, False)))
        If _VehicleColorList.Where(Function(x) CBool(If(x.IsSelect, False))).Any() Then
            For Each item In _VehicleColorList
                If item.IsSelect Then
                    ' Fills the chosen color's ListVehicleSimilarColors before the expansion step
                    ' below reads it.
                    GetSimmilarityColors(item)
                    filterList.Add(New FilterDataItem() With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest})
                Else
                    If hasSelectColor Then
                        If Not item.IsSelect.HasValue Then
                            filterList.Add(New FilterDataItem() With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest, .IncludeSimilarColor = True})
                        End If
                    End If
                End If
            Next
        End If

        ' This entry has a display text only and no ValueText.
        If _IsColorImageOnly Then
            filterList.Add(New FilterDataItem() With {.DisplayText = My.Resources.DisplayTextWithBlackWhiteImageOnly})
        End If
        Dim lastSelectColor As VehicleColorItem = Nothing
        ' In similar mode, only one anchor color survives, namely the one whose DisplayStr equals
        ' Utilities.CurrentTag. Its similar colors are then added as Nothing-state items.
        ' Utilities.IsResetColor is True only while these loops rewrite IsSelect, and it is set
        ' back to False afterwards.
        If IsIncludeSimilar Then
            Utilities.IsResetColor = True
            If VehicleColorList.Where(Function(a) CBool(If(a.IsSelect, False))).Count > 0 Then
                ' The anchor is taken from the first chosen color only when no tag exists yet, so
                ' an earlier anchor is kept across calls.
                If String.IsNullOrEmpty(Utilities.CurrentTag) Then
                    Utilities.CurrentTag = VehicleColorList.FirstOrDefault(Function(a) CBool(If(a.IsSelect, False))).DisplayStr
                End If

                ' Every non-anchor color loses its filter entry and is set to False and not
                ' similar. This undoes both extra user choices and similar markings from the
                ' previous pass.
                For Each item As VehicleColorItem In VehicleColorList
                    If Not (item.DisplayStr.Equals(Utilities.CurrentTag)) Then
                        Dim faceItem As FilterDataItem = filterList.FirstOrDefault(Function(a) a.DisplayText.Equals(item.DisplayStr))
                        If faceItem IsNot Nothing Then
                            filterList.Remove(faceItem)
                        End If
                        item.IsSelect = False
                        item.IsSelectSimilarColor = False
                    Else
                        lastSelectColor = item
                        ' The anchor was usually added above already, and this check stops it from
                        ' being listed twice.
                        If Not filterList.Any(Function(a) a.DisplayText.Equals(item.DisplayStr)) Then
                            filterList.Add(New FilterDataItem() With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest})
                        End If
                    End If
                Next

                ' Example: black is the anchor, so its similar list is {gray}. The gray item
                ' becomes IsSelect = Nothing with IsSelectSimilarColor True, and it is listed with
                ' IncludeSimilarColor True. The lookup matches by ValueRequest, so a similar value
                ' with no matching item in the list adds nothing.
                If lastSelectColor IsNot Nothing Then
                    For Each simcode As String In lastSelectColor.ListVehicleSimilarColors
                        For Each item In VehicleColorList
                            If (item.ValueRequest.Equals(simcode)) Then
                                item.IsSelect = Nothing
                                item.IsSelectSimilarColor = True
                                filterList.Add(New FilterDataItem() With {.DisplayText = item.DisplayStr, .ValueText = item.ValueRequest, .IncludeSimilarColor = True})
                            End If
                        Next
                    Next
                End If
            Else
                ' No color is chosen, so any leftover similar markings are cleared back to False.
                For Each item In VehicleColorList
                    If Not item.IsSelect.HasValue Then
                        item.IsSelect = False
                        item.IsSelectSimilarColor = False
                    End If
                Next
            End If
            Utilities.IsResetColor = False

        Else
            ' Similar mode is off, so every color still marked similar is set back to False and
            ' its summary entry is removed. When no entry matches, Remove receives Nothing and
            ' simply removes nothing.
            Utilities.IsResetColor = True
            For Each item In VehicleColorList
                If Not item.IsSelect.HasValue Then
                    item.IsSelect = False
                    item.IsSelectSimilarColor = False
                    Dim filterItem As FilterDataItem = filterList.FirstOrDefault(Function(a) a.DisplayText.Equals(item.DisplayStr))
                    filterList.Remove(filterItem)
                End If
            Next
            Utilities.IsResetColor = False
        End If
        'for disable ,enable checkbox color similarity
        If _VehicleColorList.Where(Function(a) CBool(If(a.IsSelect, False))).ToList().Count() < 2 Then
            ' With zero or one color chosen, the checkbox is enabled. With two or more chosen, it
            ' is disabled.
            IsEnabledCheckboxSimilar = True
        Else
            IsEnabledCheckboxSimilar = False
        End If
        Call MyBase.DataItemSelectionChanged(filterList)
    End Sub
    ''' <summary>
    ''' Watchlist path: only the first chosen type and the first chosen color are passed on, as
    ''' their ValueRequest strings, and each stays empty when nothing is chosen. IsExcluded becomes
    ''' the strings "yes" or "no". The base method runs after these values are set.
    ''' </summary>
    Public Overrides Sub WatchlistItemSelectionChanged()
        ItemChanged = String.Empty
        ItemColorChanged = String.Empty
        Dim vehicleType As VehicleTypeItem = VehicleTypeList.FirstOrDefault(Function(a) a.IsSelect)
        If vehicleType IsNot Nothing Then
            ItemChanged = vehicleType.ValueRequest
        End If

        Dim vehicleColor As VehicleColorItem = VehicleColorList.FirstOrDefault(Function(a) CBool(If(a.IsSelect, False)))
        If vehicleColor IsNot Nothing Then
            ItemColorChanged = vehicleColor.ValueRequest
        End If
        ColorExcludedValue = "no"
        If (IsExcluded) Then
            ColorExcludedValue = "yes"
        End If
        MyBase.WatchlistItemSelectionChanged()
    End Sub
    ''' <summary>
    ''' Acts only when the control is a vehicle watchlist. For the item kind that raised the event,
    ''' it finds the first item currently True and inverts it, which always gives False because that
    ''' item has a value. IsFlagNotRaiseChange is set around the assignment and cleared right after.
    ''' </summary>
    Private Sub OtherItemSelectionChanged(ByVal featureItemType As Constants.FeatureItemType)
        If ItemControlType = Constants.ControlParmeterType.VehicleWatchlist Then
            Select Case featureItemType
                Case Constants.FeatureItemType.Style
                    Dim vehicleType As VehicleTypeItem = VehicleTypeList.FirstOrDefault(Function(a) CBool(a.IsSelect = True))
                    If vehicleType IsNot Nothing Then
                        vehicleType.IsFlagNotRaiseChange = True
                        vehicleType.IsSelect = If(vehicleType.IsSelect.HasValue, Not vehicleType.IsSelect.Value, vehicleType.IsSelect)
                        vehicleType.IsFlagNotRaiseChange = False
                    End If
                Case Constants.FeatureItemType.Color
                    Dim vehicleColor As VehicleColorItem = VehicleColorList.FirstOrDefault(Function(a) CBool(a.IsSelect = True))
                    If vehicleColor IsNot Nothing Then
                        vehicleColor.IsFlagNotRaiseChange = True
                        vehicleColor.IsSelect = If(vehicleColor.IsSelect.HasValue, Not vehicleColor.IsSelect.Value, vehicleColor.IsSelect)
                        vehicleColor.IsFlagNotRaiseChange = False
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Detaches the same three handlers that the constructor attached and disposes each item. It
    ''' then clears the list and sets the property to Nothing, which raises PropertyChanged. A
    ''' second call sees Nothing and does nothing.
    ''' </summary>
    Private Sub RemoveHandlerVehicleParam()
        If VehicleTypeList IsNot Nothing Then
            For Each item In VehicleTypeList
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf OtherItemSelectionChanged
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                item.Dispose()
            Next
            VehicleTypeList.Clear()
            VehicleTypeList = Nothing
        End If
        If VehicleColorList IsNot Nothing Then
            For Each item In VehicleColorList
                RemoveHandler item.OnHandleItemSelectionChanged, AddressOf ItemSummarySelectionChanged
                RemoveHandler item.OnHandleOtherItemSelectionChanged, AddressOf OtherItemSelectionChanged
                RemoveHandler item.OnHandleWatchlistItemSelectionChanged, AddressOf WatchlistItemSelectionChanged
                item.Dispose()
            Next
            VehicleColorList.Clear()
            VehicleColorList = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Replaces the item's ListVehicleSimilarColors with a new list of ColorValue names that is
    ''' fixed for its ValueRequest, and returns after the first match. Example: white gives gray,
    ''' blue, brown, yellow. A value with no branch leaves the list unchanged.
    ''' </summary>
    Private Sub GetSimmilarityColors(ByVal vehicleColorItem As VehicleColorItem)
        If vehicleColorItem.ValueRequest = Constants.ColorValue.black.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.gray.ToString()})
            Return
        End If

        If vehicleColorItem.ValueRequest = Constants.ColorValue.brown.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.white.ToString(), Constants.ColorValue.gray.ToString()})
            Return
        End If
        If vehicleColorItem.ValueRequest = Constants.ColorValue.white.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.gray.ToString(), Constants.ColorValue.blue.ToString(), Constants.ColorValue.brown.ToString(), Constants.ColorValue.yellow.ToString()})
            Return
        End If
        If vehicleColorItem.ValueRequest = Constants.ColorValue.gray.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.black.ToString(), Constants.ColorValue.white.ToString(), Constants.ColorValue.blue.ToString()})
            Return
        End If

        If vehicleColorItem.ValueRequest = Constants.ColorValue.green.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.blue.ToString(), Constants.ColorValue.black.ToString(), Constants.ColorValue.yellow.ToString()})
            Return
        End If

        If vehicleColorItem.ValueRequest = Constants.ColorValue.red.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.pink.ToString()})
            Return
        End If

        If vehicleColorItem.ValueRequest = Constants.ColorValue.blue.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.green.ToString(), Constants.ColorValue.black.ToString(), Constants.ColorValue.purple.ToString()})
            Return
        End If

        If vehicleColorItem.ValueRequest = Constants.ColorValue.yellow.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.green.ToString(), Constants.ColorValue.white.ToString(), Constants.ColorValue.brown.ToString()})
            Return
        End If

        If vehicleColorItem.ValueRequest = Constants.ColorValue.purple.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.pink.ToString(), Constants.ColorValue.blue.ToString(), Constants.ColorValue.black.ToString()})
            Return
        End If

        If vehicleColorItem.ValueRequest = Constants.ColorValue.orange.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.pink.ToString()})
            Return
        End If

        ' This is the last branch, so it needs no Return.
        If vehicleColorItem.ValueRequest = Constants.ColorValue.pink.ToString() Then
            vehicleColorItem.ListVehicleSimilarColors = New List(Of String)
            vehicleColorItem.ListVehicleSimilarColors.AddRange({Constants.ColorValue.orange.ToString(), Constants.ColorValue.purple.ToString(), Constants.ColorValue.red.ToString()})
        End If
    End Sub

    ''' <summary>
    ''' Cleanup runs only on the first disposing call. It unhooks and disposes the items and clears
    ''' the strings. The base Dispose is called in every case.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                RemoveHandlerVehicleParam()
                ColorTitle = Nothing
                ColorImageTitle = Nothing
                ColorImageText = Nothing
                DirectionTitle = Nothing
                _DirectionContent = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
