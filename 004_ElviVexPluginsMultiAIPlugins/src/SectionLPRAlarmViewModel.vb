' Loads the LPR watchlists (matching lists) from the server into the alarm filter list of the
' past-event section, and builds a tooltip for each entry. CreateLPRAlarmEvent fetches the
' watchlists, sorts them and turns each into an LPRAlarmEventItem. It copies only the vehicle
' attributes whose attribute setting is checked, and asks GetDetaiLPRMatching for the tooltip
' rows. The loaded list is shared with AIPluginViewModel and saved as a copy per server. Saving a
' preset stores the IDs of the checked entries. Restoring a preset and building the preset tooltip
' match those IDs back against the list, ignoring case.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports ASMViewerControl.Analytic.Models

Public Class SectionLPRAlarmViewModel
    Inherits SectionAlarmEvent
    ''' <summary>
    ''' Keyed by the connection's server name. Each value is a snapshot copy of AlarmEventList made
    ''' after loading, so later changes to the list do not reach it.
    ''' </summary>
    Private _LPRAlarmByServer As ConcurrentDictionary(Of String, List(Of AlarmEventItem)) = New ConcurrentDictionary(Of String, List(Of AlarmEventItem))()

    ''' <summary>
    ''' True while the mouse is over the LPR filter (SectionLPRAlarmControl sets it).
    ''' </summary>
    Public Property IsMouseEnter As Boolean

    ''' <summary>
    ''' Tags this section as the LPR one, so shared base-class logic can tell it apart from the
    ''' other alarm sections.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        SectionEventType = Constants.SystemType.LPR
    End Sub

    ''' <summary>
    ''' Rebuilds the filter list from scratch: both the per-server cache and the list are cleared
    ''' first, so a call with no client API leaves them empty. AddHandlerForAlarmEventItem still
    ''' runs at the end, whether or not loading failed.
    ''' </summary>
    Public Sub CreateLPRAlarmEvent()
        Try
            If AlarmEventList Is Nothing Then
                AlarmEventList = New ObservableCollection(Of AlarmEventItem)()
            End If

            _LPRAlarmByServer.Clear()
            AlarmEventList.Clear()

            If RequestAPI.ClientAPI IsNot Nothing Then
                ' Only settings with Type 3 are consulted. Every attribute check below and the
                ' tooltip builder use this one filtered list.
                Dim easyThirdPartyAttributeSettings = AIPluginViewModel.AttributeSettings.Where(Function(x) x.Type = 3).ToList()
                Dim item As SectionLPRGetResponseItem
                Dim request As New GetMatchingRequest()
                Dim response As SectionLPRGetResponse = RequestAPI.GetInstance().GetLPRWatchlist(request, Nothing)
                Dim lprAlarmEventItem As LPRAlarmEventItem

                ' The status must be exactly the lower-case string "true". Any other status, or a
                ' missing result body or list, adds no entries, but the empty list is still cached
                ' and shared below.
                If response IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) Then
                    If response.ResultBody IsNot Nothing Then
                        If response.ResultBody.MatchingList IsNot Nothing Then
                            ' Sorted by MatchingName with the default string comparer, so the
                            ' filter shows the lists in alphabetical order.
                            response.ResultBody.MatchingList = response.ResultBody.MatchingList.OrderBy(Function(a) a.MatchingName).ToList()
                            For Each item In response.ResultBody.MatchingList
                                lprAlarmEventItem = New LPRAlarmEventItem() With
                                {.AlarmType = Constants.SystemType.LPR,
                                 .IsCheckedEvent = False,
                                 .EventItemName = item.MatchingName,
                                 .MatchingListId = item.matching_list_id,
                                 .Cameras = item.Cameras,
                                 .MatchingListName = item.MatchingName,
                                 .Matchingstatus = item.MatchingStatus,
                                 .Remarks = item.Remarks,
                                 .MatchingType = item.MatchingType,
                                 .TargetGroups = item.TargetGroups,
                                .MatchingRule = item.MatchingRule
                                }

                                ' Each attribute group is copied only when its setting is checked;
                                ' unchecked groups keep the item's default values. The
                                ' country/state group copies the state from IssuingEntity.
                                If easyThirdPartyAttributeSettings.Any(Function(x) "countrystate".Equals(x.Name) AndAlso x.IsChecked) Then
                                    lprAlarmEventItem.CountryCode = item.CountryCode
                                    lprAlarmEventItem.StateCode = item.IssuingEntity
                                End If

                                If easyThirdPartyAttributeSettings.Any(Function(x) "direction".Equals(x.Name) AndAlso x.IsChecked) Then
                                    lprAlarmEventItem.Diretion = item.Direction
                                End If

                                If easyThirdPartyAttributeSettings.Any(Function(x) "vehiclespeed".Equals(x.Name) AndAlso x.IsChecked) Then
                                    lprAlarmEventItem.Speed = item.Speed
                                End If

                                If easyThirdPartyAttributeSettings.Any(Function(x) "vehicletype".Equals(x.Name) AndAlso x.IsChecked) Then
                                    lprAlarmEventItem.VehicleType = item.VehicleType
                                End If

                                If easyThirdPartyAttributeSettings.Any(Function(x) "vehiclecolor".Equals(x.Name) AndAlso x.IsChecked) Then
                                    lprAlarmEventItem.VehicleColor = item.VehicleColor
                                End If

                                If easyThirdPartyAttributeSettings.Any(Function(x) "brandmodel".Equals(x.Name) AndAlso x.IsChecked) Then
                                    lprAlarmEventItem.VehicleBrand = item.VehicleBrand
                                    lprAlarmEventItem.VehicleModel = item.VehicleModel
                                End If

                                ' DayNight is copied regardless of any setting.
                                lprAlarmEventItem.DayNight = item.DayNight


                                If Not String.IsNullOrEmpty(item.ExpireDate) Then
                                    ' CDate parses with the current culture. A date it cannot read
                                    ' throws, which jumps to the Catch and stops the loop: entries
                                    ' added so far stay in the list, but the per-server cache and
                                    ' the shared list are not updated.
                                    lprAlarmEventItem.ExpiredDate = CDate(item.ExpireDate)
                                End If

                                ' The tooltip uses the same attribute settings as the copies
                                ' above, so it shows only the attributes the item also carries.
                                lprAlarmEventItem.ItemContentTooltips = GetDetaiLPRMatching(item, PluginConfigUtils.AIConnectionSetting.ServerName, easyThirdPartyAttributeSettings)
                                ' The tooltip builder returns Nothing when it fails, so the row
                                ' count is checked only after a null test. An item with no rows
                                ' and no watchlist image keeps IsShowTooltip False.
                                If (lprAlarmEventItem.ItemContentTooltips IsNot Nothing AndAlso lprAlarmEventItem.ItemContentTooltips.Count > 0) OrElse lprAlarmEventItem.BitmapWatchlistItem IsNot Nothing Then
                                    lprAlarmEventItem.IsShowTooltip = True
                                End If

                                AlarmEventList.Add(lprAlarmEventItem)
                            Next
                        End If
                    End If
                End If

                ' The dictionary was cleared at the start of this method, so this add stores just
                ' this server's snapshot.
                _LPRAlarmByServer.TryAdd(PluginConfigUtils.AIConnectionSetting.ServerName, AlarmEventList.ToList())
                ' Shares the same collection instance, so AIPluginViewModel sees later check-state
                ' changes made in this list.
                AIPluginViewModel.LPRAlarmEventItems = AlarmEventList
            End If
        Catch ex As Exception
            WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try

        AddHandlerForAlarmEventItem()
    End Sub

    Public Sub RemoveFilterDataItem(filterDataItem As FilterDataItem)
        ClearFilterDataItem(filterDataItem)
    End Sub

    Public Overrides Sub ResetValueToDefault()
        MyBase.ResetValueToDefault()
    End Sub

    ''' <summary>
    ''' Builds the tooltip rows in a fixed order: status, country/state, direction, speed or group,
    ''' vehicle, brand, model. Any exception is logged and the method returns Nothing instead of a
    ''' partial list.
    ''' </summary>
    Public Function GetDetaiLPRMatching(item As SectionLPRGetResponseItem, serverName As String, attributeSettings As List(Of AttributeSettingItem)) As ObservableCollection(Of DetailLPRMatchingItem)
        Dim tooltips As ObservableCollection(Of DetailLPRMatchingItem) = Nothing

        Try
            tooltips = New ObservableCollection(Of DetailLPRMatchingItem)

            ' A status of exactly "enable" shows the On text; any other non-empty status shows
            ' Off. Only this row is tagged with an attribute name.
            If Not String.IsNullOrEmpty(item.MatchingStatus) Then
                tooltips.Add(New DetailLPRMatchingItem() With {
                             .Title = String.Format("{0}:", My.Resources.Resources.MatchingStatus),
                             .Content = CStr(IIf("enable".Equals(item.MatchingStatus), My.Resources.Resources.DisplayTextFaceOn, My.Resources.Resources.DisplayTextFaceOff)),
                              .Attributes = New List(Of String)({"Matching_Status"})
                             })
            End If

            ' The code is compared with each country's ValueText ignoring case. A code with no
            ' matching country adds no row at all.
            If attributeSettings.Any(Function(x) "countrystate".Equals(x.Name) AndAlso x.IsChecked) AndAlso Not String.IsNullOrEmpty(item.CountryCode) AndAlso AIPluginViewModel.Countries IsNot Nothing Then

                Dim countryItem As DataItem = AIPluginViewModel.Countries.FirstOrDefault(Function(x) item.CountryCode.ToLower().Equals(x.ValueText.ToLower()))
                Dim countryStateName As String = String.Empty
                If countryItem IsNot Nothing Then
                    countryStateName = countryItem.DisplayText

                    ' The state is appended only for country codes listed in
                    ' AppConstant.CountryCodeSupport. For example, country text "X" with issuing
                    ' entity "Y" gives "X/ Y"; for other codes only "X" is shown.
                    If AppConstant.CountryCodeSupport.Any(Function(x) x.Equals(item.CountryCode.ToLower())) AndAlso Not String.IsNullOrEmpty(item.IssuingEntity) Then
                        countryStateName = String.Format("{0}/ {1}", countryItem.DisplayText, item.IssuingEntity)
                    End If

                    tooltips.Add(New DetailLPRMatchingItem() With {
                                 .Title = String.Format("{0}:", My.Resources.Resources.CountryState),
                                 .Content = countryStateName
                              })
                End If
            End If

            If attributeSettings.Any(Function(x) "direction".Equals(x.Name) AndAlso x.IsChecked) AndAlso Not String.IsNullOrEmpty(item.Direction) Then
                tooltips.Add(New DetailLPRMatchingItem() With {
                     .Title = String.Format("{0}:", My.Resources.Resources.MovingDirectionText),
                     .Content = GetTranslationWord(item.Direction)
                })
            End If

            ' The flag is False only when the matching type is "platelist", ignoring case. When it
            ' is True the speed row can appear; when it is False the group row can appear. A
            ' Nothing matching type throws here, so the whole tooltip becomes Nothing.
            Dim isVehicleSearchPlateOnly = IIf("platelist".Equals(item.MatchingType.ToLower()), False, True)

            If attributeSettings.Any(Function(x) "vehiclespeed".Equals(x.Name) AndAlso x.IsChecked) AndAlso isVehicleSearchPlateOnly Then
                ' The display unit comes from the registry and falls back to "mph" when it is
                ' unset. The item's speed is treated as metres per second and converted to that
                ' unit.
                Dim speedUnit = Utilities.VIGetRegistryValue("VehicleSpeedUnit")
                If String.IsNullOrEmpty(speedUnit) Then
                    speedUnit = "mph"
                End If
                Dim convertedSpeed = CStr(ConvertVehicleSpeed(item.Speed, "m/s", speedUnit))
                Dim speed As Integer

                ' A converted value that does not parse shows as 0, for example "0 mph". A parsed
                ' value of 30 in the default unit shows as "30 mph".
                If Double.TryParse(convertedSpeed, speed) Then
                    speed = Convert.ToInt32(Math.Round(CDec(speed)))
                Else
                    speed = 0
                End If
                tooltips.Add(New DetailLPRMatchingItem() With {
                     .Title = String.Format("{0}:", My.Resources.Resources.VehicleSpeedUnitTitle),
                     .Content = String.Format("{0} {1}", speed, speedUnit)
                })
            End If

            ' Only the first target group is shown, and only when it is not empty.
            If Not isVehicleSearchPlateOnly AndAlso item.TargetGroups IsNot Nothing AndAlso item.TargetGroups.Any() AndAlso Not String.IsNullOrEmpty(item.TargetGroups(0)) Then
                tooltips.Add(New DetailLPRMatchingItem() With {
                     .Title = String.Format("{0}:", My.Resources.Resources.Group),
                     .Content = String.Format("{0}", item.TargetGroups(0))
                })
            End If

            Dim isVehicleTypeSettings = attributeSettings.Any(Function(x) "vehicletype".Equals(x.Name) AndAlso x.IsChecked)
            Dim isVehicleColorSettings = attributeSettings.Any(Function(x) "vehiclecolor".Equals(x.Name) AndAlso x.IsChecked)
            ' Type and colour share one "Vehicle" row: the type name goes in Content and the
            ' colour swatch in ColorContent. Each part is blank when its setting is off. For
            ' example, with only the type setting on, "car" and "red" give the car name and an
            ' empty colour.
            If isVehicleTypeSettings OrElse isVehicleColorSettings Then
                If Not String.IsNullOrEmpty(item.VehicleType) OrElse Not String.IsNullOrEmpty(item.VehicleColor) Then
                    tooltips.Add(New DetailLPRMatchingItem() With {
                         .Title = String.Format("{0}:", My.Resources.Resources.Vehicle),
                         .Content = CStr(IIf(isVehicleTypeSettings, GetVehicleTypeName(item.VehicleType), String.Empty)),
                         .ColorContent = CStr(IIf(isVehicleColorSettings, GetLPRColorText(item.VehicleColor), String.Empty))
                    })
                End If

            End If

            ' Brand and model get separate rows, and each row is skipped when its value is empty.
            If attributeSettings.Any(Function(x) "brandmodel".Equals(x.Name) AndAlso x.IsChecked) Then
                If Not String.IsNullOrEmpty(item.VehicleBrand) Then
                    tooltips.Add(New DetailLPRMatchingItem() With {
                         .Title = String.Format("{0}:", My.Resources.Resources.LPRVehicleBrandTitle),
                         .Content = item.VehicleBrand
                    })
                End If

                If Not String.IsNullOrEmpty(item.VehicleModel) Then
                    tooltips.Add(New DetailLPRMatchingItem() With {
                         .Title = String.Format("{0}:", My.Resources.Resources.LPRVehicleModelTitle),
                         .Content = item.VehicleModel
                    })
                End If
            End If
        Catch ex As Exception
            WriteException(ex, MethodBase.GetCurrentMethod().Name)
            tooltips = Nothing
        End Try

        Return tooltips
    End Function

    ''' <summary>
    ''' The watchlist's direction as the LPR filter names it (LPRParam's direction items); any other
    ''' value is shown as it is.
    ''' </summary>
    Private Function GetTranslationWord(direction As String) As String
        ' The match is case-sensitive, so "Towards" is returned unchanged.
        Select Case direction
            Case "towards"
                Return My.Resources.Resources.LPRTowardsIn
            Case "away"
                Return My.Resources.Resources.LPRAwayOut
            Case "stopped"
                Return My.Resources.Resources.LPRStopped
        End Select
        Return direction
    End Function

    ''' <summary>
    ''' The name of an LPR vehicle type (LPRParam's vehicle types); an unknown type gives an empty
    ''' string, as SectionVehicleAlarmViewModel.ConvertLanguageForVehicleType does.
    ''' </summary>
    Private Function GetVehicleTypeName(vehicleType As String) As String
        Select Case vehicleType
            Case "car"
                Return My.Resources.Resources.VehicleCarName
            Case "van"
                Return My.Resources.Resources.VanVehicleName
            Case "truck"
                Return My.Resources.Resources.VehicleTruckName
            Case "bus"
                Return My.Resources.Resources.VehicleBusName
            Case "motorcycle"
                Return My.Resources.Resources.MotorcycleVehicleName
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' The swatch colour of an LPR vehicle colour, from the LPR filter's palette (LPRParam's colour
    ''' list); any other value is passed on as it is, as the vehicle section does.
    ''' </summary>
    Private Function GetLPRColorText(vehicleColor As String) As String
        ' The match is case-sensitive, so a value such as "Black" is passed through as the text
        ' itself rather than a hex colour.
        Select Case vehicleColor
            Case "black" : Return "#000000"
            Case "gray" : Return "#808080"
            Case "white" : Return "#FEFEFE"
            Case "beige" : Return "#C7A167"
            Case "brown" : Return "#81481F"
            Case "orange" : Return "#EA5428"
            Case "golden" : Return "#E18C0B"
            Case "yellow" : Return "#FEFE54"
            Case "green" : Return "#377E22"
            Case "blue" : Return "#0000F4"
            Case "violet" : Return "#8719CA"
            Case "red" : Return "#D00404"
        End Select
        Return vehicleColor
    End Function

    ''' <summary>
    ''' Re-attaches the item handlers, then decodes any watchlist image that is still undecoded.
    ''' Items that already have a bitmap are skipped, so repeated calls decode each image only once.
    ''' </summary>
    Public Sub InitLPRAlarmEventPastEventTab()
        AddHandlerForAlarmEventItem()

        If AlarmEventList IsNot Nothing Then
            For Each eventItem As AlarmEventItem In AlarmEventList
                If Not String.IsNullOrEmpty(eventItem.base64Watchlist) AndAlso eventItem.BitmapWatchlistItem Is Nothing Then
                    eventItem.BitmapWatchlistItem = Base64ToImage(eventItem.base64Watchlist)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Overwrites the preset's matching-list IDs with the IDs of the checked entries, in list
    ''' order. With no list or no checked entries, the preset gets an empty list, never Nothing.
    ''' </summary>
    Public Sub AddNewPresetRegisteredLPRSearch(ByRef alarmPresetData As PastEventUserPresetData)
        Dim matchingListIds As List(Of String) = New List(Of String)()
        alarmPresetData.LPRAlarmPreset.MatchingListId = New List(Of String)()

        If AlarmEventList IsNot Nothing AndAlso AlarmEventList.Count > 0 Then
            alarmPresetData.LPRAlarmPreset.MatchingListId.Clear()

            For Each item As AlarmEventItem In AlarmEventList.Where(Function(a) a.IsCheckedEvent = True).ToList()
                matchingListIds.Add(item.MatchingListId)
            Next
        End If

        alarmPresetData.LPRAlarmPreset.MatchingListId = matchingListIds
    End Sub

    Public Sub RestorePresetLPRSearch(alarmPresetData As PastEventUserPresetData)
        ' Selection is delegated to the base class by matching-list ID. IDs that no longer exist
        ' in the current list cannot be selected.
        PresetFilterItemSelectionChanged(alarmPresetData.LPRAlarmPreset.MatchingListId)
    End Sub

    ''' <summary>
    ''' Returns the names of the list entries whose ID matches any preset ID ignoring case, joined
    ''' with ", ". The flag becomes True when no preset ID matches any entry. When the list is
    ''' Nothing or the preset has no IDs, the flag is left untouched and an empty string is
    ''' returned.
    ''' </summary>
    Friend Function SetTooltipAlarmLPRPresetSetting(lprAlarmPreset As LPRAlarmItemPreset, ByRef lprAlarmConfigurationHasChanged As Boolean) As String
        If AlarmEventList IsNot Nothing AndAlso lprAlarmPreset.MatchingListId IsNot Nothing AndAlso lprAlarmPreset.MatchingListId.Any() Then
            ' For example, preset IDs {"A", "b"} against entries with IDs "a" (name North) and "c"
            ' give the flag False and the text "North".
            lprAlarmConfigurationHasChanged = Not AlarmEventList.Any(Function(x) lprAlarmPreset.MatchingListId.Any(Function(c) c.ToLower().Equals(x.MatchingListId.ToLower())))
            Dim listChanged = (From item In AlarmEventList Where lprAlarmPreset.MatchingListId.Any(Function(c) c.ToLower().Equals(item.MatchingListId.ToLower()))).Select(Function(x) x.EventItemName).ToList()
            If listChanged IsNot Nothing AndAlso listChanged.Any() Then
                Return String.Join(", ", listChanged)
            End If
        End If

        Return String.Empty
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
