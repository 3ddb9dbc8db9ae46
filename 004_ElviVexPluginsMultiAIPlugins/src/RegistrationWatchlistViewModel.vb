' Holds the editable state of one people or vehicle watchlist registration for a WPF view, and
' sends it to the server as a matching-list request. The constructor takes a name, a base64
' thumbnail and a list of scored attributes, and ParseFeatureItemAttribute turns those attributes
' into display rows in ObjectAttributes. Style and colour keys that share a display title are
' merged into one row with a colour swatch. RegisterPeoleWatchlist or RegisterVehicleWatchlist
' checks the name and calls CreateBodyContentRequest, which gets the selected cameras through
' events and copies the rows' request values back through SetFeatureItemIntoBodyContent. The
' outcome is then shown in a message box. WatchlistType, set in the constructor, picks both the
' parsing branch and which request section is filled.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Imports System.Windows.Controls
Imports System.Windows.Media
''' <summary>
''' Implements IDisposable so the owner can release the attribute rows, the matching-status items
''' and the last vehicle row built; cleanup only happens when Dispose is called.
''' </summary>
Public Class RegistrationWatchlistViewModel
    Implements IDisposable, INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged for WPF bindings. Each notifying setter passes its own name as a
    ''' literal string, so renaming a property means updating that string too.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region " Events "

    ''' <summary>
    ''' Raised while a request is built to collect the cameras the view has selected. The list is
    ''' passed ByRef, so a handler may fill it or replace it. CreateBodyContentRequest only uses it
    ''' when it comes back non-empty.
    ''' </summary>
    Public Event OnHandleGetCameraPeopleRegistered(ByRef cameraPeopleRegistered As List(Of CameraSectionItem))
    ''' <summary>
    ''' Vehicle version of the event above, raised only when WatchlistType is not PeopleWatchlist.
    ''' </summary>
    Public Event OnHandleGetCameraVehicleRegistered(ByRef cameraVehicleRegistered As List(Of CameraSectionItem))

#End Region

#Region " Field "
    ''' <summary>
    ''' Holds the row most recently built by CreateNewFeatureVehicleItemAttribute, even when that
    ''' method returned Nothing because no vehicle key was present. Dispose disposes whatever it
    ''' still holds.
    ''' </summary>
    Private _AttributeItem As AttributeItem
    Private _Base64ThumbnailString As String
    ''' <summary>
    ''' Display rows, one per attribute title. ParseFeatureItemAttribute rebuilds them in place, and
    ''' SetFeatureItemIntoBodyContent reads them back to fill the request.
    ''' </summary>
    Private _ObjectAttributes As ObservableCollection(Of AttributeItem)

    ''' <summary>
    ''' Set to True only while ObjectAttributes holds the NoAttribute placeholder row.
    ''' </summary>
    Private _IsItalic As Boolean
    Private _WatchlistName As String
    Private _IsExpiredDateItem As Boolean
    ''' <summary>
    ''' Local time picked by the user; it is converted to UTC only when written into the request.
    ''' </summary>
    Private _ExpiredDateValue As DateTime

    Private _IsDisableMatching As Boolean
    Private _IsDeleteRegistration As Boolean

    Private _RemarksValue As String
    ''' <summary>
    ''' The two On/Off choices built by the constructor. The first checked one decides the request's
    ''' MatchingStatus.
    ''' </summary>
    Private _MatchingStatusList As ObservableCollection(Of FaceMatchingMatchingStatusItem)

    Private _IsEnableRegisterButton As Boolean
    Private _IsHasAttribute As Boolean

    ''' <summary>
    ''' Start as True and False; in this class only their setters change them afterwards.
    ''' </summary>
    Private _IsVisbleMaximize As Boolean = True
    Private _IsVisbleRestore As Boolean = False

    ''' <summary>
    ''' Decides both the attribute parsing branch and whether the people or the vehicle section of
    ''' the request is filled.
    ''' </summary>
    Private _WatchlistType As Constants.ControlParmeterType
#End Region

#Region " Property "

    ''' <summary>
    ''' Setting this raises no PropertyChanged, neither for itself nor for ImageSourceThumbnail.
    ''' </summary>
    Public Property Base64ThumbnailString As String
        Get
            Return _Base64ThumbnailString
        End Get
        Set(value As String)
            _Base64ThumbnailString = value
        End Set
    End Property

    ''' <summary>
    ''' Decodes the base64 text again through BaseViewModel.Base64ToImage on every read. A null or
    ''' empty string returns Nothing without calling the decoder.
    ''' </summary>
    Public ReadOnly Property ImageSourceThumbnail As ImageSource
        Get
            If Not String.IsNullOrEmpty(Base64ThumbnailString) Then
                Return BaseViewModel.Base64ToImage(Base64ThumbnailString)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property ObjectAttributes As ObservableCollection(Of AttributeItem)
        Get
            Return _ObjectAttributes
        End Get
        Set(value As ObservableCollection(Of AttributeItem))
            _ObjectAttributes = value
            OnPropertyChanged("ObjectAttributes")
        End Set
    End Property

    Public Property IsItalic As Boolean
        Get
            Return _IsItalic
        End Get
        Set(value As Boolean)
            _IsItalic = value
            OnPropertyChanged("IsItalic")
        End Set
    End Property

    Public Property WatchlistName As String
        Get
            Return _WatchlistName
        End Get
        Set(value As String)
            ' Names over 64 characters are reported and then cut, not rejected. For example, a
            ' 70-character name shows the exceed message and keeps its first 64 characters. The
            ' constructor goes through this setter, so an overlong name passed in shows the
            ' message during construction. Nothing passes through untouched.
            If Not String.IsNullOrEmpty(value) AndAlso value.Length > 64 Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistNameExceedMessage, My.Resources.Resources.MenuPluginSetup, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                value = value.Substring(0, 64)
            End If
            _WatchlistName = value
            OnPropertyChanged("WatchlistName")
        End Set
    End Property

    Public Property IsExpiredDateItem As Boolean
        Get
            Return _IsExpiredDateItem
        End Get
        Set(value As Boolean)
            _IsExpiredDateItem = value
            OnPropertyChanged("IsExpiredDateItem")
        End Set
    End Property

    Public Property ExpiredDateValue As DateTime
        Get
            Return _ExpiredDateValue
        End Get
        Set(value As DateTime)
            _ExpiredDateValue = value
            OnPropertyChanged("ExpiredDateValue")
        End Set
    End Property

    Public Property IsDisableMatching As Boolean
        Get
            Return _IsDisableMatching
        End Get
        Set(value As Boolean)
            _IsDisableMatching = value
            OnPropertyChanged("IsDisableMatching")
        End Set
    End Property

    Public Property IsDeleteRegistration As Boolean
        Get
            Return _IsDeleteRegistration
        End Get
        Set(value As Boolean)
            _IsDeleteRegistration = value
            OnPropertyChanged("IsDeleteRegistration")
        End Set
    End Property

    Public Property RemarksValue As String
        Get
            Return _RemarksValue
        End Get
        Set(value As String)
            ' Same rule with a 250-character limit: a 300-character remark is reported and stored
            ' as its first 250 characters. Nothing is stored as Nothing without a message.
            If value IsNot Nothing AndAlso value.Length > 250 Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistRemarkExceedMessage, My.Resources.Resources.MenuPluginSetup, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                value = value.Substring(0, 250)
            End If
            _RemarksValue = value
            OnPropertyChanged("RemarksValue")
        End Set
    End Property

    Public Property MatchingStatusList As ObservableCollection(Of FaceMatchingMatchingStatusItem)
        Get
            Return _MatchingStatusList
        End Get
        Set(value As ObservableCollection(Of FaceMatchingMatchingStatusItem))
            _MatchingStatusList = value
            OnPropertyChanged("MatchingStatusList")
        End Set
    End Property

    Public Property IsEnableRegisterButton As Boolean
        Get
            Return _IsEnableRegisterButton
        End Get
        Set(value As Boolean)
            _IsEnableRegisterButton = value
            OnPropertyChanged("IsEnableRegisterButton")
        End Set
    End Property

    Public Property IsHasAttribute As Boolean
        Get
            Return _IsHasAttribute
        End Get
        Set(value As Boolean)
            _IsHasAttribute = value
            OnPropertyChanged("IsHasAttribute")
        End Set
    End Property

    Public Property IsVisbleMaximize As Boolean
        Get
            Return _IsVisbleMaximize
        End Get
        Set(value As Boolean)
            _IsVisbleMaximize = value
            OnPropertyChanged("IsVisbleMaximize")
        End Set
    End Property

    Public Property IsVisbleRestore As Boolean
        Get
            Return _IsVisbleRestore
        End Get
        Set(value As Boolean)
            _IsVisbleRestore = value
            OnPropertyChanged("IsVisbleRestore")
        End Set
    End Property

    Public Property WatchlistType As Constants.ControlParmeterType
        Get
            Return _WatchlistType
        End Get
        Set(value As Constants.ControlParmeterType)
            _WatchlistType = value
            OnPropertyChanged("WatchlistType")
        End Set
    End Property

#End Region

#Region " Contructor "

    ''' <summary>
    ''' The order matters. The name goes through its setter for truncation, then the defaults are
    ''' set. The attributes are parsed before the register button state is decided, because that
    ''' decision reads the parse result.
    ''' </summary>
    Public Sub New(ByVal watchlistType As Constants.ControlParmeterType, ByVal watchlistName As String, ByVal base64Thumbnail As String, ByVal attibutes As List(Of HighScoreAttribute))
        Base64ThumbnailString = base64Thumbnail
        Me.WatchlistName = watchlistName
        Me.WatchlistType = watchlistType
        IsExpiredDateItem = False
        ' The default expiry is two days from now in local time. It is only used if
        ' IsExpiredDateItem is later turned on.
        ExpiredDateValue = Date.Now.AddDays(2)
        IsDisableMatching = True
        IsDeleteRegistration = False

        ' Both start enabled and are turned off below when parsing produced no usable attribute
        ' row.
        IsHasAttribute = True
        IsEnableRegisterButton = True

        ParseFeatureItemAttribute(attibutes, watchlistType, "")
        ' Disabled when attributes is Nothing, even though parsing then adds the placeholder row.
        ' Also disabled when no row was produced, for example a people list whose keys all fall
        ' outside the known cases, or a type that is neither people nor vehicle. A vehicle list
        ' with neither type nor colour still gets the placeholder row and stays enabled.
        If attibutes Is Nothing OrElse ObjectAttributes Is Nothing OrElse ObjectAttributes.Count = 0 Then
            IsHasAttribute = False
            IsEnableRegisterButton = False
        End If

        ' On is checked by default, so CreateBodyContentRequest sends MatchingStatus "enable"
        ' unless the user picks Off.
        If MatchingStatusList Is Nothing Then
            MatchingStatusList = New ObservableCollection(Of FaceMatchingMatchingStatusItem)({
                    New FaceMatchingMatchingStatusItem() With {.IsChecked = True, .MatchingName = My.Resources.Resources.DisplayTextFaceOn},
                    New FaceMatchingMatchingStatusItem() With {.IsChecked = False, .MatchingName = My.Resources.Resources.DisplayTextFaceOff}
                            })
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds ObjectAttributes from the scored attributes. People keys go to
    ''' CreateNewFeatureItemAttribute, one row per display title. Vehicle keys go to
    ''' CreateNewFeatureVehicleItemAttribute as one combined row. A Nothing list yields a single
    ''' italic placeholder row.
    ''' </summary>
    Private Sub ParseFeatureItemAttribute(ByVal attributes As List(Of HighScoreAttribute), ByVal watchlistType As Constants.ControlParmeterType, Optional ByVal dayNight As String = "")
        Try
            ' The existing collection is cleared, not replaced, so after the first call no
            ' PropertyChanged is raised for ObjectAttributes. Clearing is also needed because the
            ' row builders find existing rows by title and would otherwise merge into stale rows.
            If ObjectAttributes Is Nothing Then ObjectAttributes = New ObservableCollection(Of AttributeItem)
            ObjectAttributes.Clear()

            IsItalic = False

            Dim vAttributeItem As AttributeItem = Nothing
            ' A Nothing list ends parsing at once, leaving only the placeholder row.
            If attributes Is Nothing Then
                IsItalic = True
                'Add attribuite default
                vAttributeItem = New AttributeItem With {.FeatureItemTitle = My.Resources.Resources.NoAttribute}
                ObjectAttributes.Add(vAttributeItem)
                Exit Sub
            End If

            If watchlistType = Constants.ControlParmeterType.PeopleWatchlist Then

                ' Keys not listed below leave vAttributeItem at Nothing and are skipped. Paired
                ' keys such as hair_style and hair_color share one title. The second key of a pair
                ' merges into the first key's row, and the builder returns Nothing for it.
                For Each atr In attributes
                    Select Case atr.AttributeItem
                        Case "gender"
                            vAttributeItem = CreateNewFeatureItemAttribute(atr, My.Resources.Resources.DisplayTextGender)
                        Case "age"
                            vAttributeItem = CreateNewFeatureItemAttribute(atr, My.Resources.Resources.DisplayTextAge)
                        Case "hair_style", "hair_color"
                            vAttributeItem = CreateNewFeatureItemAttribute(atr, My.Resources.Resources.DisplayTextHair)
                        Case "upper_garment", "upper_color"
                            vAttributeItem = CreateNewFeatureItemAttribute(atr, My.Resources.Resources.DisplayTextTops)
                        Case "lower_garment", "lower_color"
                            vAttributeItem = CreateNewFeatureItemAttribute(atr, My.Resources.Resources.FeatureBottoms)
                        Case "belongings"
                            vAttributeItem = CreateNewFeatureItemAttribute(atr, My.Resources.Resources.DisplayTextBag)
                        Case "sunglasses"
                            vAttributeItem = CreateNewFeatureItemAttribute(atr, My.Resources.Resources.DisplayTextSungGlasses)
                        Case "beard"
                            vAttributeItem = CreateNewFeatureItemAttribute(atr, My.Resources.Resources.DisplayTextBeard)
                        Case "face_mask"
                            vAttributeItem = CreateNewFeatureItemAttribute(atr, My.Resources.Resources.DisplayTextMask)
                    End Select

                    If vAttributeItem IsNot Nothing Then
                        ObjectAttributes.Add(vAttributeItem)
                        ' Reset after each add. Without it, an unlisted key or a merged pair
                        ' member coming after an added row would add that same row a second time.
                        vAttributeItem = Nothing
                    End If
                Next
            ElseIf watchlistType = Constants.ControlParmeterType.VehicleWatchlist Then
                ' Only the first attribute of each vehicle key is used. A missing key gives
                ' Nothing, which the builder treats as absent.
                Dim vehicleTypeAttr = attributes.Where(Function(x) x.AttributeItem = "vehicle_type").FirstOrDefault()
                Dim vehicleColorAttr = attributes.Where(Function(x) x.AttributeItem = "vehicle_color").FirstOrDefault()
                vAttributeItem = CreateNewFeatureVehicleItemAttribute(vehicleTypeAttr, vehicleColorAttr, My.Resources.Resources.DisplayTextVehicle)
                ' Nothing here means neither a type nor a colour was found, so the italic
                ' placeholder is shown instead.
                If vAttributeItem IsNot Nothing Then
                    ObjectAttributes.Add(vAttributeItem)
                Else
                    IsItalic = True
                    'Add attribuite default
                    vAttributeItem = New AttributeItem With {.FeatureItemTitle = My.Resources.Resources.NoAttribute}
                    ObjectAttributes.Add(vAttributeItem)
                End If
                vAttributeItem = Nothing
            End If
        Catch ex As Exception
            ' Rows added before a failure stay in ObjectAttributes; the exception is only logged.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#Region "Attribute Detail"

    ''' <summary>
    ''' Builds the single vehicle row: the type sets its text and type request value, and the colour
    ''' adds a swatch and a colour request value. Returns Nothing when both inputs are Nothing, so
    ''' the caller can show the placeholder. Also returns Nothing on any exception.
    ''' </summary>
    Private Function CreateNewFeatureVehicleItemAttribute(highScoreVehicleType As HighScoreAttribute, highScoreVehicleColor As HighScoreAttribute, featureTitle As String) As AttributeItem
        _AttributeItem = Nothing
        Try
            Dim isCheck As Boolean = True
            ' Requires ObjectAttributes to exist, which ParseFeatureItemAttribute ensures. The row
            ' is found by its title containing featureTitle. After the caller's clear none exists,
            ' so a new row is created, titled with a trailing colon.
            _AttributeItem = _ObjectAttributes.FirstOrDefault(Function(a) a.FeatureItemTitle.Contains(featureTitle))
            If _AttributeItem Is Nothing Then
                'create new
                _AttributeItem = New AttributeItem With {.FeatureItemTitle = String.Format("{0}:", featureTitle)}
            End If

            If Not highScoreVehicleType Is Nothing Then
                ' For example, vehicle_type "sedan" gives the text VehicleSedanName,
                ' FeatureItemType "vehicle_type" and the request value "sedan". An unknown type
                ' gives empty text but still keeps the raw request value.
                _AttributeItem.FeatureItemText = ParseVehicleType(highScoreVehicleType.AttributeValue)
                _AttributeItem.FeatureItemType = highScoreVehicleType.AttributeItem
                _AttributeItem.FeatureItemTypeValueRequest = highScoreVehicleType.AttributeValue
                isCheck = False
            End If

            If Not highScoreVehicleColor Is Nothing Then
                ' A swatch is only set when the row has none yet, so the first colour applied to a
                ' row wins.
                If _AttributeItem.FeatureItemColor Is Nothing OrElse _AttributeItem.FeatureItemColor.Content Is Nothing Then
                    ' When no type came first, the row takes the colour key as its type.
                    ' SetFeatureItemIntoBodyContent handles that the same as vehicle_type.
                    If _AttributeItem.FeatureItemType Is Nothing Then
                        _AttributeItem.FeatureItemType = highScoreVehicleColor.AttributeItem
                    End If
                    Select Case highScoreVehicleColor.AttributeItem
                        Case "vehicle_color"
                            Dim vColor As String = highScoreVehicleColor.AttributeValue
                            ' Known enum names are replaced by a System.Drawing colour name the
                            ' BrushConverter can parse; for example, "red" becomes "OrangeRed".
                            ' Any other value is passed to the converter unchanged.
                            Select Case highScoreVehicleColor.AttributeValue
                                Case Constants.ColorValue.black.ToString()
                                    vColor = System.Drawing.Color.Black.Name
                                Case Constants.ColorValue.brown.ToString()
                                    vColor = System.Drawing.Color.SaddleBrown.Name
                                Case Constants.ColorValue.blue.ToString()
                                    vColor = System.Drawing.Color.Blue.Name
                                Case Constants.ColorValue.gray.ToString()
                                    vColor = System.Drawing.Color.Gray.Name
                                Case Constants.ColorValue.green.ToString()
                                    vColor = System.Drawing.Color.Green.Name
                                Case Constants.ColorValue.orange.ToString()
                                    vColor = System.Drawing.Color.Orange.Name
                                Case Constants.ColorValue.purple.ToString()
                                    vColor = System.Drawing.Color.DarkViolet.Name
                                Case Constants.ColorValue.pink.ToString()
                                    vColor = System.Drawing.Color.HotPink.Name
                                Case Constants.ColorValue.yellow.ToString()
                                    vColor = System.Drawing.Color.Yellow.Name
                                Case Constants.ColorValue.white.ToString()
                                    vColor = System.Drawing.Color.White.Name
                                Case Constants.ColorValue.red.ToString()
                                    vColor = System.Drawing.Color.OrangeRed.Name
                            End Select
                            Dim VColorWrapPanel = New WrapPanel With {.Orientation = Orientation.Horizontal}
                            ' If the converter cannot parse vColor it throws. The catch logs it
                            ' and Nothing is returned, so the caller falls back to the
                            ' placeholder.
                            Dim VColorImage = New ColorSelection With {.BG = CType(New BrushConverter().ConvertFrom(vColor), Brush)}
                            VColorWrapPanel.Children.Add(VColorImage)

                            If _AttributeItem.FeatureItemColor Is Nothing Then
                                _AttributeItem.FeatureItemColor = New ContentControl
                            End If
                            ' The swatch sits in a horizontal WrapPanel hosted by the row's
                            ' ContentControl, which is created on first use.
                            _AttributeItem.FeatureItemColor.Content = VColorWrapPanel
                            _AttributeItem.FeatureItemColorValueRequest = highScoreVehicleColor.AttributeValue
                    End Select
                    isCheck = False
                End If
            End If


            ' isCheck stays True only when neither attribute was given.
            If isCheck Then Return Nothing
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            _AttributeItem = Nothing
        End Try

        Return _AttributeItem
    End Function

    ''' <summary>
    ''' Maps a raw vehicle type to its display name by exact, case-sensitive match. Anything else,
    ''' including other casings, gives an empty string.
    ''' </summary>
    Private Function ParseVehicleType(ByVal vehicleTypeValue As String) As String
        Select Case vehicleTypeValue
            Case "suv"
                Return My.Resources.Resources.VehicleSUVName
            Case "van"
                Return My.Resources.Resources.VanVehicleName
            Case "bus"
                Return My.Resources.Resources.VehicleBusName
            Case "sedan"
                Return My.Resources.Resources.VehicleSedanName
            Case "truck"
                Return My.Resources.Resources.VehicleTruckName
            Case "pickup"
                Return My.Resources.Resources.VehiclePickUpTruckName
            Case "two-wheels"
                Return My.Resources.Resources.TwoWheelsVehicleName
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Builds or updates the people row for one attribute under the given title. Whichever key of a
    ''' style/colour pair comes first creates the row and returns it; the other fills in the missing
    ''' part in place. With hair_style then hair_color, the first call creates the row with the
    ''' parsed style text and request value, and the second adds the swatch and colour request
    ''' value. In the reverse order, the colour creates the row with its raw value as text, and
    ''' hair_style later fills the text and the type request value.
    ''' </summary>
    Private Function CreateNewFeatureItemAttribute(highScore As HighScoreAttribute, featureTitle As String) As AttributeItem
        Dim vAttributeItem As AttributeItem = Nothing
        Try
            Dim isCheck As Boolean = True
            ' The lookup is by the title containing featureTitle, so one title never gets two
            ' rows.
            vAttributeItem = _ObjectAttributes.FirstOrDefault(Function(a) a.FeatureItemTitle.Contains(featureTitle))
            If vAttributeItem Is Nothing Then
                'create new
                vAttributeItem = New AttributeItem With {.FeatureItemTitle = String.Format("{0}:", featureTitle), .FeatureItemColor = Nothing, .FeatureItemText = highScore.AttributeValue, .FeatureItemType = highScore.AttributeItem}

                ' Colour keys keep the raw value from the initializer as their text and leave
                ' FeatureItemTypeValueRequest empty. That empty value is what lets a later style
                ' or garment key fill in the row.
                If Not highScore.AttributeItem.Equals("hair_color") AndAlso
                    Not highScore.AttributeItem.Equals("upper_color") AndAlso
                    Not highScore.AttributeItem.Equals("bag_color") AndAlso
                    Not highScore.AttributeItem.Equals("shoes_color") AndAlso
                    Not highScore.AttributeItem.Equals("lower_color") Then
                    vAttributeItem.FeatureItemText = ParseInformation(highScore)  'hair style - hair color
                    vAttributeItem.FeatureItemTypeValueRequest = highScore.AttributeValue
                End If
                ' Marks the row as new, so it is returned and the caller adds it.
                isCheck = False
            ElseIf String.IsNullOrEmpty(vAttributeItem.FeatureItemTypeValueRequest) AndAlso
                Not highScore.AttributeItem.Equals("hair_color") AndAlso
                Not highScore.AttributeItem.Equals("upper_color") AndAlso
                Not highScore.AttributeItem.Equals("bag_color") AndAlso
                Not highScore.AttributeItem.Equals("shoes_color") AndAlso
                Not highScore.AttributeItem.Equals("lower_color") Then
                ' A row created by a colour key gets its style or garment value filled in place.
                vAttributeItem.FeatureItemText = ParseInformation(highScore)
                vAttributeItem.FeatureItemTypeValueRequest = highScore.AttributeValue
            End If

            If Not vAttributeItem Is Nothing Then
                ' Only the first colour that reaches a row sets its swatch; a later colour key
                ' with the same title is ignored.
                If vAttributeItem.FeatureItemColor Is Nothing OrElse vAttributeItem.FeatureItemColor.Content Is Nothing Then
                    Select Case highScore.AttributeItem
                        Case "hair_color", "upper_color", "lower_color", "bag_color", "shoes_color"
                            Dim vColor As String = highScore.AttributeValue
                            ' This table covers more colour names than the vehicle one. Unmatched
                            ' values go to the BrushConverter as they are.
                            Select Case highScore.AttributeValue
                                Case Constants.ColorValue.brown.ToString()
                                    vColor = System.Drawing.Color.SaddleBrown.Name
                                Case Constants.ColorValue.purple.ToString()
                                    vColor = System.Drawing.Color.DarkViolet.Name
                                Case Constants.ColorValue.pink.ToString()
                                    vColor = System.Drawing.Color.HotPink.Name
                                Case Constants.ColorValue.red.ToString()
                                    vColor = System.Drawing.Color.OrangeRed.Name
                                Case Constants.ColorValue.white.ToString()
                                    vColor = System.Drawing.Color.White.Name
                                Case Constants.ColorValue.gray.ToString()
                                    vColor = System.Drawing.Color.Gray.Name
                                Case Constants.ColorValue.black.ToString()
                                    vColor = System.Drawing.Color.Black.Name
                                Case Constants.ColorValue.blue.ToString()
                                    vColor = System.Drawing.Color.Blue.Name
                                Case Constants.ColorValue.green.ToString()
                                    vColor = System.Drawing.Color.Green.Name
                                Case Constants.ColorValue.yellow.ToString()
                                    vColor = System.Drawing.Color.Yellow.Name
                                Case Constants.ColorValue.orange.ToString()
                                    vColor = System.Drawing.Color.Orange.Name
                                Case Constants.ColorValue.aqua.ToString()
                                    vColor = System.Drawing.Color.Aqua.Name
                                Case Constants.ColorValue.beige.ToString()
                                    vColor = System.Drawing.Color.Beige.Name
                                Case Constants.ColorValue.limo.ToString()
                                    vColor = System.Drawing.Color.Lime.Name
                                Case Constants.ColorValue.navy.ToString()
                                    vColor = System.Drawing.Color.Navy.Name
                                Case Constants.ColorValue.gold.ToString()
                                    vColor = System.Drawing.Color.Gold.Name
                            End Select
                            Dim VColorWrapPanel = New WrapPanel With {.Orientation = Orientation.Horizontal}
                            Dim VColorImage = New ColorSelection With {.BG = CType(New BrushConverter().ConvertFrom(vColor), Brush)}
                            VColorWrapPanel.Children.Add(VColorImage)

                            If vAttributeItem.FeatureItemColor Is Nothing Then
                                vAttributeItem.FeatureItemColor = New ContentControl
                            End If
                            vAttributeItem.FeatureItemColor.Content = VColorWrapPanel
                            vAttributeItem.FeatureItemColorValueRequest = highScore.AttributeValue
                    End Select
                End If
            End If


            ' An existing row found by title only gets its colour swatch or its missing style or
            ' garment value filled in place, and it is already in ObjectAttributes. Nothing is
            ' returned so the caller does not add it a second time; only a newly created row is
            ' returned.
            If isCheck Then vAttributeItem = Nothing
        Catch ex As Exception
            ' Any exception drops this attribute: it is logged and Nothing is returned. Examples
            ' are an unparseable colour, or a lookup in ParseInformation that found no entry.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            vAttributeItem = Nothing
        End Try

        Return vAttributeItem
    End Function

    ''' <summary>
    ''' Turns a raw attribute value into display text. Matching uses a lower-cased copy, but a key
    ''' with no case below, such as age, returns the original value unchanged.
    ''' </summary>
    Private Function ParseInformation(highCoreAttribute As HighScoreAttribute) As String
        Dim value As String = highCoreAttribute.AttributeValue

        ' A Nothing AttributeValue throws here; the caller catches it and drops the row.
        Dim vAtributeValue As String = highCoreAttribute.AttributeValue.ToLower

        Select Case highCoreAttribute.AttributeItem
            Case "gender"

                ' Only "male" and "female" have their own labels. Any other value, including an
                ' empty one, shows the unknown label.
                Select Case vAtributeValue
                    Case "male"
                        value = My.Resources.Resources.DisplayTextGenderMale
                    Case "female"
                        value = My.Resources.Resources.DisplayTextGenderFemale
                    Case Else
                        value = My.Resources.Resources.DisplayTextGenderUnknow
                End Select

            Case "hair_style"
                Using param As New HairParam
                    ' The parameter list is copied and searched for the entry whose HairType
                    ' equals the lower-cased value, and that entry's ToolTipText becomes the
                    ' display text. It is read before the Using block disposes param. If nothing
                    ' matches, FirstOrDefault gives Nothing and reading ToolTipText throws, which
                    ' the caller turns into a skipped row.
                    value = New List(Of HairTypeItem)(param.HairTypeList).FirstOrDefault(Function(hairItem) hairItem.HairType.Equals(vAtributeValue)).ToolTipText
                End Using
            Case "upper_garment"
                Using param As New UpperParam
                    value = New List(Of UpperTypeItem)(param.UpperTypeList).FirstOrDefault(Function(upperItem) upperItem.UpperType.Equals(vAtributeValue)).ToolTipText
                End Using
            Case "lower_garment"
                Using param As New LowerParam
                    value = New List(Of LowerTypeItem)(param.LowerTypeList).FirstOrDefault(Function(lowerItem) lowerItem.LowerType.Equals(vAtributeValue)).ToolTipText
                End Using
            Case "belongings"
                Using param As New BagParam
                    ' Bags are matched on ValueRequest and shown by DisplayStr, unlike the
                    ' type-and-tooltip lookups above.
                    value = New List(Of BagItem)(param.BagList).FirstOrDefault(Function(bagItem) bagItem.ValueRequest.Equals(vAtributeValue)).DisplayStr
                End Using
            Case "sunglasses", "beard", "face_mask"
                ' Any value containing "yes" shows Yes; every other value shows None.
                value = If(vAtributeValue.Contains("yes"), My.Resources.Resources.DisplayTextYes, My.Resources.Resources.DisplayTextNone)
            Case "vehicle_type"

                ' Only "two-wheels" has a display name here; other vehicle types keep their raw
                ' value.
                Select Case vAtributeValue
                    Case "two-wheels"
                        value = My.Resources.Resources.TwoWheelsVehicleName
                End Select
        End Select
        Return value
    End Function

#End Region
    ''' <summary>
    ''' Sends a people registration. Returns True only when the response's status body says exactly
    ''' "true". A blank name, a failed call or a Nothing response returns False.
    ''' </summary>
    Public Function RegisterPeoleWatchlist(Optional ByVal dayNight As String = "") As Boolean
        Dim vMessage As String = String.Empty
        Dim vMessageDetail As String = String.Empty
        Dim vIsSuccess As Boolean = False

        Try
            ' Checked first, so a blank name shows its message and no request is built or sent.
            If String.IsNullOrEmpty(WatchlistName) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistItemMatchingNameBlankMessage, My.Resources.Resources.MenuPluginSetup, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                Return vIsSuccess
            End If

            Dim requestBody = CreateBodyContentRequest(dayNight)

            Dim response As SetMatchingResponse = RequestAPI.GetInstance().SetMatchingList(requestBody)
            If Not response Is Nothing Then
                If Not response.StatusBody Is Nothing Then
                    ' The literal comes first, so a Nothing Status simply compares False. The
                    ' comparison is ordinal and case-sensitive, so "True" counts as a failure.
                    If "true".Equals(response.StatusBody.Status) Then
                        vIsSuccess = True
                    End If
                End If
            End If

            If vIsSuccess Then
                vMessage = My.Resources.Resources.DisplayTextSavePeopleWatchlistSuccess
                vMessageDetail = My.Resources.Resources.ReopenEventMonitorMessage
            Else
                vMessage = My.Resources.Resources.DisplayTextSavePeopleWatchlistFailure
                vMessageDetail = String.Empty
            End If

            If Not String.IsNullOrEmpty(vMessage) Then
                ' On success the reopen detail line is added. The last argument gets the negated
                ' result, so it is True for failures, matching the validation message above.
                Utilities.ShowMessageBox(New MessageBoxUI(vMessage, String.Empty, Constants.MessageLayoutType.OKLayout, vMessageDetail, Not vIsSuccess), False, True, 1)
            End If
        Catch ex As Exception
            ' An exception is only logged. The return value keeps whatever vIsSuccess held when it
            ' was thrown.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

        Return vIsSuccess
    End Function

    ''' <summary>
    ''' Vehicle version of RegisterPeoleWatchlist. Unlike it, the failure text is set up front, and
    ''' the message box is shown every time a request has been sent without throwing.
    ''' </summary>
    Public Function RegisterVehicleWatchlist(Optional ByVal dayNight As String = "") As Boolean
        Dim vMessage As String
        Dim vMessageDetail As String
        Dim vIsSuccess As Boolean = False
        Try
            If String.IsNullOrEmpty(WatchlistName) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.PeopleWatchlistItemMatchingNameBlankMessage, My.Resources.Resources.MenuPluginSetup, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
                Return vIsSuccess
            End If

            Dim requestBody = CreateBodyContentRequest(dayNight)

            Dim response As SetMatchingResponse = RequestAPI.GetInstance().SetMatchingList(requestBody)

            ' The failure text is the default and is replaced only on success.
            vMessage = My.Resources.Resources.DisplayTextSaveVehicleWatchlistFailure
            vMessageDetail = String.Empty
            If Not response Is Nothing Then
                If Not response.StatusBody Is Nothing Then
                    If "true".Equals(response.StatusBody.Status) Then
                        vIsSuccess = True
                    End If
                End If
            End If


            If vIsSuccess Then
                vMessage = My.Resources.Resources.DisplayTextSaveVehicleWatchlistSuccess
                vMessageDetail = My.Resources.Resources.ReopenEventMonitorMessage
            End If

            Utilities.ShowMessageBox(New MessageBoxUI(vMessage, String.Empty, Constants.MessageLayoutType.OKLayout, vMessageDetail, Not vIsSuccess), False, True, 1)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return vIsSuccess
    End Function

    ''' <summary>
    ''' Builds the request from the current state. Only the section matching WatchlistType is
    ''' created here. Returns Nothing if any step throws.
    ''' </summary>
    Private Function CreateBodyContentRequest(Optional ByVal dayNight As String = "") As SetMatchingRequest
        Dim matchingRequest As SetMatchingRequest = Nothing
        Try
            matchingRequest = New SetMatchingRequest

            If WatchlistType = Constants.ControlParmeterType.PeopleWatchlist Then
                matchingRequest.SectionPeople = New SectionPeopleSetRequest

                Dim cameraPeopleRegistered As New List(Of CameraSectionItem)
                ' Handlers fill the ByRef list. If no handler is attached or the list comes back
                ' empty, Cameras is left as it was.
                RaiseEvent OnHandleGetCameraPeopleRegistered(cameraPeopleRegistered)
                If Not cameraPeopleRegistered Is Nothing AndAlso cameraPeopleRegistered.Count > 0 Then
                    matchingRequest.SectionPeople.Cameras = cameraPeopleRegistered
                End If

                If IsExpiredDateItem Then
                    ' The user's local time is converted to UTC and written as 24-hour "yyyy-MM-dd
                    ' HH:mm" text. For example, at a local offset of +9 hours, 18:30 local is sent
                    ' as 09:30.
                    matchingRequest.SectionPeople.ExpireDate = ExpiredDateValue.ToUniversalTime.ToString("yyyy-MM-dd HH:mm")
                End If

                matchingRequest.SectionPeople.MatchingListName = WatchlistName

                ' Delete takes priority over disable. Both set gives "physical", only disable
                ' gives "stop-matching", and neither leaves DeleteType unset.
                If IsDeleteRegistration Then
                    matchingRequest.SectionPeople.DeleteType = "physical"
                Else
                    If IsDisableMatching Then
                        matchingRequest.SectionPeople.DeleteType = "stop-matching"
                    End If
                End If

                ' A starting value, replaced below by the checked matching-status item.
                matchingRequest.SectionPeople.MatchingStatus = "disable"
                matchingRequest.SectionPeople.Image = Base64ThumbnailString

                ' Must run after SectionPeople is created, since it writes the attribute values
                ' into it.
                SetFeatureItemIntoBodyContent(matchingRequest)

                matchingRequest.SectionPeople.Remarks = RemarksValue

                ' The first checked item decides. If its name equals the Off label the status is
                ' "disable"; any other checked name gives "enable".
                Dim vMatchingStatusItem = MatchingStatusList.First(Function(a) a.IsChecked)
                If Not vMatchingStatusItem Is Nothing Then
                    Dim vMatchingStatus As String = "enable"
                    If My.Resources.Resources.DisplayTextFaceOff.Equals(vMatchingStatusItem.MatchingName) Then
                        vMatchingStatus = "disable"
                    End If

                    matchingRequest.SectionPeople.MatchingStatus = vMatchingStatus
                End If
                ' Set after SetFeatureItemIntoBodyContent, so the parameter overrides any
                ' day_night row value, even when the parameter is the default empty string.
                matchingRequest.SectionPeople.DayNight = dayNight
            Else
                matchingRequest.SectionVehicle = New SectionVehicleSetRequest

                Dim cameraVehicleRegistered As New List(Of CameraSectionItem)
                RaiseEvent OnHandleGetCameraVehicleRegistered(cameraVehicleRegistered)
                If Not cameraVehicleRegistered Is Nothing AndAlso cameraVehicleRegistered.Count > 0 Then
                    matchingRequest.SectionVehicle.Cameras = cameraVehicleRegistered
                End If

                If IsExpiredDateItem Then
                    matchingRequest.SectionVehicle.ExpireDate = ExpiredDateValue.ToUniversalTime.ToString("yyyy-MM-dd HH:mm")
                End If

                matchingRequest.SectionVehicle.MatchingListName = WatchlistName

                If IsDeleteRegistration Then
                    matchingRequest.SectionVehicle.DeleteType = "physical"
                Else
                    If IsDisableMatching Then
                        matchingRequest.SectionVehicle.DeleteType = "stop-matching"
                    End If
                End If

                matchingRequest.SectionVehicle.MatchingStatus = "disable"
                matchingRequest.SectionVehicle.Image = Base64ThumbnailString

                ' Only the vehicle row's keys are written here; the placeholder row has no type
                ' and matches no case.
                SetFeatureItemIntoBodyContent(matchingRequest)

                matchingRequest.SectionVehicle.Remarks = RemarksValue

                Dim vMatchingStatusItem = MatchingStatusList.First(Function(a) a.IsChecked)
                If Not vMatchingStatusItem Is Nothing Then
                    Dim vMatchingStatus As String = "enable"
                    If My.Resources.Resources.DisplayTextFaceOff.Equals(vMatchingStatusItem.MatchingName) Then
                        vMatchingStatus = "disable"
                    End If

                    matchingRequest.SectionVehicle.MatchingStatus = vMatchingStatus
                End If
                matchingRequest.SectionVehicle.DayNight = dayNight
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' A partly built request is discarded, so callers get Nothing rather than an
            ' incomplete request.
            matchingRequest = Nothing
        End Try
        Return matchingRequest
    End Function

    ''' <summary>
    ''' Copies each row's request values into the request. People keys write SectionPeople and
    ''' vehicle keys write SectionVehicle. That split holds because ParseFeatureItemAttribute only
    ''' creates rows of the kind matching WatchlistType. A row whose FeatureItemType is Nothing
    ''' matches no case.
    ''' </summary>
    Private Sub SetFeatureItemIntoBodyContent(ByRef paramRequest As SetMatchingRequest)
        Try
            For Each attr In ObjectAttributes
                Select Case attr.FeatureItemType
                    ' Gender, age, belongings and the yes/no keys are copied even when their
                    ' request value is empty.
                    Case "gender"
                        paramRequest.SectionPeople.Gender = attr.FeatureItemTypeValueRequest
                    Case "age"
                        paramRequest.SectionPeople.Age = attr.FeatureItemTypeValueRequest
                    ' Both keys of each pair are listed because a merged row keeps the type of
                    ' whichever key created it. Empty values are skipped, so a colour-only row
                    ' sets only the colour field.
                    Case "hair_style", "hair_color"
                        If Not String.IsNullOrEmpty(attr.FeatureItemTypeValueRequest) Then
                            paramRequest.SectionPeople.HairStyle = attr.FeatureItemTypeValueRequest
                        End If

                        If Not String.IsNullOrEmpty(attr.FeatureItemColorValueRequest) Then
                            paramRequest.SectionPeople.HairColor = attr.FeatureItemColorValueRequest
                        End If
                    Case "upper_garment", "upper_color"
                        If Not String.IsNullOrEmpty(attr.FeatureItemTypeValueRequest) Then
                            paramRequest.SectionPeople.UpperGarment = attr.FeatureItemTypeValueRequest
                        End If

                        If Not String.IsNullOrEmpty(attr.FeatureItemColorValueRequest) Then
                            paramRequest.SectionPeople.UpperColor = attr.FeatureItemColorValueRequest
                        End If

                    Case "lower_garment", "lower_color"
                        If Not String.IsNullOrEmpty(attr.FeatureItemTypeValueRequest) Then
                            paramRequest.SectionPeople.LowerGarment = attr.FeatureItemTypeValueRequest
                        End If

                        If Not String.IsNullOrEmpty(attr.FeatureItemColorValueRequest) Then
                            paramRequest.SectionPeople.LowerColor = attr.FeatureItemColorValueRequest
                        End If
                    Case "belongings"
                        paramRequest.SectionPeople.Belongings = attr.FeatureItemTypeValueRequest
                    Case "sunglasses"
                        paramRequest.SectionPeople.Sunglasses = attr.FeatureItemTypeValueRequest
                    Case "beard"
                        paramRequest.SectionPeople.Beard = attr.FeatureItemTypeValueRequest
                    Case "face_mask"
                        paramRequest.SectionPeople.FaceMask = attr.FeatureItemTypeValueRequest
                    Case "day_night"
                        paramRequest.SectionPeople.DayNight = attr.FeatureItemTypeValueRequest
                    ' These use Nothing checks rather than empty checks. An unknown vehicle type
                    ' still carries its raw request value and is sent.
                    Case "vehicle_type", "vehicle_color"
                        If Not attr.FeatureItemTypeValueRequest Is Nothing Then
                            paramRequest.SectionVehicle.VehicleType = attr.FeatureItemTypeValueRequest
                        End If

                        If Not attr.FeatureItemColorValueRequest Is Nothing Then
                            paramRequest.SectionVehicle.VehicleColor = attr.FeatureItemColorValueRequest
                        End If
                End Select
            Next
        Catch ex As Exception
            ' A failure stops copying at that row; fields already copied stay in the request.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

#Region " Dispose Object "

    ''' <summary>
    ''' Guards Dispose so the cleanup runs at most once.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' Resetting through the properties raises PropertyChanged for each one. Nothing
                ' passes the length checks in the name and remark setters without showing a
                ' message.
                Base64ThumbnailString = Nothing
                If ObjectAttributes IsNot Nothing Then
                    ' Each row and status item is disposed before its collection is cleared and
                    ' dropped.
                    For Each vAttributeItem In ObjectAttributes
                        vAttributeItem.Dispose()
                    Next
                    ObjectAttributes.Clear()
                    ObjectAttributes = Nothing
                End If
                WatchlistName = Nothing
                RemarksValue = Nothing
                If MatchingStatusList IsNot Nothing Then
                    For Each vMatchingStatusItem In MatchingStatusList
                        vMatchingStatusItem.Dispose()
                    Next
                    MatchingStatusList.Clear()
                    MatchingStatusList = Nothing
                End If

                ' The last vehicle row built, which was never added to ObjectAttributes if the
                ' builder returned Nothing for it.
                If Not _AttributeItem Is Nothing Then
                    _AttributeItem.Dispose()
                    _AttributeItem = Nothing
                End If
            End If

            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
