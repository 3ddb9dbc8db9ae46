' Turns detections from external services into cropped thumbnail items for faces, people and
' vehicles. Face tracking goes through BridgeX86Server and keeps shared state: TrackingFace fills
' DetectedResults and TrackingIds, and GetTrackingface later reads DetectedResults, so the
' dictionary exists only after a TrackingFace call with isFirstTime set. File-based face detection
' also uses the bridge, while people and vehicle detection send a JSON request over a local named
' pipe and parse the reply. Each file path loads the whole frame once and freezes it, then starts
' one CroppedBitmap per detection. A Create*DetectItem helper pads the box, clamps it to the
' frame, finishes the crop, re-encodes it and returns it with a Base64 JPEG copy.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Windows.Media.Imaging
Imports System.Windows.Interop
Imports System.Windows
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports System.Data.SqlTypes

Imports System.Drawing.Text
Imports System.Windows.Controls
Imports System.Text
Imports System.Windows.Markup
Imports System.Security.Cryptography
Imports System.Collections.Concurrent
Imports ElviVex.Plugins.FaceMatching.Common

Public Class FaceDetectUtils

    Private Const ExcessRegion As Integer = 50
    ''' <summary>
    ''' Passed as the second argument of FaceDetectExecDetect in GetTrackingFaceFromFile.
    ''' </summary>
    Private Const FaceDetectMaxSize As Integer = 320
    ''' <summary>
    ''' Maps each tracking ID to every result seen for it, in arrival order, across all TrackingFace
    ''' calls since the last reset.
    ''' </summary>
    Private Shared DetectedResults As Dictionary(Of Integer, List(Of DetectResult))
    ''' <summary>
    ''' IDs found by the first full tracking pass; later calls track each of these IDs one at a
    ''' time.
    ''' </summary>
    Private Shared TrackingIds As List(Of Integer) = New List(Of Integer)

    ''' <summary>
    ''' Sends one frame to the bridge server and appends what it finds to DetectedResults under each
    ''' result's tracking ID. Pass isFirstTime as True before the first frame, because that is the
    ''' only place DetectedResults is created.
    ''' </summary>
    Public Shared Sub TrackingFace(ByVal inputImage As System.Drawing.Image, Optional ByVal isFirstTime As Boolean = False)
        Try
            Dim sw = New Stopwatch
            ' The reset comes before the null-image check, so a first-time call with Nothing still
            ' clears earlier tracking state.
            If (isFirstTime) Then
                DetectedResults = New Dictionary(Of Integer, List(Of DetectResult))
                TrackingIds = New List(Of Integer)
            End If

            If inputImage Is Nothing Then
                Return
            End If
            ' Get tracking x86 server
            Dim serverX86 = BridgeX86Server.Instance

            ' When no bridge instance is available the call does nothing, and stored results stay
            ' as they were.
            If serverX86 IsNot Nothing Then
                Using imageMemoryStream = New MemoryStream()
                    ' The bridge takes raw bytes, so the image is saved as BMP into memory.
                    ' Position is rewound, but only ToArray is read, which copies the whole buffer
                    ' regardless of position.
                    inputImage.Save(imageMemoryStream, ImageFormat.Bmp)
                    imageMemoryStream.Position = 0
                    Try
                        Dim results As List(Of DetectResult) = New List(Of DetectResult)
                        ' A full pass (ID -1) runs on the first frame, or whenever no IDs are
                        ' known. After IDs are recorded they are never cleared except by a reset,
                        ' so faces that appear later are not picked up by the per-ID branch.
                        If (isFirstTime OrElse TrackingIds.Count = 0) Then
                            sw.Start()
                            results = serverX86.FaceTrackExecTrackingFirst(imageMemoryStream.ToArray(), -1)
                            sw.Stop()
                            If (results IsNot Nothing AndAlso results.Count > 0) Then
                                For Each item As DetectResult In results
                                    TrackingIds.Add(item.TrackingID)
                                Next
                            End If
                        Else
                            ' Each known ID is tracked separately against the same frame bytes,
                            ' and the lists returned are joined into one result list.
                            For Each tempID As Integer In TrackingIds
                                sw.Reset()
                                Dim tempResult = serverX86.FaceTrackExecTracking(imageMemoryStream.ToArray(), tempID)
                                sw.Stop()
                                If (tempResult IsNot Nothing AndAlso tempResult.Count > 0) Then
                                    results.AddRange(tempResult)
                                End If
                            Next
                        End If

                        If (results IsNot Nothing AndAlso results.Count > 0) Then
                            For Each item As DetectResult In results
                                Dim items = New List(Of DetectResult)
                                ' Set tracking id for the results
                                If (DetectedResults.ContainsKey(item.TrackingID)) Then
                                    items = DetectedResults(item.TrackingID)
                                    DetectedResults.Remove(item.TrackingID)
                                End If

                                items.Add(item)
                                DetectedResults.Add(item.TrackingID, items)

                            Next
                        End If
                    Catch ex As Exception
                        ' A failure while talking to the bridge also aborts the bridge server. The
                        ' outer handler below only logs.
                        Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                        BridgeX86Server.Abort()
                    End Try

                End Using

            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Flattens every stored result for every tracking ID into display items, in dictionary and
    ''' then arrival order. Returns Nothing if TrackingFace never created the dictionary or if
    ''' conversion throws. An empty dictionary gives an empty list.
    ''' </summary>
    Public Shared Function GetTrackingface() As List(Of BaseDetectItem)
        Try

            Dim detectItems As List(Of BaseDetectItem) = New List(Of BaseDetectItem)
            If (DetectedResults IsNot Nothing) Then
                For Each resultItem In DetectedResults.Values
                    For Each item In resultItem
                        ' DispThumb holds encoded image bytes, decoded through the byte-array
                        ' overload. The same bitmap is also converted to a Base64 JPEG string.
                        Dim frameImage As BitmapImage = CreateFrameBitmapImage(item.DispThumb)
                        Dim base64DetectItem As String = BaseViewModel.ToBase64String(frameImage, ImageFormat.Jpeg)
                        ' The coordinates are the face position minus the thumbnail origin, giving
                        ' the face's offset inside the thumbnail. Example: X 250 with DispThumbX
                        ' 200 gives 50. Width and height are copied unchanged.
                        detectItems.Add(New BaseDetectItem With {.ItemImage = frameImage, .Base64DetectItem = base64DetectItem, .ItemCoordinateX = item.X - item.DispThumbX, .ItemCoordinateY = item.Y - item.DispThumbY, .ItemWidth = item.W, .ItemHeight = item.H})
                    Next
                Next

                Return detectItems
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Detects faces in an image file through the bridge and returns one square, padded crop per
    ''' face. Returns an empty list when the bridge is missing.
    ''' </summary>
    Public Shared Function GetTrackingFaceFromFile(ByVal fileName As String) As List(Of BaseDetectItem)
        Dim result = New List(Of BaseDetectItem)
        Dim serverX86 = BridgeX86Server.Instance
        If serverX86 IsNot Nothing Then
            Try
                ' The frame is loaded only after detection succeeds. Its pixel size is the bound
                ' used to clamp every crop.
                Dim results = serverX86.FaceDetectExecDetect(fileName, FaceDetectMaxSize, 1, 640)
                ' Frozen so the single decoded frame can be shared as the Source of every crop
                ' without copying it.
                Dim frameImage = CreateFrameBitmapImage(fileName)
                If frameImage.CanFreeze Then
                    frameImage.Freeze()
                End If

                For i As Integer = 0 To results.Count - 1
                    Dim faceItem = results(i)

                    ' BeginInit is left open on purpose. CreateFaceDetectItem sets SourceRect and
                    ' then calls EndInit, because a CroppedBitmap takes its rectangle only during
                    ' initialisation.
                    Dim cropBitmap = New CroppedBitmap
                    cropBitmap.BeginInit()
                    cropBitmap.Source = frameImage
                    result.Add(CreateFaceDetectItem(cropBitmap, faceItem.X, faceItem.Y, faceItem.W, faceItem.H))

                Next
            Catch ex As Exception
                ' Any failure logs, aborts the bridge server and shows an error box. Items added
                ' before the failure are still returned.
                Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                BridgeX86Server.Abort()
                Utilities.ShowMessageBox(New MessageSystemError(My.Resources.FaceDetectionInvalidMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True))
            End Try

        End If

        Return result

    End Function

    ''' <summary>
    ''' Asks the detection process over the local named pipe to detect objects in the file, and
    ''' keeps only entries with label 2 that pass the size and score filter. A null file name
    ''' returns Nothing instead of an empty list.
    ''' </summary>
    Public Shared Function GetTrackingPeopleFromFile(ByVal fileName As String) As List(Of BaseDetectItem)
        Dim result = New List(Of BaseDetectItem)

        Try
            If fileName Is Nothing Then
                Return Nothing
            End If

            Dim pipeClient As IO.Pipes.NamedPipeClientStream = Nothing

            Try

                ' Called with False before every connection, so the pipe server process is
                ' prepared before Connect waits on it.
                Utilities.InitCODProcess(False)
                ' The "." server name means the pipe is on the local machine. The pipe is opened
                ' for both directions, since one request is written and one reply is read.
                pipeClient = New IO.Pipes.NamedPipeClientStream(".", "activeguardcod1", IO.Pipes.PipeDirection.InOut, IO.Pipes.PipeOptions.None, System.Security.Principal.TokenImpersonationLevel.Impersonation)
                If pipeClient.IsConnected Then
                    pipeClient.Close()
                End If
                ' Connect waits until the detection service accepts the connection, at most
                ' CODPipeConnectTimeOut; a TimeoutException then gives the empty list.
                pipeClient.Connect(AppConstant.CODPipeConnectTimeOut)

                ' StreamString does the framing on the pipe: WriteStringToCpp sends the serialized
                ' request, and ReadStringFromCpp blocks for the single reply.
                Dim ss As StreamString = New StreamString(pipeClient)
                Dim request = New CODThumbnailSearchRequest
                request.Application = "active guard plugin"
                request.Version = "1.0.0"
                request.Request = "detect"
                request.File = fileName
                ss.WriteStringToCpp(JsonConvert.SerializeObject(request))

                Dim message = ss.ReadStringFromCpp()
                ' The reply is rebuilt into JSON. An opening brace and quote are put in front,
                ' then all backslashes are removed, then quoted nested objects are unwrapped.
                ' Example: list":"{\"a\":1}"} becomes {"list":"{\"a\":1}"}, then
                ' {"list":"{"a":1}"}, then {"list":{"a":1}"}, then {"list":{"a":1}}.
                message = "{""" + message
                message = message.Replace("\", "")
                message = message.Replace("""{", "{")
                message = message.Replace("}""", "}")

                Dim peopleResponse As PeopleThumbnailResponse = JsonConvert.DeserializeObject(Of PeopleThumbnailResponse)(message)

                ' Loaded only after the reply has parsed, and frozen so every crop can share the
                ' decoded frame.
                Dim frameImage = CreateFrameBitmapImage(fileName)
                If frameImage.CanFreeze Then
                    frameImage.Freeze()
                End If

                If peopleResponse IsNot Nothing Then
                    If peopleResponse.PeopleListThumbnail IsNot Nothing AndAlso peopleResponse.PeopleListThumbnail.Count > 0 Then
                        For i As Integer = 0 To peopleResponse.PeopleListThumbnail.Count - 1

                            ' Only entries whose Lable is 2 are candidates here. The vehicle
                            ' method reads labels 3 and 4 from the same kind of reply.
                            If peopleResponse.PeopleListThumbnail(i).Lable.Equals(2) Then
                                Dim item = peopleResponse.PeopleListThumbnail(i)
                                ' Box height must be 60 to 800 pixels, width 60 to 300, and score
                                ' at least 0.2, with inclusive bounds. Example: a 100 wide, 250
                                ' high box scoring 0.3 is kept, while one 350 wide is dropped.
                                If item.YMax - item.YMin >= 60 AndAlso item.YMax - item.YMin <= 800 AndAlso item.XMax - item.XMin >= 60 AndAlso item.XMax - item.XMin <= 300 AndAlso item.Score >= 0.2 Then
                                    ' The crop is left uninitialised so CreatePeopleDetectItem can
                                    ' set its rectangle before EndInit.
                                    Dim cropBitmap = New CroppedBitmap
                                    cropBitmap.BeginInit()
                                    cropBitmap.Source = frameImage
                                    result.Add(CreatePeopleDetectItem(cropBitmap, item))
                                End If

                            End If
                        Next

                    End If

                End If

            Catch ex As OverflowException
                ' Overflow and IO failures are logged here, and the list built so far is still
                ' returned. Other exceptions, including a connect timeout, go to the outer
                ' handler.
                Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Catch ex As IO.IOException
                Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Finally
                ' Runs on success and on every handled failure, so the pipe is always released
                ' before returning.
                If pipeClient IsNot Nothing Then
                    pipeClient.Close()
                End If


            End Try
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same pipe protocol and request as the people method, but keeps labels 3 and 4 with their own
    ''' size and score limits.
    ''' </summary>
    Public Shared Function GetTrackingVehicleFromFile(ByVal fileName As String) As List(Of BaseDetectItem)
        Dim result = New List(Of BaseDetectItem)

        Try
            If fileName Is Nothing Then
                Return Nothing
            End If

            Dim pipeClient As IO.Pipes.NamedPipeClientStream = Nothing

            Try

                Utilities.InitCODProcess(False)
                pipeClient = New IO.Pipes.NamedPipeClientStream(".", "activeguardcod1", IO.Pipes.PipeDirection.InOut, IO.Pipes.PipeOptions.None, System.Security.Principal.TokenImpersonationLevel.Impersonation)
                If pipeClient.IsConnected Then
                    pipeClient.Close()
                End If
                pipeClient.Connect(AppConstant.CODPipeConnectTimeOut)

                Dim ss As StreamString = New StreamString(pipeClient)
                Dim request = New CODThumbnailSearchRequest
                request.Application = "active guard plugin"
                request.Version = "1.0.0"
                request.Request = "detect"
                request.File = fileName
                ss.WriteStringToCpp(JsonConvert.SerializeObject(request))

                Dim message = ss.ReadStringFromCpp()
                message = "{""" + message
                message = message.Replace("\", "")
                message = message.Replace("""{", "{")
                message = message.Replace("}""", "}")

                ' The reply is rebuilt with the same string steps as the people method before it
                ' is deserialized.
                Dim vehicleResponse As VehicleThumbnailResponse = JsonConvert.DeserializeObject(Of VehicleThumbnailResponse)(message)

                Dim frameImage = CreateFrameBitmapImage(fileName)
                If frameImage.CanFreeze Then
                    frameImage.Freeze()
                End If

                If vehicleResponse IsNot Nothing Then
                    If vehicleResponse.VehicleListThumbnail IsNot Nothing AndAlso vehicleResponse.VehicleListThumbnail.Count > 0 Then
                        For i As Integer = 0 To vehicleResponse.VehicleListThumbnail.Count - 1

                            Select Case vehicleResponse.VehicleListThumbnail(i).Lable
                                Case 3, 4
                                    Dim item = vehicleResponse.VehicleListThumbnail(i)
                                    ' Both sides must be 32 to 512 pixels and the score at least
                                    ' 0.5, with inclusive bounds. Example: a 40 x 600 box is
                                    ' dropped because its height is over 512.
                                    If item.YMax - item.YMin >= 32 AndAlso item.YMax - item.YMin <= 512 AndAlso item.XMax - item.XMin >= 32 AndAlso item.XMax - item.XMin <= 512 AndAlso item.Score >= 0.5 Then
                                        Dim cropBitmap = New CroppedBitmap
                                        cropBitmap.BeginInit()
                                        cropBitmap.Source = frameImage
                                        result.Add(CreateVehicleDetectItem(cropBitmap, item))
                                    End If
                            End Select

                        Next

                    End If

                End If
            Catch ex As OverflowException
                Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Catch ex As IO.IOException
                Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Finally
                If pipeClient IsNot Nothing Then
                    pipeClient.Close()
                End If

            End Try

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Finishes one person crop. It pads the detection box, clamps it to the frame, ends the crop's
    ''' initialisation, and re-decodes it at a size rounded down to a multiple of four.
    ''' </summary>
    Private Shared Function CreatePeopleDetectItem(ByVal croppedBitmap As CroppedBitmap, ByVal peopleItemThumbnail As PeopleItemThumbnailResponse) As BaseDetectItem
        Dim X = peopleItemThumbnail.XMin
        Dim Y = peopleItemThumbnail.YMin
        Dim width = peopleItemThumbnail.XMax - peopleItemThumbnail.XMin
        Dim height = peopleItemThumbnail.YMax - peopleItemThumbnail.YMin

        ' Padding is added on each side, so X and Y move out by one padding. The extra 40%
        ' width and 10% height is split evenly around the box. Example: a 100 x 200
        ' box at (50, 40) becomes a 140 x 220 crop at (30, 30). Assigning the Double sums to
        ' Integer rounds them.
        Dim paddingWidth = width * 0.2
        Dim paddingHeight = height * 0.05

        Dim internalX As Integer = X - paddingWidth
        Dim internalY As Integer = Y - paddingHeight
        Dim internalWidth As Integer = width + 2.0 * paddingWidth
        Dim internalHeight As Integer = height + 2.0 * paddingHeight

        ' Only the origin is clamped here, and the width and height are left as they were. The
        ' right and bottom checks below then trim the size to the frame edge.
        If (internalX < 0) Then
            internalX = 0
        End If

        If (internalY < 0) Then
            internalY = 0
        End If

        ' Example: frame 640 wide, internalX 600, internalWidth 140 gives 600 + 140 = 740 > 640,
        ' so the width becomes 40.
        If (croppedBitmap.Source.PixelWidth < (internalWidth + internalX)) Then
            internalWidth = croppedBitmap.Source.PixelWidth - internalX
        End If

        If (croppedBitmap.Source.PixelHeight < (internalHeight + internalY)) Then
            internalHeight = croppedBitmap.Source.PixelHeight - internalY
        End If

        croppedBitmap.SourceRect = New Int32Rect(internalX, internalY, internalWidth, internalHeight)

        ' EndInit closes the BeginInit call made by the caller, and SourceRect must be set before
        ' it.
        croppedBitmap.EndInit()

        If croppedBitmap.CanFreeze Then
            croppedBitmap.Freeze()
        End If

        ' The crop is written out as PNG and decoded again as a BitmapImage, so the returned image
        ' is a standalone bitmap at the chosen decode size.
        Dim stream = New MemoryStream

        Dim encoder = New PngBitmapEncoder()

        encoder.Frames.Add(BitmapFrame.Create(croppedBitmap))

        encoder.Save(stream)

        Dim bitmapImage = New BitmapImage()
        bitmapImage.BeginInit()

        Dim ratioWidth As Double = 1
        Dim ratioHeight As Double = 1

        ' Each side is decoded rounded down to a multiple of four. Example: a 142 x 221 crop
        ' decodes as 140 x 220.
        bitmapImage.DecodePixelWidth = internalWidth
        bitmapImage.DecodePixelHeight = internalHeight

        If (internalWidth Mod 4 <> 0) Then
            bitmapImage.DecodePixelWidth = internalWidth - (internalWidth Mod 4)
        End If

        If (internalHeight Mod 4 <> 0) Then
            bitmapImage.DecodePixelHeight = internalHeight - (internalHeight Mod 4)
            ratioHeight = bitmapImage.DecodePixelHeight / internalHeight
        End If

        ' The Source is the whole frame, so the final ScaleX and ScaleY are the decode size
        ' divided by the full frame size. Example: decode width 140 on a 640-wide frame gives
        ' 0.21875.
        ratioWidth = bitmapImage.DecodePixelWidth / croppedBitmap.Source.PixelWidth
        ratioHeight = bitmapImage.DecodePixelHeight / croppedBitmap.Source.PixelHeight
        stream.Flush()
        bitmapImage.StreamSource = stream
        bitmapImage.EndInit()

        If bitmapImage.CanFreeze Then
            bitmapImage.Freeze()
        End If

        Dim base64DetectItem As String = BaseViewModel.ToBase64String(bitmapImage, ImageFormat.Jpeg)

        ' The coordinates and size stored are the unpadded detection box, not the padded crop. The
        ' upper-body box is taken from the UpShot fields as origin plus width and height.
        Return New BaseDetectItem With {.ItemImage = bitmapImage, .Base64DetectItem = base64DetectItem, .Score = peopleItemThumbnail.Score, .ItemCoordinateX = CStr(X), .ItemCoordinateY = CStr(Y), .ItemWidth = CStr(width), .ItemHeight = CStr(height), .UpshotScore = peopleItemThumbnail.UpshotScore, .Upperbody1CoordinateX = peopleItemThumbnail.UpShotXMin, .Upperbody1CoordinateY = peopleItemThumbnail.UpShotYMin, .Upperbody1Width = peopleItemThumbnail.UpShotXMax - peopleItemThumbnail.UpShotXMin, .Upperbody1Height = peopleItemThumbnail.UpshotYMax - peopleItemThumbnail.UpShotYMin, .ScaleX = ratioWidth, .ScaleY = ratioHeight}

    End Function

    ''' <summary>
    ''' Finishes one vehicle crop with 10% padding per side, clamped to the frame. The returned
    ''' image is decoded at the padded size, rounded down to a multiple of four.
    ''' </summary>
    Private Shared Function CreateVehicleDetectItem(ByVal croppedBitmap As CroppedBitmap, ByVal vehicleItemThumbnail As VehicleItemThumbnailResponse) As BaseDetectItem
        Dim X = vehicleItemThumbnail.XMin
        Dim Y = vehicleItemThumbnail.YMin
        Dim width = vehicleItemThumbnail.XMax - vehicleItemThumbnail.XMin
        Dim height = vehicleItemThumbnail.YMax - vehicleItemThumbnail.YMin

        ' Same scheme with 10% per side. The padding is split evenly around the box,
        ' since X and Y are shifted out by one padding.
        Dim paddingWidth = width * 0.1
        Dim paddingHeight = height * 0.1

        ' Example: a 200 x 100 box at (50, 40) gets padding 20 and 10, giving a 240 x 120 crop at
        ' (30, 30).
        Dim internalX As Integer = X - paddingWidth
        Dim internalY As Integer = Y - paddingHeight
        Dim internalWidth As Integer = width + 2.0 * paddingWidth
        Dim internalHeight As Integer = height + 2.0 * paddingHeight

        If (internalX < 0) Then
            internalX = 0
        End If

        If (internalY < 0) Then
            internalY = 0
        End If

        If (croppedBitmap.Source.PixelWidth < (internalWidth + internalX)) Then
            internalWidth = croppedBitmap.Source.PixelWidth - internalX
        End If

        If (croppedBitmap.Source.PixelHeight < (internalHeight + internalY)) Then
            internalHeight = croppedBitmap.Source.PixelHeight - internalY
        End If

        croppedBitmap.SourceRect = New Int32Rect(internalX, internalY, internalWidth, internalHeight)

        croppedBitmap.EndInit()

        If croppedBitmap.CanFreeze Then
            croppedBitmap.Freeze()
        End If

        Dim stream = New MemoryStream

        Dim encoder = New PngBitmapEncoder()

        encoder.Frames.Add(BitmapFrame.Create(croppedBitmap))

        encoder.Save(stream)

        ' The crop is encoded a second time into its own stream. This second stream is the source
        ' of the returned image.
        Dim returnStream = New MemoryStream

        Dim returnEncoder = New PngBitmapEncoder()

        returnEncoder.Frames.Add(BitmapFrame.Create(croppedBitmap))

        returnEncoder.Save(returnStream)

        Dim bitmapImage = New BitmapImage()
        bitmapImage.BeginInit()
        bitmapImage.DecodePixelWidth = width
        bitmapImage.DecodePixelHeight = height
        stream.Flush()
        bitmapImage.StreamSource = stream
        bitmapImage.EndInit()

        Dim retbitmapImage = New BitmapImage()
        retbitmapImage.BeginInit()
        Dim ratioWidth As Double = 1
        Dim ratioHeight As Double = 1

        ' The returned image starts at the clamped padded size, and each side is then rounded down
        ' to a multiple of four.
        retbitmapImage.DecodePixelWidth = internalWidth
        retbitmapImage.DecodePixelHeight = internalHeight

        If (internalWidth Mod 4 <> 0) Then
            retbitmapImage.DecodePixelWidth = internalWidth - (internalWidth Mod 4)
        End If

        If (internalHeight Mod 4 <> 0) Then
            retbitmapImage.DecodePixelHeight = internalHeight - (internalHeight Mod 4)
            ' The rounded height is never allowed below the unpadded box height. Example: box
            ' height 100 clamped to 99 at the frame edge rounds to 96, so it is raised to 100.
            If (retbitmapImage.DecodePixelHeight < height) Then
                retbitmapImage.DecodePixelHeight = height
            End If
            ratioHeight = retbitmapImage.DecodePixelHeight / internalHeight
        End If

        ' As with people, the final scale factors compare the decode size to the full frame, not
        ' to the crop.
        ratioWidth = retbitmapImage.DecodePixelWidth / croppedBitmap.Source.PixelWidth
        ratioHeight = retbitmapImage.DecodePixelHeight / croppedBitmap.Source.PixelHeight
        returnStream.Flush()
        retbitmapImage.StreamSource = returnStream
        retbitmapImage.EndInit()

        If bitmapImage.CanFreeze Then
            bitmapImage.Freeze()
        End If

        If retbitmapImage.CanFreeze Then
            retbitmapImage.Freeze()
        End If

        ' The Base64 JPEG copy is made from the returned image.
        Dim base64DetectItem As String = BaseViewModel.ToBase64String(retbitmapImage, ImageFormat.Jpeg)

        Return New BaseDetectItem With {.ItemImage = retbitmapImage, .Base64DetectItem = base64DetectItem, .Score = vehicleItemThumbnail.Score, .ItemCoordinateX = CStr(X), .ItemCoordinateY = CStr(Y), .ItemWidth = CStr(width), .ItemHeight = CStr(height), .UpshotScore = vehicleItemThumbnail.UpshotScore, .Upperbody1CoordinateX = vehicleItemThumbnail.UpShotXMin, .Upperbody1CoordinateY = vehicleItemThumbnail.UpShotYMin, .Upperbody1Width = vehicleItemThumbnail.UpShotXMax - vehicleItemThumbnail.UpShotXMin, .Upperbody1Height = vehicleItemThumbnail.UpshotYMax - vehicleItemThumbnail.UpShotYMin, .ScaleX = ratioWidth, .ScaleY = ratioHeight}

    End Function

    ''' <summary>
    ''' Decodes an image file into a BitmapImage that no longer needs the file once this returns.
    ''' </summary>
    Public Shared Function CreateFrameBitmapImage(ByVal fileName As String) As BitmapImage
        Using frameStream = File.OpenRead(fileName)

            Dim frameBitmapImage = New BitmapImage()

            frameBitmapImage.BeginInit()
            ' OnLoad makes EndInit read the whole stream, so closing the file straight after is
            ' allowed and leaves the file unlocked.
            frameBitmapImage.CacheOption = BitmapCacheOption.OnLoad
            frameBitmapImage.StreamSource = frameStream
            frameBitmapImage.EndInit()

            frameStream.Close()

            Return frameBitmapImage
        End Using
    End Function

    ''' <summary>
    ''' Decodes encoded image bytes. The bytes must hold a format that BitmapImage can decode.
    ''' </summary>
    Public Shared Function CreateFrameBitmapImage(ByVal bytes As Byte()) As BitmapImage
        Dim memoryStream = New MemoryStream(bytes)
        Dim frameBitmapImage = New BitmapImage()

        frameBitmapImage.BeginInit()
        ' OnLoad decodes the image fully at EndInit, which lets the memory stream be closed before
        ' returning.
        frameBitmapImage.CacheOption = BitmapCacheOption.OnLoad
        frameBitmapImage.StreamSource = memoryStream
        frameBitmapImage.EndInit()

        memoryStream.Close()

        Return frameBitmapImage
    End Function

    ''' <summary>
    ''' Finishes one face crop. It pads the box by half its size on each side, clamps it, makes it
    ''' square, and decodes it at no more than 480 pixels a side.
    ''' </summary>
    Private Shared Function CreateFaceDetectItem(ByVal croppedBitmap As CroppedBitmap, ByVal xInput As Integer, ByVal yInput As Integer, ByVal wInput As Integer, ByVal hInput As Integer) As BaseDetectItem
        ' The padding on each side is half the box size, rounded up. Example: an 80 x 100 box at
        ' (200, 150) gets padding 40 and 50, giving a 160 x 200 crop at (160, 100).
        Dim scale = 0.5
        Dim scaleW = Math.Ceiling(scale * wInput)
        Dim scaleH = Math.Ceiling(scale * hInput)

        Dim internalX As Integer = xInput - scaleW
        Dim internalY As Integer = yInput - scaleH
        Dim internalWidth As Integer = wInput + scaleW * 2
        Dim internalHeight As Integer = hInput + scaleH * 2

        ' Only the origin is clamped here. The two checks below then trim the width and height to
        ' the frame edge.
        If (internalX < 0) Then
            internalX = 0
        End If

        If (internalY < 0) Then
            internalY = 0
        End If

        If (croppedBitmap.Source.PixelWidth < (internalWidth + internalX)) Then
            internalWidth = croppedBitmap.Source.PixelWidth - internalX
        End If

        If (croppedBitmap.Source.PixelHeight < (internalHeight + internalY)) Then
            internalHeight = croppedBitmap.Source.PixelHeight - internalY
        End If

        ' Both sides become the smaller one, because the second line sees the already reduced
        ' width. The top-left corner stays fixed, so the right or bottom edge is trimmed. Example:
        ' 160 x 200 becomes 160 x 160.
        internalWidth = Math.Min(internalWidth, internalHeight)
        internalHeight = Math.Min(internalWidth, internalHeight)

        croppedBitmap.SourceRect = New Int32Rect(internalX, internalY, internalWidth, internalHeight)

        ' EndInit closes the BeginInit call made in GetTrackingFaceFromFile, after SourceRect has
        ' been set.
        croppedBitmap.EndInit()

        If croppedBitmap.CanFreeze Then
            croppedBitmap.Freeze()
        End If

        Dim stream = New MemoryStream

        Dim encoder = New PngBitmapEncoder()

        encoder.Frames.Add(BitmapFrame.Create(croppedBitmap))

        encoder.Save(stream)

        Dim bitmapImage = New BitmapImage()
        bitmapImage.BeginInit()

        Dim ratioWidth As Double = 1
        Dim ratioHeight As Double = 1

        ' Crops larger than 480 on either side decode at 480 x 480. Smaller ones keep their size.
        If (internalWidth > 480 OrElse internalHeight > 480) Then
            bitmapImage.DecodePixelWidth = 480
            bitmapImage.DecodePixelHeight = 480
            ratioWidth = bitmapImage.DecodePixelWidth / internalWidth
            ratioHeight = bitmapImage.DecodePixelHeight / internalHeight
        Else
            bitmapImage.DecodePixelWidth = internalWidth
            bitmapImage.DecodePixelHeight = internalHeight
        End If


        ' The rounding to a multiple of four starts from the size chosen above. Example: a 150
        ' crop decodes at 148, and 480 stays 480.
        internalWidth = bitmapImage.DecodePixelWidth
        internalHeight = bitmapImage.DecodePixelHeight

        If (internalWidth Mod 4 <> 0) Then
            bitmapImage.DecodePixelWidth = internalWidth - (internalWidth Mod 4)
            ratioWidth = bitmapImage.DecodePixelWidth / internalWidth
        End If

        If (internalHeight Mod 4 <> 0) Then
            bitmapImage.DecodePixelHeight = internalHeight - (internalHeight Mod 4)
            ratioHeight = bitmapImage.DecodePixelHeight / internalHeight
        End If

        stream.Flush()

        bitmapImage.StreamSource = stream

        bitmapImage.EndInit()

        If bitmapImage.CanFreeze Then
            bitmapImage.Freeze()
        End If

        Dim base64DetectItem As String = BaseViewModel.ToBase64String(bitmapImage, ImageFormat.Jpeg)

        ' Only the original detection box is stored with the image. The padded square crop appears
        ' only in the image itself.
        Return New BaseDetectItem With {.ItemImage = bitmapImage, .Base64DetectItem = base64DetectItem, .ItemCoordinateX = CStr(xInput), .ItemCoordinateY = CStr(yInput), .ItemWidth = CStr(wInput), .ItemHeight = CStr(hInput)}

    End Function

End Class
