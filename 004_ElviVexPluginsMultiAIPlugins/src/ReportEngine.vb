' Builds face-matching and search reports as CSV or HTML files at ReportPath, with the report
' images saved beside them in an Image subfolder. For CSV, ExtractCsvData either turns alarm items
' straight into quoted rows or, for the per-person and per-camera types, has
' SearchFaceAlarmRequest open a server search session and count alarms by day or by hour into
' _FaceMatchingLists and _ReportCsvSearch. SaveCsvCameraTime then writes whichever of those two
' stores the chosen type reads. For HTML, GetRecordingInfo or GetEventMonitorInfo sets the filter
' text and total hits first. One of the ExtractHtmlData overloads then writes the images, fills
' _ReportHtmlSearch and calls SaveHtmlData. The report-building methods catch their exceptions and
' log them through Logger instead of rethrowing, so a failed step leaves a partial or missing file
' and no error for the caller.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Windows.Forms
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports ElviVex.Plugins.FaceMatching.Common

''' <summary>
''' Holds the state of one export. The lists and the dictionary below are only added to within this
''' class, so each save writes everything this instance has gathered so far.
''' </summary>
Public Class ReportEngine
    ''' <summary>
    ''' Supplies the camera list and the face-support setting that SearchFaceAlarmRequest filters
    ''' by, and the camera names for CameraTime rows. When it is Nothing, that search returns at
    ''' once and no aggregated rows are produced.
    ''' </summary>
    Public Property CameraSearchModel As CameraSearchViewModel
    ''' <summary>
    ''' Date range for the aggregated CSV types. SearchFaceAlarmRequest sends it, or a quick range,
    ''' to the server. Both that method and SaveCsvCameraTime derive the PersonDate day count from
    ''' its DateFrom and DateTo dates, so it must stay the same between the two calls.
    ''' </summary>
    Public Property SearchTimePastEventModel As DateTimeViewModel
    ''' <summary>
    ''' Registered faces, looked up by matching_list_id to give names for person rows and a
    ''' representative image for the event report. IDs that are not in this list get no CSV row, and
    ''' a Nothing list makes FirstOrDefault throw.
    ''' </summary>
    Public FaceRegistedItems As List(Of SectionFaceGetResponseItem)
    ''' <summary>
    ''' Matching-list IDs whose registered image has already been attempted in the current alarm
    ''' export, so each face image is fetched and written at most once per call of that
    ''' ExtractHtmlData overload.
    ''' </summary>
    Private _ListMatchingFaces As New List(Of String)
    ''' <summary>
    ''' Total hit count shown in the HTML header. GetRecordingInfo or GetEventMonitorInfo sets it.
    ''' </summary>
    Private _TotalHit As Int32
    ''' <summary>
    ''' Count shown as Displayed result in the HTML header. Both ExtractHtmlData overloads add to
    ''' it.
    ''' </summary>
    Private DisplayedItem As Int32
    ''' <summary>
    ''' HTML fragment placed unencoded in the header's Filter cell, so it may carry &lt;br&gt;
    ''' breaks and colour swatches. Whoever sets it supplies markup, not plain text.
    ''' </summary>
    Private ReportFilter As String
    ''' <summary>
    ''' Per-key counters for the aggregated CSV types. The key is a matching-list ID for PersonDate
    ''' and PersonTime, or a camera ID for CameraTime. The list holds one counter per calendar day
    ''' of the range, or 24 counters, one per hour of the day.
    ''' </summary>
    Private _FaceMatchingLists As Dictionary(Of String, List(Of Integer)) = New Dictionary(Of String, List(Of Integer))()

    ''' <summary>
    ''' Output file path. Its folder also receives the Image subfolder, and the HTML refers to
    ''' images by the relative path Image\name, so the report and that folder have to stay together.
    ''' </summary>
    Public ReportPath As String
    Public ReportByLiveTab As Boolean

    ''' <summary>
    ''' CSV rows whose text fields are already quoted and sanitized when added, so SaveCsvCameraTime
    ''' writes them as they are.
    ''' </summary>
    Private _ReportCsvSearch As New List(Of ReportCsvFormat)()
    ''' <summary>
    ''' Groups of image items for SaveHtmlData: one per alarm for the event report, or one per date
    ''' group for the recording report.
    ''' </summary>
    Private _ReportHtmlSearch As New List(Of ReportHtmlFormat)()

    ''' <summary>
    ''' Head and CSS for the recording report. The div class floats each thumbnail tile left so
    ''' tiles wrap into rows, and h2 is the element SaveHtmlData uses with clear:left to end a
    ''' group.
    ''' </summary>
    Private ReadOnly HtmlRecordingStyle As String = "<head>" & vbCrLf &
        "    <style>" & vbCrLf &
        "        .div {" & vbCrLf &
        "            margin: 0px 2px 2px 0px;" & vbCrLf &
        "            position: relative;" & vbCrLf & vbTab & vbTab & vbTab & "float: left;" & vbCrLf &
        "        }" & vbCrLf &
        "        .cameraTxt {" & vbCrLf &
        "            position: absolute;" & vbCrLf &
        "            top: 10px;" & vbCrLf &
        "            left:5px;" & vbCrLf & vbTab & vbTab & vbTab & "color: white;" & vbCrLf &
        vbTab & vbTab & vbTab & "overflow:hidden;" & vbCrLf & vbTab & vbTab & vbTab & "display:inline-block;" & vbCrLf &
        vbTab & vbTab & vbTab & "text-overflow: ellipsis;" & vbCrLf & vbTab & vbTab & vbTab & "white-space: nowrap;" & vbCrLf &
        vbTab & vbTab & vbTab & "font: normal 14px/14px Helvetica, Sans-Serif; " & vbCrLf &
        "        }" & vbCrLf &
        "        .TimeTxt {" & vbCrLf &
        "            position: absolute;" & vbCrLf &
        "            top: -10px;" & vbCrLf &
        "            left:5px;" & vbCrLf & vbTab & vbTab & vbTab & "color: white;" & vbCrLf &
        vbTab & vbTab & vbTab & "overflow:hidden;" & vbCrLf & vbTab & vbTab & vbTab & "display:inline-block;" & vbCrLf &
        vbTab & vbTab & vbTab & "text-overflow: ellipsis;" & vbCrLf & vbTab & vbTab & vbTab & "white-space: nowrap;" & vbCrLf &
        vbTab & vbTab & vbTab & "font: normal 14px/14px Helvetica, Sans-Serif; " & vbCrLf & "        }" & vbCrLf & vbTab & vbTab & vbCrLf &
        vbTab & vbTab & "h2 {" & vbCrLf & vbTab & vbTab & vbTab & "margin: 2px;" & vbCrLf & vbTab & vbTab & "}" & vbCrLf & "    </style>" & vbCrLf & "</head>"

    ''' <summary>
    ''' Header table filled by String.Format: {0} output date, {1} login user, {2} filter markup,
    ''' {3} total hits and {4} displayed count.
    ''' </summary>
    Private ReadOnly HtmlReportHeader As String = "<p>Information" & vbCrLf & "      <table border=""1"">" & vbCrLf &
                                                  "       <tr align=""left"">" & vbCrLf & "        <td>Output date</td>" &
                                                  vbCrLf & "        <td>{0}</td>" & vbCrLf & "       </tr>" & vbCrLf &
                                                  "       <tr align=""left"">" & vbCrLf & "        <td>Login user</td>" &
                                                  vbCrLf & "        <td>{1}</td>" & vbCrLf & "       </tr>" & vbCrLf &
                                                  "       <tr align=""left"">" & vbCrLf & "        <td>Filter</td>" &
                                                  vbCrLf & "        <td>{2}</td>" & vbCrLf & "       </tr>" & vbCrLf &
                                                  "       <tr align=""left"">" & vbCrLf &
                                                  "        <td>Total result</td>" & vbCrLf & "        <td>{3}</td>" &
                                                  vbCrLf & "       </tr>" & vbCrLf &
                                                  "       <tr align=""left"">" & vbCrLf &
                                                  "        <td>Displayed result</td>" & vbCrLf &
                                                  "        <td>{4}</td>" & vbCrLf & "       </tr>" & vbCrLf &
                                                  "      </table>" & vbCrLf & "     </p>"

    ''' <summary>
    ''' A 20 by 20 SVG square filled with {0} and outlined in black. GetRecordingInfo passes the
    ''' lower-cased colour value as the CSS fill, so only values a browser knows as colours show as
    ''' a filled swatch.
    ''' </summary>
    Private ReadOnly HtmlRecordingCanvasColor As String =
            " <svg width=""20"" height=""20""> <rect width=""20"" height=""20"" style=""fill:{0};stroke-width:1;stroke:rgb(0,0,0)"" /></svg> "

    ''' <summary>
    ''' Opens the results table with seven heading cells. Only HtmlEventMonitorFooter closes that
    ''' table, and it also closes body and html.
    ''' </summary>
    Private ReadOnly HtmlEventMonitorResultHeader As String =
    "<p>Search Results" & vbCrLf & "      <table border=""1"">" & vbCrLf &
    "       <tr align=""left"">" & vbCrLf & "        <td>{0}</td>" & vbCrLf & "        <td>{1}</td>" & vbCrLf &
    "        <td>{2}</td>" & vbCrLf & "        <td>{3}</td>" & vbCrLf & "        <td>{4}</td>" & vbCrLf &
    "        <td>{5}</td>" & vbCrLf & "        <td>{6}</td>" & vbCrLf & "       </tr>"

    Private ReadOnly HtmlEventMonitorFooter As String = vbTab & "</table>" & vbCrLf & "  </body>" & vbCrLf & "</html>"

    ''' <summary>
    ''' One recording tile: {0} time and {1} camera, above an image with source {2} and a size of
    ''' {3} by {4} pixels.
    ''' </summary>
    Private ReadOnly HtmlImageFormat As String =
        "<div class=""div"">" & vbCrLf & "        <td>{0}</td><br>" & vbCrLf & "        <td>{1}</td><br>" & vbCrLf &
        "        <img src=""{2}"" width=""{3}"" height=""{4}"">" & vbCrLf & "    </div>"

    ''' <summary>
    ''' Event row with both images: {0} time, {1} camera, {2} event, {3} to {5} detection image
    ''' source, width and height, {6} to {8} registered image source, width and height, {9}
    ''' similarity and {10} details.
    ''' </summary>
    Private HtmlEventMonitorFormat As String =
            "<tr align=""left"">" & vbCrLf & "        <td>{0}</td>" & vbCrLf & "        <td>{1}</td>" & vbCrLf &
            "        <td>{2}</td>" & vbCrLf & "        <td><center><img src=""{3}""" & "width=""{4}"" height=""{5}""" & "></center></td>" & vbCrLf & "        <td><center><img src=""{6}""" & "width=""{7}"" height=""{8}""" & "></center></td>" & vbCrLf & "        <td>{9}</td>" & vbCrLf & "        <td>{10}</td>" & vbCrLf & "       </tr>"

    ''' <summary>
    ''' Event row without a registered image. It still has seven cells: the registered column shows
    ''' text {6} instead of an image, followed by {7} similarity and {8} details.
    ''' </summary>
    Private HtmlEventMonitorNoFaceFormat As String =
            "<tr align=""left"">" & vbCrLf & "        <td>{0}</td>" & vbCrLf & "        <td>{1}</td>" & vbCrLf & "        <td>{2}</td>" & vbCrLf & "        <td><center><img src=""{3}""" & "width=""{4}"" height=""{5}""" & "></center></td>" & vbCrLf & "        <td>{6}</td>" & vbCrLf & "        <td>{7}</td>" & vbCrLf & "        <td>{8}</td>" & vbCrLf & "       </tr>"

    ''' <summary>
    ''' Prefixes an apostrophe when the value starts with =, +, - or @, so a spreadsheet reads it as
    ''' text rather than a formula. Example: "-5" becomes "'-5", and the "-" placeholder becomes
    ''' "'-". Only the first character is checked. Each double quote is doubled, so the value stays
    ''' one field inside the quotes its callers put around it. An empty string comes back
    ''' unchanged. A null source throws on StartsWith.
    ''' </summary>
    Public Function RemoveCSVInjection(ByVal source As String) As String
        Dim result As String = source
        Dim CSVInjectionList As String = "=,+,-,@"
        For Each sCheck As String In CSVInjectionList.Split(","c).ToList()
            If source.StartsWith(sCheck) Then
                result = "'" & source
                Exit For
            End If
        Next
        ' The doubling runs on the whole result after any prefix is added, so a prefixed value
        ' still has its quotes escaped.
        Return result.Replace("""", """""")
    End Function

    ''' <summary>
    ''' Writes the CSV for the chosen report type to ReportPath and replaces any existing file.
    ''' Common, PersonTime and CameraTime read _ReportCsvSearch, while PersonDate reads
    ''' _FaceMatchingLists, so the matching extract step has to fill that store first. Encoding.UTF8
    ''' makes the file begin with a UTF-8 byte order mark.
    ''' </summary>
    Public Sub SaveCsvCameraTime(reportType As Constants.ReportType)
        Try
            Using csvStream As New StreamWriter(ReportPath, False, Encoding.UTF8)
                Select Case reportType
                    Case Constants.ReportType.Common
                        ' ExtractCsvData already quoted every field and passed all of them but the
                        ' time through RemoveCSVInjection, so this loop adds only commas and line
                        ' ends.
                        csvStream.Write(My.Resources.ReportCsvCommonHeader)
                        csvStream.Write(csvStream.NewLine)
                        For Each csvRecord In _ReportCsvSearch
                            csvStream.Write(csvRecord.EventTime)
                            csvStream.Write(",")
                            csvStream.Write(csvRecord.CameraName)
                            csvStream.Write(",")
                            csvStream.Write(csvRecord.EventName)
                            csvStream.Write(",")
                            csvStream.Write(csvRecord.Similarity)
                            csvStream.Write(",")
                            csvStream.Write(csvRecord.Details)
                            csvStream.Write(csvStream.NewLine)
                        Next
                    Case Constants.ReportType.PersonDate
                        ' Calendar days only. Example: DateFrom the 1st 09:00 and DateTo the 3rd 23:00
                        ' give 2, so the loop writes three date columns (offsets 0, 1 and 2).
                        Dim totalMatchingDays = SearchTimePastEventModel.DateTo.Date.Subtract(SearchTimePastEventModel.DateFrom.Date).Days
                        ' The header resource is written without a line end, so the date columns
                        ' below continue the same line after the resource's own column titles.
                        csvStream.Write(My.Resources.ReportCsvByPersonDateHeader)
                        For i = 0 To totalMatchingDays
                            ' Only the date part is printed, so DateFrom's time of day does not
                            ' matter. In this custom format the slashes become the current
                            ' culture's date separator.
                            Dim displayDate = SearchTimePastEventModel.DateFrom
                            displayDate = displayDate.AddDays(i)
                            Dim displayDateString = displayDate.ToString("yyyy/MM/dd")
                            csvStream.Write(displayDateString)
                            If i < totalMatchingDays Then
                                csvStream.Write(",")
                            End If
                        Next
                        csvStream.Write(csvStream.NewLine)

                        Dim faceName = String.Empty
                        ' One row per person counted by SearchFaceAlarmRequest: the quoted name,
                        ' the total, then one count per day. Example: counts 2, 0 and 1 over three
                        ' days write "Name",3,2,0,1. IDs missing from FaceRegistedItems are
                        ' skipped, so their alarms appear in no row.
                        For Each ThumbnailItems In _FaceMatchingLists
                            Dim faceItem = FaceRegistedItems.FirstOrDefault(Function(a) a.matching_list_id.Equals(ThumbnailItems.Key))
                            If faceItem IsNot Nothing Then
                                faceName = $"{faceItem.FirstName} {faceItem.LastName}"
                                csvStream.Write($"""{RemoveCSVInjection(faceName)}""")
                                csvStream.Write(",")
                                csvStream.Write(ThumbnailItems.Value.Sum())
                                csvStream.Write(",")
                                ' Each list was built with totalMatchingDays + 1 entries, so this
                                ' comma test puts a comma between counts and none after the last
                                ' one; it relies on the list having exactly that length.
                                For j = 0 To ThumbnailItems.Value.Count - 1
                                    csvStream.Write(ThumbnailItems.Value(j))
                                    If j < totalMatchingDays Then
                                        csvStream.Write(",")
                                    End If
                                Next
                                csvStream.Write(csvStream.NewLine)
                            End If
                        Next

                    ' PersonTime rows carry a person's name in CameraName and that person's hourly
                    ' counts, both built in SearchFaceAlarmRequest. The layout matches CameraTime.
                    Case Constants.ReportType.PersonTime
                        csvStream.Write(My.Resources.ReportCsvByPersonTimeHeader)
                        csvStream.Write(csvStream.NewLine)
                        For Each csvRecord In _ReportCsvSearch
                            csvStream.Write(csvRecord.CameraName)
                            csvStream.Write(",")
                            csvStream.Write(csvRecord.CameraSearchCount)
                            csvStream.Write(",")
                            ' Hours 0 to 23 become 24 columns. CameraSearchByHour needs all 24
                            ' entries, and the aggregation provides them by creating each list
                            ' with 24 zeros.
                            For i = 0 To 23
                                csvStream.Write(csvRecord.CameraSearchByHour(i))
                                If i < 23 Then
                                    csvStream.Write(",")
                                End If
                            Next
                            csvStream.Write(csvStream.NewLine)
                        Next
                    ' One row per camera that had alarms: the name, the total, then the counts for
                    ' hours 0 through 23. Example: alarms at 09:10 and 09:50 give 2 in the hour-9
                    ' column.
                    Case Constants.ReportType.CameraTime
                        csvStream.Write(My.Resources.ReportCsvByCameraHeader)
                        csvStream.Write(csvStream.NewLine)
                        For Each csvRecord In _ReportCsvSearch
                            csvStream.Write(csvRecord.CameraName)
                            csvStream.Write(",")
                            csvStream.Write(csvRecord.CameraSearchCount)
                            csvStream.Write(",")
                            For i = 0 To 23
                                csvStream.Write(csvRecord.CameraSearchByHour(i))
                                If i < 23 Then
                                    csvStream.Write(",")
                                End If
                            Next
                            csvStream.Write(csvStream.NewLine)
                        Next
                End Select


                csvStream.Flush()
                csvStream.Close()
            End Using
        Catch ex As Exception
            ' A failure here is only logged, so the caller cannot tell a partial or missing CSV
            ' from a complete one.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the representative registered image for a matching-list ID as Image\{ID}.jpg. The ID
    ''' is marked as handled before anything is fetched, so an ID whose fetch or decode fails is not
    ''' retried in the same export. ExtractHtmlData then finds no file and shows the registered text
    ''' instead.
    ''' </summary>
    Private Sub StoreRegistedFaceImage(matchingFace As String)
        Try

            Dim faceObject As SectionFaceGetResponseItem
            ' Has to match the folder ExtractHtmlData creates, because that method checks
            ' File.Exists on the same file path built here.
            Dim rootImageFolder = $"{Path.GetDirectoryName(ReportPath)}\{"Image"}"
            If Not _ListMatchingFaces.Contains(matchingFace) Then
                _ListMatchingFaces.Add(matchingFace)
                faceObject = FaceRegistedItems.FirstOrDefault(Function(a) a.matching_list_id.Equals(matchingFace))
                Dim imageName = $"{matchingFace}.jpg"
                Dim faceFile As String = $"{rootImageFolder}\{imageName}"
                Dim bmpFrame As ImageSource = Nothing
                If faceObject IsNot Nothing AndAlso faceObject.ImageIDList IsNot Nothing Then
                    ' Picks the first image whose ImageRepresentive is exactly "yes". A face with
                    ' no such image gets no file.
                    Dim representiveImage = faceObject.ImageIDList.FirstOrDefault(Function(a) "yes".Equals(a.ImageRepresentive))
                    If representiveImage IsNot Nothing Then
                        Try
                            ' GetThumbnailImageToBase64 finishes before Task.FromResult wraps its
                            ' string, so .Result below returns at once. An empty result leaves
                            ' bmpFrame as Nothing and writes no file.
                            Dim strBase64 = Task.FromResult(Of String)(ResponseWrapper.GetThumbnailImageToBase64(
                                        representiveImage.ThumbnailKey, Nothing))
                            If Not String.IsNullOrEmpty(strBase64.Result) Then
                                bmpFrame = BaseViewModel.Base64ToImage(strBase64.Result)
                            End If
                        Catch ex As Exception
                            ' Fetch and decode errors end here with no image, so one face's
                            ' failure does not stop the rest of the export.
                            bmpFrame = Nothing
                        End Try
                    End If
                End If

                If bmpFrame IsNot Nothing Then
                    ' Encoding runs on a pool thread while this thread waits, so the file is fully
                    ' written before ExtractHtmlData checks that it exists. FileMode.Create
                    ' overwrites an older file of the same name. An error inside the task reaches
                    ' the outer Catch as an AggregateException from Wait.
                    Task.Run(Sub()
                                 Using fileStream As New FileStream(faceFile, FileMode.Create)
                                     Dim jpegEncoder = New JpegBitmapEncoder()
                                     jpegEncoder.Frames.Add(BitmapFrame.Create(bmpFrame))
                                     jpegEncoder.Save(fileStream)
                                 End Using
                             End Sub).Wait()
                End If
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the event report from alarm items. It saves each detection image and, for face
    ''' alarms, the registered face image into the Image folder. It records one HtmlImageItem per
    ''' alarm and then writes the page through SaveHtmlData(True). The header values come from an
    ''' earlier GetEventMonitorInfo or GetRecordingInfo call.
    ''' </summary>
    Public Sub ExtractHtmlData(ThumbnailSearch As List(Of AlarmItemViewModel))
        Try
            ' Clearing lets this export write registered images again, even if an earlier export
            ' on this instance already wrote them.
            _ListMatchingFaces.Clear()
            ' Create subfolders images
            Dim rootImageFolder = $"{Path.GetDirectoryName(ReportPath)}\{"Image"}"
            ' CreateDirectory does nothing when the folder exists, so repeated exports reuse it
            ' and overwrite files with the same names.
            IO.Directory.CreateDirectory(rootImageFolder)

            For Each EventItem In ThumbnailSearch
                DisplayedItem += 1
                Dim reportItems As New ReportHtmlFormat()
                ' Alarms without a thumbnail key each get their own generated file name.
                Dim detectionImageName = $"default_{Guid.NewGuid():N}.jpg"
                If EventItem.BitmapDetection Is Nothing Then Continue For
                If Not String.IsNullOrEmpty(EventItem.DetectedThumbnailKey) Then
                    ' Flattens the thumbnail key into one file name. The prefix text is removed
                    ' wherever it occurs, and the remaining backslashes become underscores.
                    ' Example: SearchThumbnail\multi-AI\cam1\0001.jpg becomes cam1_0001.jpg.
                    ' Alarms with the same key share one file.
                    detectionImageName = EventItem.DetectedThumbnailKey.Replace("SearchThumbnail\multi-AI\", "").Replace("\", "_")
                End If
                ' The absolute path is used for writing. The relative path on the next line is
                ' what the HTML refers to.
                Dim detectionImageFile = $"{rootImageFolder}\{detectionImageName}"
                Dim detectionImagePath = $"Image\{detectionImageName}"
                ' Blocks until the JPEG is written, so every file exists before SaveHtmlData
                ' writes references to it.
                Task.Run(Sub()
                             Using detectionStream As New FileStream(detectionImageFile, FileMode.Create)
                                 Dim endcoder = New JpegBitmapEncoder()
                                 endcoder.Frames.Add(BitmapFrame.Create(EventItem.BitmapDetection))
                                 endcoder.Save(detectionStream)
                             End Using
                         End Sub).Wait()
                Dim registerImageFile As String
                Dim registerImagePath As String
                ' Face alarms point at the per-ID image that StoreRegistedFaceImage writes. If no
                ' file appears, the path is cleared so SaveHtmlData picks the row format that
                ' shows RegisteredText. Other event types always use that text format.
                If EventItem.EventType = Constants.SystemType.Face Then
                    registerImageFile = $"{rootImageFolder}\{EventItem.MatchingListId}.jpg"
                    registerImagePath = $"Image\{EventItem.MatchingListId}.jpg"
                    StoreRegistedFaceImage(EventItem.MatchingListId)
                    If Not File.Exists(registerImageFile) Then registerImagePath = String.Empty
                Else
                    registerImageFile = String.Empty
                    registerImagePath = String.Empty
                End If
                ' ThumbnailTime uses CStr, so its text follows the current culture, not the fixed
                ' format of the recording overload. Missing registered text and similarity show
                ' "-". The registered image size comes from BitmapRegistered, not from the file
                ' written above, and is 0 when that bitmap is Nothing.
                Dim htmlImageItem = New HtmlImageItem With {
                    .ThumbnailTime = CStr(EventItem.DateItem),
                    .CameraIp = EventItem.CameraInfo.CameraName,
                    .EventName = EventItem.EventName,
                    .DetectionImageFilePath = detectionImagePath,
                    .RegisterImageFilePath = registerImagePath,
                    .RegisteredText = If(String.IsNullOrEmpty(EventItem.RegisteredText), "-", EventItem.RegisteredText),
                    .Similarity = If(String.IsNullOrEmpty(EventItem.Similarity), "-", EventItem.Similarity),
                    .Width = If(EventItem.BitmapDetection IsNot Nothing, EventItem.BitmapDetection.Width, 0),
                    .Height = If(EventItem.BitmapDetection IsNot Nothing, EventItem.BitmapDetection.Height, 0),
                    .WidthRegisterImage = If(EventItem.BitmapRegistered IsNot Nothing, EventItem.BitmapRegistered.Width, 0),
                        .HeightRegisterImage = If(EventItem.BitmapRegistered IsNot Nothing, EventItem.BitmapRegistered.Height, 0)
                        }
                ' Encoded here and then given line breaks, because SaveHtmlData inserts Detail
                ' without encoding it again. An empty Details leaves Detail unset.
                If Not String.IsNullOrEmpty(EventItem.Details) Then
                    htmlImageItem.Detail = WebUtility.HtmlEncode(EventItem.Details).Replace(Environment.NewLine, "<br />")
                End If
                ' Each alarm becomes its own group with a single item. ReportDate stays unset
                ' because the event layout does not print it.
                reportItems.ListHtmlImageItem.Add(htmlImageItem)
                _ReportHtmlSearch.Add(reportItems)
            Next
            SaveHtmlData(True)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the recording report from thumbnails grouped by date. Each thumbnail that has an
    ''' image is written as a JPEG and listed under its group, and then SaveHtmlData writes the
    ''' tiled layout. A ThumbnailKey of Nothing throws on Replace, and the Catch then ends the
    ''' export before any HTML is written.
    ''' </summary>
    Public Sub ExtractHtmlData(ThumbnailSearch As ObservableCollection(Of ThumbnailSearchItem))
        Try
            ' Create subfolders images
            Dim rootImageFolder = $"{Path.GetDirectoryName(ReportPath)}\{"Image"}"
            IO.Directory.CreateDirectory(rootImageFolder)

            For Each SearchItems In ThumbnailSearch
                ' ReportDate is printed, HTML-encoded, as the heading above this group's tiles.
                Dim reportItems As New ReportHtmlFormat With {
                    .ReportDate = SearchItems.DateItemFormat
                }
                For Each ThumbnailItems In SearchItems.ListThumbnail
                    If ThumbnailItems.ThumbnailImage Is Nothing Then Continue For
                    DisplayedItem += 1
                    ' Uses the same key flattening as the alarm overload, so both reports name
                    ' their image files the same way.
                    Dim thumbnailName = ThumbnailItems.ThumbnailKey.Replace("SearchThumbnail\multi-AI\", "").Replace("\", "_")
                    Dim thumbnailFile = $"{rootImageFolder}\{thumbnailName}"
                    Dim thumbnailPath = $"Image\{thumbnailName}"
                    Task.Run(Sub()
                                 Using detectionStream As New FileStream(thumbnailFile, FileMode.Create)
                                     Dim endcoder = New JpegBitmapEncoder()
                                     endcoder.Frames.Add(BitmapFrame.Create(ThumbnailItems.ThumbnailImage))
                                     endcoder.Save(detectionStream)
                                 End Using
                             End Sub).Wait()
                    ' The slashes and colons in this custom format become the current culture's
                    ' date and time separators. The recording layout reads FilePath, while the
                    ' event layout reads DetectionImageFilePath.
                    Dim thumbnailImageItem = New HtmlImageItem With {
                        .CameraIp = ThumbnailItems.CameraInfo.CameraName,
                        .ThumbnailTime = ThumbnailItems.DateThumbnailItem.ToString("yyyy/MM/dd HH:mm:ss"),
                        .FilePath = thumbnailPath,
                        .Width = ThumbnailItems.Width,
                        .Height = ThumbnailItems.Height
                        }
                    reportItems.ListHtmlImageItem.Add(thumbnailImageItem)
                Next
                ' A group is added even when none of its thumbnails had an image, which gives a
                ' date heading with no tiles.
                _ReportHtmlSearch.Add(reportItems)
            Next
            SaveHtmlData()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Writes _ReportHtmlSearch to ReportPath as one HTML page and replaces any existing file. With
    ''' eventMonitor set, it writes the header table and a seven-column result table. Otherwise it
    ''' writes the CSS head, the header and one block of floating tiles per date group. Text fields
    ''' are HTML-encoded here, but ReportFilter and Detail go in as they are, because one carries
    ''' markup and the other was encoded earlier.
    ''' </summary>
    Public Sub SaveHtmlData(Optional eventMonitor As Boolean = False)
        Try
            Using fileStream As FileStream = New FileStream(ReportPath, FileMode.Create)
                Using sw As StreamWriter = New StreamWriter(fileStream, Encoding.UTF8)
                    sw.WriteLine("<html>")
                    Dim dtFmt As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
                    ' The output date uses the current culture's short date and long time
                    ' patterns, joined by a space.
                    Dim sFmt As String = String.Intern($"{dtFmt.ShortDatePattern} {dtFmt.LongTimePattern}")
                    If eventMonitor Then
                        sw.WriteLine("<body>")
                        ' CurrentUser() supplies the login user for the header. This branch writes
                        ' no head element, because its layout is plain tables rather than the
                        ' floating tile classes.
                        sw.WriteLine(String.Format(HtmlReportHeader, DateTime.Now.ToString(sFmt), ASM300Service.CurrentUser(), ReportFilter, _TotalHit, DisplayedItem))
                        sw.WriteLine(String.Format(HtmlEventMonitorResultHeader, My.Resources.DisplayTextAlarmDateTime, My.Resources.DisplayTextAlarmCamera, My.Resources.DisplayTextAlarmEvent, My.Resources.DisplayTextAlarmDetected, My.Resources.DisplayTextAlarmRegistered, My.Resources.DisplayTextSimilarity, My.Resources.DisplayTextAlarmDetails))

                        For Each imageItems In _ReportHtmlSearch
                            For Each image In imageItems.ListHtmlImageItem
                                ' A non-empty RegisterImageFilePath selects the two-image row.
                                ' Otherwise the registered column shows RegisteredText. Example: a
                                ' face alarm whose image file could not be saved has an empty
                                ' path, so it gets the text row.
                                If Not String.IsNullOrEmpty(image.RegisterImageFilePath) Then
                                    sw.WriteLine(String.Format(HtmlEventMonitorFormat, WebUtility.HtmlEncode(image.ThumbnailTime), WebUtility.HtmlEncode(image.CameraIp), WebUtility.HtmlEncode(image.EventName), WebUtility.HtmlEncode(image.DetectionImageFilePath), image.Width, image.Height, WebUtility.HtmlEncode(image.RegisterImageFilePath), image.WidthRegisterImage, image.HeightRegisterImage, WebUtility.HtmlEncode(image.Similarity), image.Detail))
                                Else
                                    sw.WriteLine(String.Format(HtmlEventMonitorNoFaceFormat, WebUtility.HtmlEncode(image.ThumbnailTime), WebUtility.HtmlEncode(image.CameraIp), WebUtility.HtmlEncode(image.EventName), WebUtility.HtmlEncode(image.DetectionImageFilePath), image.Width, image.Height, WebUtility.HtmlEncode(image.RegisteredText), WebUtility.HtmlEncode(image.Similarity), image.Detail))
                                End If
                            Next
                        Next
                        ' The footer closes the results table opened by the heading row, and then
                        ' body and html.
                        sw.WriteLine(HtmlEventMonitorFooter)
                    Else
                        sw.WriteLine(HtmlRecordingStyle)
                        sw.WriteLine("<body>")
                        sw.WriteLine(String.Format(HtmlReportHeader, DateTime.Now.ToString(sFmt), ASM300Service.CurrentUser(), ReportFilter, _TotalHit, DisplayedItem))
                        For Each imageItems In _ReportHtmlSearch
                            sw.WriteLine($"<p>{WebUtility.HtmlEncode(imageItems.ReportDate)}</p>")
                            For Each image In imageItems.ListHtmlImageItem
                                sw.WriteLine(String.Format(HtmlImageFormat, WebUtility.HtmlEncode(image.ThumbnailTime), WebUtility.HtmlEncode(image.CameraIp), WebUtility.HtmlEncode(image.FilePath), image.Width, image.Height))
                            Next
                            ' An empty h2 styled clear:left ends each group, so the next group's
                            ' date and tiles start below the floated tiles, not beside them.
                            sw.WriteLine("<h2 style=""clear:left""></h2>")
                        Next
                        sw.WriteLine("</body>")
                        sw.WriteLine("</html>")
                    End If
                End Using
            End Using
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the drawn width of one character in the font. Measuring the character between &lt;
    ''' and &gt;, then subtracting the width of "&lt;&gt;", cancels the padding TextRenderer adds
    ''' around text. An ampersand is doubled because TextRenderer reads a single &amp; as a mnemonic
    ''' prefix and would not draw it. No return type is declared, so the result comes back as
    ''' Object.
    ''' </summary>
    Private Function GetWidth(ByVal c As Char, ByVal font As Font)
        Return TextRenderer.MeasureText("<" + IIf(c = "&", "&&", c.ToString()) + ">", font).Width -
        TextRenderer.MeasureText("<>", font).Width
    End Function

    ''' <summary>
    ''' Builds the recording report's filter description, one line per condition, joined by
    ''' &lt;br&gt; into ReportFilter, and copies the total hit count into _TotalHit. Selected option
    ''' values are mapped to localized labels, and values without a mapping are left out. Colour
    ''' choices are rendered as SVG swatches.
    ''' </summary>
    Public Sub GetRecordingInfo(model As RecordingSearchViewModel)
        Try
            Dim elements As New List(Of String)()

            'Time
            Dim dtFmt As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            ' The search range is printed in the current culture's short date and long time
            ' patterns.
            Dim sFmt As String = String.Intern($"{dtFmt.ShortDatePattern} {dtFmt.LongTimePattern}")

            elements.Add(String.Format("{0}: {1} ~ {2}", My.Resources.DateTimeTitle,
                                       model.DateSearch.DateFrom.ToString(sFmt),
                                       model.DateSearch.DateTo.ToString(sFmt)))

            'Cameras
            Dim selectedCameraListCount As Integer = model.CameraServerItem.CameraInfoList.Where(Function(a) a.IsChecked.Value).Count
            If selectedCameraListCount > 0 Then
                elements.Add($"{My.Resources.Cameras}: {selectedCameraListCount} {My.Resources.Cameras}")
            Else
                ' With no camera checked, the line shows the title and nothing after the colon.
                elements.Add($"{My.Resources.Cameras}: {String.Empty}")
            End If


            'Filter items - FACE
            If model.FaceSearchModel.IsOnFilterItem Then
                elements.Add($"{My.Resources.DisplayTextFilterItemFaceSearch}: {My.Resources.ToggleOnText}")
                ' Image search wins when both flags are set. With neither flag set, no search-type
                ' line is added.
                If model.FaceSearchModel.FaceParam.FaceMatchingItem1.IsSearchByImage Then
                    elements.Add($"{My.Resources.DisplayTextFaceSearchType}: {My.Resources.DisplayTextFacePicture}")
                ElseIf model.FaceSearchModel.FaceParam.FaceMatchingItem1.IsSearchByMachingListId Then
                    elements.Add($"{My.Resources.DisplayTextFaceSearchType}: {My.Resources.WatchlistItemsTitle}")
                End If

                ' Similarity is shown as given, with a % sign appended.
                If Not String.IsNullOrEmpty(model.FaceSearchModel.FaceParam.Similarity) Then
                    elements.Add($"{My.Resources.DisplayTextFaceSimilarityTooltip}: {model.FaceSearchModel.FaceParam.Similarity}%")
                End If
            Else
                elements.Add($"{My.Resources.DisplayTextFilterItemFaceSearch}: {My.Resources.ToggleOffText}")
            End If


            'Filter items - PEOPLE
            If model.PeopleSearchModel.IsOnFilterItem Then
                elements.Add($"{My.Resources.DisplayTextFilterItemPeopleSearch}: {My.Resources.ToggleOnText}")
                Dim peopleFilterItem = model.PeopleSearchModel

                If peopleFilterItem IsNot Nothing Then
                    'Gender
                    If peopleFilterItem.GenderParam.GenderList.Count > 0 Then
                        Dim selectedGenderList As New List(Of String)()
                        For Each genderItem In peopleFilterItem.GenderParam.GenderList
                            If genderItem.IsSelect Then
                                Dim genderValue = genderItem.ValueRequest
                                ' Gender values are compared as text with the member names of
                                ' Constants.GenderValue. Any other value adds no label.
                                Select Case genderValue
                                    Case Constants.GenderValue.Male.ToString()
                                        selectedGenderList.Add(My.Resources.DisplayTextGenderMale)
                                    Case Constants.GenderValue.Female.ToString()
                                        selectedGenderList.Add(My.Resources.DisplayTextGenderFemale)
                                End Select
                            End If
                        Next
                        If selectedGenderList.Count > 0 Then
                            elements.Add($"{My.Resources.DisplayTextGender}: {String.Join(", ", selectedGenderList)}")
                        End If
                    End If


                    'Ages
                    If peopleFilterItem.AgeParam.AgeList.Count > 0 Then
                        Dim selectedAgeList As New List(Of String)()
                        For Each ageItem In peopleFilterItem.AgeParam.AgeList
                            If ageItem.IsSelect Then
                                Dim AgeValue = ageItem.ValueRequest
                                ' Only these four range strings map to labels. Any other age value
                                ' is left out.
                                Select Case AgeValue
                                    Case "0-10"
                                        selectedAgeList.Add(My.Resources.DisplayTextChildAge)
                                    Case "11-20"
                                        selectedAgeList.Add(My.Resources.DisplayTextYoungAdultAge)
                                    Case "21-60"
                                        selectedAgeList.Add(My.Resources.DisplayTextAdultAge)
                                    Case "61+"
                                        selectedAgeList.Add(My.Resources.DisplayTextSeniorAge)
                                End Select
                            End If
                        Next
                        If selectedAgeList.Count > 0 Then
                            elements.Add($"{My.Resources.FeatureAgesTitlte}: {String.Join(", ", selectedAgeList)}")
                        End If
                    End If

                    'Hair
                    If peopleFilterItem.HairParam IsNot Nothing Then
                        Dim selectedHairList As New List(Of String)()
                        Dim selectedHairColorist As New List(Of String)()
                        If peopleFilterItem.HairParam.HairTypeList.Count > 0 Then
                            For Each hairtypeItem In peopleFilterItem.HairParam.HairTypeList
                                If hairtypeItem.IsSelect Then
                                    Dim HairValue = hairtypeItem.HairType
                                    Select Case HairValue
                                        ' The value "hat" is labelled with DisplayTextNoHair.
                                        Case "long-hair"
                                            selectedHairList.Add(My.Resources.DisplayTextLongHair)
                                        Case "short-hair"
                                            selectedHairList.Add(My.Resources.DisplayTextShortHair)
                                        Case "hat"
                                            selectedHairList.Add(My.Resources.DisplayTextNoHair)
                                    End Select
                                End If
                            Next
                        End If

                        If peopleFilterItem.HairParam.HairColorList.Count > 0 Then
                            For Each HairColorItem In peopleFilterItem.HairParam.HairColorList
                                If HairColorItem.IsSelect Then
                                    selectedHairColorist.Add(HairColorItem.HairColor)
                                End If
                            Next
                        End If
                        ' A hair line appears when a type or a colour is chosen. Type labels come
                        ' first, comma-separated, and then one swatch per colour with no
                        ' separator. Example: long hair plus black gives the long-hair label
                        ' followed by one square filled black.
                        If selectedHairList.Count > 0 OrElse selectedHairColorist.Count > 0 Then
                            Dim elementValue As String = $"{My.Resources.DisplayTextHair}: "
                            If selectedHairList.Count > 0 Then
                                elementValue &= String.Join(", ", selectedHairList)
                            End If
                            If selectedHairColorist.Count > 0 Then
                                For Each textColor In selectedHairColorist
                                    elementValue &= String.Format(HtmlRecordingCanvasColor, textColor.ToLower())
                                Next
                            End If

                            elements.Add(elementValue)
                        End If
                    End If

                    ' Tops follow the same pattern as hair: mapped type labels, then one swatch
                    ' per selected colour. Bottoms below repeat it again.
                    If peopleFilterItem.UpperParam IsNot Nothing Then
                        Dim selectedtopTypeList As New List(Of String)()
                        Dim selectedtopColorList As New List(Of String)()
                        If peopleFilterItem.UpperParam.UpperTypeList.Count > 0 Then
                            For Each TopTypeItem In peopleFilterItem.UpperParam.UpperTypeList
                                If TopTypeItem.IsSelect Then
                                    Dim TopValue = TopTypeItem.UpperType
                                    Select Case TopValue
                                        Case "short-sleeves"
                                            selectedtopTypeList.Add(My.Resources.DisplayTextShortShirt)
                                        Case "long-sleeves"
                                            selectedtopTypeList.Add(My.Resources.DisplayTextLongShirt)
                                    End Select
                                End If
                            Next
                        End If

                        If peopleFilterItem.UpperParam.UpperColorList.Count > 0 Then
                            For Each TopColorItem In peopleFilterItem.UpperParam.UpperColorList
                                If TopColorItem.IsSelect Then
                                    selectedtopColorList.Add(TopColorItem.UpperColor)
                                End If
                            Next
                        End If
                        If selectedtopTypeList.Count > 0 OrElse selectedtopColorList.Count > 0 Then
                            Dim elementValue As String = $"{My.Resources.DisplayTextTops}: "
                            If selectedtopTypeList.Count > 0 Then
                                elementValue &= String.Join(", ", selectedtopTypeList)
                            End If
                            If selectedtopColorList.Count > 0 Then
                                For Each textColor In selectedtopColorList
                                    elementValue &= String.Format(HtmlRecordingCanvasColor, textColor.ToLower())
                                Next
                            End If
                            elements.Add(elementValue)
                        End If
                    End If

                    If peopleFilterItem.LowerParam IsNot Nothing Then
                        Dim selectedTypeList As New List(Of String)()
                        Dim selectedColorList As New List(Of String)()
                        If peopleFilterItem.LowerParam.LowerTypeList.Count > 0 Then
                            For Each LowerTypeItem In peopleFilterItem.LowerParam.LowerTypeList
                                If LowerTypeItem.IsSelect Then
                                    Dim LowerValue = LowerTypeItem.LowerType
                                    Select Case LowerValue
                                        Case "long"
                                            selectedTypeList.Add(My.Resources.DisplayTextLongPants)
                                        Case "short"
                                            selectedTypeList.Add(My.Resources.DisplayTextShortPants)
                                    End Select
                                End If
                            Next
                        End If

                        If peopleFilterItem.LowerParam.LowerColorList.Count > 0 Then
                            For Each LowerColorItem In peopleFilterItem.LowerParam.LowerColorList
                                If LowerColorItem.IsSelect Then
                                    selectedColorList.Add(LowerColorItem.LowerColor)
                                End If
                            Next
                        End If

                        If selectedTypeList.Count > 0 OrElse selectedColorList.Count > 0 Then
                            Dim elementValue As String = $"{My.Resources.FeatureBottoms}: "
                            If selectedTypeList.Count > 0 Then
                                elementValue &= String.Join(", ", selectedTypeList)
                            End If
                            If selectedColorList.Count > 0 Then
                                For Each textColor In selectedColorList
                                    elementValue &= String.Format(HtmlRecordingCanvasColor, textColor.ToLower())
                                Next
                            End If
                            elements.Add(elementValue)
                        End If
                    End If
                    'Glasses
                    If peopleFilterItem.GlassesParam IsNot Nothing Then
                        Dim selectedGlassesList As New List(Of String)()
                        For Each GlassesItem In peopleFilterItem.GlassesParam.GlassesList
                            If GlassesItem.IsSelect Then
                                Dim GlassesValue = GlassesItem.ValueRequest
                                Select Case GlassesValue
                                    ' Only "yes" and "none" are mapped. Glasses, beard and mask
                                    ' below each use this pair for their with and without labels.
                                    Case "yes"
                                        selectedGlassesList.Add(My.Resources.DisplayTextSungGlasses)
                                    Case "none"
                                        selectedGlassesList.Add(My.Resources.DisplayTextNoGlasses)
                                End Select
                            End If
                        Next
                        If selectedGlassesList.Count > 0 Then
                            elements.Add($"{My.Resources.DisplayTextSungGlasses}: {String.Join(", ", selectedGlassesList)}")
                        End If
                    End If
                    'Beard
                    If peopleFilterItem.BeardParam IsNot Nothing Then
                        Dim selectedBeardList As New List(Of String)()
                        For Each BeardItem In peopleFilterItem.BeardParam.BeardList
                            If BeardItem.IsSelect Then
                                Dim BeardValue = BeardItem.ValueRequest
                                Select Case BeardValue
                                    Case "yes"
                                        selectedBeardList.Add(My.Resources.DisplayTextBeard)
                                    Case "none"
                                        selectedBeardList.Add(My.Resources.DisplayTextNoBeard)
                                End Select
                            End If
                        Next
                        If selectedBeardList.Count > 0 Then
                            elements.Add($"{My.Resources.DisplayTextBeard}: {String.Join(", ", selectedBeardList)}")
                        End If
                    End If

                    'Mask
                    If peopleFilterItem.MaskParam IsNot Nothing Then
                        Dim selectedMaskList As New List(Of String)()
                        For Each MaskItem In peopleFilterItem.MaskParam.Masklist
                            If MaskItem.IsSelect Then
                                Dim MaskValue = MaskItem.ValueRequest
                                Select Case MaskValue
                                    Case "yes"
                                        selectedMaskList.Add(My.Resources.DisplayTextMask)
                                    Case "none"
                                        selectedMaskList.Add(My.Resources.DisplayTextNoMask)
                                End Select
                            End If
                        Next
                        If selectedMaskList.Count > 0 Then
                            elements.Add($"{My.Resources.DisplayTextMask}: {String.Join(", ", selectedMaskList)}")
                        End If
                    End If

                    ' Eight direction values map to labels. Any other value falls to Case Else and
                    ' is left out.
                    If peopleFilterItem.DirectionSearchModel IsNot Nothing AndAlso peopleFilterItem.DirectionSearchModel.ListMovingDirectionItem IsNot Nothing Then
                        Dim selectedMovingDirection As New List(Of String)()
                        For Each movingDir In peopleFilterItem.DirectionSearchModel.ListMovingDirectionItem
                            If movingDir.IsCheckedDirection Then
                                Select Case movingDir.DirectionValue
                                    Case "upper-left-corner"
                                        selectedMovingDirection.Add(My.Resources.LeftUpDirectionValue)
                                    Case "middle-left"
                                        selectedMovingDirection.Add(My.Resources.LeftDirectionValue)
                                    Case "lower-left-corner"
                                        selectedMovingDirection.Add(My.Resources.LeftDownDirectionValue)
                                    Case "top-middle"
                                        selectedMovingDirection.Add(My.Resources.UpDirectionValue)
                                    Case "bottom-middle"
                                        selectedMovingDirection.Add(My.Resources.DownDirectionValue)
                                    Case "upper-right-corner"
                                        selectedMovingDirection.Add(My.Resources.RightUpDirectionValue)
                                    Case "middle-right"
                                        selectedMovingDirection.Add(My.Resources.RightDirectionValue)
                                    Case "lower-right-corner"
                                        selectedMovingDirection.Add(My.Resources.RightDownDirectionValue)
                                    Case Else
                                        Exit Select
                                End Select
                            End If
                        Next
                        If selectedMovingDirection.Count > 0 Then
                            elements.Add($"{My.Resources.MovingDirection}: {String.Join(", ", selectedMovingDirection)}")
                        End If
                    End If

                    ' IsWithRecognizableFace and IsColorImageOnly each add a fixed label to a
                    ' single Others line. PeopleFeatureParam is read without a null check.
                    Dim additionalConditions As New List(Of String)()
                    If peopleFilterItem.PeopleFeatureParam.IsWithRecognizableFace Then
                        additionalConditions.Add(My.Resources.DisplayTextRecognizableFaceOnly)
                    End If
                    If peopleFilterItem.PeopleFeatureParam.IsColorImageOnly Then
                        additionalConditions.Add(My.Resources.DisplayTextWithBlackWhiteImageOnly)
                    End If
                    If additionalConditions.Count > 0 Then
                        elements.Add($"{My.Resources.DisplayTextOthers}: {String.Join(", ", additionalConditions)}")
                    End If
                End If
            Else
                elements.Add($"{My.Resources.DisplayTextFilterItemPeopleSearch}: {My.Resources.ToggleOffText}")
            End If

            'Filter items - VEHICLE
            If model.VehicleSearchModel.IsOnFilterItem Then
                elements.Add($"{My.Resources.DisplayTextFilterItemVehicleSearch}: {My.Resources.ToggleOnText}")
                Dim vehiclePresetList As New List(Of SettingPresetItem)()

                'Filters
                Dim vehicleFilterItem = model.VehicleSearchModel

                If vehicleFilterItem IsNot Nothing Then
                    'Type of vehicle
                    If vehicleFilterItem.VehicleParam IsNot Nothing Then
                        Dim selectedTypeList As New List(Of String)()
                        For Each TypeItem In vehicleFilterItem.VehicleParam.VehicleTypeList
                            If TypeItem.IsSelect Then
                                Dim vehicleValue = TypeItem.VehicleType
                                Select Case vehicleValue
                                    Case "sedan"
                                        selectedTypeList.Add(My.Resources.VehicleSedanName)
                                    Case "van"
                                        selectedTypeList.Add(My.Resources.VanVehicleName)
                                    Case "suv"
                                        selectedTypeList.Add(My.Resources.VehicleSUVName)
                                    Case "truck"
                                        selectedTypeList.Add(My.Resources.VehicleTruckName)
                                    Case "bus"
                                        selectedTypeList.Add(My.Resources.VehicleBusName)
                                    Case "pickup"
                                        selectedTypeList.Add(My.Resources.VehiclePickUpTruckName)
                                    Case "two-wheels"
                                        selectedTypeList.Add(My.Resources.TwoWheelsVehicleName)
                                End Select
                            End If
                        Next

                        If selectedTypeList.Count > 0 Then
                            elements.Add($"{My.Resources.Type}: {String.Join(", ", selectedTypeList)}")
                        End If
                    End If

                    ' Checks VehicleParam again, since this block sits outside the null check above.
                    If vehicleFilterItem.VehicleParam IsNot Nothing AndAlso vehicleFilterItem.VehicleParam.VehicleColorList IsNot Nothing Then
                        ' The colour line holds only swatches, one per selected colour, with no
                        ' colour names as text.
                        Dim selectedColorList As New List(Of String)()
                        For Each ColorItem In vehicleFilterItem.VehicleParam.VehicleColorList
                            If ColorItem.IsSelect Then
                                selectedColorList.Add(ColorItem.VehicleColor)
                            End If
                        Next

                        If selectedColorList.Count > 0 Then
                            Dim vehicleColorText = String.Empty
                            For Each textColor In selectedColorList
                                vehicleColorText &= String.Format(HtmlRecordingCanvasColor, textColor.ToLower())
                            Next
                            elements.Add($"{My.Resources.Color}: {vehicleColorText}")
                        End If
                    End If

                    ' Uses the same direction mapping as the people filter.
                    If vehicleFilterItem.DirectionSearchModel IsNot Nothing AndAlso
                       vehicleFilterItem.DirectionSearchModel.ListMovingDirectionItem IsNot Nothing Then
                        Dim selectedMovingDirection As New List(Of String)()
                        For Each movingDir In vehicleFilterItem.DirectionSearchModel.ListMovingDirectionItem
                            If movingDir.IsCheckedDirection Then
                                Select Case movingDir.DirectionValue
                                    Case "upper-left-corner"
                                        selectedMovingDirection.Add(My.Resources.LeftUpDirectionValue)
                                    Case "middle-left"
                                        selectedMovingDirection.Add(My.Resources.LeftDirectionValue)
                                    Case "lower-left-corner"
                                        selectedMovingDirection.Add(My.Resources.LeftDownDirectionValue)
                                    Case "top-middle"
                                        selectedMovingDirection.Add(My.Resources.UpDirectionValue)
                                    Case "bottom-middle"
                                        selectedMovingDirection.Add(My.Resources.DownDirectionValue)
                                    Case "upper-right-corner"
                                        selectedMovingDirection.Add(My.Resources.RightUpDirectionValue)
                                    Case "middle-right"
                                        selectedMovingDirection.Add(My.Resources.RightDirectionValue)
                                    Case "lower-right-corner"
                                        selectedMovingDirection.Add(My.Resources.RightDownDirectionValue)
                                    Case Else
                                        Exit Select
                                End Select
                            End If
                        Next
                        If selectedMovingDirection.Count > 0 Then
                            elements.Add($"{My.Resources.MovingDirection}: {String.Join(", ", selectedMovingDirection)}")
                        End If
                    End If

                    ' The vehicle Others line depends only on VehicleParam.IsColorImageOnly.
                    If vehicleFilterItem.VehicleParam IsNot Nothing AndAlso vehicleFilterItem.VehicleParam.IsColorImageOnly Then
                        elements.Add($"{My.Resources.DisplayTextOthers}: {My.Resources.DisplayTextWithBlackWhiteImageOnly}")
                    End If
                End If
            Else
                elements.Add($"{My.Resources.DisplayTextFilterItemVehicleSearch}: {My.Resources.ToggleOffText}")
            End If

            'Search results
            _TotalHit = model.ResultSearch.TotalDataResult
            ' The <br> separators stay as markup because the header inserts ReportFilter without
            ' encoding.
            ReportFilter = String.Join("<br>", elements)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the event report's header values directly. features goes unencoded into the Filter
    ''' cell, so it is treated as markup, and any text in it that must display literally has to be
    ''' encoded before it is passed in.
    ''' </summary>
    Public Sub GetEventMonitorInfo(features As String, totalHit As Integer)
        ReportFilter = features
        _TotalHit = totalHit
    End Sub

    ''' <summary>
    ''' Prepares and writes a CSV report. Common turns the given alarms into rows directly.
    ''' PersonDate, PersonTime and CameraTime ignore results and query the server through
    ''' SearchFaceAlarmRequest instead. The file is written in every case, so an empty or failed
    ''' search still gives a file with only the header line and, for PersonDate, the date columns.
    ''' </summary>
    Public Async Function ExtractCsvData(reportType As Constants.ReportType, results As List(Of AlarmItemViewModel)) As Task
        Try
            Select Case reportType
                Case Constants.ReportType.Common
                    For Each resultItem In results
                        ' Each field is wrapped in quotes after sanitizing, so commas inside a
                        ' value stay in one column. Line breaks in Details become commas inside
                        ' the quotes, which keeps each alarm on one CSV line. The time is quoted
                        ' but not sanitized, since its format begins with a digit. Its slashes and
                        ' colons follow the current culture's separators.
                        Dim csvFormat = New ReportCsvFormat With
                        {
                            .CameraName = $"""{RemoveCSVInjection(resultItem.CameraInfo.CameraName)}""",
                            .EventName = $"""{RemoveCSVInjection(resultItem.EventName)}""",
                            .EventTime = $"""{resultItem.DateItem.ToString("yyyy/MM/dd HH:mm:ss")}""",
                            .Similarity = $"""{RemoveCSVInjection(If(Not String.IsNullOrEmpty(resultItem.Similarity), resultItem.Similarity, "-"))}""",
                            .Details =
                                $"""{RemoveCSVInjection(If(Not String.IsNullOrEmpty(resultItem.Details), resultItem.Details.Replace(Environment.NewLine, ","), "-"))}"""
                        }
                        _ReportCsvSearch.Add(csvFormat)
                    Next
                Case Constants.ReportType.PersonDate, Constants.ReportType.PersonTime, Constants.ReportType.CameraTime
                    ' Fills _FaceMatchingLists for PersonDate, or _ReportCsvSearch for PersonTime
                    ' and CameraTime, and SaveCsvCameraTime reads that store next.
                    Await SearchFaceAlarmRequest(reportType)
            End Select

            SaveCsvCameraTime(reportType)
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Function

    ''' <summary>
    ''' Fetches one page of results for an open search session after a fixed one-second wait. It
    ''' returns the result list only when the response, a status body whose Status is exactly
    ''' "true", and a result body are all present. Any other reply, or an exception, gives Nothing,
    ''' and the caller then stops without counting.
    ''' </summary>
    Private Async Function GetAlarmFromSession(resultRequest As AlarmSearchResultRequest, searchSessionID As String) As Task(Of List(Of AlarmItemResult))
        Try
            Await Task.Delay(1000)
            Dim makeFavoriteResponse = Await RequestAPI.GetInstance().GetAlarmSearchResultAsync(resultRequest, searchSessionID)
            If makeFavoriteResponse IsNot Nothing AndAlso makeFavoriteResponse.StatusBody IsNot Nothing AndAlso
               "true".Equals(makeFavoriteResponse.StatusBody.Status) AndAlso makeFavoriteResponse.ResultBody IsNot Nothing Then
                Return makeFavoriteResponse.ResultBody.SearchResult
            Else : Return Nothing
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a server alarm search over the selected face cameras and counts the alarms for the
    ''' aggregated CSV types. It opens a search session, reads up to 5000 results, and tallies them
    ''' per person by day, per person by hour, or per camera by hour. PersonDate leaves its counts
    ''' in _FaceMatchingLists. The other two types also turn their counts into _ReportCsvSearch
    ''' rows. New counts are added to whatever the dictionary already holds.
    ''' </summary>
    Public Async Function SearchFaceAlarmRequest(reportType As Constants.ReportType) As Task
        Try
            ' Without a camera model nothing is searched. ExtractCsvData still writes the CSV
            ' afterwards, with only its header.
            If CameraSearchModel Is Nothing Then Return

            Dim alarmSearchRequest = New AlarmSearchRequest()
            ' A custom range is converted from local to server time. A quick range counts back
            ' from the server's current time using SelectedTimeRange. Both ends are formatted with
            ' an en-US culture, so the separators are always - and : whatever the user's culture.
            If Not SearchTimePastEventModel.IsQuickSearchDate Then
                alarmSearchRequest.DateFrom =
                    Utilities.ConvertLocalToServerTime(SearchTimePastEventModel.DateFrom).ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
                alarmSearchRequest.DateTo =
                    Utilities.ConvertLocalToServerTime(SearchTimePastEventModel.DateTo).ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
            Else
                Dim currentDate = Utilities.ConvertLocalToServerTime(Date.Now)
                alarmSearchRequest.DateFrom =
                    Utilities.GetStartDateByTimeRange(SearchTimePastEventModel.SelectedTimeRange, currentDate).ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
                alarmSearchRequest.DateTo = currentDate.ToString("yyyy-MM-dd HH:mm:ss", New CultureInfo("en-US"))
            End If

            'Face
            Dim listFaceCameras As New List(Of CameraSectionItem)
            For Each item In Me.CameraSearchModel.CameraInfoList
                ' The face-support entry does not depend on the camera, so every camera gets the
                ' same result. If the entry is missing or unchecked, all cameras are skipped and
                ' the session is requested with an empty camera list.
                Dim supportFRCurrentCam = Me.CameraSearchModel.SupportedCameraList.FirstOrDefault(
                    Function(a) a.SupportedValue.Equals(Constants.SystemType.Face.ToString().ToLower()))
                ' Otherwise the camera's own IsChecked decides. Example: True with a face
                ' capability is included, and False is skipped at once. Nothing passes the first
                ' test but fails HasValue below, so it is left out too.
                Dim cameraFaceEnableStatus? As Boolean = If(
                    supportFRCurrentCam Is Nothing OrElse
                    supportFRCurrentCam.IsCheckedSupported.Equals(False), False, item.IsChecked)
                If cameraFaceEnableStatus.HasValue AndAlso Not cameraFaceEnableStatus.Value Then
                    Continue For
                End If
                ' Capability has to contain the lower-case face type name. Each included camera is
                ' sent by its camera ID and server ID.
                If item.Capability IsNot Nothing AndAlso item.Capability.Contains(Constants.SystemType.Face.ToString().ToLower) AndAlso
                    cameraFaceEnableStatus.HasValue() Then
                    listFaceCameras.Add(New CameraSectionItem With {.CameraID = item.CameraID, .SrvId = item.SrvId})
                End If
            Next

            Dim searchSessionID As String = String.Empty
            alarmSearchRequest.SectionFace = New SectionFaceAlarmRequest With
            {
                .Cameras = listFaceCameras
            }

            ' A fixed one-second wait comes before the session request, as it does before the
            ' result request in GetAlarmFromSession.
            Await Task.Delay(1000)
            Dim response = Await RequestAPI.GetInstance().GetAlarmSearchSessionAsync(alarmSearchRequest)
            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso
               "true".Equals(response.StatusBody.Status) AndAlso response.ResultBody IsNot Nothing Then
                searchSessionID = response.ResultBody.SessionId
            End If


            ' Without a session ID nothing is counted.
            If String.IsNullOrEmpty(searchSessionID) Then Return

            ' Results 1 to 5000 are requested in this single request, so at most the first 5000
            ' alarms are counted.
            Dim resultRequest = New AlarmSearchResultRequest() With
                {
                    .ResultFrom = 1,
                    .ResultCount = 5000
                }

            Dim searchResult = Await GetAlarmFromSession(resultRequest, searchSessionID)
            If searchResult Is Nothing Then Return

            Select Case reportType
                Case Constants.ReportType.PersonDate
                    ' Equals the value SaveCsvCameraTime computes from the same model, so the
                    ' per-day lists and the date columns line up.
                    Dim totalMatchingDays = SearchTimePastEventModel.DateTo.Date.Subtract(SearchTimePastEventModel.DateFrom.Date).Days
                    For Each eventItem In searchResult
                        ' AlarmDatetime is parsed with the current culture and used as written, so
                        ' days and hours are taken from the server's text as it stands.
                        Dim eventTime = DateTime.Parse(eventItem.AlarmDatetime)
                        ' Calendar days from DateFrom's date. Example: DateFrom the 1st 09:00 and an alarm
                        ' on the 3rd 08:00 give offset 2. An offset outside 0..totalMatchingDays
                        ' throws, and the Catch below logs it and stops the aggregation.
                        Dim currentDay = eventTime.Date.Subtract(SearchTimePastEventModel.DateFrom.Date).Days
                        ' A new person gets totalMatchingDays + 1 zero counters, with the current
                        ' day set to 1. Later alarms add 1. Example: over three days, alarms on
                        ' the first and third days give 1, 0, 1.
                        If Not _FaceMatchingLists.ContainsKey(eventItem.MatchingListID) Then
                            Dim listDirectionFlag As List(Of Integer) = New List(Of Integer)()
                            For i = 0 To totalMatchingDays
                                listDirectionFlag.Add(0)
                            Next
                            listDirectionFlag(currentDay) = 1
                            _FaceMatchingLists.Add(eventItem.MatchingListID, listDirectionFlag)
                        Else
                            _FaceMatchingLists(eventItem.MatchingListID)(currentDay) += 1
                        End If
                    Next
                Case Constants.ReportType.CameraTime
                    For Each eventItem In searchResult
                        Dim eventTime = DateTime.Parse(eventItem.AlarmDatetime)
                        ' Here the index is the hour, 0 to 23, so alarms are counted by time of
                        ' day across the whole range, whatever their date. Example: an alarm at
                        ' 14:35 adds 1 at index 14.
                        Dim currentDay = eventTime.Hour
                        If Not _FaceMatchingLists.ContainsKey(eventItem.CameraID) Then
                            Dim listDirectionFlag As List(Of Integer) = New List(Of Integer)()
                            For i = 0 To 23
                                listDirectionFlag.Add(0)
                            Next
                            listDirectionFlag(currentDay) = 1
                            _FaceMatchingLists.Add(eventItem.CameraID, listDirectionFlag)
                        Else
                            _FaceMatchingLists(eventItem.CameraID)(currentDay) += 1
                        End If
                    Next
                    ' Camera names are looked up by ID in CameraSearchModel. VB names are
                    ' case-insensitive, so CameraId here is the same member as CameraID above. An
                    ' ID missing from CameraInfoList makes FirstOrDefault return Nothing, reading
                    ' CameraName then throws, and the Catch stops adding rows.
                    For Each ThumbnailItems In _FaceMatchingLists
                        Dim reportCsvItem = New ReportCsvFormat With
                        {
                            .CameraName =
                                $"""{RemoveCSVInjection(CameraSearchModel.CameraInfoList.FirstOrDefault(Function(a) a.CameraId.Equals(ThumbnailItems.Key)).CameraName)}""",
                            .CameraSearchByHour = ThumbnailItems.Value,
                            .CameraSearchCount = ThumbnailItems.Value.Sum
                        }
                        _ReportCsvSearch.Add(reportCsvItem)
                    Next

                Case Constants.ReportType.PersonTime
                    ' Counts by hour as CameraTime does, but keyed by matching-list ID, not by
                    ' camera ID.
                    For Each eventItem In searchResult
                        Dim eventTime = DateTime.Parse(eventItem.AlarmDatetime)
                        Dim currentDay = eventTime.Hour
                        If Not _FaceMatchingLists.ContainsKey(eventItem.MatchingListID) Then
                            Dim listDirectionFlag As List(Of Integer) = New List(Of Integer)()
                            For i = 0 To 23
                                listDirectionFlag.Add(0)
                            Next
                            listDirectionFlag(currentDay) = 1
                            _FaceMatchingLists.Add(eventItem.MatchingListID, listDirectionFlag)
                        Else
                            _FaceMatchingLists(eventItem.MatchingListID)(currentDay) += 1
                        End If
                    Next

                    ' Rows are added only for IDs found in FaceRegistedItems. The name, with a
                    ' trailing space, goes into CameraName, so SaveCsvCameraTime writes it in the
                    ' first column.
                    For Each ThumbnailItems In _FaceMatchingLists
                        Dim faceItem = FaceRegistedItems.FirstOrDefault(Function(a) a.matching_list_id.Equals(ThumbnailItems.Key))
                        If faceItem IsNot Nothing Then
                            Dim faceName = $"{faceItem.FirstName} {faceItem.LastName} "
                            Dim reportCsvItem = New ReportCsvFormat With
                            {
                                .CameraName = $"""{RemoveCSVInjection(faceName)}""",
                                .CameraSearchByHour = ThumbnailItems.Value,
                                .CameraSearchCount = ThumbnailItems.Value.Sum
                            }
                            _ReportCsvSearch.Add(reportCsvItem)
                        End If
                    Next
            End Select
        Catch ex As Exception
            ' Errors are logged here and not rethrown, so ExtractCsvData goes on to write the CSV
            ' with whatever was counted before the failure.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Function

End Class
