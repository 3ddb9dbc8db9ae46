' Builds people-detection alarm entries from past search results or live events, then enriches
' them with matching details once a PeopleAlarmEventItem is available. The factories set the basic
' fields and the detection thumbnail. SetDetailPeopleAlarmItem, called later, fills Details
' through CreateDetailAlarmItem and switches the entry to the registered-feature layout. The popup
' and research-option flags raise change notifications for UI binding, and Dispose releases the
' attribute list.
Imports System.Reflection
Imports ASM300PluginSDK
Imports ASM300PluginSDK.Constants
Imports Newtonsoft.Json
Imports ElviVex.Plugins.FaceMatching.Common
Imports ElviVex.Plugins.MultiAIPlugins.AppConstants

Public Class PeopleAlarmViewModel
    Inherits AlarmItemViewModel

    Private _IsOpenResearchPopup As Boolean = False
    ''' <summary>
    ''' Each of these setters raises a notification on every assignment, even when the value is
    ''' unchanged.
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

    Private _IsAllowResearchPeopleOption2 As Boolean = False
    Public Property IsAllowResearchPeopleOption2 As Boolean
        Get
            Return _IsAllowResearchPeopleOption2
        End Get
        Set(value As Boolean)
            _IsAllowResearchPeopleOption2 = value
            OnPropertyChanged("IsAllowResearchPeopleOption2")
        End Set
    End Property

    Private _IsAllowResearchFaceOption As Boolean
    Public Property IsAllowResearchFaceOption As Boolean
        Get
            Return _IsAllowResearchFaceOption
        End Get
        Set(value As Boolean)
            _IsAllowResearchFaceOption = value
            OnPropertyChanged("IsAllowResearchFaceOption")
        End Set
    End Property

    ''' <summary>
    ''' This is created empty for each instance and released in Dispose; nothing else in this class
    ''' fills it.
    ''' </summary>
    Public Property PeopleAttributes As New List(Of HighScoreAttribute)

    ''' <summary>
    ''' Only identity, matching-list ID, confirmation and comment are copied. The display flags and
    ''' Details are left at their defaults until SetDetailPeopleAlarmItem runs.
    ''' </summary>
    Public Shared Function CreateAlarmPastEventTab(eventType As Constants.SystemType, alarmSearch As AlarmItemResult, alarmDefaultDate As Date)
        Dim alarmItem As New PeopleAlarmViewModel()
        Try
            With alarmItem
                .DateItem = alarmDefaultDate
                .EventName = My.Resources.PeopleEventControlTitle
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
    ''' The thumbnail is fetched through ResponseWrapper with the optional client. HasDetectionImage
    ''' is True only when the result decodes to a bitmap. EventMatchingId is kept so detail lookup
    ''' can be matched later.
    ''' </summary>
    Public Shared Function CreateAlarmLiveEventTab(eventType As Constants.SystemType, ae As AlarmEvent, Optional client As DefaultClientApi = Nothing)
        Dim alarmItem As New PeopleAlarmViewModel()
        Try
            With alarmItem
                .DateItem = ae.EventTime
                .EventName = My.Resources.PeopleEventControlTitle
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
    ''' This is an instance method, but it acts on the alarmItem argument, not on Me. It does
    ''' nothing unless the detail item is a PeopleAlarmEventItem, and errors are logged, not
    ''' rethrown.
    ''' </summary>
    Public Sub SetDetailPeopleAlarmItem(ByRef alarmItem As PeopleAlarmViewModel, ByVal peopleDetailAlarmItem As AlarmEventItem)
        Try
            If peopleDetailAlarmItem IsNot Nothing Then
                If TypeOf peopleDetailAlarmItem Is PeopleAlarmEventItem Then
                    Dim item As PeopleAlarmEventItem = TryCast(peopleDetailAlarmItem, PeopleAlarmEventItem)
                    If item IsNot Nothing Then
                        Dim dm As DetailMatching = alarmItem.CreateDetailAlarmItem(item)
                        If dm IsNot Nothing Then
                            alarmItem.Details = dm.DetailString
                        End If

                        ' These lines switch the entry to the registered-feature layout.
                        ' IsAIVMDOrSoundItem is set to False, the opposite of the anomaly and
                        ' sound entries, and the watchlist bitmap and list name fill the
                        ' registered side.
                        alarmItem.BitmapRegistered = peopleDetailAlarmItem.BitmapWatchlistItem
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
    ''' Returns Nothing for a Nothing item or on error. Otherwise Details becomes a single "Remarks:
    ''' value" line, using the localized label, and the matching-list ID is carried along.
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
    ''' The base is disposed first, and then the attribute list is cleared and released; the Nothing
    ''' check guards against a repeated Dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        If PeopleAttributes IsNot Nothing Then
            PeopleAttributes.Clear()
            PeopleAttributes = Nothing
        End If
    End Sub

End Class
