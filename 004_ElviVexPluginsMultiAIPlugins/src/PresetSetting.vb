' Holds the search presets that each user has saved, as a tree of objects. PresetSetting holds one
' UserPresetSetting per user, and each of those holds a list of UserPresetData. Each
' UserPresetData holds one FeaturePreset-derived object per search category, plus a date range and
' a list of selected cameras. Constructors create every child collection and category object, so a
' new tree has no Nothing in those places. Dispose works down the tree: it disposes each child,
' clears each list and sets each reference to Nothing. A per-object flag makes later calls do
' nothing, and a disposed object is not fit for reuse.
Imports ElviVex.Plugins.MultiAIPlugins.View

#Region "User Preset"

''' <summary>
''' Root of the tree; every entry in UserList is disposed along with it.
''' </summary>
Public Class PresetSetting : Implements IDisposable
    ''' <summary>
    ''' Entries added here pass to this object, since Dispose will dispose them.
    ''' </summary>
    Public Property UserList As List(Of UserPresetSetting)


    Public Sub New()
        ' Created up front so callers can Add at once; it becomes Nothing only after
        ' Dispose(True).
        Me.UserList = New List(Of UserPresetSetting)
    End Sub

    ''' <summary>
    ''' The flag is set whether or not disposing is True, so only the first call of either kind has
    ''' any effect.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            ' The check is there because the public setter can assign Nothing to the list.
            If disposing AndAlso Me.UserList IsNot Nothing Then

                ' Entries must not be Nothing, because Dispose is called on each one without a
                ' check.
                For Each tManagement In Me.UserList
                    tManagement.Dispose()
                Next
                ' Clearing before dropping the reference also empties the list for any other
                ' holder of the same list object.
                Me.UserList.Clear()
                Me.UserList = Nothing

            End If
            Me._DisposedValue = True
        End If
    End Sub

    Private _DisposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer is declared here, so this only matters if a subclass adds one.
        GC.SuppressFinalize(Me)
    End Sub

End Class

''' <summary>
''' Pairs a user name with that user's presets, and disposes each preset when it is itself disposed.
''' </summary>
Public Class UserPresetSetting : Implements IDisposable
    Public Property Username As String
    Public Property PresetData As List(Of UserPresetData)


    Public Sub New()
        Me.PresetData = New List(Of UserPresetData)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then


                ' Only the reference is cleared; strings own nothing that needs releasing.
                Me.Username = Nothing
                If Me.PresetData IsNot Nothing Then

                    For Each tManagement In Me.PresetData
                        tManagement.Dispose()
                    Next
                    Me.PresetData.Clear()
                    Me.PresetData = Nothing

                End If

            End If
            Me._DisposedValue = True
        End If
    End Sub

    Private _DisposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

''' <summary>
''' One saved preset: an ID, a name, one settings object per category, the selected cameras and two
''' string options.
''' </summary>
Public Class UserPresetData : Implements IDisposable
    '- Property -'
    Public Property PresetID As String

    Public Property PresetName As String

    Public Property LatestSearchCondition As Boolean

    Public Property FacePreset As FaceItemPreset
    Public Property PeoplePreset As PeopleItemPreset
    Public Property VehiclePreset As VehicleItemPreset
    Public Property GenderPreset As GenderItemPreset
    Public Property AgePreset As AgeItemPreset
    Public Property HairPreset As HairItemPreset
    Public Property UpperPreset As UpperItemPreset
    Public Property LowerPreset As LowerItemPreset
    Public Property GlassesPreset As GlassesItemPreset
    Public Property BeardPreset As BeardItemPreset
    Public Property FaceMaskPreset As FaceMaskItemPreset
    Public Property DatetimePreset As DatetimeItemPreset
    Public Property LPRPreset As LPRItemPreset

    Public Property CameraSelectPreset As List(Of CameraItemSelectPreset)


    Public Property IncludeDatetime As String
    Public Property IncludeCamera As String

    ''' <summary>
    ''' Thirteen category objects and the camera list are created, so code reading a new preset can
    ''' reach any category without checking for Nothing.
    ''' </summary>
    Public Sub New()
        Me.FacePreset = New FaceItemPreset
        Me.PeoplePreset = New PeopleItemPreset
        Me.VehiclePreset = New VehicleItemPreset
        Me.GenderPreset = New GenderItemPreset
        Me.AgePreset = New AgeItemPreset
        Me.HairPreset = New HairItemPreset
        Me.UpperPreset = New UpperItemPreset
        Me.LowerPreset = New LowerItemPreset
        Me.GlassesPreset = New GlassesItemPreset
        Me.BeardPreset = New BeardItemPreset
        Me.FaceMaskPreset = New FaceMaskItemPreset
        Me.DatetimePreset = New DatetimeItemPreset
        Me.LPRPreset = New LPRItemPreset
        Me.CameraSelectPreset = New List(Of CameraItemSelectPreset)
    End Sub

    ''' <summary>
    ''' Each child is checked for Nothing, because the public setters can replace any of them with
    ''' Nothing. Each is disposed and then dropped.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                Me.PresetID = Nothing
                Me.PresetName = Nothing

                If Me.FacePreset IsNot Nothing Then
                    Me.FacePreset.Dispose()
                    Me.FacePreset = Nothing
                End If
                If Me.PeoplePreset IsNot Nothing Then
                    Me.PeoplePreset.Dispose()
                    Me.PeoplePreset = Nothing
                End If
                If Me.VehiclePreset IsNot Nothing Then
                    Me.VehiclePreset.Dispose()
                    Me.VehiclePreset = Nothing
                End If
                If Me.GenderPreset IsNot Nothing Then
                    Me.GenderPreset.Dispose()
                    Me.GenderPreset = Nothing
                End If
                If Me.AgePreset IsNot Nothing Then
                    Me.AgePreset.Dispose()
                    Me.AgePreset = Nothing
                End If
                If Me.HairPreset IsNot Nothing Then
                    Me.HairPreset.Dispose()
                    Me.HairPreset = Nothing
                End If
                If Me.UpperPreset IsNot Nothing Then
                    Me.UpperPreset.Dispose()
                    Me.UpperPreset = Nothing
                End If
                If Me.LowerPreset IsNot Nothing Then
                    Me.LowerPreset.Dispose()
                    Me.LowerPreset = Nothing
                End If
                If Me.GlassesPreset IsNot Nothing Then
                    Me.GlassesPreset.Dispose()
                    Me.GlassesPreset = Nothing
                End If
                If Me.BeardPreset IsNot Nothing Then
                    Me.BeardPreset.Dispose()
                    Me.BeardPreset = Nothing
                End If
                If Me.FaceMaskPreset IsNot Nothing Then
                    Me.FaceMaskPreset.Dispose()
                    Me.FaceMaskPreset = Nothing
                End If
                If Me.DatetimePreset IsNot Nothing Then
                    Me.DatetimePreset.Dispose()
                    Me.DatetimePreset = Nothing
                End If
                If Me.LPRPreset IsNot Nothing Then
                    Me.LPRPreset.Dispose()
                    Me.LPRPreset = Nothing
                End If
                If Me.CameraSelectPreset IsNot Nothing Then

                    ' Entries must not be Nothing; each one's Dispose is called without a check.
                    For Each t In Me.CameraSelectPreset
                        t.Dispose()
                    Next
                    Me.CameraSelectPreset.Clear()
                    Me.CameraSelectPreset = Nothing

                End If

                Me.IncludeCamera = Nothing
                Me.IncludeDatetime = Nothing


            End If

            Me._DisposedValue = True
        End If
    End Sub

    Private _DisposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


End Class

''' <summary>
''' A From/To pair of DateTime values for the date part of a preset.
''' </summary>
Public Class DatetimeItemPreset : Implements IDisposable

    ''' <summary>
    ''' Both dates start as DateTime.MinValue until they are set.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property DateFrom As DateTime
    Public Property DateTo As DateTime

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' Assigning Nothing to a DateTime stores its default, DateTime.MinValue, so after
                ' disposal both properties read as MinValue rather than Nothing.
                Me.DateFrom = Nothing
                Me.DateTo = Nothing

            End If

            Me._DisposedValue = True
        End If
    End Sub

    Private _DisposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

''' <summary>
''' A selected camera, named by server and camera IDs, with the display names stored next to them.
''' </summary>
Public Class CameraItemSelectPreset : Implements IDisposable

    Public Sub New()
    End Sub

    Public Property ServerID As String
    Public Property CameraID As String
    Public Property ServerName As String
    Public Property CameraName As String

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                Me.ServerID = Nothing
                Me.CameraID = Nothing

                Me.ServerName = Nothing
                Me.CameraName = Nothing



            End If

            Me._DisposedValue = True
        End If
    End Sub

    Private _DisposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

#End Region

#Region "Preset"

'--- Face Preset ---'
Public Class FaceItemPreset

    Inherits FeaturePreset

    ''' <summary>
    ''' Created by the constructor, so it is never Nothing on a new instance.
    ''' </summary>
    Public Property FaceMatchingItem1 As FaceSearchItem

    Public Sub New()
        MyBase.New()
        Me.FaceMatchingItem1 = New FaceSearchItem
    End Sub

    ''' <summary>
    ''' Only forwards to the base class, so FaceMatchingItem1 keeps its reference after disposal.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>
''' Adds no members of its own; the constructor and Dispose only forward to FeaturePreset. The same
''' holds for each category class below except FaceItemPreset.
''' </summary>
Public Class AgeItemPreset

    Inherits FeaturePreset

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class GenderItemPreset

    Inherits FeaturePreset

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class HairItemPreset

    Inherits FeaturePreset

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class UpperItemPreset

    Inherits FeaturePreset

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class LowerItemPreset

    Inherits FeaturePreset

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class GlassesItemPreset

    Inherits FeaturePreset

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class BeardItemPreset

    Inherits FeaturePreset

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class FaceMaskItemPreset

    Inherits FeaturePreset

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

'--- Vehicle Preset ---'
Public Class VehicleItemPreset

    Inherits FeaturePreset

    ''' <summary>
    ''' Adds nothing to FeaturePreset; it is held in UserPresetData.VehiclePreset.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

'--- People Preset ---'
Public Class PeopleItemPreset

    Inherits FeaturePreset

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

'--- Direction Preset ---'
Public Class DirectionItemPreset

    Inherits FeaturePreset

    ''' <summary>
    ''' UserPresetData holds no property of this type or of RegisteredPeopleItemPreset, so neither
    ''' is created or disposed by that tree.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

'--- Registered People Preset ---'
Public Class RegisteredPeopleItemPreset

    Inherits FeaturePreset

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>
''' Shared state for each category preset: selected items and colours, a direction list, threshold
''' values kept as strings, and filter switches.
''' </summary>
Public Class FeaturePreset : Implements IDisposable

    Public Sub New()
        ' ItemDirectionSelectList is not created here and stays Nothing until a caller assigns it,
        ' so readers must check it first.
        Me.ItemSelectList = New List(Of String)
        Me.ItemColorSelectList = New List(Of String)
    End Sub

    ' Setting Selected MenuItem List
    Public Property ItemSelectList As List(Of String)

    ' Setting Selected Dominant Color MenuItem List
    Public Property ItemColorSelectList As List(Of String)

    ' Direction List for FrontBack Search
    Public Property ItemDirectionSelectList As List(Of String)

    ' Setting Selected Include Image DominantColor MenuItem Result
    Public Property RecognizableFace As String

    ' Setting Selected Only Color DominantColor MenuItem Result
    Public Property ColorOnlyImage As String

    ' Setting Selected Only Dominant Color Section
    Public Property ExcludeColorSelect As String

    ' Setting Selected threshold value
    Public Property ItemSimilarity As String
    ''' <summary>
    ''' Thresholds are kept as strings; no parsing or range check is done in these classes.
    ''' </summary>
    Public Property ItemColorSimilarity As String

    ' Setting Selected Filter
    Public Property IsFilterControlTurnOn As Boolean

    ' Setting Selected Disk Slider
    Public Property IncludeSimilarSelect As String

    ' Setting Filter Visibility
    Public Property IsFilterControlVisible As Boolean

    ''' <summary>
    ''' Lists are cleared and dropped and strings are set to Nothing. The two Boolean filter flags
    ''' keep their values.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then

                If Me.ItemSelectList IsNot Nothing Then
                    Me.ItemSelectList.Clear()
                    Me.ItemSelectList = Nothing
                End If
                If Me.ItemColorSelectList IsNot Nothing Then
                    Me.ItemColorSelectList.Clear()
                    Me.ItemColorSelectList = Nothing
                End If
                ' Checked because this list may never have been created.
                If Me.ItemDirectionSelectList IsNot Nothing Then
                    Me.ItemDirectionSelectList.Clear()
                    Me.ItemDirectionSelectList = Nothing
                End If

                Me.RecognizableFace = Nothing
                Me.ColorOnlyImage = Nothing
                Me.ExcludeColorSelect = Nothing
                Me.ItemSimilarity = Nothing
                Me.ItemColorSimilarity = Nothing
            End If

            ' Set after cleanup, so calling again skips all the steps above.
            Me._DisposedValue = True
        End If
    End Sub

    Private _DisposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Runs Dispose(True) on the most derived override, so each category subclass releases its
        ' state through this path.
        GC.SuppressFinalize(Me)
    End Sub
End Class

#End Region
