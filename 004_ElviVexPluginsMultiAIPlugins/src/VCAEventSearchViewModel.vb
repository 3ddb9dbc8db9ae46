' Drives a filter for VCA alarm events. SetAnalyticRules reads every camera from the plugin data
' store and fills three collections without duplicates: the event list, the filter tag list and
' the list of camera models. Events are keyed by the text of the camera model, a space and the VCA
' name. Event check boxes and filter tags stay in step through that shared text: each event's
' selection-changed event copies checked states onto matching tags, and closing a tag or resetting
' unchecks both sides. After each change, DisplayVCAFilterData recounts the selected tags and
' raises events so the owning control can redraw its filter and border. Handlers are attached only
' by AddHandlerForAlarmEventItem, which SetAnalyticRules calls last, and Dispose detaches them
' before disposing every held item.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports ElviVex.Plugins.MultiAIPlugins.Constants
Imports System.Linq
Imports ElviVex.PluginSDK

Public Class VCAEventSearchViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable
    ''' <summary>
    ''' Event property for binding from parent usercontrol
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Built procedure to raise the change property event 
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <remarks>Using on the setter of binding variable</remarks>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Raised when IsOnFilter actually changes, and by DisplayVCAFilterData when the number of
    ''' selected tags differs from the cached count.
    ''' </summary>
    Public Event OnHandleFilterControlChanged()
    ''' <summary>
    ''' Raised by the IsDisplayFilterData setter and by DisplayVCAFilterData, always with
    ''' SystemType.VCA.
    ''' </summary>
    Public Event OnHandleRefreshBorderBrush(ByVal systemType As SystemType)
#Region "Fields"
    ''' <summary>
    ''' Cached number of selected tags. DisplayVCAFilterData compares a fresh count against it, so
    ''' changing it from outside changes whether the next recount raises
    ''' OnHandleFilterControlChanged.
    ''' </summary>
    Public Property SelectedFilterItemCount As Int32

#End Region
#Region "Properties"
    ''' <summary>
    ''' All deduplicated VCA events across camera models; this list is the source for the tags and
    ''' for the per-model subset.
    ''' </summary>
    Private _VCAAlarmEventList As ObservableCollection(Of VCAAlarmEventItem)
    Public Property VCAAlarmEventList() As ObservableCollection(Of VCAAlarmEventItem)
        Get
            Return Me._VCAAlarmEventList
        End Get
        Set(ByVal Value As ObservableCollection(Of VCAAlarmEventItem))
            Me._VCAAlarmEventList = Value
            Me.OnPropertyChanged("VCAAlarmEventList")
        End Set
    End Property
    ''' <summary>
    ''' Subset of VCAAlarmEventList for the model chosen in VCADeviceSelect; it holds the same item
    ''' instances, not copies.
    ''' </summary>
    Private _VCAAlarmEventListWithModel As ObservableCollection(Of VCAAlarmEventItem)
    Public Property VCAAlarmEventListWithModel() As ObservableCollection(Of VCAAlarmEventItem)
        Get
            Return Me._VCAAlarmEventListWithModel
        End Get
        Set(ByVal Value As ObservableCollection(Of VCAAlarmEventItem))
            Me._VCAAlarmEventListWithModel = Value
            Me.OnPropertyChanged("VCAAlarmEventListWithModel")
        End Set
    End Property
    Private _VCAFilterData As ObservableCollection(Of FilterDataItem)
    Public Property VCAFilterData() As ObservableCollection(Of FilterDataItem)
        Get
            Return Me._VCAFilterData
        End Get
        Set(ByVal Value As ObservableCollection(Of FilterDataItem))
            Me._VCAFilterData = Value
            Me.OnPropertyChanged("VCAFilterData")
        End Set
    End Property

    Private _VCASupportDeviceList As ObservableCollection(Of String)
    Public Property VCASupportDeviceList() As ObservableCollection(Of String)
        Get
            Return Me._VCASupportDeviceList
        End Get
        Set(ByVal Value As ObservableCollection(Of String))
            Me._VCASupportDeviceList = Value
            Me.OnPropertyChanged("VCASupportDeviceList")
        End Set
    End Property

    Private _VCADeviceSelect As String
    Public Property VCADeviceSelect As String
        Get
            Return Me._VCADeviceSelect
        End Get
        Set(value As String)
            ' Setting this rebuilds the subset on every assignment, even when the value is
            ' unchanged, and raises no PropertyChanged for VCADeviceSelect itself.
            Me._VCADeviceSelect = value
            ' Clears in place rather than replacing the collection, so bound views keep the same
            ' instance.
            Me.VCAAlarmEventListWithModel.Clear()
            If Me.VCAAlarmEventList IsNot Nothing AndAlso Me.VCAAlarmEventList.Count > 0 Then
                For Each item In Me.VCAAlarmEventList
                    If item.CameraModel = value Then
                        ' Adds each identifier only once. For example, two "M1 Zone" items whose
                        ' CameraModel is "M1" add a single entry.
                        If Not Me.VCAAlarmEventListWithModel.Where(Function(a) a.VCAIdentifer = item.VCAIdentifer).Any Then
                            Me.VCAAlarmEventListWithModel.Add(item)
                        End If
                    End If
                Next
            End If
        End Set
    End Property

    Private _IsDisplayFilterData As Boolean

    Public Property IsDisplayFilterData As Boolean
        Get
            Return _IsDisplayFilterData
        End Get
        Set(ByVal Value As Boolean)
            ' PropertyChanged fires only on a real change.
            If Not Object.Equals(Me._IsDisplayFilterData, Value) Then
                Me._IsDisplayFilterData = Value
                Me.OnPropertyChanged("IsDisplayFilterData")
            End If
            ' The border event is raised on every assignment, including one that leaves the value
            ' unchanged.
            RaiseEvent OnHandleRefreshBorderBrush(SystemType.VCA)
        End Set
    End Property

    Private _IsOnFilter As Boolean = False
    ''' <summary>
    ''' Flag when user click Done button to determine that user is selecting on Filter control
    ''' </summary>
    ''' <value>Return Type: Boolean</value>
    ''' <remarks></remarks>
    Public Property IsOnFilter As Boolean
        Get
            Return _IsOnFilter
        End Get
        Set(ByVal Value As Boolean)
            If Not Object.Equals(Me._IsOnFilter, Value) Then
                Me._IsOnFilter = Value
                Me.OnPropertyChanged("IsOnFilter")
                ' Raised only when the value really changes, so setting False twice notifies once.
                RaiseEvent OnHandleFilterControlChanged()
            End If
        End Set
    End Property
    Private _FilterBorderThickness As FilterBorderThicknessStyle = FilterBorderThicknessStyle.Bottom
    Public Property FilterBorderThickness As FilterBorderThicknessStyle
        Get
            Return Me._FilterBorderThickness
        End Get
        Set(ByVal Value As FilterBorderThicknessStyle)
            Me._FilterBorderThickness = Value
            Me.OnPropertyChanged("FilterBorderThickness")
        End Set
    End Property
    ''' <summary>
    ''' Assigns backing fields directly, so no PropertyChanged fires during construction.
    ''' </summary>
    Public Sub New()
        Me.SelectedFilterItemCount = 0
        If Me._VCAAlarmEventList Is Nothing Then
            Me._VCAAlarmEventList = New ObservableCollection(Of VCAAlarmEventItem)
        End If
        If Me._VCAAlarmEventListWithModel Is Nothing Then
            Me._VCAAlarmEventListWithModel = New ObservableCollection(Of VCAAlarmEventItem)
        End If
        If Me._VCAFilterData Is Nothing Then
            Me._VCAFilterData = New ObservableCollection(Of FilterDataItem)
        End If
        If Me._VCASupportDeviceList Is Nothing Then
            Me._VCASupportDeviceList = New ObservableCollection(Of String)
        End If
    End Sub

#End Region
#Region "Methods"
    Public Sub SetAnalyticRules()
        If Me.VCAAlarmEventList Is Nothing Then
            Me.VCAAlarmEventList = New ObservableCollection(Of VCAAlarmEventItem)
        End If
        ' Only the event list is cleared. VCASupportDeviceList and VCAFilterData keep their
        ' entries and Selected states across repeated calls, and only identifiers they lack are
        ' added.
        Me.VCAAlarmEventList.Clear()
        Dim cameras = ClientPlugin.GetDataStore.GetLibCameras()
        Dim vcaitem As VCAAlarmEventItem = Nothing
        Dim lstvcaAlarmEventItems As New List(Of VCAAlarmEventItem)
        For Each cam In cameras
            ' Cameras with no VCA settings contribute nothing.
            If cam.CameraInfo.VCASettings IsNot Nothing AndAlso cam.CameraInfo.VCASettings.Count > 0 Then
                For Each vcacam In cam.CameraInfo.VCASettings
                    vcaitem = New VCAAlarmEventItem() With {
                        .AlarmType = SystemType.VCA,
                        .CameraModel = cam.IPCType.Model,
                        .IsCheckedEvent = False
                    }
                    ' Identifier is the model, a space and the rule name. For example, model "M1"
                    ' with rule "Zone" gives "M1 Zone", so two cameras of the same model with the
                    ' same rule name yield equal identifiers.
                    vcaitem.VCAIdentifer = vcaitem.CameraModel & " " & vcacam.VCAName
                    vcaitem.VCAName = vcacam.VCAName
                    ' The numeric VCA type is later copied into each tag's EventItemValue.
                    vcaitem.VCAType = CInt(vcacam.VCAType)
                    lstvcaAlarmEventItems.Add(vcaitem)
                Next
            End If
        Next


        For Each item In lstvcaAlarmEventItems
            ' Rebuilds the same text as VCAIdentifer, so only the first item per identifier enters
            ' the list.
            Dim identifierForSMC As String = item.CameraModel & " " & item.VCAName
            If Not Me.VCAAlarmEventList.Where(Function(a) a.VCAIdentifer = identifierForSMC).Any Then
                Me.VCAAlarmEventList.Add(item)
            End If
        Next

        For Each item In lstvcaAlarmEventItems
            ' Checks the backing field and adds through the property; both refer to the same
            ' collection.
            If Not Me._VCASupportDeviceList.Contains(item.CameraModel) Then
                Me.VCASupportDeviceList.Add(item.CameraModel)
            End If
        Next

        For Each item In lstvcaAlarmEventItems
            Dim identifierForSMC As String = item.CameraModel & " " & item.VCAName
            If Not Me.VCAFilterData.Where(Function(a) a.DisplayText = identifierForSMC).Any Then
                ' DisplayText is made equal to the event's VCAIdentifer. Selection sync and tag
                ' closing match on this text, so both must keep the same format. New tags start
                ' unselected.
                Me.VCAFilterData.Add(New FilterDataItem() With {.DisplayText = item.CameraModel & " " & item.VCAName, .CameraModel = item.CameraModel, .EventItemName = item.VCAName, .EventItemValue = item.VCAType, .Selected = False})
            End If
        Next
        ' The event list was cleared above, so handlers are attached only to the items just added.
        AddHandlerForAlarmEventItem()
    End Sub
    ''' <summary>
    ''' Add handler for VCAAlarmEventList when data is binding to Search Event Filter of AlarmControl.xaml
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddHandlerForAlarmEventItem()
        If Me.VCAAlarmEventList IsNot Nothing Then
            For Each alarmItem In Me.VCAAlarmEventList
                AddHandler alarmItem.OnHandleSelectionChanged, AddressOf FilterItemSelectionChanged
            Next
        End If
    End Sub
    ''' <summary>
    ''' remove handler because parentViewModel is disposed when user close the setup
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveHandlerForAlarmEventItem()
        If Me.VCAAlarmEventList IsNot Nothing Then
            For Each alarmItem In Me.VCAAlarmEventList
                ' Each RemoveHandler removes one matching subscription.
                RemoveHandler alarmItem.OnHandleSelectionChanged, AddressOf FilterItemSelectionChanged
            Next
        End If
    End Sub
    Private Sub FilterItemSelectionChanged()
        ' Recomputes every tag from every event, whatever item changed, so the tags always mirror
        ' the current checked states.
        Dim listCheckedItem = Me.VCAAlarmEventList.Where(Function(a) a.IsCheckedEvent = True).ToList()
        Dim listUncheckedItem = Me.VCAAlarmEventList.Where(Function(a) a.IsCheckedEvent = False).ToList()
        For Each item In listCheckedItem
            For Each filterItem In Me.VCAFilterData
                ' Assigns only when the value differs, and leaves tags with no matching event
                ' untouched.
                If filterItem.DisplayText = item.VCAIdentifer AndAlso filterItem.Selected = False Then
                    filterItem.Selected = True
                End If
            Next
        Next
        For Each item In listUncheckedItem
            For Each filterItem In Me.VCAFilterData
                ' Clears the tag only when it is currently selected, mirroring the checked pass
                ' above.
                If filterItem.DisplayText = item.VCAIdentifer AndAlso filterItem.Selected = True Then
                    filterItem.Selected = False
                End If
            Next
        Next
        'display SearchFilterData when other items are Selected
        DisplayVCAFilterData()
    End Sub

    ''' <summary>
    ''' Handle for close filter tag event
    ''' </summary>
    ''' <param name="item"></param>
    ''' <remarks></remarks>
    Public Sub CloseVCAFilterData(ByVal item As FilterDataItem)
        If Me.VCAFilterData IsNot Nothing Then
            For Each tagFilterItem In Me.VCAFilterData
                ' Matches by text, not by instance, so the passed item can be any tag with the
                ' same DisplayText; tags with no text are skipped.
                If tagFilterItem.DisplayText IsNot Nothing AndAlso tagFilterItem.DisplayText.Equals(item.DisplayText) AndAlso tagFilterItem.Selected Then
                    tagFilterItem.Selected = False
                    'fit another datacontext source of chckbox in EventListPanel that's list item
                    For Each listItem In Me.VCAAlarmEventList
                        ' Unchecks the matching event too, so its check box agrees with the closed
                        ' tag.
                        If listItem.VCAIdentifer = tagFilterItem.DisplayText Then
                            listItem.IsCheckedEvent = False
                        End If
                    Next
                End If
            Next
        End If
        DisplayVCAFilterData()
    End Sub
    ''' <summary>
    ''' Fit the data when user close the vca tag on the filter item header
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DisplayVCAFilterData()
        ' The IsDisplayFilterData setter already raises OnHandleRefreshBorderBrush, so each call
        ' to this method raises that event twice.
        Me.IsDisplayFilterData = Me.VCAFilterData.Where(Function(A) A.Selected = True).Any()
        Dim tempSelectedFilterItemCount = GetSelectedFilterItemCount()
        ' For example, with two tags selected and one closed, the recount is 1, which differs from
        ' 2, so the count updates and the filter-changed event fires; an unchanged count raises
        ' nothing.
        If Me.SelectedFilterItemCount <> tempSelectedFilterItemCount Then
            Me.SelectedFilterItemCount = tempSelectedFilterItemCount
            RaiseEvent OnHandleFilterControlChanged()
        End If
        RaiseEvent OnHandleRefreshBorderBrush(SystemType.VCA)
    End Sub
    ''' <summary>
    ''' Handle Filter button reset in searchcontrol
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetValueToDefault()
        'fit datasource in searcheventcontrol
        For Each filterDataItem In Me.VCAFilterData
            ' Clears tags first, then event check boxes, so both data sources end unselected.
            filterDataItem.Selected = False
        Next
        'fit another data source ( is checkbox) in eventListPanel
        For Each filtereventItem In Me.VCAAlarmEventList
            filtereventItem.IsCheckedEvent = False
        Next
        ' If IsOnFilter was True this raises OnHandleFilterControlChanged, and
        ' DisplayVCAFilterData may raise it again when the selected count changed.
        Me.IsOnFilter = False
        'display SearchFilterData
        Me.DisplayVCAFilterData()
    End Sub
    Private Function GetSelectedFilterItemCount() As Int32
        Dim selectedFilterItemCount = 0
        'find count for selected filter item
        For Each filterItem In Me.VCAFilterData
            If filterItem.Selected = True Then
                ' Counts only selected tags; an empty tag list gives 0.
                selectedFilterItemCount += 1
            End If
        Next
        Return selectedFilterItemCount
    End Function
    ''' <summary>
    ''' it's on fire when user close the setup of application
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes a second Dispose call do nothing.
        If Not Me._DisposedValue Then
            If disposing Then
                'remove handler
                Me.RemoveHandlerForAlarmEventItem()
                If Me.VCAAlarmEventList IsNot Nothing Then
                    For Each item In Me.VCAAlarmEventList
                        item.Dispose()
                    Next
                    Me.VCAAlarmEventList.Clear()
                    ' Setting through the property raises PropertyChanged with the list now
                    ' Nothing.
                    Me.VCAAlarmEventList = Nothing
                End If
                If Me.VCAFilterData IsNot Nothing Then
                    For Each item In Me.VCAFilterData
                        item.Dispose()
                    Next
                    Me.VCAFilterData.Clear()
                    Me.VCAFilterData = Nothing
                End If
                If Me.VCAAlarmEventListWithModel IsNot Nothing Then
                    ' These are the same instances taken from VCAAlarmEventList, so each receives
                    ' a second Dispose call here.
                    For Each item In Me.VCAAlarmEventListWithModel
                        item.Dispose()
                    Next
                    Me.VCAAlarmEventListWithModel.Clear()
                    Me.VCAAlarmEventListWithModel = Nothing
                End If
            End If
            Me._DisposedValue = True
        End If
    End Sub
    Private _DisposedValue As Boolean
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' The disposing path has already released the held items, so finalization is suppressed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
