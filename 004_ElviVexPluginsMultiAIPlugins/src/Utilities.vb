Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32
Imports Newtonsoft.Json

''' <summary>
''' Shared helpers of the plug-in: dialogs, the plug-in's registry settings, time and unit
''' conversions, images and files, the password format of the setting files, and the COD helper
''' process, the AI server client and the user's camera permissions. A Module, so files of the
''' root namespace call its members with or without the Utilities prefix.
''' </summary>
Public Module Utilities

#Region "Shared state"
    ''' <summary>
    ''' Set False before and True after a request whose response carries S0001 (RequestAPI); read
    ''' after a search to tell an internal server error from an empty result.
    ''' </summary>
    Public HasInternalServerError As Boolean
    ''' <summary>
    ''' The colour chosen first in the vehicle, upper clothes, lower clothes and shoes palettes.
    ''' </summary>
    Public CurrentTag As String
    Public CurrentTagUpper As String
    Public CurrentTagLower As String
    Public CurrentTagShoes As String
    ''' <summary>
    ''' True while a palette is being reset, so the change handlers of the colour items do nothing.
    ''' </summary>
    Public IsResetColor As Boolean
    ''' <summary>
    ''' Face width of the thumbnail last opened in the detail view, as text.
    ''' </summary>
    Public DetectPixelWidth As String
#End Region

#Region "Dialogs and windows"
    ''' <summary>
    ''' Shows the window modally over the active window and returns True when it closes with OK or
    ''' Yes (DialogResult True). With isScale the content is scaled by scale first; a caller that
    ''' scaled the content itself passes False.
    ''' </summary>
    Public Function ShowMessageBox(window As Window, Optional isTopmost As Boolean = False, Optional isScale As Boolean = True, Optional scale As Double = 1.0) As Boolean
        If isScale Then
            ScaleWindowDialog(window, isTopmost, scale)
        Else
            window.Topmost = isTopmost
        End If
        SetOwner(window, GetActiveWindow(window))
        Return window.ShowDialog() = True
    End Function

    ''' <summary>
    ''' Shows a window that belongs to another plug-in window (export, snapshot, registration)
    ''' modally over the active window. Returns when it is closed.
    ''' </summary>
    Public Sub OpenSubWindowDialog(window As Window)
        SetOwner(window, GetActiveWindow(window))
        window.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shows a window modally over the host's main window, which takes no input while it is open.
    ''' </summary>
    Public Sub OpenWindowDialog(window As Window)
        Dim mainWindow = Application.Current.MainWindow
        SetOwner(window, mainWindow)
        mainWindow.IsHitTestVisible = False
        window.Focus()
        window.Activate()
        window.ShowDialog()
        mainWindow.IsHitTestVisible = True
    End Sub

    ''' <summary>
    ''' Prepares a window that the caller shows itself: topmost or not, content scaled by scale.
    ''' </summary>
    Public Sub ScaleWindowDialog(window As Window, isTopmost As Boolean, scale As Double)
        window.Topmost = isTopmost
        Dim content = TryCast(window.Content, FrameworkElement)
        If content IsNot Nothing Then
            content.LayoutTransform = New ScaleTransform(scale, scale)
        End If
    End Sub

    Private Function GetActiveWindow(window As Window) As Window
        Return If(Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.IsActive AndAlso w IsNot window), Application.Current.MainWindow)
    End Function

    Private Sub SetOwner(window As Window, owner As Window)
        ' A window can only be owned by another window that has been shown.
        If owner IsNot Nothing AndAlso owner IsNot window AndAlso owner.IsLoaded Then
            window.Owner = owner
            window.WindowStartupLocation = WindowStartupLocation.CenterOwner
        End If
    End Sub

    ''' <summary>
    ''' True when a window of type T is open, for windows of which only one may be open.
    ''' </summary>
    Public Function IsWindowActivated(Of T)() As Boolean
        Return Application.Current.Windows.OfType(Of T)().Any()
    End Function

    ''' <summary>
    ''' The element's rectangle in device pixels: on the screen with relativeToScreen, else
    ''' relative to the host's main window.
    ''' </summary>
    Public Function GetAbsolutePlacement(element As FrameworkElement, Optional relativeToScreen As Boolean = False) As Rect
        Dim absolutePos = element.PointToScreen(New Point(0, 0))
        If Not relativeToScreen Then
            Dim mainWindowPos = Application.Current.MainWindow.PointToScreen(New Point(0, 0))
            absolutePos = New Point(absolutePos.X - mainWindowPos.X, absolutePos.Y - mainWindowPos.Y)
        End If
        Return New Rect(absolutePos.X, absolutePos.Y, element.ActualWidth, element.ActualHeight)
    End Function

    ''' <summary>
    ''' Fills screens with every display: working area and bounds in device pixels, the bounds in
    ''' device-independent units (VirtualResolution) and the main window's DPI scale.
    ''' </summary>
    Public Sub GetCurrenScreen(screens As List(Of CustomScreen))
        Dim dpi = VisualTreeHelper.GetDpi(Application.Current.MainWindow)
        For Each screen In System.Windows.Forms.Screen.AllScreens
            Dim bounds = screen.Bounds
            screens.Add(New CustomScreen With {
                .WorkingArea = screen.WorkingArea,
                .RealResolution = bounds,
                .VirtualResolution = New System.Drawing.Rectangle(CInt(bounds.X / dpi.DpiScaleX), CInt(bounds.Y / dpi.DpiScaleY), CInt(bounds.Width / dpi.DpiScaleX), CInt(bounds.Height / dpi.DpiScaleY)),
                .DeviceName = screen.DeviceName,
                .Primary = screen.Primary,
                .DpiScale = dpi})
        Next
    End Sub

    ''' <summary>
    ''' The host's display magnification (cached as "DisplayMagnification"); 1 when none is set.
    ''' </summary>
    Public Function GetScale() As Double
        Dim scale = PluginCacheProvider.Get(Of Double)("DisplayMagnification")
        Return If(scale = 0, 1, scale)
    End Function

    ''' <summary>
    ''' The first descendant of type T, depth first; Nothing when there is none.
    ''' </summary>
    Public Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        Return FindChild(Of T)(parent, Nothing)
    End Function

    ''' <summary>
    ''' The first descendant of type T with the given name (any name when childName is empty).
    ''' </summary>
    Public Function FindChild(Of T As DependencyObject)(parent As DependencyObject, childName As String) As T
        If parent Is Nothing Then Return Nothing
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            If TypeOf child Is T AndAlso (String.IsNullOrEmpty(childName) OrElse (TypeOf child Is FrameworkElement AndAlso CType(child, FrameworkElement).Name = childName)) Then
                Return CType(child, T)
            End If
            Dim found = FindChild(Of T)(child, childName)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The nearest ancestor of type T with the given name (any name when name is empty).
    ''' </summary>
    Public Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject, name As String) As T
        Dim parent = VisualTreeHelper.GetParent(child)
        While parent IsNot Nothing
            If TypeOf parent Is T AndAlso (String.IsNullOrEmpty(name) OrElse (TypeOf parent Is FrameworkElement AndAlso CType(parent, FrameworkElement).Name = name)) Then
                Return CType(parent, T)
            End If
            parent = VisualTreeHelper.GetParent(parent)
        End While
        Return Nothing
    End Function

    Private _IsTooltipServicesOverridden As Boolean

    ''' <summary>
    ''' Keeps tooltips open for as long as the mouse stays on the element. Done once per process.
    ''' </summary>
    Public Sub OverrideTooltipServices()
        If _IsTooltipServicesOverridden Then Return
        _IsTooltipServicesOverridden = True
        ToolTipService.ShowDurationProperty.OverrideMetadata(GetType(DependencyObject), New FrameworkPropertyMetadata(Integer.MaxValue))
    End Sub

    ''' <summary>
    ''' Opens the URL, through the shell (the default browser) with useShellExecute.
    ''' </summary>
    Public Sub LaunchWebBrowser(url As String, useShellExecute As Boolean)
        Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = useShellExecute})
    End Sub
#End Region

#Region "Registry settings"
    ''' <summary>
    ''' The plug-in's key under HKEY_CURRENT_USER. PreferenceViewModel writes its values; the
    ''' getters below read them with the defaults it writes.
    ''' </summary>
    Public Const RegistryKeyPath As String = "Software\" & AppConstant.ProjectMultiAIPluginName

    ''' <summary>
    ''' The stored value as text, or "" when the key or the value does not exist.
    ''' </summary>
    Public Function VIGetRegistryValue(name As String) As String
        Using key = Registry.CurrentUser.OpenSubKey(RegistryKeyPath)
            If key Is Nothing Then Return String.Empty
            Return CStr(If(key.GetValue(name), String.Empty))
        End Using
    End Function

    ''' <summary>
    ''' Stores value as text under name, so Integer 5 reads back "5" and True "True". The third
    ''' argument, the caller's label for the value, does not change where it is stored. False when
    ''' the key cannot be written.
    ''' </summary>
    Public Function VISetRegistryValue(name As String, value As Object, label As String) As Boolean
        Try
            Using key = Registry.CurrentUser.CreateSubKey(RegistryKeyPath)
                key.SetValue(name, Convert.ToString(value, CultureInfo.InvariantCulture))
            End Using
            Return True
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            Return False
        End Try
    End Function

    Private Function GetRegistryInteger(name As String, defaultValue As Integer) As Integer
        Dim value As Integer
        Return If(Integer.TryParse(VIGetRegistryValue(name), value), value, defaultValue)
    End Function

    Private Function GetRegistryBoolean(name As String, defaultValue As Boolean) As Boolean
        Dim value As Boolean
        Return If(Boolean.TryParse(VIGetRegistryValue(name), value), value, defaultValue)
    End Function

    ''' <summary>
    ''' True for repeat playback (PlaybackMode 1), False for the selected camera (0, the default).
    ''' </summary>
    Public Function GetPlaybackOptionMode() As Boolean
        Return GetRegistryInteger(AppConstant.PlaybackMode, 0) = 1
    End Function

    Public Function GetPrePlaybackTime() As Integer
        Return GetRegistryInteger(AppConstant.PrePlaybackTime, 5)
    End Function

    Public Function GetRepeatEndTime() As Integer
        Return GetRegistryInteger(AppConstant.RepeatPlaybackDuration, 5)
    End Function

    Public Function GetShowLastestAlarmItem() As Boolean
        Return GetRegistryBoolean(AppConstant.ShowLastestAlarmItem, False)
    End Function

    Public Function GetShowLiveMonitorAlarm() As Boolean
        Return GetRegistryBoolean(AppConstant.OpenLiveMonitorReceiveAlarm, False)
    End Function

    Public Function GetShowPopupAlarm() As Boolean
        Return GetRegistryBoolean(AppConstant.PopupDisplayReceiveAlarm, True)
    End Function

    Public Function GetShowMultiServerLiveAlarm() As Boolean
        Return GetRegistryBoolean(AppConstant.MultiServerLiveAlarm, False)
    End Function

    ''' <summary>
    ''' 1 logs everything, 2 (the default) all but Debug, 3 Warning and Error, 4 Error only.
    ''' </summary>
    Public Function GetLogTypeLevelConfig() As Integer
        Return GetRegistryInteger(AppConstant.LogTypeConfig, 2)
    End Function

    ''' <summary>
    ''' Days a log file is kept.
    ''' </summary>
    Public Function GetExpiredLogConfig() As Integer
        Return GetRegistryInteger(AppConstant.ExpiredLogConfig, 7)
    End Function

    Public Function GetMaxResultSearchConfig() As Integer
        Return GetRegistryInteger(AppConstant.MaxSearchResult, AppConstant.MaxResult)
    End Function

    Public Function GetMaxRowsCanSelectToUpdateConfig() As Integer
        Return GetRegistryInteger(AppConstant.MaxRowsCanSelectToUpdate, AppConstant.MaxAlarmItem)
    End Function

    Public Function GetMaxDegreeOfParallelThread() As Integer
        Return GetRegistryInteger(AppConstant.MaxDegreeOfParallelism, Environment.ProcessorCount)
    End Function

    ''' <summary>
    ''' How many numbered names (_1, _2, ...) an export tries when its file name is taken.
    ''' </summary>
    Public Function GetMaxVideoClipExport() As Integer
        Return GetRegistryInteger(AppConstant.MaxVideoClipExport, 100)
    End Function

    Public Function GetStatusMobileConnected() As Boolean
        Return VIGetRegistryValue(AppConstant.StatusMobileServerConnection) = AppConstant.StatusConnected
    End Function
#End Region

#Region "Time, numbers and text"
    ' The AI server and the recorders keep their clocks in UTC; the plug-in shows local time.

    Public Function ConvertLocalToServerTime(localTime As Date) As Date
        Return localTime.ToUniversalTime()
    End Function

    Public Function ConvertServerTimeToLocalTime(serverTime As Date) As Date
        Return Date.SpecifyKind(serverTime, DateTimeKind.Utc).ToLocalTime()
    End Function

    Public Function ConvertLocalToRecorderTime(localTime As Date) As Date
        Return localTime.ToUniversalTime()
    End Function

    Public Function ConvertUTCToLocalTime(utcTime As Date) As Date
        Return Date.SpecifyKind(utcTime, DateTimeKind.Utc).ToLocalTime()
    End Function

    Public Function ConvertLocalToUTCTime2(localTime As Date) As Date
        Return localTime.ToUniversalTime()
    End Function

    Public Function IsDaylightSaving() As Boolean
        Return TimeZoneInfo.Local.IsDaylightSavingTime(Date.Now)
    End Function

    ''' <summary>
    ''' Start of a quick-search range that ends at endDate.
    ''' </summary>
    Public Function GetStartDateByTimeRange(range As TimeSpan, endDate As Date) As Date
        Return endDate.Subtract(range)
    End Function

    Public Function FormatNumber(value As Integer, format As String, culture As CultureInfo) As String
        Return value.ToString(format, culture)
    End Function

    ''' <summary>
    ''' Converts a speed between "m/s", "km/h" and "mph", rounded to two decimals, as invariant
    ''' text (the server's form).
    ''' </summary>
    Public Function ConvertVehicleSpeed(speed As Double, fromUnit As String, toUnit As String) As String
        Dim metresPerSecond = speed * MetresPerSecondOf(fromUnit)
        Return Math.Round(metresPerSecond / MetresPerSecondOf(toUnit), 2).ToString(CultureInfo.InvariantCulture)
    End Function

    Private Function MetresPerSecondOf(unit As String) As Double
        Select Case unit
            Case "km/h"
                Return 1 / 3.6
            Case "mph"
                Return 0.44704
            Case Else
                Return 1.0
        End Select
    End Function

    ''' <summary>
    ''' The number in the text, 0 when it is not one.
    ''' </summary>
    Public Function ConverToInteger(text As String) As Integer
        Dim value As Integer
        Integer.TryParse(text, value)
        Return value
    End Function

    ''' <summary>
    ''' The request text of a Constants.SimilarityType level: "low", "middle" or "high".
    ''' </summary>
    Public Function Get3StepSimilarityText(level As Integer) As String
        Select Case level
            Case Constants.SimilarityType.Low
                Return AppConstant.LowValue
            Case Constants.SimilarityType.Middle
                Return AppConstant.MiddleValue
            Case Else
                Return AppConstant.HighValue
        End Select
    End Function

    Public Function GetYesNoText(value As Boolean) As String
        Return If(value, AppConstant.YesValue, AppConstant.NoValue)
    End Function

    Public Function IsContainNonAscii(text As String) As Boolean
        Return text.Any(Function(c) AscW(c) > 127)
    End Function

    ''' <summary>
    ''' True when latest is a newer version than current; False when either is not a version.
    ''' </summary>
    Public Function CompareVersion(current As String, latest As String) As Boolean
        Dim currentVersion As Version = Nothing
        Dim latestVersion As Version = Nothing
        Return Version.TryParse(current, currentVersion) AndAlso Version.TryParse(latest, latestVersion) AndAlso latestVersion > currentVersion
    End Function

    ''' <summary>
    ''' Version of the installed plug-in.
    ''' </summary>
    Public Function GetCurrentServerOfPlugin() As String
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

    Private Const UsStates As String = "AL:Alabama,AK:Alaska,AZ:Arizona,AR:Arkansas,CA:California,CO:Colorado,CT:Connecticut,DE:Delaware,DC:District of Columbia,FL:Florida,GA:Georgia,HI:Hawaii,ID:Idaho,IL:Illinois,IN:Indiana,IA:Iowa,KS:Kansas,KY:Kentucky,LA:Louisiana,ME:Maine,MD:Maryland,MA:Massachusetts,MI:Michigan,MN:Minnesota,MS:Mississippi,MO:Missouri,MT:Montana,NE:Nebraska,NV:Nevada,NH:New Hampshire,NJ:New Jersey,NM:New Mexico,NY:New York,NC:North Carolina,ND:North Dakota,OH:Ohio,OK:Oklahoma,OR:Oregon,PA:Pennsylvania,RI:Rhode Island,SC:South Carolina,SD:South Dakota,TN:Tennessee,TX:Texas,UT:Utah,VT:Vermont,VA:Virginia,WA:Washington,WV:West Virginia,WI:Wisconsin,WY:Wyoming"

    ''' <summary>
    ''' The states of a country in AppConstant.CountryCodeSupport (lower-case code): DisplayText
    ''' is the name, ValueText the code the server keeps as issuing entity. Empty for others.
    ''' </summary>
    Public Function GetStates(countryCode As String) As List(Of DataItem)
        If countryCode <> "us" Then Return New List(Of DataItem)()
        Return UsStates.Split(","c).Select(Function(s) New DataItem With {.ValueText = s.Split(":"c)(0), .DisplayText = s.Split(":"c)(1)}).ToList()
    End Function
#End Region

#Region "Images and files"
    ''' <summary>
    ''' The image as PNG bytes, to compare two images.
    ''' </summary>
    Public Function ToBytes(image As BitmapImage) As Byte()
        Return BaseViewModel.Encode(image, System.Drawing.Imaging.ImageFormat.Png)
    End Function

    Public Function ValidBase64String(text As String) As Boolean
        Try
            Convert.FromBase64String(text)
            Return True
        Catch ex As FormatException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Crops the region from a base64 image and returns it as base64 JPEG.
    ''' </summary>
    Public Function CropFaceImage(base64 As String, x As Integer, y As Integer, width As Integer, height As Integer) As String
        Using stream As New MemoryStream(Convert.FromBase64String(base64)), bitmap As New System.Drawing.Bitmap(stream)
            Return BaseViewModel.CropImage(bitmap, x, y, width, height)
        End Using
    End Function

    ''' <summary>
    ''' A deep copy made by binary serialization; events of the copied classes are NonSerialized.
    ''' </summary>
    Public Function DeepCopy(Of T)(source As T) As T
        Using stream As New MemoryStream()
            Dim formatter As New BinaryFormatter()
            formatter.Serialize(stream, source)
            stream.Position = 0
            Return CType(formatter.Deserialize(stream), T)
        End Using
    End Function

    ''' <summary>
    ''' Saves the image as a BMP file under fileName and returns it as a Bitmap that does not hold
    ''' the file open.
    ''' </summary>
    Public Function SaveFileDetectFaceTemp(image As ImageSource, fileName As String) As System.Drawing.Bitmap
        Using stream As New FileStream(fileName, FileMode.Create)
            Dim encoder As New BmpBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(CType(image, BitmapSource)))
            encoder.Save(stream)
        End Using
        Using saved As New System.Drawing.Bitmap(fileName)
            Return New System.Drawing.Bitmap(saved)
        End Using
    End Function

    ''' <summary>
    ''' Writes the base64 image as a BMP file of that name in the temp folder and returns its path;
    ''' "" when it cannot be written.
    ''' </summary>
    Public Function WriteBase64ImgToFile(base64 As String, fileName As String) As String
        Try
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), fileName)
            Using stream As New MemoryStream(Convert.FromBase64String(base64)), bitmap As New System.Drawing.Bitmap(stream)
                bitmap.Save(path, System.Drawing.Imaging.ImageFormat.Bmp)
            End Using
            Return path
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Asks where to save the thumbnail (named Thumbnail_ and its time, on the desktop by default)
    ''' and saves it in the chosen format.
    ''' </summary>
    Public Sub SaveImage(time As Date, image As ImageSource)
        Using dialog As New System.Windows.Forms.SaveFileDialog With {
            .Filter = AppConstant.FileBitmapSave,
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
            .FileName = AppConstant.ThumbnailString & time.ToString(AppConstant.SaveThumbnailDateFormat) & AppConstant.BitmapFileExtendsion}
            If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            Dim encoder As BitmapEncoder
            Select Case IO.Path.GetExtension(dialog.FileName).ToLowerInvariant()
                Case ".gif"
                    encoder = New GifBitmapEncoder()
                Case ".jpg"
                    encoder = New JpegBitmapEncoder()
                Case ".png"
                    encoder = New PngBitmapEncoder()
                Case Else
                    encoder = New BmpBitmapEncoder()
            End Select
            encoder.Frames.Add(BitmapFrame.Create(CType(image, BitmapSource)))
            Using stream As New FileStream(dialog.FileName, FileMode.Create)
                encoder.Save(stream)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads a licence-plate CSV, also while another program holds it open, and writes a working
    ''' copy in the temp folder with the server's import columns (LPRImportColumn): a file with the
    ''' server's header keeps those columns, one exported by the VI client ("License Plate",
    ''' "Country/State", ...) is mapped to them, its "Country/State" split at the first "/".
    ''' Returns the copy's path, which the caller deletes; ok is False and Nothing is returned when
    ''' the file cannot be read or has neither header.
    ''' </summary>
    Public Function ReadCSVImportLPR(path As String, ByRef ok As Boolean) As String
        Try
            Dim rows As New List(Of String())
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                  parser As New FileIO.TextFieldParser(stream, Encoding.UTF8, True) With {.TextFieldType = FileIO.FieldType.Delimited, .Delimiters = {","}}
                While Not parser.EndOfData
                    rows.Add(parser.ReadFields().Select(Function(f) f.Trim()).ToArray())
                End While
            End Using
            Dim serverColumns = {LPRImportColumn.LicensePlateNumber, LPRImportColumn.Country, LPRImportColumn.IssuingEntity, LPRImportColumn.OwnerFirstName, LPRImportColumn.OwnerLastName}
            Dim header = If(rows.Any(), rows(0), New String() {})
            Dim readRow As Func(Of String(), String())
            If header.Contains(LPRImportColumn.LicensePlateNumber) Then
                readRow = Function(r) serverColumns.Select(Function(c) FieldOf(r, Array.IndexOf(header, c))).ToArray()
            ElseIf header.Contains(LPRImportColumn.LicensePlateNumberVI) Then
                readRow = Function(r)
                              Dim countryState = FieldOf(r, Array.IndexOf(header, LPRImportColumn.CountryStateVI)).Split("/"c)
                              Return {FieldOf(r, Array.IndexOf(header, LPRImportColumn.LicensePlateNumberVI)), countryState(0).Trim(), If(countryState.Length > 1, countryState(1).Trim(), String.Empty),
                                      FieldOf(r, Array.IndexOf(header, LPRImportColumn.FirstName)), FieldOf(r, Array.IndexOf(header, LPRImportColumn.LastName))}
                          End Function
            Else
                ok = False
                Return Nothing
            End If
            Dim copyPath = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
            Dim lines = {serverColumns}.Concat(rows.Skip(1).Select(readRow)).Select(Function(r) String.Join(",", r.Select(AddressOf CsvField)))
            File.WriteAllLines(copyPath, lines, New UTF8Encoding(False))
            ok = True
            Return copyPath
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            ok = False
            Return Nothing
        End Try
    End Function

    Private Function FieldOf(row As String(), index As Integer) As String
        Return If(index >= 0 AndAlso index < row.Length, row(index), String.Empty)
    End Function

    Private Function CsvField(value As String) As String
        Return If(value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0, """" & value.Replace("""", """""") & """", value)
    End Function

    ''' <summary>
    ''' The file's bytes as base64, the form the import request carries.
    ''' </summary>
    Public Function ConvertCSVtoBase64(path As String) As String
        Return Convert.ToBase64String(File.ReadAllBytes(path))
    End Function

    ''' <summary>
    ''' True when a file can be created in the folder (or in the folder of the file) given.
    ''' </summary>
    Public Function IsGrantedDirectoryPermission(path As String) As Boolean
        Try
            Dim folder = If(Directory.Exists(path), path, IO.Path.GetDirectoryName(path))
            Using File.Create(IO.Path.Combine(folder, IO.Path.GetRandomFileName()), 1, FileOptions.DeleteOnClose)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Passwords"
    ' The setting files keep each password encrypted with AES-256 and a salt stored beside it:
    ' the key is the SHA-256 of the salt, and the text is base64 of a random IV followed by the
    ' CBC/PKCS7 cipher text of the UTF-8 password. Nothing (a new server has no salt yet) counts as "".

    Public Function AES256Encrypt(plainText As String, salt As String) As String
        Using aes As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
            aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(If(salt, String.Empty)))
            aes.GenerateIV()
            Dim plainBytes = Encoding.UTF8.GetBytes(If(plainText, String.Empty))
            Using encryptor = aes.CreateEncryptor()
                Dim cipherBytes = encryptor.TransformFinalBlock(plainBytes, 0, plainBytes.Length)
                Return Convert.ToBase64String(aes.IV.Concat(cipherBytes).ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The password, or "" when the text was not encrypted with this salt.
    ''' </summary>
    Public Function AES256Decrypt(cipherText As String, salt As String) As String
        Try
            Dim data = Convert.FromBase64String(cipherText)
            Using aes As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(If(salt, String.Empty)))
                aes.IV = data.Take(16).ToArray()
                Using decryptor = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
                End Using
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' A salt made from the text: base64 of its SHA-256 (UTF-8).
    ''' </summary>
    Public Function AES256PackUK(text As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(text)))
        End Using
    End Function

    ''' <summary>
    ''' 32 random letters and digits from a cryptographic generator.
    ''' </summary>
    Public Function RandomString() As String
        Const chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        Dim bytes(31) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return New String(bytes.Select(Function(b) chars(b Mod chars.Length)).ToArray())
    End Function
#End Region

#Region "COD helper process and process memory"
    Private _CODProcess As Process

    ''' <summary>
    ''' Starts the COD detection process (Libs\COD\cod.exe beside the plug-in) unless the one
    ''' started before still runs. When the program is absent, a start from a screen's constructor
    ''' (isInitial) only logs it; a start before a request throws, so the caller's error path runs.
    ''' </summary>
    Public Sub InitCODProcess(isInitial As Boolean)
        If _CODProcess IsNot Nothing AndAlso Not _CODProcess.HasExited Then Return
        Dim folder = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Utilities).Assembly.Location), AppConstant.CODServerPath)
        Dim program = IO.Path.Combine(folder, AppConstant.CODProccessName & ".exe")
        If Not File.Exists(program) Then
            Dim ex As New FileNotFoundException("COD process not found", program)
            If Not isInitial Then Throw ex
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            Return
        End If
        _CODProcess = Process.Start(New ProcessStartInfo(program) With {.WorkingDirectory = folder, .UseShellExecute = False, .CreateNoWindow = True})
    End Sub

    ''' <summary>
    ''' Asks the COD process (over its pipe, as FaceDetectUtils does) for the objects it detects in
    ''' the image file.
    ''' </summary>
    Public Function AnalyticImage(fileName As String) As AnalyticImageResponse
        InitCODProcess(False)
        Using pipeClient As New IO.Pipes.NamedPipeClientStream(".", AppConstant.CODPipeName, IO.Pipes.PipeDirection.InOut, IO.Pipes.PipeOptions.None, Security.Principal.TokenImpersonationLevel.Impersonation)
            pipeClient.Connect(AppConstant.CODPipeConnectTimeOut)
            Dim ss As New StreamString(pipeClient)
            Dim request As New CODThumbnailSearchRequest With {.Application = AppConstant.CODRequestApplication, .Version = AppConstant.CODRequestVersion, .Request = AppConstant.CODRequestDetect, .File = fileName}
            ss.WriteStringToCpp(JsonConvert.SerializeObject(request))
            ' The reply lacks its leading {" and quotes its nested objects; FaceDetectUtils mends
            ' it the same way.
            Dim message = ("{""" & ss.ReadStringFromCpp()).Replace("\", "").Replace("""{", "{").Replace("}""", "}")
            Return JsonConvert.DeserializeObject(Of AnalyticImageResponse)(message)
        End Using
    End Function

    ''' <summary>
    ''' Stops the COD process started by InitCODProcess.
    ''' </summary>
    Public Sub StopCODProcess()
        If _CODProcess IsNot Nothing AndAlso Not _CODProcess.HasExited Then
            _CODProcess.Kill()
        End If
        _CODProcess = Nothing
    End Sub

    <DllImport("kernel32.dll")>
    Public Function SetProcessWorkingSetSize(hProcess As IntPtr, dwMinimumWorkingSetSize As IntPtr, dwMaximumWorkingSetSize As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Public Function GetCurrentProcess() As IntPtr
    End Function
#End Region

#Region "Logging"
    ''' <summary>
    ''' Error entry with the method's name, for callers that log a message rather than an exception.
    ''' </summary>
    Public Sub WriteLogException(message As String, methodName As String)
        WriteLogFile.LogError($"{methodName}: {message}")
    End Sub
#End Region

#Region "VI host"
    ''' <summary>
    ''' The VI client's camera of that ID, or Nothing.
    ''' </summary>
    Public Function GetCameraByID(cameraId As Integer) As Elvivex.LIB.LibCamera
        Return ElviVex.PluginSDK.ClientPlugin.GetDataStore().GetLibCameras().FirstOrDefault(Function(c) c.Id = cameraId)
    End Function

    ''' <summary>
    ''' The VI client's detail of the server's LPR event (frames, owner), or Nothing.
    ''' </summary>
    Public Function GetLPREventDetail(serverId As Integer, eventId As Integer) As Elvivex.LIB.LPREvent
        Return ElviVex.PluginSDK.ClientPlugin.GetDataStore().GetLPREvent(serverId, eventId)
    End Function
#End Region

    ''' <summary>
    ''' A client for one AI server, built as RequestAPI.InitialDefaultClientAPI builds the default
    ''' one (password decrypted with its salt, HTTP before HTTPS) but without replacing it.
    ''' Nothing for no server, a server never connected (no version) or one without a protocol.
    ''' </summary>
    Public Function GetClientRequest(server As AIServerConnection) As DefaultClientApi
        If server Is Nothing OrElse server.AIServer Is Nothing Then Return Nothing
        Dim setting = server.AIServer
        If String.IsNullOrEmpty(setting.Version) OrElse setting.Version = "-" Then Return Nothing
        Dim password = If(Not String.IsNullOrEmpty(setting.Password) AndAlso Not String.IsNullOrEmpty(setting.Salt), AES256Decrypt(setting.Password, setting.Salt), String.Empty)
        If setting.HttpCheck Then
            Return New DefaultClientApi("http", setting.IPAddress, setting.HttpPort, RequestAPI.Directory, setting.Username, password, setting.Version) With {.TimeOut = RequestAPI.Timeout}
        ElseIf setting.HttpsCheck Then
            Return New DefaultClientApi("https", setting.IPAddress, setting.HttpsPort, RequestAPI.Directory, setting.Username, password, setting.Version) With {.TimeOut = RequestAPI.Timeout}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The server address as a URL's host: an IPv6 address in brackets (unless it has them),
    ''' any other address or name as it is.
    ''' </summary>
    Public Function GetUrlHost(address As String) As String
        Dim ip As System.Net.IPAddress = Nothing
        Return If(System.Net.IPAddress.TryParse(address, ip) AndAlso ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetworkV6 AndAlso Not address.StartsWith("["), "[" & address & "]", address)
    End Function

    ''' <summary>
    ''' The box's text as it will read once the typed text takes the place of the selection at the
    ''' caret. Example: "10" with "5" typed at the end reads "105".
    ''' </summary>
    Public Function GetTextAfterInput(textBox As System.Windows.Controls.TextBox, input As String) As String
        Return textBox.Text.Remove(textBox.SelectionStart, textBox.SelectionLength).Insert(textBox.SelectionStart, input)
    End Function

    ''' <summary>
    ''' Opens the export window for the recorder's camera at its play date. In Genetec (its recording
    ''' page sets the engine) the camera, whose ID is its Genetec entity's, is exported from the
    ''' archive instead: the download is queued and the download tray's list opens.
    ''' </summary>
    Public Sub ExportClip(recorder As RecoderInfo)
        If GenetecExportClipViewModel._SdkEngine IsNot Nothing Then
            GenetecDownloadProcess.AddGenetecDownloadTask(New GenetecExportClipViewModel(New Guid(recorder.CameraID), recorder.PlayDate).CreateDownloadTask())
            GenetecVideoPlayer._Workspace.Components.Items.OfType(Of DownloadTrayView)().FirstOrDefault()?.ShowPopup()
            Return
        End If
        Using exportClipDialog = New ASM300ExportClip(recorder)
            OpenSubWindowDialog(exportClipDialog)
        End Using
    End Sub

#Region "Watchlist names"
    ' The default name of a new watchlist is the resource name and the next number, two digits:
    ' with 3 lists "Suspicious People 04". When lists with that name exist already (sameNameCount),
    ' their count follows in brackets: "Suspicious People 04 (1)".

    Public Function GeneratePeopleWatchlistName(count As Integer, sameNameCount As Integer) As String
        Return GenerateWatchlistName(My.Resources.SuspiciousPeopleWatchlistName, count, sameNameCount)
    End Function

    Public Function GenerateVehicleWatchlistName(count As Integer, sameNameCount As Integer) As String
        Return GenerateWatchlistName(My.Resources.SuspiciousVehicleWatchlistName, count, sameNameCount)
    End Function

    Public Function GenerateLPRWatchListName(count As Integer, sameNameCount As Integer) As String
        Return GenerateWatchlistName(My.Resources.SuspiciousLPRWatchlistName, count, sameNameCount)
    End Function

    Private Function GenerateWatchlistName(baseName As String, count As Integer, sameNameCount As Integer) As String
        Dim name = $"{baseName} {(count + 1).ToString().PadLeft(2, "0"c)}"
        Return If(sameNameCount > 0, $"{name} ({sameNameCount})", name)
    End Function
#End Region

    ''' <summary>
    ''' Gives stored attribute settings the display text of the current language, by attribute
    ''' name (the texts AttributeSettingViewModel.InitData uses). Unknown names keep theirs.
    ''' </summary>
    Public Function UpdateAttributeSettingDisplay(settings As List(Of AttributeSettingItem)) As List(Of AttributeSettingItem)
        Dim displays As New Dictionary(Of String, String) From {
            {"gender", My.Resources.DisplayTextGender}, {"age", My.Resources.DisplayTextAge}, {"hair", My.Resources.DisplayTextHair},
            {"top", My.Resources.DisplayTextTops}, {"bottom", My.Resources.DisplayBottomPrefix}, {"sunglasses", My.Resources.DisplayTextSungGlasses},
            {"beard", My.Resources.DisplayTextBeard}, {"mask", My.Resources.DisplayTextMask}, {"bag", My.Resources.DisplayTextBag},
            {"shoes", My.Resources.DisplayTextShoes}, {"direction", My.Resources.MovingDirectionText}, {"vehicletype", My.Resources.VehicleType},
            {"vehiclecolor", My.Resources.LPRVehicleColorTitle}, {"countrystate", My.Resources.CountryState}, {"vehiclespeed", My.Resources.LPRVehicleSpeedTitle},
            {"brandmodel", My.Resources.VehicleBrandModelLabel}, {"owner", My.Resources.OwnerLabel}}
        For Each item In settings
            Dim display As String = Nothing
            If item.Name IsNot Nothing AndAlso displays.TryGetValue(item.Name, display) Then
                item.Display = display
            End If
        Next
        Return settings
    End Function

#Region "Camera permissions"
    ''' <summary>
    ''' Whether the user may play back the camera, from the cache UserPermissionUtils loads.
    ''' </summary>
    Public Function HasPlaybackPermission(cameraId As Integer) As Boolean
        Dim allowed As Boolean
        Return UserPermissionUtils.AllPlaybackPermission IsNot Nothing AndAlso UserPermissionUtils.AllPlaybackPermission.TryGetValue(CStr(cameraId), allowed) AndAlso allowed
    End Function

    ''' <summary>
    ''' Whether the user may watch the camera live, from the cache UserPermissionUtils loads.
    ''' </summary>
    Public Function HasLivePermission(cameraId As Integer) As Boolean
        Dim allowed As Boolean
        Return UserPermissionUtils.AllLivePermission IsNot Nothing AndAlso UserPermissionUtils.AllLivePermission.TryGetValue(CStr(cameraId), allowed) AndAlso allowed
    End Function
#End Region

End Module
