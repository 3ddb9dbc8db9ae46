' Builds license plate recognition alarm view models, either from a live alarm event or from a
' past-alarm search result with its thumbnail response. Each factory starts from a new
' LPRAlarmViewModel, sets its image and status flags, then branches on the lowercased alarm name
' and appends localized "Title: value" lines to a StringBuilder, whose trailing line break is
' trimmed before it becomes Details. Both factories read shared state from AIPluginViewModel: the
' attribute settings, the LPR alarm event items and the country list. SetRegisteredAlarmItem
' switches an item to the registered-feature display only when no registered image is set, so it
' has to run after any step that loads one.
Imports System.Reflection
Imports System.Text
Imports ElviVex.Plugins.MultiAIPlugins.Constants

Public Class LPRAlarmViewModel
    Inherits AlarmItemViewModel

    ''' <summary>
    ''' The only property here that raises a change notification, so a bound popup follows it when
    ''' it is set after construction.
    ''' </summary>
    Public Property IsOpenResearchPopup As Boolean
        Get
            Return _IsOpenResearchPopup
        End Get
        Set(value As Boolean)
            _IsOpenResearchPopup = value
            OnPropertyChanged("IsOpenResearchPopup")
        End Set
    End Property
    Private _IsOpenResearchPopup As Boolean
    ''' <summary>
    ''' The setter raises no notification, so views bound to it do not see a replaced list.
    ''' </summary>
    Public Property LPRAttributes As List(Of HighScoreAttribute)
        Get
            Return _LPRAttributes
        End Get
        Set(value As List(Of HighScoreAttribute))
            _LPRAttributes = value
        End Set
    End Property

    Private _LPRAttributes As List(Of HighScoreAttribute)

    Public Property States As List(Of DataItem)
        Get
            Return _States
        End Get
        Set(value As List(Of DataItem))
            _States = value
        End Set
    End Property
    ''' <summary>
    ''' Every item starts with an empty attribute list and the state list that Utilities.GetStates
    ''' returns for "us".
    ''' </summary>
    Public Sub New()
        LPRAttributes = New List(Of HighScoreAttribute)
        States = Utilities.GetStates("us")
    End Sub
    Private _States As List(Of DataItem)
    ''' <summary>
    ''' Set once while the alarm item is built, so they raise no change notification: the plate
    ''' read, the plate owner's name (or the matching list's name), the titles of the detected and
    ''' registered images, and whether the alarm has no detail lines to show.
    ''' </summary>
    Public Property PlateNumber As String
    Public Property SourceName As String
    Public Property InfoTitle1 As String
    Public Property InfoTitle2 As String
    Public Property IsDetailEmpty As Boolean
    ''' <summary>
    ''' Returns an LPRAlarmViewModel typed as Object. It has no exception handler, so failures in
    ''' the lookups or image decoding reach the caller, unlike CreateAlarmForPastTab.
    ''' </summary>
    Public Shared Function CreateAlarmLiveEventTab(eventType As SystemType, alarmEvent As AlarmEvent,
                                                   Optional client As DefaultClientApi = Nothing) As Object
        Dim settingItems = AIPluginViewModel.AttributeSettings
        Dim currentAlarmItem As New LPRAlarmViewModel
        currentAlarmItem.DateItem = alarmEvent.EventTime
        currentAlarmItem.EventType = eventType
        currentAlarmItem.HasDetectionImage = False
        currentAlarmItem.AlarmCategory = alarmEvent.Category

        currentAlarmItem.IsRegisteredImage = False
        currentAlarmItem.IsRegisteredFeature = False
        ' The item starts as a plain event display; the registered-image or registered-feature
        ' paths below clear this flag when they apply.
        currentAlarmItem.IsAIVMDOrSoundItem = True
        currentAlarmItem.ConfirmedStatus = alarmEvent.ConfirmedFlag
        currentAlarmItem.MatchingListId = alarmEvent.EventMatchingId
        ' Base64Detection keeps the thumbnail string even when decoding gives no bitmap;
        ' HasDetectionImage turns true only for a decoded bitmap.
        If Not String.IsNullOrEmpty(alarmEvent.Image1Data) Then
            Dim image1 = ResponseWrapper.GetThumbnailImageToBase64(alarmEvent.Image1Data, client)
            currentAlarmItem.BitmapDetection = BaseViewModel.Base64ToImage(image1)
            currentAlarmItem.Base64Detection = image1
            If currentAlarmItem.BitmapDetection IsNot Nothing Then
                currentAlarmItem.HasDetectionImage = True
            End If
        End If

        Dim details As New StringBuilder()

        ' The plate line is appended first, so it is the top line of Details in every branch.
        If Not String.IsNullOrEmpty(alarmEvent.PlateNumber) Then
            currentAlarmItem.PlateNumber = alarmEvent.PlateNumber
            details.AppendLine(String.Format("{0}: {1}", My.Resources.LicensePlateTitle, alarmEvent.PlateNumber))
        End If
        currentAlarmItem.InfoTitle1 = My.Resources.LPRInfoTitle1
        ' An alert name matching none of the four cases leaves EventName unset, and Details holds
        ' only the plate line.
        Select Case alarmEvent.AlertName.ToLower()
            Case "registered license plate detection"
                currentAlarmItem.EventName = My.Resources.LPRRegisteredLicensePlateDetection
                currentAlarmItem.AlarmCategory = alarmEvent.Category
                currentAlarmItem.InfoTitle2 = My.Resources.LPRInfoTitle2

                ' Stays empty when no owner name is found, and is then shown as NotAvailable in
                ' the Name line.
                Dim alarmName As String = String.Empty
                ' The group starts as the event category; the plate record's group is used only
                ' when the category is empty.
                Dim groupName = currentAlarmItem.AlarmCategory

                If Not String.IsNullOrEmpty(alarmEvent.PlateListID) Then
                    ' The second argument is Nothing here, while the past-alarm path passes the
                    ' search result's server name.
                    Dim lprInfo = ResponseWrapper.GetLicensePlateItemInformation(New GetLicensePlateRequest() With {
                        .PlateListID = alarmEvent.PlateListID
                        }, Nothing)
                    If lprInfo IsNot Nothing Then
                        If (Not String.IsNullOrEmpty(lprInfo.OwnerFirstName)) OrElse (Not String.IsNullOrEmpty(lprInfo.OwnerLastName)) Then
                            ' For a culture containing "ja" the last name comes first: first "A"
                            ' and last "B" give "B A", otherwise "A B". If only one part is set
                            ' the result keeps a leading or trailing space, such as " B".
                            If Not String.IsNullOrEmpty(Plugin.CultureLanguge) AndAlso Plugin.CultureLanguge.ToLower().Contains("ja") Then
                                Logger.WriteInfo(String.Format("Plugin.CultureLanguge: {0}", Plugin.CultureLanguge))
                                alarmName = String.Format("{0} {1}", lprInfo.OwnerLastName, lprInfo.OwnerFirstName)
                            Else
                                alarmName = String.Format("{0} {1}", lprInfo.OwnerFirstName, lprInfo.OwnerLastName)
                            End If
                            currentAlarmItem.SourceName = alarmName
                        End If
                        If String.IsNullOrEmpty(groupName) AndAlso Not String.IsNullOrEmpty(lprInfo.GroupName) Then
                            groupName = lprInfo.GroupName
                        End If

                        If Not String.IsNullOrEmpty(lprInfo.Image) Then
                            ' Writes the plate record's image into the caller's alarmEvent, so the
                            ' registered image set below comes from the owner record when it has
                            ' one.
                            alarmEvent.Image2Data = lprInfo.Image
                        End If
                    End If
                End If

                ' Only a checked type-3 setting named "owner" adds the Name line and loads the
                ' registered image; otherwise both are skipped.
                Dim isCheckedFirstname = settingItems.Any(Function(x) (x.Type = 3) AndAlso ("owner".Equals(x.Name)) AndAlso (x.IsChecked))
                If isCheckedFirstname Then
                    details.AppendLine(String.Format("{0}: {1}", My.Resources.Name, IIf(String.IsNullOrEmpty(alarmName), My.Resources.NotAvailable, alarmName)))

                    If Not String.IsNullOrEmpty(alarmEvent.Image2Data) Then
                        currentAlarmItem.BitmapRegistered = BaseViewModel.Base64ToImage(alarmEvent.Image2Data)
                        currentAlarmItem.Base64Registered = alarmEvent.Image2Data
                        currentAlarmItem.IsRegisteredImage = True
                        ' A registered image takes priority over the registered-feature text
                        ' display, so the feature and plain flags are cleared.
                        currentAlarmItem.IsRegisteredFeature = False
                        currentAlarmItem.IsAIVMDOrSoundItem = False
                    End If
                End If

                ' The Group line is always appended in this branch, showing NotAvailable when
                ' neither the category nor the plate record gave a group.
                details.AppendLine($"{My.Resources.Group}: {IIf(String.IsNullOrEmpty(groupName), My.Resources.NotAvailable, groupName)}")

            ' The category is replaced by the vehicle appearance title. SetRegisteredAlarmItem
            ' then applies the matching list name, because IsRegisteredImage is still False on
            ' this path.
            Case "registered advanced vehicle detection"
                currentAlarmItem.EventName = My.Resources.LPRRegisteredAdvancedVehicleDetection
                currentAlarmItem.AlarmCategory = My.Resources.DetectVehicleAppearanceTitle
                currentAlarmItem.MatchingListId = alarmEvent.EventMatchingId
                details.AppendLine($"{My.Resources.DetectVehicleAppearanceTitle}")
                SetRegisteredAlarmItem(currentAlarmItem, alarmEvent.EventMatchingId)

            Case "unregistered license plate detection"
                currentAlarmItem.EventName = My.Resources.LPRUnregisteredLicensePlateDetection
                ' An empty category falls back to the "without group" title, so the TargetGroups
                ' fallback below applies only when that title is itself empty.
                currentAlarmItem.AlarmCategory = IIf(String.IsNullOrEmpty(alarmEvent.Category), My.Resources.DetectWithoutGroupTitle, alarmEvent.Category)
                currentAlarmItem.MatchingListId = alarmEvent.EventMatchingId

                Dim groupName = currentAlarmItem.AlarmCategory

                ' Does the same as SetRegisteredAlarmItem, and also reads the first target group
                ' of the matching list.
                If AIPluginViewModel.LPRAlarmEventItems IsNot Nothing AndAlso Not String.IsNullOrEmpty(currentAlarmItem.MatchingListId) Then
                    Dim eventItem As LPRAlarmEventItem = AIPluginViewModel.LPRAlarmEventItems.FirstOrDefault(Function(x) x.MatchingListId.Equals(currentAlarmItem.MatchingListId))
                    If eventItem IsNot Nothing Then
                        currentAlarmItem.SourceName = eventItem.MatchingListName
                        ' Nothing in this branch sets a registered image, so this check passes and
                        ' the item shows the matching list name as registered text.
                        If Not currentAlarmItem.IsRegisteredImage Then
                            currentAlarmItem.RegisteredText = eventItem.MatchingListName
                            currentAlarmItem.IsRegisteredImage = False
                            currentAlarmItem.IsRegisteredFeature = True
                            currentAlarmItem.IsAIVMDOrSoundItem = False
                        End If
                        If String.IsNullOrEmpty(groupName) AndAlso eventItem.TargetGroups IsNot Nothing AndAlso eventItem.TargetGroups.Any Then
                            groupName = eventItem.TargetGroups(0)
                        End If
                    End If
                End If
                details.AppendLine($"{My.Resources.Group}: {IIf(String.IsNullOrEmpty(groupName), My.Resources.NotAvailable, groupName)}")
            ' Adds no lines of its own, so with no plate number Details is empty and IsDetailEmpty
            ' marks the item.
            Case "license plate detection"
                currentAlarmItem.EventName = My.Resources.LPRLicensePlateDetection
                If String.IsNullOrEmpty(alarmEvent.PlateNumber) Then
                    currentAlarmItem.IsDetailEmpty = True
                End If
        End Select

        ' AppendLine ends each line with Environment.NewLine. Trimming "\n" and then "\r" turns
        ' "Plate: X\r\nGroup: Y\r\n" into "Plate: X\r\nGroup: Y", and it also works when only "\n"
        ' was appended.
        Dim detailsItem As String = details.ToString()
        If detailsItem.EndsWith(vbLf) Then detailsItem = detailsItem.Substring(0, detailsItem.LastIndexOf(vbLf))
        If detailsItem.EndsWith(vbCr) Then detailsItem = detailsItem.Substring(0, detailsItem.LastIndexOf(vbCr))
        ' Details is assigned even when empty; the past-alarm factory instead sets IsDetailEmpty
        ' in that case.
        currentAlarmItem.Details = $"{detailsItem}"
        Return currentAlarmItem
    End Function


    ''' <summary>
    ''' Any exception is logged and Nothing is returned, so callers must handle a Nothing result.
    ''' The detected image is not loaded here; only its thumbnail key is stored.
    ''' </summary>
    Public Shared Function CreateAlarmForPastTab(eventType As SystemType, alarmSearch As AlarmItemResult,
                                                 thumbnailResponse As ThumbnailResponse, alarmDate As DateTime) As LPRAlarmViewModel
        Try
            Dim settingItems = AIPluginViewModel.AttributeSettings
            Dim currentAlarmItem As New LPRAlarmViewModel
            currentAlarmItem.DateItem = alarmDate
            currentAlarmItem.EventType = eventType
            currentAlarmItem.DetectedThumbnailKey = alarmSearch.DetectedThumbnail
            currentAlarmItem.MatchingListId = alarmSearch.MatchingListID
            currentAlarmItem.AlarmCategory = alarmSearch.Category
            currentAlarmItem.IsRegisteredImage = False
            currentAlarmItem.IsRegisteredFeature = False
            ' Cleared, so a registered image shows only if the owner branch below loads one.
            currentAlarmItem.Base64Registered = Nothing
            currentAlarmItem.IsAIVMDOrSoundItem = True
            currentAlarmItem.ConfirmedStatus = alarmSearch.NotificationConfirmedFlag
            currentAlarmItem.Comment = alarmSearch.Comment

            Dim details As New StringBuilder()
            ' The likelihood arrives as a fraction and is scaled to a percentage. For example,
            ' 0.874 becomes 87.4 and is shown as "87%"; zero or below stays 0 and is shown as
            ' NotAvailable.
            Dim likelyhood As Double = 0
            Dim countrystateName As String = String.Empty
            If thumbnailResponse IsNot Nothing AndAlso thumbnailResponse.ResultBody IsNot Nothing Then
                If thumbnailResponse.ResultBody.Likelihood > 0 Then
                    likelyhood = thumbnailResponse.ResultBody.Likelihood * 100
                End If

                If (thumbnailResponse.ResultBody.LicensePlateNumber IsNot Nothing) AndAlso
                    (Not String.IsNullOrEmpty(thumbnailResponse.ResultBody.LicensePlateNumber.PlateNumber)) Then
                    currentAlarmItem.PlateNumber = thumbnailResponse.ResultBody.LicensePlateNumber.PlateNumber
                End If
                If (thumbnailResponse.ResultBody.LicensePlateCountry IsNot Nothing) AndAlso
                    (Not String.IsNullOrEmpty(thumbnailResponse.ResultBody.LicensePlateCountry.CountryCode)) Then
                    ' The state is appended only for lowercased codes listed in
                    ' CountryCodeSupport. With a supported code and state "CA", stateStr becomes
                    ' "/CA" and the line reads "<country display text>/CA". An unknown country
                    ' leaves the name empty even when a state is present.
                    Dim countryStr = thumbnailResponse.ResultBody.LicensePlateCountry.CountryCode.ToLower()
                    Dim stateStr As String = String.Empty
                    If (AppConstant.CountryCodeSupport.Any(Function(x) x.Equals(countryStr))) AndAlso
                        (thumbnailResponse.ResultBody.LicensePlateState IsNot Nothing) AndAlso
                            (Not String.IsNullOrEmpty(thumbnailResponse.ResultBody.LicensePlateState.State)) Then

                        stateStr = String.Format("/{0}", thumbnailResponse.ResultBody.LicensePlateState.State)
                    End If

                    ' Matches the country list by lowercased ValueText, so the code comparison
                    ' ignores case on both sides.
                    Dim countryItem = AIPluginViewModel.Countries.FirstOrDefault(Function(x) x.ValueText.ToLower().Equals(countryStr))
                    If countryItem IsNot Nothing Then
                        countrystateName = String.Format("{0}{1}", countryItem.DisplayText, stateStr)
                    End If
                End If
            End If

            ' Unlike the live factory, the group starts from the matching list's first target
            ' group and not from the category.
            Dim groupName = String.Empty

            If AIPluginViewModel.LPRAlarmEventItems IsNot Nothing AndAlso Not String.IsNullOrEmpty(alarmSearch.MatchingListID) Then
                Dim eventItem As LPRAlarmEventItem = AIPluginViewModel.LPRAlarmEventItems.FirstOrDefault(Function(x) x.MatchingListId.Equals(alarmSearch.MatchingListID))
                If eventItem IsNot Nothing Then
                    If eventItem.TargetGroups IsNot Nothing AndAlso eventItem.TargetGroups.Any Then
                        groupName = eventItem.TargetGroups(0)
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(currentAlarmItem.PlateNumber) Then
                details.AppendLine($"{My.Resources.LicensePlateTitle}: {currentAlarmItem.PlateNumber}")
            End If

            ' Branches on the lowercased search alarm name; unmatched names still receive the
            ' score line below.
            Select Case alarmSearch.AlarmName.ToLower()
                Case "registered license plate detection"
                    currentAlarmItem.EventName = My.Resources.LPRRegisteredLicensePlateDetection

                    Dim ischeckedFirstname = settingItems.Any(Function(x) (x.Type = 3) AndAlso ("owner".Equals(x.Name)) AndAlso (x.IsChecked))
                    ' The registered thumbnail is fetched synchronously, only when the owner
                    ' setting is checked and the search result carries a thumbnail key; a failed
                    ' or empty response leaves the plain display flags unchanged.
                    If ischeckedFirstname AndAlso (Not String.IsNullOrEmpty(alarmSearch.RegisteredThumbnail)) Then
                        Dim registeredThumbRequest = New GetThumbnailRequest With {
                           .ThumbnailKey = alarmSearch.RegisteredThumbnail,
                           .ThumbnailInfo = "on"
                        }
                        Dim registeredThumbResponse = RequestAPI.GetInstance().GetThumbnailBase64(registeredThumbRequest)
                        If (registeredThumbResponse IsNot Nothing) AndAlso (registeredThumbResponse.ResultBody IsNot Nothing) AndAlso
                            (Not String.IsNullOrEmpty(registeredThumbResponse.ResultBody.ThumbnailImage)) Then
                            currentAlarmItem.BitmapRegistered = BaseViewModel.Base64ToImage(registeredThumbResponse.ResultBody.ThumbnailImage)
                            currentAlarmItem.Base64Registered = registeredThumbResponse.ResultBody.ThumbnailImage
                            currentAlarmItem.IsRegisteredImage = True
                            currentAlarmItem.IsAIVMDOrSoundItem = False
                            currentAlarmItem.IsRegisteredFeature = False
                        End If
                    End If

                    Dim alarmName As String = String.Empty
                    ' The owner name here is always first name then last name, with no culture
                    ' check, and the lookup is sent to the search result's server.
                    If (alarmSearch.LPR IsNot Nothing) AndAlso Not String.IsNullOrEmpty(alarmSearch.LPR.PlateListID) Then
                        Dim lprInfo = ResponseWrapper.GetLicensePlateItemInformation(New GetLicensePlateRequest() With {
                            .PlateListID = alarmSearch.LPR.PlateListID
                            }, alarmSearch.MultiAIServerName)
                        If lprInfo IsNot Nothing Then
                            If (Not String.IsNullOrEmpty(lprInfo.OwnerFirstName)) OrElse (Not String.IsNullOrEmpty(lprInfo.OwnerLastName)) Then
                                alarmName = String.Format("{0} {1}", lprInfo.OwnerFirstName, lprInfo.OwnerLastName)
                            End If

                            ' The plate record's group fills in only when the matching list gave
                            ' none.
                            If String.IsNullOrEmpty(groupName) AndAlso Not String.IsNullOrEmpty(lprInfo.GroupName) Then
                                groupName = lprInfo.GroupName
                            End If
                        End If
                    End If

                    ' The Name line appears only when the owner setting is checked, showing
                    ' NotAvailable when the lookup gave no name.
                    If settingItems.Any(Function(x) (x.Type = 3) AndAlso ("owner".Equals(x.Name)) AndAlso (x.IsChecked)) AndAlso
                        settingItems.Any(Function(x) (x.Type = 3) AndAlso ("owner".Equals(x.Name)) AndAlso (x.IsChecked)) Then
                        details.AppendLine($"{My.Resources.Name}: {IIf(String.IsNullOrEmpty(alarmName), My.Resources.NotAvailable, alarmName)}")
                    End If

                    ' Registered plate alarms always get a Group line, whatever the settings.
                    details.AppendLine($"{My.Resources.Group}: {IIf(String.IsNullOrEmpty(groupName), My.Resources.NotAvailable, groupName)}")
                    If settingItems.Any(Function(x) (x.Type = 3) AndAlso ("countrystate".Equals(x.Name)) AndAlso (x.IsChecked)) Then
                        details.AppendLine($"{My.Resources.CountryState}: {IIf(String.IsNullOrEmpty(countrystateName), My.Resources.NotAvailable, countrystateName)}")
                    End If

                ' The matching list name is applied through SetRegisteredAlarmItem; the vehicle
                ' appearance title line is added after the score, further down.
                Case "registered advanced vehicle detection"
                    currentAlarmItem.EventName = My.Resources.LPRRegisteredAdvancedVehicleDetection
                    SetRegisteredAlarmItem(currentAlarmItem, currentAlarmItem.MatchingListId)
                    If settingItems.Any(Function(x) (x.Type = 3) AndAlso ("countrystate".Equals(x.Name)) AndAlso (x.IsChecked)) Then
                        details.AppendLine($"{My.Resources.CountryState}: {IIf(String.IsNullOrEmpty(countrystateName), My.Resources.NotAvailable, countrystateName)}")
                    End If
                ' IsRegisteredImage is still False on this path, so a found matching list switches
                ' the item to the registered-feature display.
                Case "unregistered license plate detection"
                    currentAlarmItem.EventName = My.Resources.LPRUnregisteredLicensePlateDetection
                    SetRegisteredAlarmItem(currentAlarmItem, currentAlarmItem.MatchingListId)
                    details.AppendLine($"{My.Resources.Group}: {IIf(String.IsNullOrEmpty(groupName), My.Resources.NotAvailable, groupName)}")
                    If settingItems.Any(Function(x) (x.Type = 3) AndAlso ("countrystate".Equals(x.Name)) AndAlso (x.IsChecked)) Then
                        details.AppendLine($"{My.Resources.CountryState}: {IIf(String.IsNullOrEmpty(countrystateName), My.Resources.NotAvailable, countrystateName)}")
                    End If
                ' Adds only the optional country/state line after the plate line.
                Case "license plate detection"
                    currentAlarmItem.EventName = My.Resources.LPRLicensePlateDetection
                    If settingItems.Any(Function(x) (x.Type = 3) AndAlso ("countrystate".Equals(x.Name)) AndAlso (x.IsChecked)) Then
                        details.AppendLine($"{My.Resources.CountryState}: {IIf(String.IsNullOrEmpty(countrystateName), My.Resources.NotAvailable, countrystateName)}")
                    End If
            End Select

            ' Every alarm gets a score line. Math.Round with zero digits rounds halves to even, so
            ' 86.5 shows "86%" and 87.5 shows "88%".
            details.AppendLine($"{My.Resources.DetectedScore}: {IIf(likelyhood > 0, $"{Math.Round(likelyhood, 0)}%", My.Resources.NotAvailable)}")
            ' Placed after the score, so for advanced vehicle alarms the appearance title is the
            ' last line.
            If "registered advanced vehicle detection".Equals(alarmSearch.AlarmName.ToLower()) Then
                details.AppendLine($"{My.Resources.DetectVehicleAppearanceTitle}")
            End If

            ' Trims the trailing line break in the same way as the live factory.
            Dim detailsItem As String = details.ToString()
            If detailsItem.EndsWith(vbLf) Then detailsItem = detailsItem.Substring(0, detailsItem.LastIndexOf(vbLf))
            If detailsItem.EndsWith(vbCr) Then detailsItem = detailsItem.Substring(0, detailsItem.LastIndexOf(vbCr))
            If (Not String.IsNullOrEmpty(detailsItem)) Then
                currentAlarmItem.Details = $"{detailsItem}"
            Else
                currentAlarmItem.IsDetailEmpty = True
            End If

            Return currentAlarmItem
        Catch ex As Exception
            ' Logs with the method name, then falls through to return Nothing.
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the matching list by ID and always copies its name into SourceName when found. The
    ''' switch to the registered-feature display happens only when no registered image was set, so
    ''' this call must come after any image loading. ByRef does not matter here, because only the
    ''' object's properties are changed.
    ''' </summary>
    Private Shared Sub SetRegisteredAlarmItem(ByRef alarmItem As LPRAlarmViewModel, matchingListID As String)
        If AIPluginViewModel.LPRAlarmEventItems IsNot Nothing AndAlso Not String.IsNullOrEmpty(matchingListID) Then
            Dim eventItem As LPRAlarmEventItem = AIPluginViewModel.LPRAlarmEventItems.FirstOrDefault(Function(x) x.MatchingListId.Equals(matchingListID))
            If eventItem IsNot Nothing Then
                alarmItem.SourceName = eventItem.MatchingListName
                If Not alarmItem.IsRegisteredImage Then
                    alarmItem.RegisteredText = eventItem.MatchingListName
                    alarmItem.IsRegisteredImage = False
                    alarmItem.IsRegisteredFeature = True
                    alarmItem.IsAIVMDOrSoundItem = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only delegates to the base class; this type releases nothing of its own.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)

    End Sub

End Class
