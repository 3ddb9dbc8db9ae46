''' <summary>
''' Models per-user saved search presets as a tree: a top-level object holds a list of users, each
''' user holds a list of presets, and each preset owns one filter object per category plus a list of
''' selected cameras. The constructors of the top three levels pre-create their children and lists,
''' so a fresh tree can be filled without null checks at those levels. Disposal runs top-down: the
''' user list, the per-user setting and the preset each dispose their children, clear their lists
''' and set the references to Nothing. Each class that implements IDisposable directly guards
''' Dispose(Boolean) with a disposedValue flag, so a second Dispose call does nothing.
''' </summary>
Public Class EventMonitorUserSettingPreset
    Implements IDisposable

    ''' <summary>
    ''' Created empty by the constructor and set to Nothing by Dispose, so any access after disposal
    ''' must check for Nothing first.
    ''' </summary>
    Public Property UserList As List(Of PastEventUserPresetSetting)
    Public Sub New()
        UserList = New List(Of PastEventUserPresetSetting)
    End Sub

    ''' <summary>
    ''' Set once the first Dispose(Boolean) finishes; later calls skip the whole body, which also
    ''' keeps the loop from running over a list already set to Nothing.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' With disposing True, each user setting is disposed before the list is cleared and released;
    ''' the class declares no finalizer, so disposing is False only if a subclass passes False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If UserList IsNot Nothing Then
                    ' Every element must be non-Nothing, since Dispose is called on each one
                    ' without a check and a Nothing entry would raise a NullReferenceException and
                    ' stop the cascade.
                    For Each userPreset As PastEventUserPresetSetting In UserList
                        userPreset.Dispose()
                    Next
                    UserList.Clear()
                    UserList = Nothing
                End If

            End If
            ' The flag is set whether or not disposing was True, so a False call also blocks any
            ' later full cleanup.
            disposedValue = True
        End If
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        ' None of these classes declares a finalizer; the call follows the standard pattern so a
        ' derived type that adds one is not finalized after an explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' Ties a Username to that user's presets; nothing here enforces a unique Username across UserList,
''' so duplicate entries are possible.
''' </summary>
Public Class PastEventUserPresetSetting
    Implements IDisposable
    Public Property Username As String
    Public Property PresetData As List(Of PastEventUserPresetData)

    Public Sub New()
        PresetData = New List(Of PastEventUserPresetData)
    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' Same guarded pattern as the top level: each preset is disposed, then the list is cleared and
    ''' set to Nothing, so every element must be non-Nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                Username = Nothing
                If PresetData IsNot Nothing Then
                    For Each preset As PastEventUserPresetData In PresetData
                        preset.Dispose()
                    Next
                    PresetData.Clear()
                    PresetData = Nothing
                End If
            End If
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' One saved search preset: its identity, one filter object per category, and camera and date
''' scope; it owns all of these children and disposes them.
''' </summary>
Public Class PastEventUserPresetData
    Implements IDisposable
    Public Property PresetID As String
    Public Property PresetName As String
    Public Property LatestSearchCondition As Boolean
    Public Property FacePreset As PastFaceItemPreset
    Public Property PeoplePreset As PastPeopleItemPreset
    Public Property VehiclePreset As PastVehicleItemPreset
    Public Property GenderPreset As PastEventGenderItemPreset
    Public Property AgePreset As PastEventAgeItemPreset
    Public Property HairPreset As PastEventHairItemPreset
    Public Property UpperPreset As PastEventUpperItemPreset
    Public Property LowerPreset As PastEventLowerItemPreset
    Public Property GlassesPreset As PastEventGlassesItemPreset
    Public Property BeardPreset As PastEventBeardItemPreset
    Public Property FaceMaskPreset As PastEventFaceMaskItemPreset
    Public Property DatetimePreset As PastEventDatetimeItemPreset
    Public Property CameraSelectPreset As List(Of PastEventCameraItemSelectPreset)
    ''' <summary>
    ''' Stored as strings and cleared on disposal; nothing here reads or interprets their values.
    ''' </summary>
    Public Property IncludeDatetime As String
    Public Property IncludeCamera As String
    Public Property AiVmdPreset As PastEventAivmdItemPreset
    Public Property SoundPreset As PastEventSoundItemPreset
    Public Property OccupancyPreset As PastEventOccupancyItemPreset
    Public Property AnomalyPreset As PastEventAnomalyItemPreset
    Public Property LPRAlarmPreset As LPRAlarmItemPreset
    ''' <summary>
    ''' Creates every category object and an empty camera list, so a new preset can be filled
    ''' without null checks; PresetID, PresetName, IncludeDatetime and IncludeCamera start as
    ''' Nothing and LatestSearchCondition as False.
    ''' </summary>
    Public Sub New()
        FacePreset = New PastFaceItemPreset
        PeoplePreset = New PastPeopleItemPreset
        VehiclePreset = New PastVehicleItemPreset
        GenderPreset = New PastEventGenderItemPreset
        AgePreset = New PastEventAgeItemPreset
        HairPreset = New PastEventHairItemPreset
        UpperPreset = New PastEventUpperItemPreset
        LowerPreset = New PastEventLowerItemPreset
        GlassesPreset = New PastEventGlassesItemPreset
        BeardPreset = New PastEventBeardItemPreset
        FaceMaskPreset = New PastEventFaceMaskItemPreset
        DatetimePreset = New PastEventDatetimeItemPreset
        CameraSelectPreset = New List(Of PastEventCameraItemSelectPreset)
        AiVmdPreset = New PastEventAivmdItemPreset
        SoundPreset = New PastEventSoundItemPreset
        OccupancyPreset = New PastEventOccupancyItemPreset
        AnomalyPreset = New PastEventAnomalyItemPreset
        LPRAlarmPreset = New LPRAlarmItemPreset
    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' Each child is checked for Nothing before Dispose because the public setters allow replacing
    ''' it with Nothing; after a child is disposed, its reference is dropped so it cannot be reached
    ''' through this preset again.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                PresetID = Nothing
                PresetName = Nothing
                If FacePreset IsNot Nothing Then
                    FacePreset.Dispose()
                    FacePreset = Nothing
                End If
                If PeoplePreset IsNot Nothing Then
                    PeoplePreset.Dispose()
                    PeoplePreset = Nothing
                End If
                If VehiclePreset IsNot Nothing Then
                    VehiclePreset.Dispose()
                    VehiclePreset = Nothing
                End If
                If GenderPreset IsNot Nothing Then
                    GenderPreset.Dispose()
                    GenderPreset = Nothing
                End If
                If AgePreset IsNot Nothing Then
                    AgePreset.Dispose()
                    AgePreset = Nothing
                End If
                If HairPreset IsNot Nothing Then
                    HairPreset.Dispose()
                    HairPreset = Nothing
                End If
                If UpperPreset IsNot Nothing Then
                    UpperPreset.Dispose()
                    UpperPreset = Nothing
                End If
                If LowerPreset IsNot Nothing Then
                    LowerPreset.Dispose()
                    LowerPreset = Nothing
                End If
                If GlassesPreset IsNot Nothing Then
                    GlassesPreset.Dispose()
                    GlassesPreset = Nothing
                End If
                If BeardPreset IsNot Nothing Then
                    BeardPreset.Dispose()
                    BeardPreset = Nothing
                End If
                If FaceMaskPreset IsNot Nothing Then
                    FaceMaskPreset.Dispose()
                    FaceMaskPreset = Nothing
                End If
                If DatetimePreset IsNot Nothing Then
                    DatetimePreset.Dispose()
                    DatetimePreset = Nothing
                End If
                If CameraSelectPreset IsNot Nothing Then
                    ' A Nothing camera entry would throw here and leave the later children
                    ' undisposed, since the loop has no per-element check.
                    For Each camera As PastEventCameraItemSelectPreset In CameraSelectPreset
                        camera.Dispose()
                    Next
                    CameraSelectPreset.Clear()
                    CameraSelectPreset = Nothing
                End If
                If AiVmdPreset IsNot Nothing Then
                    AiVmdPreset.Dispose()
                    AiVmdPreset = Nothing
                End If
                If SoundPreset IsNot Nothing Then
                    SoundPreset.Dispose()
                    SoundPreset = Nothing
                End If
                If OccupancyPreset IsNot Nothing Then
                    OccupancyPreset.Dispose()
                    OccupancyPreset = Nothing
                End If
                If AnomalyPreset IsNot Nothing Then
                    AnomalyPreset.Dispose()
                    AnomalyPreset = Nothing
                End If
                If LPRAlarmPreset IsNot Nothing Then
                    LPRAlarmPreset.Dispose()
                    LPRAlarmPreset = Nothing
                End If

                ' The two include strings are released last; LatestSearchCondition is a Boolean
                ' and keeps its value.
                IncludeCamera = Nothing
                IncludeDatetime = Nothing
            End If


            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

Public Class PastEventDatetimeItemPreset
    Implements IDisposable
    ''' <summary>
    ''' Both are value-type dates, so they are never Nothing; a new instance holds the Date default.
    ''' </summary>
    Public Property DateFrom As Date
    Public Property DateTo As Date
    Public Sub New()

    End Sub
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Assigning Nothing to a Date stores the type's default value, not a null, so
                ' after disposal both properties read as that default.
                DateFrom = Nothing
                DateTo = Nothing
            End If
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' Identifies one selected camera by server and camera IDs plus display names, all plain strings
''' with no validation.
''' </summary>
Public Class PastEventCameraItemSelectPreset
    Implements IDisposable
    Public Property ServerID As String
    Public Property CameraID As String
    Public Property ServerName As String
    Public Property CameraName As String

    Public Sub New()

    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' Only the four identifying strings are released; the object holds no child disposables.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ServerID = Nothing
                CameraID = Nothing
                ServerName = Nothing
                CameraName = Nothing
            End If


            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

Public Class PastEventSoundItemPreset
    Inherits PastEventFeaturePreset

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Adds no members and only forwards to PastEventFeaturePreset, so cleanup is entirely the
    ''' base's; the occupancy, anomaly, AiVmd, people and vehicle presets have the same shape.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastEventOccupancyItemPreset
    Inherits PastEventFeaturePreset
    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastEventAnomalyItemPreset
    Inherits PastEventFeaturePreset
    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastEventAivmdItemPreset
    Inherits PastEventFeaturePreset
    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastFaceItemPreset
    Inherits PastEventFeaturePreset
    ''' <summary>
    ''' Created by the constructor alongside the inherited lists; the Dispose override only forwards
    ''' to the base, which does not touch this property.
    ''' </summary>
    Public Property FaceMatchingItem1 As FaceSearchItem

    Public Sub New()
        FaceMatchingItem1 = New FaceSearchItem
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)

    End Sub
End Class

''' <summary>
''' Derives from FeaturePreset rather than PastEventFeaturePreset, so its cleanup is whatever
''' FeaturePreset.Dispose(Boolean) does; the gender, hair, upper, lower, glasses, beard and
''' face-mask presets follow the same shape.
''' </summary>
Public Class PastEventAgeItemPreset
    Inherits FeaturePreset
    Public Sub New()

    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastEventGenderItemPreset
    Inherits FeaturePreset
    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastEventHairItemPreset
    Inherits FeaturePreset

    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastEventUpperItemPreset
    Inherits FeaturePreset
    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastEventLowerItemPreset
    Inherits FeaturePreset
    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastEventGlassesItemPreset
    Inherits FeaturePreset
    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastEventBeardItemPreset
    Inherits FeaturePreset
    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastEventFaceMaskItemPreset
    Inherits FeaturePreset

    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastPeopleItemPreset
    Inherits PastEventFeaturePreset

    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class PastVehicleItemPreset
    Inherits PastEventFeaturePreset

    Public Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' Shared base for the feature filters: string lists for selected items, colours, directions,
''' matching IDs and alarm types, similarity values kept as strings, and two filter-control flags.
''' </summary>
Public Class PastEventFeaturePreset
    Implements IDisposable

    Public Property ItemSelectList As List(Of String)
    Public Property ItemColorSelectList As List(Of String)

    Public Property ItemDirectionSelectList As List(Of String)
    Public Property RecognizableFace As String
    Public Property ColorOnlyImage As String
    Public Property ExcludeColorSelect As String
    Public Property ItemSimilarity As String
    Public Property ItemColorSimilarity As String
    Public Property IsFilterControlTurnOn As Boolean
    Public Property IsFilterControlVisible As Boolean
    Public Property MatchingListId As List(Of String)
    Public Property Base64Watchlist As String
    Public Property FilterAlarm As List(Of FilterDataItem)
    Public Property MatChingId As String
    Public Property AlarmType As List(Of String)


    ''' <summary>
    ''' Only the item and colour lists are created here; ItemDirectionSelectList, MatchingListId,
    ''' FilterAlarm and AlarmType start as Nothing, so code that adds to them must create them
    ''' first.
    ''' </summary>
    Public Sub New()
        ItemSelectList = New List(Of String)
        ItemColorSelectList = New List(Of String)
    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' Each list is guarded by IsNot Nothing because three of them may never have been created;
    ''' each list is cleared and then released.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If ItemSelectList IsNot Nothing Then
                    ItemSelectList.Clear()
                    ItemSelectList = Nothing
                End If
                If ItemColorSelectList IsNot Nothing Then
                    ItemColorSelectList.Clear()
                    ItemColorSelectList = Nothing
                End If
                If ItemDirectionSelectList IsNot Nothing Then
                    ItemDirectionSelectList.Clear()
                    ItemDirectionSelectList = Nothing
                End If
                If MatchingListId IsNot Nothing Then
                    MatchingListId.Clear()
                    MatchingListId = Nothing
                End If
                If AlarmType IsNot Nothing Then
                    AlarmType.Clear()
                    AlarmType = Nothing
                End If

                ' FilterAlarm, Base64Watchlist and the two Boolean flags are left as they are;
                ' only these six strings are set to Nothing.
                RecognizableFace = Nothing
                ColorOnlyImage = Nothing
                ExcludeColorSelect = Nothing
                ItemSimilarity = Nothing
                ItemColorSimilarity = Nothing
                MatChingId = Nothing
            End If

            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
