' Builds license plate recognition rows for the alarm list from LPREvent data, with one factory
' for live events and one for past results. Both fill the same fields. The detection image prefers
' the full event frame over the thumbnail and falls back to a placeholder when neither decodes.
' The owner image is shown only for known plates, and Details comes from GetDetailLPRReport as one
' label per line. The live factory takes an event already received and enriches it from the
' server. The past factory rebuilds the event entirely from the server and returns Nothing when it
' cannot.
Imports ElviVex.PluginSDK
Imports Elvivex.LIB
Imports System.Windows.Controls
Imports System.ComponentModel

Public Class LPREventViewModel
    Inherits AlarmItemViewModel

#Region "disposed"
#End Region

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Returns the new view model typed as Object. Unlike the past-tab factory, it does not catch
    ''' exceptions from the detail lookup or image conversion.
    ''' </summary>
    Public Shared Function CreateLPREventForLiveTab(ByVal newEvent As LPREvent) As Object
        Dim newHumanEvent = New LPREventViewModel

        ' Extra detail is fetched by server and event id and merged into the caller's LPREvent, so
        ' the passed object is changed. If nothing comes back, the event is used as received.
        Dim detailLPREvent = Utilities.GetLPREventDetail(newEvent.ServerId, newEvent.Id)
        If detailLPREvent IsNot Nothing Then
            newEvent.MergeData(detailLPREvent)
        End If

        With newHumanEvent
            ' Live rows take their timestamp from the event itself.
            .DateItem = newEvent.EventTime
            .EventName = My.Resources.LPREvent
            .EventType = Constants.SystemType.LPR
            .AlarmCategory = newEvent.Plate
            .HasDetectedImage = False

            Dim imageData As Byte() = Nothing
            If newEvent.EventFrame IsNot Nothing Then
                imageData = newEvent.EventFrame
            ElseIf newEvent.EventThumbnail IsNot Nothing Then
                imageData = newEvent.EventThumbnail
            End If

            If imageData IsNot Nothing Then
                .Base64Detection = BaseViewModel.ConvertByteDataToBase64String(imageData)
                .BitmapDetection = BaseViewModel.Base64ToImage(.Base64Detection)

                ' A failed decode leaves BitmapDetection Nothing, which sends the row to the
                ' placeholder below even though image bytes existed.
                If .BitmapDetection IsNot Nothing Then
                    .HasDetectedImage = True
                End If
            End If

            If Not .HasDetectedImage Then
                .BitmapDetection = BaseViewModel.BitmapToImageSource(My.Resources.noimage_light_60x60_transparent)
                ' Base64Detection is cleared so it never holds data for an image that is not
                ' shown.
                .Base64Detection = String.Empty
            End If

            .IsRegisteredFeature = False
            .IsRegisteredImage = False
            ' Both conditions are needed. An unknown plate, or a known plate without owner bytes,
            ' leaves IsRegisteredImage False and IsRegisteredImageEmpty True.
            If newEvent.IsKnownPlate AndAlso newEvent.OwnerImage IsNot Nothing Then
                .Base64Registered = BaseViewModel.ConvertByteDataToBase64String(newEvent.OwnerImage)
                .BitmapRegistered = BaseViewModel.Base64ToImage(.Base64Registered)
                .IsRegisteredImage = True
            End If

            .IsRegisteredImageEmpty = Not .IsRegisteredImage

            .Details = GetDetailLPRReport(newEvent)

        End With

        Return newHumanEvent
    End Function

    ''' <summary>
    ''' Looks up the event by SrvId and MatchingListId. Returns Nothing when the server has no such
    ''' event, or after logging when any step throws.
    ''' </summary>
    Public Shared Function CreateLPREventForPastTab(ByVal alarmItemResult As AlarmItemResult,
                                                          ByVal alarmDefaultDate As DateTime) As LPREventViewModel
        Try
            Dim newEvent = Utilities.GetLPREventDetail(alarmItemResult.SrvId, alarmItemResult.MatchingListId)
            If newEvent Is Nothing Then
                Return Nothing
            End If

            Dim newHumanEvent = New LPREventViewModel
            With newHumanEvent
                ' Past rows use the supplied date instead of the event's own time.
                .DateItem = alarmDefaultDate
                .EventName = My.Resources.LPREvent
                .EventType = Constants.SystemType.LPR
                .AlarmCategory = newEvent.Plate
                .HasDetectedImage = False

                Dim imageData As Byte() = Nothing
                If newEvent.EventFrame IsNot Nothing Then
                    imageData = newEvent.EventFrame
                ElseIf newEvent.EventThumbnail IsNot Nothing Then
                    imageData = newEvent.EventThumbnail
                End If

                If imageData IsNot Nothing Then
                    .Base64Detection = BaseViewModel.ConvertByteDataToBase64String(imageData)
                    .BitmapDetection = BaseViewModel.Base64ToImage(.Base64Detection)

                    If .BitmapDetection IsNot Nothing Then
                        .HasDetectedImage = True
                    End If
                End If

                If Not .HasDetectedImage Then
                    .BitmapDetection = BaseViewModel.BitmapToImageSource(My.Resources.noimage_light_60x60_transparent)
                    .Base64Detection = String.Empty
                End If

                .IsRegisteredFeature = False
                .IsRegisteredImage = False
                If newEvent.IsKnownPlate AndAlso newEvent.OwnerImage IsNot Nothing Then
                    .Base64Registered = BaseViewModel.ConvertByteDataToBase64String(newEvent.OwnerImage)
                    .BitmapRegistered = BaseViewModel.Base64ToImage(.Base64Registered)
                    .IsRegisteredImage = True
                End If

                .IsRegisteredImageEmpty = Not .IsRegisteredImage

                .Details = GetDetailLPRReport(newEvent)

            End With

            Return newHumanEvent
        Catch ex As Exception
            Utilities.WriteLogException(ex.ToString(), System.Reflection.MethodInfo.GetCurrentMethod().Name)

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Joins label and value lines with the platform newline. Plate and confidence are always
    ''' present. Country and state are added only when non-empty, and the owner only for a known
    ''' plate with at least one name part. So plate ABC123 at confidence 87, with no state and an
    ''' unknown owner, gives two lines, the second ending in 87%.
    ''' </summary>
    Private Shared Function GetDetailLPRReport(newEvent As LPREvent) As String
        Dim resultTexts As New List(Of String)

        ' License plate
        Dim licensePlateText = $"{My.Resources.LicensePlateTitle}: {newEvent.Plate}"
        resultTexts.Add(licensePlateText)

        ' Country and state
        If Not String.IsNullOrEmpty(newEvent.PlateCountryState) Then
            Dim countryStateText = $"{My.Resources.CountryState}: {newEvent.PlateCountryState}"
            resultTexts.Add(countryStateText)
        End If

        ' Confidence level
        Dim confidenceLevelText = $"{My.Resources.ConfidenceLevel}: {newEvent.ConfidenceLevel}%"
        resultTexts.Add(confidenceLevelText)

        ' Owner
        If newEvent.IsKnownPlate Then
            If Not String.IsNullOrEmpty(newEvent.OwnerFirstName) OrElse Not String.IsNullOrEmpty(newEvent.OwnerLastName) Then
                ' If one name part is empty the line keeps the separating space, so a first name
                ' alone ends with a trailing space.
                Dim ownerText = $"{My.Resources.Owner}: {newEvent.OwnerFirstName} {newEvent.OwnerLastName}"
                resultTexts.Add(ownerText)
            End If
        End If


        Dim resultText As String
        If resultTexts.Count > 0 Then
            resultText = String.Join(System.Environment.NewLine, resultTexts)
        Else
            resultText = String.Empty
        End If

        Return resultText
    End Function

    ''' <summary>
    ''' Adds nothing to the base disposal.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class
