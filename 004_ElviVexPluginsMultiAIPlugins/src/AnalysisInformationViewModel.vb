' A view model that gives a bound view three things for one AI detection: the camera's details, a
' list of detected attributes formatted as title/content rows, and an optional map container that
' shows the camera's location. LoadDataControl stores the camera first and then builds InfoList
' from the thumbnail response. LoadDetectedInfo picks a branch for people or vehicles; for each
' attribute it gathers percentages through GetPercentDetectedInfo and adds one row through
' AddContentIntoInfolist. LoadMapContainerInfo is called on its own: it searches the shared
' AIPluginViewModel.MapLocations for a map the user may view that links to the camera, and if none
' is found it sets a message instead. The selected tab index is saved to the registry on each
' change and read back in the constructor, and Dispose detaches the map's mouse-wheel relay before
' disposing the objects the view model holds.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports ASM300PluginSDK.HttpResponseModels
Imports ElviVex.Plugins.Common
Imports MediaControl
Imports ElviVex.Plugins.Common.Container
Imports ElviVex.Plugins.Common.Interfaces
Imports ElviVex.Plugins.FaceMatching.Common.Defines
Imports ElviVex.Plugins.FaceMatching.Common.Models

''' <summary>
''' Every setter raises PropertyChanged unconditionally, even when the new value equals the old one,
''' so bindings refresh on any assignment.
''' </summary>
Public Class AnalysisInformationViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable

    ''' <summary>
    ''' Raised from the SelectedIndex setter on every assignment. The assignment made in the
    ''' constructor reaches no handler, because nothing can subscribe before construction ends.
    ''' </summary>
    Public Event OnHandleKeepSelectedIndex(index As Integer)
    ''' <summary>
    ''' Relays the map container's OnHandlePreviewMouseWheel through HandlePreventMouseWheel, so the
    ''' view only has to subscribe here and not to the container.
    ''' </summary>
    Public Event OnHandlePreventMouseWheel(isStopSroll As Boolean)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass the property name as a string literal, so renaming a property also requires
    ''' changing its literal, or bindings stop updating.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Created in the constructor, so it is non-null until Dispose sets it to Nothing. Rows are
    ''' added to this list in place, which does not raise PropertyChanged; only assigning a new list
    ''' does.
    ''' </summary>
    Private _InfoList As List(Of DetectedInfoItem)
    Public Property InfoList As List(Of DetectedInfoItem)
        Get
            Return _InfoList
        End Get
        Set(value As List(Of DetectedInfoItem))
            _InfoList = value
            OnPropertyChanged("InfoList")
        End Set
    End Property

    ''' <summary>
    ''' Set by LoadCameraInfo. The view model treats this object as its own and disposes it in
    ''' Dispose, so a caller must not use the instance passed to LoadDataControl after this view
    ''' model is disposed.
    ''' </summary>
    Private _CameraInfo As AICameraInfo
    Public Property CameraInfo() As AICameraInfo
        Get
            Return _CameraInfo
        End Get
        Set(value As AICameraInfo)
            _CameraInfo = value
            OnPropertyChanged("CameraInfo")
        End Set
    End Property

    ''' <summary>
    ''' Only stored and announced here; nothing in this class reads it.
    ''' </summary>
    Private _ActualHeightBody As Double
    Public Property ActualHeightBody() As Double
        Get
            Return _ActualHeightBody
        End Get
        Set(value As Double)
            _ActualHeightBody = value
            OnPropertyChanged("ActualHeightBody")
        End Set
    End Property

    Private _PluginScreenType As Constants.PluginWorkspaceType
    Public Property PluginScreenType() As Constants.PluginWorkspaceType
        Get
            Return _PluginScreenType
        End Get
        Set(value As Constants.PluginWorkspaceType)
            _PluginScreenType = value
            OnPropertyChanged("PluginScreenType")
        End Set
    End Property

    ''' <summary>
    ''' Always set together with IsMapInfoExist, and always to the opposite value, by
    ''' LoadMapContainerInfo.
    ''' </summary>
    Private _IsNotExistCameraInMap As Boolean
    Public Property IsNotExistCameraInMap() As Boolean
        Get
            Return _IsNotExistCameraInMap
        End Get
        Set(value As Boolean)
            _IsNotExistCameraInMap = Value
            OnPropertyChanged("IsNotExistCameraInMap")
        End Set
    End Property

    Private _IsMapInfoExist As Boolean
    Public Property IsMapInfoExist() As Boolean
        Get
            Return _IsMapInfoExist
        End Get
        Set(value As Boolean)
            _IsMapInfoExist = Value
            OnPropertyChanged("IsMapInfoExist")
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object for binding. When a map is found it holds a MapContainer, and Dispose checks
    ''' for that exact runtime type before cleanup.
    ''' </summary>
    Private _MapContainerInfo As Object
    Public Property MapContainerInfo() As Object
        Get
            Return _MapContainerInfo
        End Get
        Set(value As Object)
            _MapContainerInfo = value
            OnPropertyChanged("MapContainerInfo")
        End Set
    End Property

    Private _SelectedIndex As Integer
    ''' <summary>
    ''' Index of the selected analysis tab. Index 1 is the one DisplayDetectedInfoTab moves away
    ''' from when the detected-info tab is hidden.
    ''' </summary>
    Public Property SelectedIndex() As Integer
        Get
            Return _SelectedIndex
        End Get
        Set(value As Integer)
            _SelectedIndex = value
            ' Persisted before notifying, so handlers of PropertyChanged or
            ' OnHandleKeepSelectedIndex already find the new index in the registry; the
            ' constructor reads this same key back.
            VISetRegistryValue("KeepAnalysisTabIndex", value, "")
            OnPropertyChanged("SelectedIndex")
            RaiseEvent OnHandleKeepSelectedIndex(value)
        End Set
    End Property

    Private _IsHiddenDetectedInfoTab As Boolean
    ''' <summary>
    ''' The getter returns the backing field unchanged, so True here means the tab is shown, which
    ''' is how DisplayDetectedInfoTab sets it.
    ''' </summary>
    Public Property IsShowDetectedInfoTab() As Boolean
        Get
            Return _IsHiddenDetectedInfoTab
        End Get
        Set(value As Boolean)
            _IsHiddenDetectedInfoTab = value
            OnPropertyChanged("IsShowDetectedInfoTab")
        End Set
    End Property

    ''' <summary>
    ''' Message shown when no map can be displayed. LoadMapContainerInfo sets it only on the failure
    ''' paths and never clears it when a map is found.
    ''' </summary>
    Private _ContentText As String
    Public Property ContentText As String
        Get
            Return _ContentText
        End Get
        Set(value As String)
            _ContentText = value
            OnPropertyChanged("ContentText")
        End Set
    End Property

    Private _IsAdminUser As Boolean
    Public Property IsAdminUser() As Boolean
        Get
            Return _IsAdminUser
        End Get
        Set(value As Boolean)
            _IsAdminUser = value
            OnPropertyChanged("IsAdminUser")
        End Set
    End Property

    ''' <summary>
    ''' Sets up the list that LoadDetectedInfo appends to, takes the admin flag once, and restores
    ''' the saved tab index.
    ''' </summary>
    Public Sub New()
        If IsNothing(_InfoList) Then
            _InfoList = New List(Of DetectedInfoItem)()
        End If
        ' Read once here; a later change in permissions is not reflected until a new view model is
        ' created.
        IsAdminUser = UserPermissionUtils.IsAdminUser

        ' The registry value comes back as a string. An empty or missing value leaves
        ' SelectedIndex at 0, and a non-numeric value makes CInt throw an InvalidCastException.
        Dim keepTabIndex = VIGetRegistryValue("KeepAnalysisTabIndex")
        If Not String.IsNullOrEmpty(keepTabIndex) Then
            ' Goes through the setter, so the same value is written back to the registry and
            ' OnHandleKeepSelectedIndex is raised with no subscribers yet.
            SelectedIndex = CInt(keepTabIndex)
        End If
    End Sub

    ''' <summary>
    ''' Decides whether the detected-info tab is visible. It starts from shown, then hides the tab
    ''' when no tab is given, or when the past-event tab is paired with one of five listed event
    ''' types. Example: PastEventTab with Vehicle hides the tab, while PastEventTab with People, or
    ''' any other tab, leaves it shown.
    ''' </summary>
    Public Sub DisplayDetectedInfoTab(Optional tab As Constants.EventMonitorTabSelected = Constants.EventMonitorTabSelected.None, Optional eventType As Constants.SystemType = Constants.SystemType.None)
        'seting to display tab first
        IsShowDetectedInfoTab = True
        ' Only the None case and the PastEventTab case change the default; every other tab value
        ' keeps the tab visible.
        Select Case tab
            Case Constants.EventMonitorTabSelected.None
                IsShowDetectedInfoTab = False
            Case Constants.EventMonitorTabSelected.PastEventTab
                Select Case eventType
                    Case Constants.SystemType.Gunshot, Constants.SystemType.Bag, Constants.SystemType.Vehicle, Constants.SystemType.BarricadeReadError, Constants.SystemType.BarricadePlateRead
                        IsShowDetectedInfoTab = False
                End Select
        End Select
        ' Keeps the selection off index 1 while that tab is hidden. The reset goes through the
        ' setter, so index 0 is also saved to the registry and reported through
        ' OnHandleKeepSelectedIndex.
        If (SelectedIndex = 1) AndAlso (Not IsShowDetectedInfoTab) Then
            SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Camera info is stored before the rows are built. sourceType must be the lowercase
    ''' system-type name that LoadDetectedInfo compares against.
    ''' </summary>
    Public Sub LoadDataControl(cameraInfo As AICameraInfo, thumbnailInfoResponse As ThumbnailResponse, sourceType As String)
        LoadCameraInfo(cameraInfo)
        LoadDetectedInfo(thumbnailInfoResponse, sourceType)
    End Sub

    Public Sub OpenWebAccessCamera()
        ' Does nothing when no camera is loaded or its web link is empty, so the method is
        ' harmless to call before LoadDataControl.
        If CameraInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(CameraInfo.WebAccessLink) Then
            LaunchWebBrowser(CameraInfo.WebAccessLink, True)
        End If
    End Sub

    ''' <summary>
    ''' Adds one "Name: NN%" entry when the value is a positive fraction. The string is parsed with
    ''' the invariant culture, rounded to two decimals with midpoint away from zero, and skipped
    ''' unless the result is above zero; the kept value is multiplied by 100 and converted to an
    ''' integer. Examples: "0.876" becomes 0.88 and then "Male: 88%"; "0.005" becomes 0.01 and then
    ''' 1%; "0.004" rounds to 0.00 and is omitted. A non-numeric string throws from
    ''' Convert.ToDecimal.
    ''' </summary>
    Private Sub GetPercentDetectedInfo(contentName As String, contentValue As String, ByRef contentInfoList As List(Of String))
        Dim percentInfo = String.Empty
        If (Not String.IsNullOrEmpty(contentValue)) AndAlso (Math.Round(Convert.ToDecimal(contentValue, CultureInfo.InvariantCulture), 2, MidpointRounding.AwayFromZero) > 0) Then
            ' The name is lowercased before ToTitleCase because ToTitleCase leaves words that are
            ' already all capitals unchanged. For example, "LONG HAIR" becomes "Long Hair".
            percentInfo = String.Format("{0}: {1}%", CultureInfo.CurrentCulture.TextInfo.ToTitleCase(contentName.ToLower()), Convert.ToInt32(Math.Round(Convert.ToDecimal(contentValue, CultureInfo.InvariantCulture), 2, MidpointRounding.AwayFromZero) * 100))
            contentInfoList.Add(percentInfo)
        End If
    End Sub

    ''' <summary>
    ''' Adds one row whose title carries a trailing space. When IsNotAvailable is True, the contents
    ''' are ignored and the not-available text is shown, which is why callers pass Nothing in that
    ''' case. If every percentage was skipped, the joined contents are empty and the row shows an
    ''' empty string, not the not-available text.
    ''' </summary>
    Private Sub AddContentIntoInfolist(title As String, contents As List(Of String), Optional IsNotAvailable As Boolean = False)
        If Not IsNotAvailable Then
            InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0} ", title), .ContentName = String.Join(", ", contents)})
        Else
            InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0} ", title), .ContentName = My.Resources.DisplayTextNotAvailable})
        End If
    End Sub

    ''' <summary>
    ''' Appends rows to InfoList and never clears it, so rows from an earlier call stay unless the
    ''' list is replaced. A null response or a null ResultBody adds nothing. Every list-valued
    ''' attribute uses only its first element.
    ''' </summary>
    Private Sub LoadDetectedInfo(thumbnailDetectInfo As ThumbnailResponse, sourceType As String)
        If thumbnailDetectInfo IsNot Nothing Then
            If thumbnailDetectInfo.ResultBody IsNot Nothing Then
                Dim detectedInfo = thumbnailDetectInfo.ResultBody
                Dim lstContent As List(Of String) = Nothing

                ' Compared against the lowercase enum names, so sourceType must be exactly
                ' "people" or "vehicle" in lowercase to get attribute rows. Any other value skips
                ' straight to the recommended-size and likelihood rows.
                Select Case sourceType
                    Case Constants.SystemType.People.ToString().ToLower()
                        'load gender
                        If detectedInfo.Genders IsNot Nothing AndAlso detectedInfo.Genders.Count > 0 Then
                            ' Each attribute block has the same shape: a missing or empty list
                            ' gives a not-available row, otherwise a row with every candidate
                            ' whose rounded share is above zero.
                            Dim gender = detectedInfo.Genders.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.Male, gender.Male, lstContent)
                            GetPercentDetectedInfo(My.Resources.Female, gender.Female, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextGender, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextGender, Nothing, True)
                        End If
                        'loading age
                        If detectedInfo.Ages IsNot Nothing AndAlso detectedInfo.Ages.Count > 0 Then
                            Dim age = detectedInfo.Ages.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextChildAge, age.Age010, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextYoungAdultAge, age.Age1120, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextAdultAge, age.Age2160, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextSeniorAge, age.Age61Plus, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextAge, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextage, Nothing, True)
                        End If
                        'loading HairsStyle
                        If detectedInfo.HairStyles IsNot Nothing AndAlso detectedInfo.HairStyles.Count > 0 Then
                            Dim hairsStyle = detectedInfo.HairStyles.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextLongHair, hairsStyle.LongHair, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextShortHair, hairsStyle.ShortHair, lstContent)
                            ' The Hat value is shown under the no-hair label.
                            GetPercentDetectedInfo(My.Resources.DisplayTextNoHair, hairsStyle.Hat, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextHairsStyle, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextHairsStyle, Nothing, True)
                        End If
                        'loading HairsColor
                        If detectedInfo.HairColors IsNot Nothing AndAlso detectedInfo.HairColors.Count > 0 Then
                            Dim hairsColor = detectedInfo.HairColors.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextBrownColorName, hairsColor.Brown, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextBlackColorName, hairsColor.Black, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextGoldColorName, hairsColor.Gold, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextGrayColorName, hairsColor.Gray, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextWhiteColorName, hairsColor.White, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextHairsColor, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextHairsColor, Nothing, True)
                        End If
                        'loading Tops Type
                        If detectedInfo.UpperGarments IsNot Nothing AndAlso detectedInfo.UpperGarments.Count > 0 Then
                            Dim tops As UpperGarmentThumbnailResponse = detectedInfo.UpperGarments.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextLongShirt, tops.LongSleeves, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextShortShirt, tops.ShortSleeves, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextTopsType, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextTopsType, Nothing, True)
                        End If
                        'loading Tops Color
                        If detectedInfo.UpperColors IsNot Nothing AndAlso detectedInfo.UpperColors.Count > 0 Then
                            Dim tops As UpperColorThumbnailResponse = detectedInfo.UpperColors.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextBlackColorName, tops.Black, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextBrownColorName, tops.Brown, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextWhiteColorName, tops.White, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextGrayColorName, tops.Gray, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextGreenColorName, tops.Green, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextRedColorName, tops.Red, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextBlueColorName, tops.Blue, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextYellowColorName, tops.Yellow, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextOrangeColorName, tops.Orange, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextPurpleColorName, tops.Purple, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextPinkColorName, tops.Pink, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextTopsColor, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextTopsColor, Nothing, True)
                        End If
                        'loading Bottoms Type
                        If detectedInfo.LowerGarments IsNot Nothing AndAlso detectedInfo.LowerGarments.Count > 0 Then
                            Dim bottoms As LowerGarmentThumbnailResponse = detectedInfo.LowerGarments.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextLongPants, bottoms.LongGarment, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextShortPants, bottoms.ShortGarment, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextBottomsType, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextBottomsType, Nothing, True)
                        End If
                        'loading Bottoms Color
                        If detectedInfo.LowerColors IsNot Nothing AndAlso detectedInfo.LowerColors.Count > 0 Then
                            Dim bottoms As LowerColorThumbnailResponse = detectedInfo.LowerColors.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextBlackColorName, bottoms.Black, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextBrownColorName, bottoms.Brown, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextWhiteColorName, bottoms.White, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextGrayColorName, bottoms.Gray, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextGreenColorName, bottoms.Green, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextRedColorName, bottoms.Red, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextBlueColorName, bottoms.Blue, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextYellowColorName, bottoms.Yellow, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextOrangeColorName, bottoms.Orange, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextPurpleColorName, bottoms.Purple, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextPinkColorName, bottoms.Pink, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextBottomsColor, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextBottomsColor, Nothing, True)
                        End If
                        'loading sunglasses
                        If detectedInfo.Sunglasses IsNot Nothing AndAlso detectedInfo.Sunglasses.Count > 0 Then
                            Dim sunglasses = detectedInfo.Sunglasses.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextNoGlasses, sunglasses.None, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextSungGlasses, sunglasses.Yes, lstContent)
                            ' The same resource text serves as the row title and as the label of
                            ' the positive candidate.
                            AddContentIntoInfolist(My.Resources.DisplayTextSungGlasses, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextSungGlasses, Nothing, True)
                        End If
                        'loading beard
                        If detectedInfo.Beards IsNot Nothing AndAlso detectedInfo.Beards.Count > 0 Then
                            Dim beard = detectedInfo.Beards.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextNoBeard, beard.None, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextBeard, beard.Yes, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextBeard, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextBeard, Nothing, True)
                        End If
                        'loading face masks
                        If detectedInfo.FaceMasks IsNot Nothing AndAlso detectedInfo.FaceMasks.Count > 0 Then
                            Dim masks = detectedInfo.FaceMasks.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextNoMask, masks.None, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextMask, masks.Yes, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextMask, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextMask, Nothing, True)
                        End If
                        'load WholeBody
                        If Not String.IsNullOrEmpty(detectedInfo.WholeBody) Then
                            ' Yes/no rows compare case-insensitively against "yes"; any other
                            ' non-empty value shows the None text. An empty value adds no row at
                            ' all. These titles have no trailing space, unlike the rows built by
                            ' AddContentIntoInfolist.
                            InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0}", My.Resources.DisplayTextDetectWholeBody), .ContentName = IIf(detectedInfo.WholeBody.ToLower().Equals("yes"), My.Resources.DisplayTextYes, My.Resources.DisplayTextNone)})
                        End If
                        'uppper body
                        If Not String.IsNullOrEmpty(detectedInfo.UpperBody) Then
                            InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0}", My.Resources.DisplayTextDetectUpperBody), .ContentName = IIf(detectedInfo.UpperBody.ToLower().Equals("yes"), My.Resources.DisplayTextYes, My.Resources.DisplayTextNone)})
                        End If
                        'face detected
                        If Not String.IsNullOrEmpty(detectedInfo.Face) Then
                            InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0}", My.Resources.DisplayTextDetectFace), .ContentName = IIf(detectedInfo.Face.ToLower().Equals("yes"), My.Resources.DisplayTextYes, My.Resources.DisplayTextNone)})
                        End If
                        'Day night
                        If Not String.IsNullOrEmpty(detectedInfo.Daynight) Then
                            ' Only "color" (in any case) shows the color text; any other non-empty
                            ' value is shown as monochrome.
                            InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0}", My.Resources.DisplayTextDayNight), .ContentName = IIf(detectedInfo.Daynight.ToLower().Equals("color"), My.Resources.DisplayTextColor, My.Resources.DisplayTextMonoChrome)})
                        End If
                        'Direction
                        If Not String.IsNullOrEmpty(detectedInfo.Direction) Then
                            ' Hyphens are replaced after translation, so an unknown code such as
                            ' "far-left" is shown as "far left". Any hyphen in the translated text
                            ' is replaced as well.
                            InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0}", My.Resources.DisplayTextDirection), .ContentName = GetDirection(detectedInfo.Direction).Replace("-", " ")})
                        End If
                    Case Constants.SystemType.Vehicle.ToString().ToLower()
                        'loading vehicletypes
                        If detectedInfo.VehicleTypes IsNot Nothing AndAlso detectedInfo.VehicleTypes.Count > 0 Then
                            ' Vehicles get only type, color, day/night and direction rows, and no
                            ' person attributes.
                            Dim vehicletypes = detectedInfo.VehicleTypes.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.VehicleTruckName, vehicletypes.Truck, lstContent)
                            GetPercentDetectedInfo(My.Resources.VehicleBusName, vehicletypes.Bus, lstContent)
                            GetPercentDetectedInfo(My.Resources.VehicleSUVName, vehicletypes.Suv, lstContent)
                            GetPercentDetectedInfo(My.Resources.VanVehicleName, vehicletypes.Van, lstContent)
                            GetPercentDetectedInfo(My.Resources.VehicleSedanName, vehicletypes.Sedan, lstContent)
                            GetPercentDetectedInfo(My.Resources.VehiclePickUpTruckName, vehicletypes.Pickup, lstContent)
                            GetPercentDetectedInfo(My.Resources.TwoWheelsVehicleName, vehicletypes.TwoWheels, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextVehicleType, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextVehicleType, Nothing, True)
                        End If
                        If detectedInfo.VehicleColors IsNot Nothing AndAlso detectedInfo.VehicleColors.Count > 0 Then
                            Dim vehicleColor = detectedInfo.VehicleColors.Item(0)
                            lstContent = New List(Of String)()
                            GetPercentDetectedInfo(My.Resources.DisplayTextBlackColorName, vehicleColor.Black, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextBrownColorName, vehicleColor.Brown, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextWhiteColorName, vehicleColor.White, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextGrayColorName, vehicleColor.Gray, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextGreenColorName, vehicleColor.Green, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextRedColorName, vehicleColor.Red, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextBlueColorName, vehicleColor.Blue, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextYellowColorName, vehicleColor.Yellow, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextOrangeColorName, vehicleColor.Orange, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextPurpleColorName, vehicleColor.Purple, lstContent)
                            GetPercentDetectedInfo(My.Resources.DisplayTextPinkColorName, vehicleColor.Pink, lstContent)
                            AddContentIntoInfolist(My.Resources.DisplayTextVehicleColor, lstContent)
                        Else
                            AddContentIntoInfolist(My.Resources.DisplayTextVehicleColor, Nothing, True)
                        End If
                        'Day night
                        If Not String.IsNullOrEmpty(detectedInfo.Daynight) Then
                            InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0}", My.Resources.DisplayTextDayNight), .ContentName = IIf(detectedInfo.Daynight.ToLower().Equals("color"), My.Resources.DisplayTextColor, My.Resources.DisplayTextMonoChrome)})
                        End If
                        'Direction
                        If Not String.IsNullOrEmpty(detectedInfo.Direction) Then
                            InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0}", My.Resources.DisplayTextDirection), .ContentName = GetDirection(detectedInfo.Direction).Replace("-", " ")})
                        End If
                End Select
                ' Adds an empty separator row between the attribute rows and the size and
                ' likelihood rows. It is added only when the list already holds rows, which
                ' includes rows left from an earlier call.
                If InfoList.Count > 0 Then
                    InfoList.Add(New DetectedInfoItem())
                End If
                ' Only the first recommended-size entry is read, and each of its two rows is added
                ' independently of the other.
                If detectedInfo.RecommendedSize IsNot Nothing AndAlso detectedInfo.RecommendedSize.Count > 0 Then
                    Dim recommendedSizes As RecommendedSizeThumbnailResponse = detectedInfo.RecommendedSize(0)
                    If Not recommendedSizes.Recommended Is Nothing Then
                        InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0}", My.Resources.DisplayTextRecommendedSize), .ContentName = IIf(recommendedSizes.Recommended.ToLower().Equals("yes"), My.Resources.DisplayTextYes, My.Resources.DisplayTextNone)})
                    End If
                    If Not recommendedSizes.DetectPixelWidth Is Nothing AndAlso Not recommendedSizes.DetectPixelHeight Is Nothing Then
                        ' Both dimensions must be present. For example, a width of 120 and a
                        ' height of 240 show "120x240".
                        InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0}", My.Resources.DisplayTextDetectSize), .ContentName = String.Format("{0}x{1}", recommendedSizes.DetectPixelWidth, recommendedSizes.DetectPixelHeight)})
                    End If
                End If
                If detectedInfo.Likelihood IsNot Nothing Then
                    ' Unlike GetPercentDetectedInfo, this uses Math.Round's default midpoint mode,
                    ' keeps the value as a Double, and does not skip zero. For example, 0.5 shows
                    ' "50%", and 0 shows "0%". CDbl throws if Likelihood cannot be converted.
                    InfoList.Add(New DetectedInfoItem() With {.TitleName = String.Format("{0}", My.Resources.DisplayTextLikelihood), .ContentName = String.Format("{0}%", (Math.Round(CDbl(detectedInfo.Likelihood), 2) * 100).ToString())})
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Translates the eight case-sensitive position codes to display text; any other input,
    ''' including a different letter case, is returned unchanged.
    ''' </summary>
    Private Function GetDirection(detectInfo As String) As String
        Dim direction As String = detectInfo
        Select Case detectInfo
            Case "top-middle"
                direction = My.Resources.DisplayTextDirectionTopMiddle
            Case "upper-right-corner"
                direction = My.Resources.DisplayTextDirectionUpperRightCorner
            Case "middle-right"
                direction = My.Resources.DisplayTextDirectionMiddleRight
            Case "lower-right-corner"
                direction = My.Resources.DisplayTextDirectionLowerRightCorner
            Case "bottom-middle"
                direction = My.Resources.DisplayTextDirectionBottomMiddle
            Case "lower-left-corner"
                direction = My.Resources.DisplayTextDirectionLowerLeftCorner
            Case "middle-left"
                direction = My.Resources.DisplayTextDirectionMiddleLeft
            Case "upper-left-corner"
                direction = My.Resources.DisplayTextDirectionUpperLeftCorner
        End Select
        Return direction
    End Function

    Private Sub LoadCameraInfo(cameraInfo As AICameraInfo)
        ' Assigns through the property so that the view is notified of the new camera.
        Me.CameraInfo = cameraInfo
    End Sub

    ''' <summary>
    ''' Looks for the first map in the shared list that the user may view and that has an item
    ''' linked to cameraId. On success, it builds a playback-pane MapContainer filtered to that
    ''' camera and sets the flags to map shown. On failure, it sets ContentText to one of two
    ''' messages and sets the flags to camera not on map. A width or height of 0 or less keeps the
    ''' container's own size.
    ''' </summary>
    Public Sub LoadMapContainerInfo(cameraId As String, Optional width As Double = 0, Optional height As Double = 0)
        Dim mapContainer As MapContainer = Nothing
        Dim isExistMapInfo As Boolean = False
        ' With no map locations loaded, the permission message is shown, not the "map does not
        ' contain the camera" message.
        If Not IsNothing(AIPluginViewModel.MapLocations) AndAlso AIPluginViewModel.MapLocations.Count > 0 Then
            ' Each key/value pair grants access: a True key grants every map, and otherwise the
            ' collection lists the permitted integer map IDs.
            Dim mapPermissions As Dictionary(Of Boolean, Collection(Of Integer)) = ASM300Service.GetUserAvailableMapLists()
            If mapPermissions IsNot Nothing AndAlso mapPermissions.Count > 0 Then
                For Each item As AIMapInfo In AIPluginViewModel.MapLocations
                    For Each cameraItem As FacilityMapItemInfo In item.FacilityMapItems
                        ' A camera is matched by equality of the item's LinkId with cameraId; the
                        ' permission check runs only for items that match.
                        If cameraItem.LinkId.Equals(cameraId) Then
                            For Each pair As KeyValuePair(Of Boolean, Collection(Of Integer)) In mapPermissions
                                ' Or is not short-circuit, so Value.Contains and
                                ' Integer.Parse(item.MapID) run for every pair even when Key is
                                ' True. MapID must therefore be an integer string, or
                                ' Integer.Parse throws.
                                If pair.Key Or pair.Value.Contains(Integer.Parse(item.MapID)) Then
                                    isExistMapInfo = True
                                    mapContainer = New MapContainer(False)
                                    mapContainer.MapItemType = Constants.MapItemTypes.PlaybackPane
                                    ' The filter holds only this camera, so the container is
                                    ' limited to the camera being analysed.
                                    mapContainer.FilterCameras = New List(Of MapCameraItem)() From {
                                        New MapCameraItem() With {
                                            .CameraId = cameraId
                                        }
                                    }
                                    mapContainer.Map = item
                                    If width > 0 Then
                                        mapContainer.Width = width
                                    End If
                                    If height > 0 Then
                                        mapContainer.Height = height
                                    End If

                                    ' Called after Map and any size override are set, so the
                                    ' default image is prepared for the final map and dimensions.
                                    mapContainer.SetDefaultOriginalImage()

                                    Me.MapContainerInfo = mapContainer
                                    ' The handler is attached to the stored container, and Dispose
                                    ' removes it from the same object.
                                    AddHandler CType(Me.MapContainerInfo, MapContainer).OnHandlePreviewMouseWheel, AddressOf HandlePreventMouseWheel
                                    ' Leaves the permission loop once one grant matches; the next
                                    ' check then leaves the item loop.
                                    Exit For
                                End If
                            Next
                        End If
                        If isExistMapInfo Then
                            Exit For
                        End If
                    Next
                    ' The first permitted map that contains the camera wins, and the remaining
                    ' maps are not searched.
                    If mapContainer IsNot Nothing Then
                        Me.IsNotExistCameraInMap = False
                        Me.IsMapInfoExist = True
                        Exit For
                    End If
                Next
                If mapContainer Is Nothing Then
                    Dim message = My.Resources.MapIsNotContainAnyCameraMessage
                    ' The resource text stores line breaks as the XML character reference "&#10;",
                    ' which is turned into real newlines before display.
                    If message.Contains("&#10;") Then
                        message = message.Replace("&#10;", Environment.NewLine)
                    End If
                    Me.ContentText = message
                    Me.IsNotExistCameraInMap = True
                    Me.IsMapInfoExist = False
                End If
            Else
                'not permission in maps
                If Not isExistMapInfo Then
                    Dim message = My.Resources.ViewMapPermissionMessage
                    If message.Contains("&#10;") Then
                        message = message.Replace("&#10;", Environment.NewLine)
                    End If
                    Me.ContentText = message
                    Me.IsNotExistCameraInMap = True
                    Me.IsMapInfoExist = False
                End If
            End If
        Else
            'not permission in maps
            Dim message = My.Resources.ViewMapPermissionMessage
            If message.Contains("&#10;") Then
                message = message.Replace("&#10;", Environment.NewLine)
            End If
            Me.ContentText = message
            Me.IsNotExistCameraInMap = True
            Me.IsMapInfoExist = False
        End If
    End Sub

    ''' <summary>
    ''' Forwards the container's flag unchanged to subscribers of OnHandlePreventMouseWheel.
    ''' </summary>
    Private Sub HandlePreventMouseWheel(isStopSroll As Boolean)
        RaiseEvent OnHandlePreventMouseWheel(isStopSroll)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set once cleanup has run, so later calls to Dispose do nothing.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' Exact type comparison, so an object of a type derived from MapContainer is not
                ' unhooked or disposed here.
                If MapContainerInfo IsNot Nothing AndAlso MapContainerInfo.GetType() Is GetType(MapContainer) Then
                    ' Detached before Dispose so the disposed container cannot keep calling back
                    ' into this view model.
                    RemoveHandler CType(MapContainerInfo, MapContainer).OnHandlePreviewMouseWheel, AddressOf HandlePreventMouseWheel
                    CType(MapContainerInfo, MapContainer).Dispose()
                    MapContainerInfo = Nothing
                End If
                ' Clearing and nulling go through the setter, so bound views receive
                ' PropertyChanged with a null value. Later calls to LoadDetectedInfo would then
                ' fail on the null list.
                If InfoList IsNot Nothing Then
                    InfoList.Clear()
                    InfoList = Nothing
                End If
                ' CameraInfo is disposed here even though it arrived from outside through
                ' LoadDataControl.
                If Not CameraInfo Is Nothing Then
                    CameraInfo.Dispose()
                    CameraInfo = Nothing
                End If
            End If
            ' Marked disposed even when disposing is False, in which case the managed objects
            ' above are left alone.
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose

        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Dispose(True) has already released everything, so finalization is suppressed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
