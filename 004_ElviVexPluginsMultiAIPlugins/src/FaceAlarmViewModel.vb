' Builds face-matching alarm items and fills in the matched person's details. The two shared
' factories create an item from either a past-event search result or a live event; on any
' exception they log it and return Nothing. SetDetailFaceAlarmItem then turns a person record into
' a DetailMatching through GetAlarmDetailInfo and GetRegisteredImage. It copies that record's
' text, category and registered thumbnail onto the item. Thumbnails are fetched as Base64 through
' ResponseWrapper and decoded with BaseViewModel.Base64ToImage.
Imports System.Windows.Media

''' <summary>
''' Face Matching alarm
''' </summary>
Public Class FaceAlarmViewModel
    Inherits AlarmItemViewModel

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' There is no As clause, so callers receive Object and must cast it. If DegreeOfSimilarity is
    ''' Nothing, Trim throws; the exception is logged and Nothing is returned. An empty similarity
    ''' becomes "-". Comment is assigned last, while AllowUpdateAlarm is still False, so it sends no
    ''' request and only enables server updates for later edits.
    ''' </summary>
    Public Shared Function CreateAlarmPastEventTab(ByVal eventType As Constants.SystemType, ByVal alarmResponse As AlarmItemResult, ByVal alarmDate As DateTime)
        Try
            Dim faceAlarmItem As New FaceAlarmViewModel()
            faceAlarmItem.DateItem = alarmDate
            faceAlarmItem.EventName = My.Resources.FaceEventControlTitle
            faceAlarmItem.EventType = eventType
            faceAlarmItem.DetectedThumbnailKey = alarmResponse.DetectedThumbnail
            faceAlarmItem.Similarity = alarmResponse.DegreeOfSimilarity.Trim()
            faceAlarmItem.MatchingListId = alarmResponse.MatchingListID
            faceAlarmItem.ConfirmedStatus = alarmResponse.NotificationConfirmedFlag
            faceAlarmItem.Similarity = IIf(String.IsNullOrEmpty(faceAlarmItem.Similarity), "-", faceAlarmItem.Similarity)
            faceAlarmItem.Comment = alarmResponse.Comment
            Return faceAlarmItem
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Also returns Object. Comment is never assigned here, so AllowUpdateAlarm stays False and the
    ''' next Comment assignment still sends nothing. Similarity comes from Other1 with no "-"
    ''' fallback, and a Nothing Other1 makes the whole call return Nothing.
    ''' </summary>
    Public Shared Function CreateAlarmLiveEventTab(ByVal eventType As Constants.SystemType, ByVal alarmEvent As AlarmEvent, Optional ByVal client As DefaultClientApi = Nothing)
        Try
            Dim faceAlarmItem As New FaceAlarmViewModel()
            faceAlarmItem.DateItem = alarmEvent.EventTime
            faceAlarmItem.EventName = My.Resources.FaceEventControlTitle
            faceAlarmItem.EventType = eventType
            faceAlarmItem.AlarmCategory = alarmEvent.Category
            faceAlarmItem.ConfirmedStatus = alarmEvent.ConfirmedFlag

            faceAlarmItem.Img1Name = alarmEvent.Image1Name
            faceAlarmItem.Img2Name = alarmEvent.Image2Name
            ' HasDetectionImage turns True only when decoding actually produces an image;
            ' Base64Detection keeps whatever text came back either way.
            faceAlarmItem.HasDetectionImage = False
            'Catch base 64 of detection
            If Not String.IsNullOrEmpty(alarmEvent.Image1Data) Then
                Dim detectetionBase64 As String = ResponseWrapper.GetThumbnailImageToBase64(alarmEvent.Image1Data, client)
                faceAlarmItem.BitmapDetection = BaseViewModel.Base64ToImage(detectetionBase64)
                faceAlarmItem.Base64Detection = detectetionBase64
                If Not faceAlarmItem.BitmapDetection Is Nothing Then
                    faceAlarmItem.HasDetectionImage = True
                End If
            End If
            faceAlarmItem.MatchingListId = alarmEvent.EventMatchingId
            faceAlarmItem.Similarity = alarmEvent.Other1.Trim()
            Return faceAlarmItem
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Updates the item passed in rather than Me. A Nothing detail record leaves the item
    ''' unchanged. Category is overwritten only for the past-event tab, because the live factory
    ''' already took it from the event. The registered image and flags change only when a
    ''' representative thumbnail was decoded, while Details is replaced whenever a DetailMatching
    ''' comes back.
    ''' </summary>
    Public Sub SetDetailFaceAlarmItem(ByRef faceAlarmItem As FaceAlarmViewModel, ByVal detailFaceAlarmItem As SectionFaceGetResponseItem, Optional ByVal isPastEventTab As Boolean = False)
        Try
            If detailFaceAlarmItem Is Nothing Then Return
            Dim detailMatching As DetailMatching = Me.GetAlarmDetailInfo(detailFaceAlarmItem, faceAlarmItem.Similarity)
            If Not detailMatching Is Nothing Then
                'if display in past event tab, then update categoy
                If isPastEventTab Then
                    faceAlarmItem.AlarmCategory = detailMatching.Category
                End If
                If Not detailMatching.BitmapItemSource Is Nothing Then
                    faceAlarmItem.BitmapRegistered = detailMatching.BitmapItemSource
                    faceAlarmItem.Base64Registered = detailMatching.Base64Thumbnail
                    faceAlarmItem.IsRegisteredImage = True
                    faceAlarmItem.IsAIVMDOrSoundItem = False
                    faceAlarmItem.IsRegisteredFeature = False
                End If
                faceAlarmItem.Details = detailMatching.DetailString
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Example: first name A and last name B give a first line of the resource label, then ": A B "
    ''' with a trailing space. Gender, category and remarks follow, each on its own line, with no
    ''' newline after remarks. The representative image is the first ImageIDList entry whose
    ''' ImageRepresentive is exactly "yes". Any exception makes the method return Nothing.
    ''' </summary>
    Public Function GetAlarmDetailInfo(ByVal item As SectionFaceGetResponseItem, ByVal similarity As String) As DetailMatching
        Dim detailMatching As DetailMatching = Nothing
        Try
            detailMatching = New DetailMatching()
            Dim displayData As String = String.Empty
            displayData += (String.Format("{0}: {1} {2} ", My.Resources.Name, item.FirstName, item.LastName) + Environment.NewLine)
            displayData += (String.Format("{0}: {1}", My.Resources.DisplayTextGender, item.Gender) + Environment.NewLine)
            displayData += (String.Format("{0}: {1}", My.Resources.Category, item.Category) + Environment.NewLine)
            displayData += (String.Format("{0}: {1}", My.Resources.DisplayTextRemarks, item.Remarks))
            detailMatching.DetailString = displayData
            detailMatching.MatchingListID = item.matching_list_id
            detailMatching.Category = item.Category
            If Not item.ImageIDList Is Nothing Then
                Dim imageRepresentive As ImageIDListResponse = item.ImageIDList.FirstOrDefault(Function(x) "yes".Equals(x.ImageRepresentive))
                If Not imageRepresentive Is Nothing Then
                    ' Base64Thumbnail is a property passed ByRef, so Visual Basic copies it in and
                    ' writes the callee's value back after the call.
                    Dim bitmap As ImageSource = Me.GetRegisteredImage(imageRepresentive.ThumbnailKey, detailMatching.Base64Thumbnail)
                    If Not bitmap Is Nothing Then
                        detailMatching.BitmapItemSource = bitmap
                    End If
                End If
            End If
            Return detailMatching
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            detailMatching = Nothing
        End Try
        Return detailMatching
    End Function

    ''' <summary>
    ''' Fetches without a client. The ByRef text is written only when the fetch returns something,
    ''' and a failed fetch or decode is logged and yields Nothing.
    ''' </summary>
    Private Function GetRegisteredImage(ByVal thumbnailKey As String, ByRef base64Thumbnail As String) As ImageSource
        Dim bitmapRegisteredItem As ImageSource = Nothing
        Try
            Dim imageRegistered = ResponseWrapper.GetThumbnailImageToBase64(thumbnailKey, Nothing)
            If Not String.IsNullOrEmpty(imageRegistered) Then
                base64Thumbnail = imageRegistered
                bitmapRegisteredItem = BaseViewModel.Base64ToImage(imageRegistered)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            bitmapRegisteredItem = Nothing
        End Try
        Return bitmapRegisteredItem
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
