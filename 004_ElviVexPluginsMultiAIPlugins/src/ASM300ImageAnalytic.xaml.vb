' Shows a paused video frame inside gridImage and draws clickable boxes around the faces, people
' and vehicles that an image analysis call reports for that frame. LoadPausedImage loads the frame
' and fits it into the given area with letterboxing. AnalyticImage then turns each detection into
' a padded, clipped Rectangle that is kept in _Rectangles and gets a hover highlight and a context
' menu. Building each menu also crops a padded Base64 thumbnail of the object, so the click
' handler only has to fetch attributes when needed and raise one of the public events. Border and
' highlight colors come from an XML file, which the constructor writes with defaults when it is
' absent. ReleasePausedImage must clear the current frame and boxes before the next
' LoadPausedImage, because that call replaces _Rectangles and adds the shared _PausedImage again.
Imports System.IO
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Xml.Serialization
Imports ElviVex.Plugins.FaceMatching.Common.Contract.DataContracts.FaceMatching
Imports ElviVex.Plugins.FaceMatching.Common.Contract.DataContracts.FaceMatching.Request
Imports ElviVex.Plugins.FaceMatching.Common.Contract.DataContracts.FaceMatching.Response
Imports ElviVex.Plugins.FaceMatching.Utility.Request
Imports ElviVex.Plugins.FaceMatching.Utility.SharedInfo

Public Class ASM300ImageAnalytic
    Implements IDisposable

#Region "Delegate Events"
    ''' <summary>
    ''' Raised from MenuItem_ClickAsync after a context menu entry is chosen. Subscribers receive
    ''' only data built in this class: a FaceParam, attribute lists, or a Base64 JPEG crop of the
    ''' detected object.
    ''' </summary>
    Public Event OnResearchFaceFromPlaybackVideo(faceParam As FaceParam)
    ''' <summary>
    ''' Receives the longer attribute list, which holds the clothing values plus gender, age, hair,
    ''' bag, shoes, sunglasses, mask and beard. The next event receives only the four clothing
    ''' attributes.
    ''' </summary>
    Public Event OnResearchPeopleLessFalseResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
    Public Event OnResearchPeopleLessMissingResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
    Public Event OnResearchVehicleFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
    ''' <summary>
    ''' Registration events carry the padded crop as a Base64 JPEG. Face registration gets no
    ''' attributes. People and vehicle registration first wait for an attribute request and then
    ''' pass its results along.
    ''' </summary>
    Public Event OnOpenFaceRegistrationWindow(base64ThumbnailSelected As String)
    Public Event OnOpenPeopleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
    Public Event OnOpenVehicleRegistrationWindow(base64ThumbnailSelected As String, attributes As List(Of HighScoreAttribute))
#End Region

#Region "Constant"
    ''' <summary>
    ''' Detections scoring below their type's MinScore get no box. Each Differ value is a fraction
    ''' of the detected width or height that is added on each side, both for the drawn box and for
    ''' the cropped thumbnail. A face 100 pixels wide gains 50 on each side; a vehicle 100 wide
    ''' gains 10.
    ''' </summary>
    Const _FaceMinScore As Double = 0.2
    Const _FaceDifferX As Double = 0.5
    Const _FaceDifferY As Double = 0.5
    Const _PeopleMinScore As Double = 0.2
    Const _PeopleDifferX As Double = 0.2
    Const _PeopleDifferY As Double = 0.05
    Const _VehicleMinScore As Double = 0.5
    Const _VehicleDifferX As Double = 0.1
    Const _VehicleDifferY As Double = 0.1
    ''' <summary>
    ''' Menu item names. MenuItem_ClickAsync compares the clicked item's Name against these to pick
    ''' the action, so each must stay distinct and a valid element name.
    ''' </summary>
    Const SearchFace = "SearchFace"
    Const RegisterFace = "RegisterFace"
    Const SearchPeople1 = "SearchPeople1"
    Const SearchPeople2 = "SearchPeople2"
    Const RegisterPeople = "RegisterPeople"
    Const SearchVehicle = "SearchVehicle"
    Const RegisterVehicle = "RegisterVehicle"

    ''' <summary>
    ''' Appended to the directory from GetSettingFilePath; the leading backslash supplies the path
    ''' separator.
    ''' </summary>
    Const ColorSettingDataPath = "\PluginData\ColorSetting.xml"
    ''' <summary>
    ''' Keys in the XML list. LoadColorSettings matches them case-sensitively to decide which brush
    ''' a stored value sets.
    ''' </summary>
    Const FaceBorderColorKey = "FaceBorderColor"
    Const PeopleBorderColorKey = "PeopleBorderColor"
    Const VehicleBorderColorKey = "VehicleBorderColor"
    Const HighlightColorKey = "HighlightColor"
#End Region


    ''' <summary>
    ''' Starts with the four defaults added in the constructor and is then replaced by whatever list
    ''' the XML file holds.
    ''' </summary>
    Private _ColorSettings As New List(Of KeyVaultSetting)
    ''' <summary>
    ''' Pixel size of the loaded frame, set on each LoadPausedImage and used to clamp thumbnail
    ''' crops to the bitmap.
    ''' </summary>
    Dim _ImageWidth As Double = 0
    Dim _ImageHeight As Double = 0
    ''' <summary>
    ''' One Image is reused for every frame. It sits in gridImage only while a frame with boxes is
    ''' shown, and its Width and Height also bound the boxes in CorrectRectangleSize.
    ''' </summary>
    Dim _PausedImage As New Image With {.VerticalAlignment = VerticalAlignment.Top, .HorizontalAlignment = HorizontalAlignment.Center}
    ''' <summary>
    ''' Starting brushes. They stay in use if the color file cannot be read or lacks a key.
    ''' </summary>
    Dim _FaceBorderSolidColorBrush As New SolidColorBrush(Colors.Magenta)
    Dim _PeopleBorderSolidColorBrush As New SolidColorBrush(Colors.Yellow)
    Dim _VehicleBorderSolidColorBrush As New SolidColorBrush(Colors.Cyan)
    Dim _HighlightSolidColorBrush As New SolidColorBrush(Colors.Blue)
    ''' <summary>
    ''' Boxes for the current frame, ordered largest first by InsertRectangle. AnalyticImage
    ''' replaces this list on each load.
    ''' </summary>
    Dim _Rectangles As New List(Of Rectangle)
    ''' <summary>
    ''' Captured on each load and read while menus are built, so changing them later does not alter
    ''' menus that already exist.
    ''' </summary>
    Dim _EnableResearch As Boolean = True
    Dim _EnableFaceRegistration As Boolean = True
    Dim _EnablePeopleRegistration As Boolean = True
    Dim _EnableVehicleRegistration As Boolean = True

    ''' <summary>
    ''' Writes the defaults to disk only when no color file exists, then always loads from the file,
    ''' so an edited file overrides the defaults. Any failure in saving or loading is logged and
    ''' leaves the field brushes in use.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' These defaults must be in _ColorSettings before SaveDefaultColorSettings runs, because
        ' that method serializes this list.
        _ColorSettings.Add(New KeyVaultSetting(FaceBorderColorKey, "#FF00FF"))
        _ColorSettings.Add(New KeyVaultSetting(PeopleBorderColorKey, "#FFFF00"))
        _ColorSettings.Add(New KeyVaultSetting(VehicleBorderColorKey, "#00FFFF"))
        _ColorSettings.Add(New KeyVaultSetting(HighlightColorKey, "#0000FF"))

        Dim path As String = GetSettingFilePath()

        If Not System.IO.File.Exists(path) Then
            Me.SaveDefaultColorSettings(path)
        End If

        Me.LoadColorSettings(path)
    End Sub

    ''' <summary>
    ''' Returns True only if at least one detection passed its type's filter. Only then are the
    ''' frame and boxes added to gridImage, so a False result leaves the grid unchanged. The four
    ''' flags decide which menu entries the boxes built during this call receive.
    ''' </summary>
    Public Function LoadPausedImage(imageUrl As String, actualWidth As Integer, actualHeight As Integer, enableResearch As Boolean, enableFaceRegistration As Boolean, enablePeopleRegistration As Boolean, enableVehicleRegistration As Boolean) As Boolean
        Dim magnification As Double = 0.0
        ' The magnification turns the physical area size into layout units. With 1.25, an area
        ' 1920 wide becomes 1536 units.
        Plugin.PluginSDK.GetDisplayMagnification(magnification)

        Dim bi = New BitmapImage()
        bi.BeginInit()
        ' OnLoad decodes the whole file during EndInit, so PixelWidth and PixelHeight below are
        ' ready and the file is not held open afterwards.
        bi.CacheOption = BitmapCacheOption.OnLoad
        bi.UriSource = New Uri(imageUrl, UriKind.RelativeOrAbsolute)
        bi.EndInit()

        Me._EnableResearch = enableResearch
        Me._EnableFaceRegistration = enableFaceRegistration
        Me._EnablePeopleRegistration = enablePeopleRegistration
        Me._EnableVehicleRegistration = enableVehicleRegistration

        ' Pixel size, not layout size. Crops in CropAnalyticImage work on pixels of this bitmap,
        ' and the Create*Item methods clamp against these values.
        Me._ImageWidth = bi.PixelWidth
        Me._ImageHeight = bi.PixelHeight

        ' Starts with a separate stretch factor for each axis. The two checks below replace one
        ' factor with the other, so the frame keeps its aspect ratio and is centred in the
        ' leftover band.
        Dim scaleX As Double = actualWidth / bi.Width
        Dim scaleY As Double = actualHeight / bi.Height
        Me._PausedImage.Width = actualWidth / magnification
        Me._PausedImage.Height = actualHeight / magnification

        Dim top As Double = 0
        Dim left As Double = 0

        ' Frame relatively narrower than the area: fit it to the height and centre it
        ' horizontally. Example at magnification 1: area 1920x1080 and frame 1280x960 give scaleX
        ' 1.5 and scaleY 1.125. Since 1280*1.125 is 1440, less than 1920, scaleX becomes 1.125,
        ' the width becomes 1440 and left becomes (1920-1440)/2 = 240.
        If bi.Width * scaleY < actualWidth Then
            scaleX = scaleY
            Me._PausedImage.Width = bi.Width * scaleY / magnification
            Me._PausedImage.Height = actualHeight / magnification
            left = (actualWidth / magnification - Me._PausedImage.Width) / 2
        End If

        ' Frame relatively wider than the area: fit it to the width and centre it vertically.
        ' Example: area 1920x1080 and frame 1280x480 give scaleX 1.5 and scaleY 2.25. The first
        ' check fails, and 480*1.5 is 720, less than 1080, so scaleY becomes 1.5, the height
        ' becomes 720 and top becomes 180.
        If bi.Height * scaleX < actualHeight Then
            scaleY = scaleX
            Me._PausedImage.Width = actualWidth / magnification
            Me._PausedImage.Height = bi.Height * scaleX / magnification
            top = (actualHeight / magnification - Me._PausedImage.Height) / 2
        End If

        ' The Source must be set before AnalyticImage runs, because building the context menus
        ' crops thumbnails from it.
        _PausedImage.Source = bi

        ' The letterbox offset travels as a Thickness and is later added to each box's Margin.
        AnalyticImage(imageUrl, scaleX, scaleY, New Thickness(left, top, 0, 0), magnification)

        ' Rectangles are added after the image so they draw above it. Because the list runs
        ' largest first, smaller boxes end up on top and take the mouse where boxes overlap.
        ' Adding _PausedImage while it is still a child would throw, which is why
        ' ReleasePausedImage has to run between loads.
        If _Rectangles.Count > 0 Then
            gridImage.Children.Add(_PausedImage)
            For Each rectangle In _Rectangles
                gridImage.Children.Add(rectangle)
            Next

            Return True
        Else

            Return False
        End If

    End Function

    ''' <summary>
    ''' Uses the directory of the host application's assembly. For the two named sub-plugins it
    ''' removes the \SubPlugins\&lt;name&gt; segment so they read the file from the parent
    ''' directory; for example, &lt;dir&gt;\SubPlugins\EventMonitorPlugin becomes
    ''' &lt;dir&gt;\PluginData\ColorSetting.xml.
    ''' </summary>
    Private Function GetSettingFilePath() As String
        Dim directoryPath As String = String.Format("{0}", System.IO.Path.GetDirectoryName(Application.Current.[GetType]().Assembly.Location))

        Dim dataPath = String.Empty

        If "EventMonitorPlugin" = Plugin.PluginName Then
            dataPath = String.Format("{0}{1}", directoryPath.Replace("\SubPlugins\EventMonitorPlugin", String.Empty), ColorSettingDataPath)
        ElseIf "RecordingSearchPlugin" = Plugin.PluginName Then
            dataPath = String.Format("{0}{1}", directoryPath.Replace("\SubPlugins\RecordingSearchPlugin", String.Empty), ColorSettingDataPath)
        Else
            dataPath = String.Format("{0}{1}", directoryPath, ColorSettingDataPath)
        End If

        Return dataPath
    End Function

    ''' <summary>
    ''' Creates or overwrites the file from the current _ColorSettings list. A missing PluginData
    ''' directory or any other IO error is logged rather than thrown, and LoadColorSettings then
    ''' logs its own failure.
    ''' </summary>
    Public Sub SaveDefaultColorSettings(filePath As String)
        Dim serializer As XmlSerializer
        Try
            serializer = New XmlSerializer(GetType(List(Of KeyVaultSetting)))
            Using writer = New StringWriter()
                ' The XML is written straight into this FileStream.
                Dim file As FileStream = System.IO.File.Create(String.Format("{0}", filePath))
                serializer.Serialize(file, Me._ColorSettings)
                file.Close()
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces _ColorSettings with the file's list and converts each matching value with
    ''' BrushConverter, which accepts strings such as #RRGGBB. Unknown keys are ignored, a key that
    ''' appears twice keeps its last value, and a missing key leaves its brush unchanged. A value
    ''' that cannot be converted throws, so settings after it in the list are not applied.
    ''' </summary>
    Private Sub LoadColorSettings(filePath As String)
        Dim serializer As XmlSerializer
        Try
            serializer = New XmlSerializer(GetType(List(Of KeyVaultSetting)))

            Using reader = New StreamReader(String.Format("{0}", filePath))
                Me._ColorSettings = DirectCast(serializer.Deserialize(reader), List(Of KeyVaultSetting))
            End Using

            Dim converter = New System.Windows.Media.BrushConverter()
            For Each setting As KeyVaultSetting In Me._ColorSettings
                If setting.Key.Equals(FaceBorderColorKey) Then
                    Me._FaceBorderSolidColorBrush = DirectCast(converter.ConvertFrom(setting.Value), SolidColorBrush)
                End If
                If setting.Key.Equals(PeopleBorderColorKey) Then
                    Me._PeopleBorderSolidColorBrush = DirectCast(converter.ConvertFrom(setting.Value), SolidColorBrush)
                End If
                If setting.Key.Equals(VehicleBorderColorKey) Then
                    Me._VehicleBorderSolidColorBrush = DirectCast(converter.ConvertFrom(setting.Value), SolidColorBrush)
                End If
                If setting.Key.Equals(HighlightColorKey) Then
                    Me._HighlightSolidColorBrush = DirectCast(converter.ConvertFrom(setting.Value), SolidColorBrush)
                End If
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Removes only elements that are still present, so calling it twice, or before any load, has
    ''' no effect. _Rectangles itself is kept until the next AnalyticImage replaces it.
    ''' </summary>
    Public Sub ReleasePausedImage()
        If Me._Rectangles.Count > 0 Then
            For Each rectangle As Rectangle In Me._Rectangles
                If gridImage.Children.Contains(rectangle) Then
                    gridImage.Children.Remove(rectangle)
                End If
            Next
        End If

        If gridImage.Children.Contains(Me._PausedImage) Then
            gridImage.Children.Remove(Me._PausedImage)
        End If
    End Sub

    ''' <summary>
    ''' Calls Utilities.AnalyticImage synchronously with the image path. A Nothing result or an
    ''' empty thumbnail list leaves _Rectangles empty, which makes LoadPausedImage return False.
    ''' </summary>
    Private Sub AnalyticImage(fileName As String, scaleX As Double, scaleY As Double, thickness As Thickness, magnification As Double)
        Dim result = Utilities.AnalyticImage(fileName)
        ' A fresh list is created each time, so boxes from the previous frame are no longer
        ' tracked after this point.
        Me._Rectangles = New List(Of Rectangle)
        If result IsNot Nothing AndAlso result.AnalyticThumbnails IsNot Nothing AndAlso result.AnalyticThumbnails.Count > 0 Then
            For Each item As AnalyticImageItemResponse In result.AnalyticThumbnails
                CreateRectangle(scaleX, scaleY, item, thickness, magnification)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps one detection from frame pixels to layout units by multiplying each coordinate by the
    ''' axis scale and dividing by the magnification. For example, XMin 100, XMax 200, scaleX 1.125
    ''' and magnification 1.25 give x 90 and width 90. The box is kept only if its label's app is
    ''' supported and its score reaches that label's minimum.
    ''' </summary>
    Private Sub CreateRectangle(scaleX As Double, scaleY As Double, analyticImage As AnalyticImageItemResponse, thickness As Thickness, magnification As Double)
        Dim x = analyticImage.XMin * scaleX / magnification
        Dim y = analyticImage.YMin * scaleY / magnification
        Dim width = scaleX * (analyticImage.XMax - analyticImage.XMin) / magnification
        Dim height = scaleY * (analyticImage.YMax - analyticImage.YMin) / magnification

        Dim x1 = analyticImage.UpShotXMin * scaleX / magnification
        Dim y1 = analyticImage.UpShotYMin * scaleY / magnification
        Dim width1 = scaleX * (analyticImage.UpShotXMax - analyticImage.UpShotXMin) / magnification
        Dim height1 = scaleY * (analyticImage.UpshotYMax - analyticImage.UpShotYMin) / magnification

        ' The transparent fill makes the whole interior, not just the 2-unit border, respond to
        ' hover and right-click.
        Dim rectangle As New Rectangle With {
                .StrokeThickness = 2,
                .HorizontalAlignment = HorizontalAlignment.Left,
                .VerticalAlignment = VerticalAlignment.Top,
                .Fill = New SolidColorBrush(Colors.White) With {.Opacity = 0}
            }

        Dim rectangleUpShot As New Rectangle With {
                .StrokeThickness = 2,
                .HorizontalAlignment = HorizontalAlignment.Left,
                .VerticalAlignment = VerticalAlignment.Top
                }

        rectangleUpShot.Fill = New SolidColorBrush(Colors.White) With {.Opacity = 0}


        ' Row and column 0 combined with Left/Top alignment make the Margin set in
        ' CorrectRectangleSize an offset from the grid's top-left corner.
        Grid.SetRow(rectangle, 0)
        Grid.SetColumn(rectangle, 0)

        ' DefaultValue and Upshot labels match a case with no code and get no box.
        Select Case analyticImage.Lable
            Case Constants.CODLableTypeDetect.Face
                If AIPluginViewModel.IsFaceAppSupported AndAlso analyticImage.Score >= _FaceMinScore Then
                    rectangle.Stroke = Me._FaceBorderSolidColorBrush
                    AddHandler rectangle.MouseMove, AddressOf Rectangle_MouseMove
                    AddHandler rectangle.MouseLeave, AddressOf FaceRectangle_MouseLeave
                    ' The size must be set before InsertRectangle, which sorts on Width plus
                    ' Height; an unsized Rectangle has NaN there.
                    PopulateRectangleSize(rectangle, analyticImage.Lable, x, y, width, height, thickness)
                    CreateRectangleContextMenu(rectangle, analyticImage)
                    InsertRectangle(rectangle)
                End If
            Case Constants.CODLableTypeDetect.Body
                If AIPluginViewModel.IsPeopleAppSupported AndAlso analyticImage.Score >= _PeopleMinScore Then
                    rectangle.Stroke = Me._PeopleBorderSolidColorBrush
                    AddHandler rectangle.MouseMove, AddressOf Rectangle_MouseMove
                    AddHandler rectangle.MouseLeave, AddressOf PeopleRectangle_MouseLeave
                    PopulateRectangleSize(rectangle, analyticImage.Lable, x, y, width, height, thickness)
                    CreateRectangleContextMenu(rectangle, analyticImage)
                    InsertRectangle(rectangle)
                End If

            Case Constants.CODLableTypeDetect.DefaultValue
            Case Constants.CODLableTypeDetect.Bike, Constants.CODLableTypeDetect.Car
                If (AIPluginViewModel.IsVehicleAppSupported AndAlso analyticImage.Score >= _VehicleMinScore) Then
                    rectangle.Stroke = Me._VehicleBorderSolidColorBrush
                    AddHandler rectangle.MouseMove, AddressOf Rectangle_MouseMove
                    AddHandler rectangle.MouseLeave, AddressOf VehicleRectangle_MouseLeave
                    PopulateRectangleSize(rectangle, analyticImage.Lable, x, y, width, height, thickness)
                    CreateRectangleContextMenu(rectangle, analyticImage)
                    InsertRectangle(rectangle)
                End If
            Case Constants.CODLableTypeDetect.Upshot
        End Select
    End Sub

    ''' <summary>
    ''' Keeps _Rectangles sorted by Width plus Height, largest first, and places a new box after any
    ''' equal entries. Example: sums 300, 200, 100 and a new 200 stop at index 2, giving 300, 200,
    ''' new 200, 100. An empty list takes the new box at index 0.
    ''' </summary>
    Private Sub InsertRectangle(rectangle As Rectangle)
        Dim i = 0
        While Me._Rectangles.Count > 0
            If i >= Me._Rectangles.Count Then
                Exit While
            End If

            If rectangle.Width + rectangle.Height > _Rectangles.Item(i).Width + _Rectangles.Item(i).Height Then
                Exit While
            End If

            i = i + 1
        End While

        Me._Rectangles.Insert(i, rectangle)
    End Sub

    ''' <summary>
    ''' Chooses padding by label. Faces grow by half their size on each side, people by 20% of the
    ''' width and 5% of the height, and vehicles by 10% each way. Example: a face box 90 wide gets
    ''' differX 45 and is drawn 180 wide before clipping.
    ''' </summary>
    Private Sub PopulateRectangleSize(rectangle As Rectangle, codType As Constants.CODLableTypeDetect, xMin As Double, YMin As Double, width As Double, height As Double, thickness As Thickness)
        Select Case codType
            Case Constants.CODLableTypeDetect.Face
                Dim differX = width * _FaceDifferX
                Dim differY = height * _FaceDifferY
                CorrectRectangleSize(rectangle, xMin, YMin, width, height, differX, differY, thickness)
            Case Constants.CODLableTypeDetect.Body
                Dim differX = width * _PeopleDifferX
                Dim differY = height * _PeopleDifferY
                CorrectRectangleSize(rectangle, xMin, YMin, width, height, differX, differY, thickness)
            Case Constants.CODLableTypeDetect.Bike, Constants.CODLableTypeDetect.Car 'vehicle
                Dim differX = width * _VehicleDifferX
                Dim differY = height * _VehicleDifferY
                CorrectRectangleSize(rectangle, xMin, YMin, width, height, differX, differY, thickness)
            Case Constants.CODLableTypeDetect.Upshot
        End Select
    End Sub

    ''' <summary>
    ''' Pads the box by differX and differY on each side, then clips it to the displayed image. When
    ''' padding pushes the left edge below 0, the overflow is taken off the width: xMin 20, width 90
    ''' and differX 45 give newXmin -25, a width of 90+90-25 = 155, and newXmin 0. The letterbox
    ''' offset goes only into the Margin, so clipping works in image-relative units.
    ''' </summary>
    Private Sub CorrectRectangleSize(ByRef rectangle As Rectangle, xMin As Double, YMin As Double, width As Double, height As Double, differX As Double, differY As Double, thickness As Thickness)
        Dim newXmin As Double
        Dim newYmin As Double

        newXmin = xMin - differX
        If newXmin < 0 Then
            rectangle.Width = width + differX * 2 + newXmin
            newXmin = 0
        Else
            rectangle.Width = width + differX * 2
        End If

        newYmin = YMin - differY
        If newYmin < 0 Then
            rectangle.Height = height + differY * 2 + newYmin
            newYmin = 0
        Else
            rectangle.Height = height + differY * 2
        End If

        rectangle.Margin = New Thickness(newXmin + thickness.Left, newYmin + thickness.Top, 0, 0)

        ' Limits the right and bottom edges against the displayed image size, measured from the
        ' padded left and top edges.
        If rectangle.Width + newXmin > Me._PausedImage.Width Then
            rectangle.Width = Me._PausedImage.Width - newXmin
        End If

        If rectangle.Height + newYmin > Me._PausedImage.Height Then
            rectangle.Height = Me._PausedImage.Height - newYmin
        End If

    End Sub

    ''' <summary>
    ''' Search entries appear only when research is enabled. Registration entries appear only when that registration is enabled.
    ''' People get two search entries that differ only in how many attributes are sent.
    ''' </summary>
    Private Sub CreateRectangleContextMenu(rectangle As Rectangle, analyticImage As AnalyticImageItemResponse)
        ' The data item for each entry is built once here, so its thumbnail crop happens while the
        ' frame loads, not when the entry is clicked. The menu is attached even when every flag is
        ' off and it has no entries.
        Dim contextMenu As New ContextMenu With {.Background = New BrushConverter().ConvertFrom("#585780")}

        Select Case analyticImage.Lable
            Case Constants.CODLableTypeDetect.Face
                Dim faceParam As BaseDetectItem = CreateFaceItem(analyticImage)
                If Me._EnableResearch Then
                    contextMenu.Items.Add(CreateMenuItem(faceParam, My.Resources.DisplaySearchSimilarFace, SearchFace))
                End If
                If Me._EnableFaceRegistration Then
                    contextMenu.Items.Add(CreateMenuItem(faceParam, My.Resources.DisplayTextFaceRegistration, RegisterFace))
                End If
                rectangle.ContextMenu = contextMenu

            Case Constants.CODLableTypeDetect.Body
                '2x search functions
                Dim peopleItem As PeopleRelationThumbnailItem = CreatePeopleItem(analyticImage)
                If Me._EnableResearch Then
                    contextMenu.Items.Add(CreateMenuItem(peopleItem, My.Resources.DisplayTextResearchPeopleOption1, SearchPeople1))
                End If
                If Me._EnableResearch Then
                    contextMenu.Items.Add(CreateMenuItem(peopleItem, My.Resources.DisplayTextResearchPeopleOption2, SearchPeople2))
                End If
                If Me._EnablePeopleRegistration Then
                    contextMenu.Items.Add(CreateMenuItem(peopleItem, My.Resources.DisplayTextPeopleRegistration, RegisterPeople))
                End If
                rectangle.ContextMenu = contextMenu
            Case Constants.CODLableTypeDetect.DefaultValue
            Case Constants.CODLableTypeDetect.Bike, Constants.CODLableTypeDetect.Car
                Dim vehicleItem As VehicleRelationThumbnailItem = CreateVehicleItem(analyticImage)
                If Me._EnableResearch Then
                    contextMenu.Items.Add(CreateMenuItem(vehicleItem, My.Resources.SearchForSimilarCharacteristics, SearchVehicle))
                End If
                If Me._EnableVehicleRegistration Then
                    contextMenu.Items.Add(CreateMenuItem(vehicleItem, My.Resources.DisplayTextVehicleRegistration, RegisterVehicle))
                End If
                rectangle.ContextMenu = contextMenu
            Case Constants.CODLableTypeDetect.Upshot
        End Select
    End Sub

    ''' <summary>
    ''' The Name tells MenuItem_ClickAsync which action to take, and DataContext carries the
    ''' detected item. FindResource throws if MenuItemBaseStyle cannot be found.
    ''' </summary>
    Private Function CreateMenuItem(dataContext As Object, header As String, name As String) As MenuItem
        Dim result As New MenuItem With {
            .Name = name,
            .Header = header,
            .DataContext = dataContext,
            .Style = DirectCast(Me.FindResource("MenuItemBaseStyle"), Style)
        }
        AddHandler result.Click, AddressOf MenuItem_ClickAsync
        Return result
    End Function

    ''' <summary>
    ''' Works in frame pixels: it pads the face by half its size on each side, clamps the crop to
    ''' the frame, and records where the face sits inside the crop. Example: XMin 100 and XMax 200
    ''' in a frame 1280 wide give differWidth 50, a crop from 50 to 250 and coordinateX 50. With
    ''' XMin 30 instead, the crop starts at 0 and coordinateX is 30. CInt rounds halves to even, so
    ''' 2.5 becomes 2.
    ''' </summary>
    Private Function CreateFaceItem(analyticImage As AnalyticImageItemResponse) As BaseDetectItem
        Dim faceItem As New BaseDetectItem()
        Dim faceWidth As Integer = analyticImage.XMax - analyticImage.XMin
        Dim faceHeight As Integer = analyticImage.YMax - analyticImage.YMin
        Dim differWidth As Integer = CInt(faceWidth * _FaceDifferX)
        Dim differHeight As Integer = CInt(faceHeight * _FaceDifferY)
        Dim cropXMin As Integer = If((analyticImage.XMin - differWidth) >= 0, analyticImage.XMin - differWidth, 0)
        Dim cropXMax As Integer = If((analyticImage.XMax + differWidth) <= _ImageWidth, analyticImage.XMax + differWidth, _ImageWidth)
        Dim coordinateX As Integer = analyticImage.XMin - cropXMin
        Dim cropYMin As Integer = If((analyticImage.YMin - differHeight) >= 0, analyticImage.YMin - differHeight, 0)
        Dim cropYMax As Integer = If((analyticImage.YMax + differHeight) <= _ImageHeight, analyticImage.YMax + differHeight, _ImageHeight)
        Dim coordinateY As Integer = analyticImage.YMin - cropYMin
        ' Width and height come from the clamped edges, which keeps the crop inside the bitmap as
        ' CroppedBitmap requires.
        faceItem.Base64DetectItem = CropAnalyticImage(cropXMin, cropYMin, cropXMax - cropXMin, cropYMax - cropYMin)
        faceItem.ItemCoordinateX = coordinateX
        faceItem.ItemCoordinateY = coordinateY
        faceItem.ItemWidth = faceWidth
        faceItem.ItemHeight = faceHeight
        Return faceItem
    End Function

    ''' <summary>
    ''' Same crop steps as CreateFaceItem, with people padding of 20% of the width and 5% of the
    ''' height. Only the Wholebody1 fields receive the offset and size.
    ''' </summary>
    Private Function CreatePeopleItem(analyticImage As AnalyticImageItemResponse) As PeopleRelationThumbnailItem
        Dim peopleItem As New PeopleRelationThumbnailItem()
        Dim wholeBodyWidth As Integer = analyticImage.XMax - analyticImage.XMin
        Dim wholeBodyHeight As Integer = analyticImage.YMax - analyticImage.YMin
        Dim differWidth As Integer = CInt(wholeBodyWidth * _PeopleDifferX)
        Dim differHeight As Integer = CInt(wholeBodyHeight * _PeopleDifferY)
        Dim cropXMin As Integer = If((analyticImage.XMin - differWidth) >= 0, analyticImage.XMin - differWidth, 0)
        Dim cropXMax As Integer = If((analyticImage.XMax + differWidth) <= _ImageWidth, analyticImage.XMax + differWidth, _ImageWidth)
        Dim coordinateX As Integer = analyticImage.XMin - cropXMin
        Dim cropYMin As Integer = If((analyticImage.YMin - differHeight) >= 0, analyticImage.YMin - differHeight, 0)
        Dim cropYMax As Integer = If((analyticImage.YMax + differHeight) <= _ImageHeight, analyticImage.YMax + differHeight, _ImageHeight)
        Dim coordinateY As Integer = analyticImage.YMin - cropYMin
        peopleItem.Base64RelationThumbnaiItem = CropAnalyticImage(cropXMin, cropYMin, cropXMax - cropXMin, cropYMax - cropYMin)
        peopleItem.Wholebody1CoordinateX = coordinateX
        peopleItem.Wholebody1CoordinateY = coordinateY
        peopleItem.Wholebody1Width = wholeBodyWidth
        peopleItem.Wholebody1Height = wholeBodyHeight
        Return peopleItem
    End Function

    ''' <summary>
    ''' Same crop steps with 10% padding on both axes; the offset and size go into the Vehicle1
    ''' fields.
    ''' </summary>
    Private Function CreateVehicleItem(analyticImage As AnalyticImageItemResponse) As VehicleRelationThumbnailItem
        Dim vehicleItem As New VehicleRelationThumbnailItem()
        Dim vehicleWidth As Integer = analyticImage.XMax - analyticImage.XMin
        Dim vehicleHeight As Integer = analyticImage.YMax - analyticImage.YMin
        Dim differWidth As Integer = CInt(vehicleWidth * _VehicleDifferX)
        Dim differHeight As Integer = CInt(vehicleHeight * _VehicleDifferY)
        Dim cropXMin As Integer = If((analyticImage.XMin - differWidth) >= 0, analyticImage.XMin - differWidth, 0)
        Dim cropXMax As Integer = If((analyticImage.XMax + differWidth) <= _ImageWidth, analyticImage.XMax + differWidth, _ImageWidth)
        Dim coordinateX As Integer = analyticImage.XMin - cropXMin
        Dim cropYMin As Integer = If((analyticImage.YMin - differHeight) >= 0, analyticImage.YMin - differHeight, 0)
        Dim cropYMax As Integer = If((analyticImage.YMax + differHeight) <= _ImageHeight, analyticImage.YMax + differHeight, _ImageHeight)
        Dim coordinateY As Integer = analyticImage.YMin - cropYMin
        vehicleItem.Base64RelationThumbnaiItem = CropAnalyticImage(cropXMin, cropYMin, cropXMax - cropXMin, cropYMax - cropYMin)
        vehicleItem.Vehicle1CoordinateX = coordinateX
        vehicleItem.Vehicle1CoordinateY = coordinateY
        vehicleItem.Vehicle1Width = vehicleWidth
        vehicleItem.Vehicle1Height = vehicleHeight
        Return vehicleItem
    End Function

    ''' <summary>
    ''' Crops the paused frame in pixel coordinates and encodes the crop as PNG into memory. It then
    ''' decodes the PNG back as a BitmapImage at the crop size and converts that to a Base64 JPEG
    ''' string through BaseViewModel.ToBase64String.
    ''' </summary>
    Private Function CropAnalyticImage(x As Integer, y As Integer, width As Integer, height As Integer) As String
        Dim source = New CroppedBitmap(DirectCast(_PausedImage.Source, BitmapSource), New Int32Rect(x, y, width, height))

        ' Freezing makes the cropped bitmap read-only before it is encoded.
        If source.CanFreeze Then
            source.Freeze()
        End If
        Dim result As String
        Using memoryStream As New System.IO.MemoryStream()
            Dim encoder = New PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(source))
            encoder.Save(memoryStream)
            ' Rewinds the stream so the decoder reads the PNG from its start.
            memoryStream.Position = 0
            Dim bitmapImage = New BitmapImage()
            bitmapImage.BeginInit()
            bitmapImage.DecodePixelWidth = width
            bitmapImage.DecodePixelHeight = height
            memoryStream.Flush()
            bitmapImage.StreamSource = memoryStream
            bitmapImage.EndInit()
            If bitmapImage.CanFreeze Then
                bitmapImage.Freeze()
            End If
            ' The conversion runs inside the Using block because the BitmapImage reads from the
            ' stream, which closes when the block ends.
            result = BaseViewModel.ToBase64String(bitmapImage, System.Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Builds a search-by-image request from the face crop: the Base64 JPEG plus the face's offset
    ''' and size inside that crop. Similarity is left empty and search by matching list is turned
    ''' off.
    ''' </summary>
    Private Function GetFaceParam(faceItem As BaseDetectItem) As FaceParam
        Dim faceParam As New FaceParam() With {
            .Similarity = String.Empty
        }
        faceParam.FaceMatchingItem1.IsSearchByImage = True
        faceParam.FaceMatchingItem1.IsSearchByMachingListId = False
        faceParam.FaceMatchingItem1.FaceCoordinatX = faceItem.ItemCoordinateX
        faceParam.FaceMatchingItem1.FaceCoordinatY = faceItem.ItemCoordinateY
        faceParam.FaceMatchingItem1.FaceWidth = faceItem.ItemWidth
        faceParam.FaceMatchingItem1.FaceHeight = faceItem.ItemHeight
        faceParam.FaceMatchingItem1.Base64FaceImageItem = faceItem.Base64DetectItem
        Return faceParam
    End Function

    ''' <summary>
    ''' Returns only those of the four clothing attributes that are not Nothing, upper values before
    ''' lower ones; a Nothing input gives an empty list. This shorter list is used for the
    ''' SearchPeople2 search and for people registration.
    ''' </summary>
    Private Function GetPeopleAttributeLessMissingResult(peopleAttribute As PeopleAttributeResponseItem) As List(Of HighScoreAttribute)
        Dim highScoreAttributes As New List(Of HighScoreAttribute)()
        If peopleAttribute Is Nothing Then
            Return highScoreAttributes
        End If
        If peopleAttribute.UpperGarment IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "upper_garment",
                    .AttributeValue = peopleAttribute.UpperGarment
                })
        End If
        If peopleAttribute.UpperColor IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "upper_color",
                    .AttributeValue = peopleAttribute.UpperColor
                })
        End If
        If peopleAttribute.LowerGarment IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "lower_garment",
                    .AttributeValue = peopleAttribute.LowerGarment
                })
        End If
        If peopleAttribute.LowerColor IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "lower_color",
                    .AttributeValue = peopleAttribute.LowerColor
                })
        End If
        Return highScoreAttributes
    End Function

    ''' <summary>
    ''' Starts from the clothing attributes and appends any non-Nothing gender, age, hair, bag,
    ''' shoes, sunglasses, face mask and beard values, so the list holds between 0 and 14 entries.
    ''' Only the SearchPeople1 search uses it.
    ''' </summary>
    Private Function GetPeopleAttributeLessFalseResult(peopleAttribute As PeopleAttributeResponseItem) As List(Of HighScoreAttribute)
        Dim highScoreAttributes As List(Of HighScoreAttribute) = GetPeopleAttributeLessMissingResult(peopleAttribute)

        ' Needed because the call above returns an empty list for Nothing instead of failing, so
        ' the property reads below must be skipped.
        If peopleAttribute Is Nothing Then
            Return highScoreAttributes
        End If

        If peopleAttribute.Gender IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "gender",
                    .AttributeValue = peopleAttribute.Gender
                })
        End If
        If peopleAttribute.Age IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "age",
                    .AttributeValue = peopleAttribute.Age
                })
        End If
        If peopleAttribute.HairStyle IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "hair_style",
                    .AttributeValue = peopleAttribute.HairStyle
                })
        End If
        If peopleAttribute.HairColor IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "hair_color",
                    .AttributeValue = peopleAttribute.HairColor
                })
        End If
        If peopleAttribute.Bag IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "bag",
                    .AttributeValue = peopleAttribute.Bag
                })
        End If
        If peopleAttribute.BagColor IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "bag_color",
                    .AttributeValue = peopleAttribute.BagColor
                })
        End If
        If peopleAttribute.ShoesColor IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "shoes_color",
                    .AttributeValue = peopleAttribute.ShoesColor
                })
        End If
        If peopleAttribute.Sunglasses IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "sunglasses",
                    .AttributeValue = peopleAttribute.Sunglasses
                })
        End If
        If peopleAttribute.FaceMask IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "face_mask",
                    .AttributeValue = peopleAttribute.FaceMask
                })
        End If
        If peopleAttribute.Beard IsNot Nothing Then
            highScoreAttributes.Add(New HighScoreAttribute() With {
                    .AttributeItem = "beard",
                    .AttributeValue = peopleAttribute.Beard
                })
        End If

        Return highScoreAttributes
    End Function

    ''' <summary>
    ''' Adds the type and color lists when present. A Nothing response gives an empty list, which
    ''' the vehicle events still receive.
    ''' </summary>
    Private Function GetVehicleAttributeResult(vehicleAttribute As VehicleAttributeResponseItem) As List(Of HighScoreAttribute)
        Dim zero = New List(Of HighScoreAttribute)()
        If vehicleAttribute Is Nothing Then
            Return zero
        End If
        If vehicleAttribute.VehicleTypeList IsNot Nothing Then
            zero.Add(New HighScoreAttribute() With {
                    .AttributeItem = "vehicle_type",
                    .AttributeValue = vehicleAttribute.VehicleTypeList
                })
        End If
        If vehicleAttribute.VehicleColorList IsNot Nothing Then
            zero.Add(New HighScoreAttribute() With {
                    .AttributeItem = "vehicle_color",
                    .AttributeValue = vehicleAttribute.VehicleColorList
                })
        End If
        Return zero
    End Function

    ''' <summary>
    ''' Dispatches first on the exact runtime type of the item's DataContext, then on the item's
    ''' Name. Face actions are raised at once, while people and vehicle actions await an attribute
    ''' request first. The Await resumes on the UI thread, so the events are raised there after the
    ''' reply. A Nothing reply still raises the event, with an empty list.
    ''' </summary>
    Private Async Sub MenuItem_ClickAsync(sender As MenuItem, e As EventArgs)
        Dim contextType = sender.DataContext.GetType()

        If contextType Is GetType(BaseDetectItem) Then
            Dim faceItem As BaseDetectItem = DirectCast(sender.DataContext, BaseDetectItem)
            If sender.Name = SearchFace Then
                Dim faceParam = GetFaceParam(faceItem)
                RaiseEvent OnResearchFaceFromPlaybackVideo(faceParam)
            End If
            If sender.Name = RegisterFace Then
                RaiseEvent OnOpenFaceRegistrationWindow(faceItem.Base64DetectItem)
            End If
        ElseIf contextType Is GetType(PeopleRelationThumbnailItem) Then
            Dim peopleItem As PeopleRelationThumbnailItem = DirectCast(sender.DataContext, PeopleRelationThumbnailItem)
            If sender.Name = SearchPeople1 Then
                ' The crop is sent again on every click, because attributes are not cached between
                ' clicks.
                Dim peopleAttribute As PeopleAttributeResponseItem = Await GetPeopleAttribute(peopleItem)
                Dim attributes = GetPeopleAttributeLessFalseResult(peopleAttribute)
                RaiseEvent OnResearchPeopleLessFalseResultFromPlaybackVideo(attributes)
            End If
            If sender.Name = SearchPeople2 Then
                Dim peopleAttribute As PeopleAttributeResponseItem = Await GetPeopleAttribute(peopleItem)
                Dim attributes = GetPeopleAttributeLessMissingResult(peopleAttribute)
                RaiseEvent OnResearchPeopleLessMissingResultFromPlaybackVideo(attributes)
            End If
            If sender.Name = RegisterPeople Then
                Dim peopleAttribute As PeopleAttributeResponseItem = Await GetPeopleAttribute(peopleItem)
                Dim attributes = GetPeopleAttributeLessMissingResult(peopleAttribute)
                RaiseEvent OnOpenPeopleRegistrationWindow(peopleItem.Base64RelationThumbnaiItem, attributes)
            End If
        ElseIf contextType Is GetType(VehicleRelationThumbnailItem) Then
            Dim vehicleItem As VehicleRelationThumbnailItem = DirectCast(sender.DataContext, VehicleRelationThumbnailItem)
            If sender.Name = SearchVehicle Then
                Dim vehicleAttribute As VehicleAttributeResponseItem = Await GetVehicleAttribute(vehicleItem)
                Dim results = GetVehicleAttributeResult(vehicleAttribute)
                RaiseEvent OnResearchVehicleFromPlaybackVideo(results)
            End If
            If sender.Name = RegisterVehicle Then
                Dim vehicleAttribute As VehicleAttributeResponseItem = Await GetVehicleAttribute(vehicleItem)
                Dim results = GetVehicleAttributeResult(vehicleAttribute)
                RaiseEvent OnOpenVehicleRegistrationWindow(vehicleItem.Base64RelationThumbnaiItem, results)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the crop together with the body's offset and size inside it. Each optional field is
    ''' copied only when it is non-empty, and the Upperbody1 fields are not set anywhere in this
    ''' class.
    ''' </summary>
    Private Async Function GetPeopleAttribute(peopleItem As PeopleRelationThumbnailItem) As Task(Of PeopleAttributeResponseItem)
        Dim request As New ThumbnailAttributeRequest() With {
                .RequestType = "people",
                .Base64Image = peopleItem.Base64RelationThumbnaiItem
            }
        If Not String.IsNullOrEmpty(peopleItem.Wholebody1CoordinateX) Then
            request.CoordinateX = peopleItem.Wholebody1CoordinateX
        End If
        If Not String.IsNullOrEmpty(peopleItem.Wholebody1CoordinateY) Then
            request.CoordinateY = peopleItem.Wholebody1CoordinateY
        End If
        If Not String.IsNullOrEmpty(peopleItem.Wholebody1Width) Then
            request.Width = peopleItem.Wholebody1Width
        End If
        If Not String.IsNullOrEmpty(peopleItem.Wholebody1Height) Then
            request.Height = peopleItem.Wholebody1Height
        End If
        If Not String.IsNullOrEmpty(peopleItem.Upperbody1CoordinateX) Then
            request.Upperbody1CoordinateX = peopleItem.Upperbody1CoordinateX
        End If
        If Not String.IsNullOrEmpty(peopleItem.Upperbody1CoordinateY) Then
            request.Upperbody1CoordinateY = peopleItem.Upperbody1CoordinateY
        End If
        If Not String.IsNullOrEmpty(peopleItem.Upperbody1Width) Then
            request.Upperbody1Width = peopleItem.Upperbody1Width
        End If
        If Not String.IsNullOrEmpty(peopleItem.Upperbody1Height) Then
            request.Upperbody1Height = peopleItem.Upperbody1Height
        End If

        Return Await RequestAPI.GetInstance().GetPeopleAttributeThumbnail(request)
    End Function

    ''' <summary>
    ''' Same request shape as GetPeopleAttribute, with RequestType vehicle and the Vehicle1 fields.
    ''' </summary>
    Private Async Function GetVehicleAttribute(vehicleItem As VehicleRelationThumbnailItem) As Task(Of VehicleAttributeResponseItem)
        Dim request As New ThumbnailAttributeRequest() With {
                .RequestType = "vehicle",
                .Base64Image = vehicleItem.Base64RelationThumbnaiItem
            }
        If Not String.IsNullOrEmpty(vehicleItem.Vehicle1CoordinateX) Then
            request.CoordinateX = vehicleItem.Vehicle1CoordinateX
        End If
        If Not String.IsNullOrEmpty(vehicleItem.Vehicle1CoordinateY) Then
            request.CoordinateY = vehicleItem.Vehicle1CoordinateY
        End If
        If Not String.IsNullOrEmpty(vehicleItem.Vehicle1Width) Then
            request.Width = vehicleItem.Vehicle1Width
        End If
        If Not String.IsNullOrEmpty(vehicleItem.Vehicle1Height) Then
            request.Height = vehicleItem.Vehicle1Height
        End If
        Return Await RequestAPI.GetInstance().GetVehicleAttributeThumbnail(request)
    End Function

    ''' <summary>
    ''' Shared by all three box types. It fires on every mouse move and applies the highlight brush
    ''' as it stands at that moment.
    ''' </summary>
    Private Sub Rectangle_MouseMove(sender As Rectangle, e As MouseEventArgs)
        sender.Stroke = Me._HighlightSolidColorBrush
    End Sub

    ''' <summary>
    ''' Each box type has its own leave handler so the border returns to that type's configured
    ''' color.
    ''' </summary>
    Private Sub FaceRectangle_MouseLeave(sender As Rectangle, e As MouseEventArgs)
        sender.Stroke = Me._FaceBorderSolidColorBrush
    End Sub

    Private Sub PeopleRectangle_MouseLeave(sender As Rectangle, e As MouseEventArgs)
        sender.Stroke = Me._PeopleBorderSolidColorBrush
    End Sub

    Private Sub VehicleRectangle_MouseLeave(sender As Rectangle, e As MouseEventArgs)
        sender.Stroke = Me._VehicleBorderSolidColorBrush
    End Sub


    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Later calls find the flag already set and do nothing more.
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
