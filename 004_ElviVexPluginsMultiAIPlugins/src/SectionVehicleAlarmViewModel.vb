' Holds the vehicle part of the alarm filter: a list of registered vehicle watchlists that the
' user can tick, built from the service's vehicle watchlist response. CreateVehicleAlarmEvent
' rebuilds that list. It uses GetDetaiVehicleMatching and ConvertLanguageForVehicleType to build
' each entry's tooltip rows, and calls the base class handler setup again after the rebuild.
' Ticked entries survive a rebuild through their matching list ids, and these ids can also be
' saved to and restored from a user preset.
Imports System.Collections.ObjectModel
Imports System.Drawing

<Serializable>
Public Class SectionVehicleAlarmViewModel
    Inherits SectionAlarmEvent

    Private _VehicleAlarmViewModel As VehicleAlarmViewModel
    Private _VehicleAlarmEventItem As VehicleAlarmEventItem

    Public Property VehicleAlarmViewModel As VehicleAlarmViewModel
        Get
            Return _VehicleAlarmViewModel
        End Get
        Set(value As VehicleAlarmViewModel)
            _VehicleAlarmViewModel = value
            OnPropertyChanged("VehicleAlarmViewModel")
        End Set
    End Property

    Public Property VehicleAlarmEventItem As VehicleAlarmEventItem
        Get
            Return _VehicleAlarmEventItem
        End Get
        Set(value As VehicleAlarmEventItem)
            _VehicleAlarmEventItem = value
            OnPropertyChanged("VehicleAlarmEventItem")
        End Set
    End Property

#Region "Constructors"
    ''' <summary>
    ''' Sets SectionEventType so that this section is known as the vehicle section.
    ''' </summary>
    Public Sub New()
        Me.SectionEventType = Constants.SystemType.Vehicle
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Decodes a watchlist image only when the item has base64 data and no bitmap yet, so calling
    ''' this again doesn't decode the same image twice.
    ''' </summary>
    Public Sub InitVehicleAlarmEventPastEventTab()
        MyBase.AddHandlerForAlarmEventItem()

        If Me.AlarmEventList IsNot Nothing Then
            For Each item As AlarmEventItem In Me.AlarmEventList
                If Not String.IsNullOrEmpty(item.base64Watchlist) AndAlso item.BitmapWatchlistItem Is Nothing Then
                    item.BitmapWatchlistItem = BaseViewModel.Base64ToImage(item.base64Watchlist)
                End If
            Next
        End If
    End Sub

    Public Sub CreateVehicleAlarmEvent()
        Try
            If (Me.AlarmEventList Is Nothing) Then
                Me.AlarmEventList = New ObservableCollection(Of AlarmEventItem)
            End If
            ' Ticked entries are copied out before Clear because the rebuilt entries are new
            ' objects. Their ticks are put back afterwards by MatchingListId.
            Dim listFilterItem As List(Of AlarmEventItem) = Me.AlarmEventList.Where(Function(a) a.IsCheckedEvent).ToList
            AlarmEventList.Clear
            Dim request = New GetMatchingRequest()
            Dim response As SectionVehicleGetResponse = RequestAPI.GetInstance.GetVehicleWatchlist(request)
            ' Entries are added only when Status is exactly "true" and a matching list is present.
            ' Otherwise the list stays empty after Clear, and the saved ticks find nothing to
            ' match.
            If (response IsNot Nothing AndAlso response.StatusBody IsNot Nothing) Then
                If "true".Equals(response.StatusBody.Status) Then
                    If (response.ResultBody IsNot Nothing AndAlso response.ResultBody.MatchingList IsNot Nothing) Then
                        ' Watchlists are shown in name order; for example, "Trucks" and "Fleet"
                        ' are listed as Fleet, then Trucks.
                        response.ResultBody.MatchingList = response.ResultBody.MatchingList.OrderBy(Function(a) a.MatchingListName).ToList()
                        For Each item As SectionVehicleGetResponseItem In response.ResultBody.MatchingList
                            ' EventItemName and MatchingListName both take the watchlist name.
                            ' IsCheckedEvent starts as False and is set later from the saved
                            ' ticks.
                            Dim watchListItem As New VehicleAlarmEventItem With {.AlarmType = Constants.SystemType.Vehicle, .IsCheckedEvent = False, .EventItemName = item.MatchingListName, .MatchingListId = item.matching_list_id, .Cameras = item.Cameras, .MatchingListName = item.MatchingListName, .VehicleColor = item.VehicleColor, .VehicleType = item.VehicleType, .Diretion = item.Direction, .DayNight = item.DayNight, .Remarks = item.Remarks}
                            ' Each image's id, thumbnail key and vehicle box (x, y, width, height)
                            ' is copied into VehicleImageList. A missing or empty image list adds
                            ' nothing.
                            If (Not item.ImageIDList Is Nothing AndAlso item.ImageIDList.Count > 0) Then
                                For Each itemImage As VehicleImageItemResponse In item.ImageIDList
                                    Dim imageIdAlarm As New VehicleImageIDAlarm
                                    imageIdAlarm.ImageId = itemImage.ImageId
                                    imageIdAlarm.ThumbnailKey = itemImage.ThumbnailKey
                                    imageIdAlarm.VehicleCoordinateX = itemImage.VehicleCoordinateX
                                    imageIdAlarm.VehicleCoordinateY = itemImage.VehicleCoordinateY
                                    imageIdAlarm.VehicleWidth = itemImage.VehicleWidth
                                    imageIdAlarm.VehicleHeight = itemImage.VehicleHeight
                                    watchListItem.VehicleImageList.Add(imageIdAlarm)
                                Next
                            End If
                            watchListItem.ItemContentTooltips = Me.GetDetaiVehicleMatching(item)
                            ' The tooltip is turned on when there is at least one detail row or a
                            ' watchlist bitmap.
                            If (watchListItem.ItemContentTooltips IsNot Nothing AndAlso watchListItem.ItemContentTooltips.Count > 0) OrElse Not watchListItem.BitmapWatchlistItem Is Nothing Then
                                watchListItem.IsShowTooltip = True
                            End If
                            AlarmEventList.Add(watchListItem)
                        Next
                    End If
                End If
            End If
            ' Runs on the complete rebuilt list, before the saved ticks are put back.
            MyBase.AddHandlerForAlarmEventItem()

            ' A saved tick is set again on every new entry with the same MatchingListId. An id
            ' that the service no longer returns is dropped.
            For Each item In listFilterItem
                For Each itemFaceAlarm As AlarmEventItem In AlarmEventList
                    If item.MatchingListId = itemFaceAlarm.MatchingListId Then
                        itemFaceAlarm.IsCheckedEvent = True
                    End If
                Next
            Next
        Catch ex As Exception
            ' The exception is only logged, so the list may be left part built.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Public Sub RemoveFilterDataItem(filterDataItem As FilterDataItem)
        MyBase.ClearFilterDataItem(filterDataItem)
    End Sub

    Public Overrides Sub ResetValueToDefault()
        MyBase.ResetValueToDefault()
    End Sub
    ''' <summary>
    ''' Builds up to two tooltip rows: one for the matching status and one for the vehicle, which
    ''' joins type and color. It returns an empty collection when the item has none of these fields,
    ''' and Nothing when an exception occurs.
    ''' </summary>
    Public Function GetDetaiVehicleMatching(item As SectionVehicleGetResponseItem) As ObservableCollection(Of DetailVehicleMatchingItem)
        Dim res As ObservableCollection(Of DetailVehicleMatchingItem) = Nothing
        Try
            res = New ObservableCollection(Of DetailVehicleMatchingItem)
            If Not String.IsNullOrEmpty(item.MatchingStatus) Then
                ' Status "enable" shows the on text; any other non-empty status shows the off
                ' text.
                res.Add(New DetailVehicleMatchingItem With {.Title = String.Format("{0}:", My.Resources.DisplayTextMatchingStatus), .Content = IIf("enable".Equals(item.MatchingStatus), My.Resources.DisplayTextFaceOn, My.Resources.DisplayTextFaceOff), .Attributes = New List(Of String) From {"Matching_Status"}})
            End If
            If (Not String.IsNullOrEmpty(item.VehicleColor) OrElse Not String.IsNullOrEmpty(item.VehicleType)) Then
                Dim detailVehicleMatchingItem As New DetailVehicleMatchingItem With {.Title = String.Format("{0}:", My.Resources.DisplayTextVehicle)}
                If (Not String.IsNullOrEmpty(item.VehicleType)) Then
                    Using param As VehicleParam = New VehicleParam()
                        Dim vehicleTypeList As List(Of VehicleTypeItem) = New List(Of VehicleTypeItem)(param.VehicleTypeList)
                        ' The type is looked up in VehicleTypeList before it is translated. A
                        ' type not in that list gives an empty content.
                        detailVehicleMatchingItem.Content = ConvertLanguageForVehicleType(vehicleTypeList.FirstOrDefault(Function(a) a.VehicleType.Equals(item.VehicleType))?.VehicleType)
                        detailVehicleMatchingItem.Attributes.Add("vehicle_type")
                    End Using
                End If
                If (Not String.IsNullOrEmpty(item.VehicleColor)) Then
                    ' Four colors are swapped for named system colors; for example, "red" gives
                    ' "OrangeRed". Any other value, such as "white", is passed on as it is.
                    Select Case item.VehicleColor
                        Case Constants.ColorValue.brown.ToString()
                            detailVehicleMatchingItem.ColorContent = Color.SaddleBrown.Name
                        Case Constants.ColorValue.purple.ToString()
                            detailVehicleMatchingItem.ColorContent = Color.DarkViolet.Name
                        Case Constants.ColorValue.pink.ToString()
                            detailVehicleMatchingItem.ColorContent = Color.HotPink.Name
                        Case Constants.ColorValue.red.ToString()
                            detailVehicleMatchingItem.ColorContent = Color.OrangeRed.Name
                        Case Else
                            detailVehicleMatchingItem.ColorContent = item.VehicleColor
                    End Select
                End If
                res.Add(detailVehicleMatchingItem)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            res = Nothing
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Maps the service's vehicle type keys to localized display names. Nothing or an unknown key
    ''' returns an empty string.
    ''' </summary>
    Public Function ConvertLanguageForVehicleType(ByVal vehicleType As String)
        Dim res = ""
        Select Case vehicleType
            Case "sedan"
                res = My.Resources.VehicleSedanName
            Case "suv"
                res = My.Resources.VehicleSUVName
            Case "bus"
                res = My.Resources.VehicleBusName
            Case "van"
                res = My.Resources.VanVehicleName
            Case "truck"
                res = My.Resources.VehicleTruckName
            Case "pickup"
                res = My.Resources.VehiclePickUpTruckName
            Case "two-wheels"
                res = My.Resources.TwoWheelsVehicleName
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Saves the MatchingListId of each ticked entry into the preset, replacing the old ids. With
    ''' no list, or no ticked entries, the preset gets an empty list.
    ''' </summary>
    Public Sub AddNewPresetRegisteredVehicleSearch(ByRef userPresetData As PastEventUserPresetData)
        Dim newItemPresetLst As List(Of String) = New List(Of String)()
        userPresetData.VehiclePreset.MatchingListId = New List(Of String)

        If Not Me.AlarmEventList Is Nothing AndAlso Me.AlarmEventList.Count > 0 Then
            userPresetData.VehiclePreset.MatchingListId.Clear()
            For Each item As AlarmEventItem In Me.AlarmEventList.Where(Function(a) a.IsCheckedEvent).ToList()
                newItemPresetLst.Add(item.MatchingListId)
            Next
        End If

        userPresetData.VehiclePreset.MatchingListId = newItemPresetLst
    End Sub

    ''' <summary>
    ''' Passes the saved ids to the base class selection logic, which re-ticks the matching entries.
    ''' </summary>
    Public Sub RestorePresetVehicleSearch(presetData As PastEventUserPresetData)
        PresetFilterItemSelectionChanged(presetData.VehiclePreset.MatchingListId)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
#End Region
End Class
