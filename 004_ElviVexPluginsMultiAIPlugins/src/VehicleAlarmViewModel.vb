' Builds vehicle-detection alarm entries from past search results or live events, then enriches
' them with matching details from a VehicleAlarmEventItem. The flow mirrors the people alarms: a
' factory creates the basic entry, and SetDetailVehicleAlarmItem later fills Details via
' CreateDetailAlarmItem and shows the registered watchlist side. Factory and detail errors are
' logged, not rethrown, and factories return Nothing on failure.
Imports System.Reflection
Imports ASM300PluginSDK
Imports ASM300PluginSDK.Constants
Imports ElviVex.Plugins.FaceMatching.Common
Imports ElviVex.Plugins.MultiAIPlugins.AppConstants
Public Class VehicleAlarmViewModel
    Inherits AlarmItemViewModel

    Private _IsOpenResearchPopup As Boolean = False
    ''' <summary>
    ''' This raises a change notification on each set, for binding the research popup.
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

    ''' <summary>
    ''' This is created empty per instance and released in Dispose; nothing in this class adds to
    ''' it.
    ''' </summary>
    Public Property VehicleAttributes As New List(Of HighScoreAttribute)

    ''' <summary>
    ''' The date comes from alarmDefaultDate. Only the thumbnail key is stored, so the image is
    ''' loaded elsewhere. The display flags stay at their defaults until the detail step.
    ''' </summary>
    Public Shared Function CreateAlarmPastEventTab(eventType As Constants.SystemType, alarmSearch As AlarmItemResult, alarmDefaultDate As Date)
        Dim alarmItem As New VehicleAlarmViewModel()
        Try
            With alarmItem
                .DateItem = alarmDefaultDate
                .EventName = My.Resources.VehicleEventControlTitle
                .EventType = eventType
                .DetectedThumbnailKey = alarmSearch.DetectedThumbnail
                .MatchingListId = alarmSearch.MatchingListID
                .ConfirmedStatus = alarmSearch.NotificationConfirmedFlag
                .Comment = alarmSearch.Comment
            End With
            Return alarmItem
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The thumbnail is fetched via ResponseWrapper with the optional client. HasDetectionImage
    ''' becomes True only when the base64 decodes to a bitmap. EventMatchingId links the entry to
    ''' its matching list for the later detail step.
    ''' </summary>
    Public Shared Function CreateAlarmLiveEventTab(eventType As Constants.SystemType, ae As AlarmEvent, Optional client As DefaultClientApi = Nothing)
        Dim alarmItem As New VehicleAlarmViewModel()
        Try
            With alarmItem
                .DateItem = ae.EventTime
                .EventName = My.Resources.VehicleEventControlTitle
                .EventType = eventType
                .HasDetectionImage = False
                .ConfirmedStatus = ae.ConfirmedFlag
                .Img1Name = ae.Image1Name
                .Img2Name = ae.Image2Name
                If Not String.IsNullOrEmpty(ae.Image1Data) Then
                    Dim base64 As String = ResponseWrapper.GetThumbnailImageToBase64(ae.Image1Data, client)
                    .BitmapDetection = BaseViewModel.Base64ToImage(base64)
                    .Base64Detection = base64
                    If .BitmapDetection IsNot Nothing Then
                        .HasDetectionImage = True
                    End If
                End If
                .MatchingListId = ae.EventMatchingId
            End With
            Return alarmItem
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' It works on the alarmItem argument rather than Me, and only for a VehicleAlarmEventItem; any
    ''' other type leaves the entry untouched.
    ''' </summary>
    Public Sub SetDetailVehicleAlarmItem(ByRef alarmItem As VehicleAlarmViewModel, vehicleDetailAlarmItem As AlarmEventItem)
        Try
            If vehicleDetailAlarmItem IsNot Nothing Then
                If TypeOf vehicleDetailAlarmItem Is VehicleAlarmEventItem Then
                    Dim item As VehicleAlarmEventItem = TryCast(vehicleDetailAlarmItem, VehicleAlarmEventItem)
                    If item IsNot Nothing Then
                        Dim dm As DetailMatching = alarmItem.CreateDetailAlarmItem(item)
                        If dm IsNot Nothing Then
                            alarmItem.Details = dm.DetailString
                        End If

                        ' These lines switch to the registered-feature layout, showing the
                        ' watchlist bitmap and matching-list name. IsAIVMDOrSoundItem is cleared
                        ' so the entry is no longer shown as an AIVMD or sound item.
                        alarmItem.BitmapRegistered = vehicleDetailAlarmItem.BitmapWatchlistItem
                        alarmItem.RegisteredText = item.MatchingListName
                        alarmItem.IsRegisteredImage = False
                        alarmItem.IsRegisteredFeature = True
                        alarmItem.IsAIVMDOrSoundItem = False
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing for a Nothing item or after a logged error. Otherwise it gives a
    ''' DetailMatching whose DetailString is one localized "Remarks: value" line.
    ''' </summary>
    Public Function CreateDetailAlarmItem(item As AlarmEventItem) As DetailMatching
        Dim dm As DetailMatching = Nothing
        Try
            If item Is Nothing Then
                Return dm
            End If

            dm = New DetailMatching
            dm.MatchingListID = item.MatchingListId
            dm.DetailString = String.Format("{0}: {1}",
                My.Resources.DisplayTextRemarks,
                item.Remarks)
            Return dm
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The base is disposed first, and then the attribute list is emptied and dropped; the Nothing
    ''' check makes a second Dispose harmless.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        If VehicleAttributes IsNot Nothing Then
            VehicleAttributes.Clear()
            VehicleAttributes = Nothing
        End If
    End Sub
End Class
