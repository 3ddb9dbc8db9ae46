' Backs the attribute settings window. It keeps one master list of attribute items, plus four
' per-type views (People, Face, Vehicle, LPR) filtered from that list and sorted by Priority, and
' wires each item so that a toggle marks the model dirty. LoadConfigAsync fills these lists from
' the stored plugin setting, or from the InitData defaults when no setting can be used, and then
' snapshots each item's checked state. SaveData validates the live lists and compares them against
' that snapshot. After a confirmation, it deletes the watchlists of every type whose checked
' attributes changed, then publishes and persists the combined list as JSON. The deletion acts on
' whatever GetDataWatchlistAllServer last collected, so if that was never called the delete steps
' find nothing to remove.
Imports System.ComponentModel
Imports System.Windows
Imports ASMPluginSDK
Imports Newtonsoft.Json
Imports ElviVex.Plugins.MultiAIPlugins.AttributeSettingWindow
Imports ElviVex.Plugins.MultiAIPlugins.PluginConfigUtils

Public Class AttributeSettingViewModel
#Region "Event"
    Implements IDisposable, INotifyPropertyChanged
    ''' <summary>
    ''' Signature shared by the item-level change event and NotifyAttributeSettingChanged, so that
    ''' handler can be attached directly to each item.
    ''' </summary>
    Public Delegate Sub NotifyChangeData(ByVal isChecked As Boolean, ByVal type As Integer)
    Public Event AttributeSettingItemChanged As NotifyChangeData
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills in the caller's name when no argument is given, but every setter here
    ''' passes its property name explicitly.
    ''' </summary>
    Public Sub OnPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Baseline for change detection in SaveData, rebuilt at the end of LoadConfigAsync. It holds
    ''' detached copies carrying only Type, Name and IsChecked. While it is Nothing, SaveData treats
    ''' the People, Vehicle and LPR types as all changed.
    ''' </summary>
    Private _OldAttributeSettings As List(Of AttributeSettingItem)
    ''' <summary>
    ''' Master list that the four per-type lists are filtered from; the per-type lists hold the same
    ''' item objects, not copies.
    ''' </summary>
    Private _AttributeSettings As List(Of AttributeSettingItem)
    ''' <summary>
    ''' Each list setter raises PropertyChanged only when the list reference is replaced; toggling
    ''' an item inside the list does not notify through this class.
    ''' </summary>
    Public Property AttributeSettings As List(Of AttributeSettingItem)
        Set(ByVal value As List(Of AttributeSettingItem))
            _AttributeSettings = value
            OnPropertyChanged("AttributeSettings")
        End Set
        Get
            Return _AttributeSettings
        End Get
    End Property
    Private _PeopleAttributeSettings As List(Of AttributeSettingItem)
    Public Property PeopleAttributeSettings As List(Of AttributeSettingItem)
        Set(ByVal value As List(Of AttributeSettingItem))
            _PeopleAttributeSettings = value
            OnPropertyChanged("PeopleAttributeSettings")
        End Set
        Get
            Return _PeopleAttributeSettings
        End Get
    End Property
    Private _FaceAttributeSettings As List(Of AttributeSettingItem)
    Public Property FaceAttributeSettings As List(Of AttributeSettingItem)
        Set(ByVal value As List(Of AttributeSettingItem))
            _FaceAttributeSettings = value
            OnPropertyChanged("FaceAttributeSettings")
        End Set
        Get
            Return _FaceAttributeSettings
        End Get
    End Property
    Private _VehicleAttributeSettings As List(Of AttributeSettingItem)
    Public Property VehicleAttributeSettings As List(Of AttributeSettingItem)
        Set(ByVal value As List(Of AttributeSettingItem))
            _VehicleAttributeSettings = value
            OnPropertyChanged("VehicleAttributeSettings")
        End Set
        Get
            Return _VehicleAttributeSettings
        End Get
    End Property
    Private _LPRAttributeSettings As List(Of AttributeSettingItem)
    Public Property LPRAttributeSettings As List(Of AttributeSettingItem)
        Set(ByVal value As List(Of AttributeSettingItem))
            _LPRAttributeSettings = value
            OnPropertyChanged("LPRAttributeSettings")
        End Set
        Get
            Return _LPRAttributeSettings
        End Get
    End Property
    ''' <summary>
    ''' Dirty flag, set by any item toggle and cleared after a load, so the window can tell whether
    ''' there is anything to save.
    ''' </summary>
    Private _IsChangeData As Boolean = False
    Public Property IsChangeData As Boolean
        Set(ByVal value As Boolean)
            _IsChangeData = value
            OnPropertyChanged("IsChangeData")
        End Set
        Get
            Return _IsChangeData
        End Get
    End Property
    ''' <summary>
    ''' Busy flag, set while watchlists are being deleted in SaveData and cleared on the paths that
    ''' fall through to the end of SaveData.
    ''' </summary>
    Private _IsLoading As Boolean = False
    Public Property IsLoading As Boolean
        Set(ByVal value As Boolean)
            _IsLoading = value
            OnPropertyChanged("IsLoading")
        End Set
        Get
            Return _IsLoading
        End Get
    End Property
    ''' <summary>
    ''' Matching lists found on each AI server, keyed by the client used to reach it.
    ''' GetDataWatchlistAllServer adds an entry only when the server returned at least one list, so
    ''' every stored response has a non-null ResultBody and MatchingList.
    ''' </summary>
    Private _PeopleWatchlistItems As Dictionary(Of DefaultClientApi, SectionPeopleGetResponse)
    Public Property PeopleWatchlistItems As Dictionary(Of DefaultClientApi, SectionPeopleGetResponse)
        Set(ByVal value As Dictionary(Of DefaultClientApi, SectionPeopleGetResponse))
            _PeopleWatchlistItems = value
            OnPropertyChanged("PeopleWatchlistItems")
        End Set
        Get
            Return _PeopleWatchlistItems
        End Get
    End Property
    Private _VehicleWatchlistItems As Dictionary(Of DefaultClientApi, SectionVehicleGetResponse)
    Public Property VehicleWatchlistItems As Dictionary(Of DefaultClientApi, SectionVehicleGetResponse)
        Set(ByVal value As Dictionary(Of DefaultClientApi, SectionVehicleGetResponse))
            _VehicleWatchlistItems = value
            OnPropertyChanged("VehicleWatchlistItems")
        End Set
        Get
            Return _VehicleWatchlistItems
        End Get
    End Property
    Private _LPRWatchlistItems As Dictionary(Of DefaultClientApi, SectionLPRGetResponse)
    Public Property LPRWatchlistItems As Dictionary(Of DefaultClientApi, SectionLPRGetResponse)
        Set(ByVal value As Dictionary(Of DefaultClientApi, SectionLPRGetResponse))
            _LPRWatchlistItems = value
            OnPropertyChanged("LPRWatchlistItems")
        End Set
        Get
            Return _LPRWatchlistItems
        End Get
    End Property
    Private _CameraSearchModel As CameraSearchViewModel
    Private _IsGlobal As Boolean = True
    Public Property IsGlobal As Boolean
        Set(ByVal value As Boolean)
            _IsGlobal = value
            OnPropertyChanged("IsGlobal")
        End Set
        Get
            Return _IsGlobal
        End Get
    End Property
#End Region
    Public Sub New(ByVal cameraSearchModel As CameraSearchViewModel)
        _CameraSearchModel = cameraSearchModel
    End Sub
    ''' <summary>
    ''' Builds the factory defaults: 11 People items, 2 Face, 3 Vehicle and 7 LPR, all visible and
    ''' checked except LPR vehiclespeed. Names repeat across types ("age" is both People and Face;
    ''' "direction" is People, Vehicle and LPR), so lookups by name must always be scoped to one
    ''' type. Any exception is logged and the lists stay as far as they were built.
    ''' </summary>
    Public Sub InitData()
        Try
            AttributeSettings = New List(Of AttributeSettingItem)() From {
                    New AttributeSettingItem() With {
                    .IsVisible = True,
                        .Name = "gender",
                        .Display = My.Resources.DisplayTextGender,
                        .IsChecked = True,
                        .Type = Constants.AttributeType.People.GetHashCode(),
                        .Priority = 1
                    },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "age",
                            .Display = My.Resources.DisplayTextAge,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.People.GetHashCode(),
                            .Priority = 2
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "hair",
                            .Display = My.Resources.DisplayTextHair,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.People.GetHashCode(),
                            .Priority = 3
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "top",
                            .Display = My.Resources.DisplayTextTops,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.People.GetHashCode(),
                            .Priority = 4
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "bottom",
                            .Display = My.Resources.DisplayBottomPrefix,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.People.GetHashCode(),
                            .Priority = 5
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "sunglasses",
                            .Display = My.Resources.DisplayTextSungGlasses,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.People.GetHashCode(),
                            .Priority = 6
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "beard",
                            .Display = My.Resources.DisplayTextBeard,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.People.GetHashCode(),
                            .Priority = 7
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "mask",
                            .Display = My.Resources.DisplayTextMask,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.People.GetHashCode(),
                            .Priority = 8
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "age",
                            .Display = My.Resources.DisplayTextAge,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.Face.GetHashCode(),
                            .Priority = 1
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "gender",
                            .Display = My.Resources.DisplayTextGender,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.Face.GetHashCode(),
                            .Priority = 2
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "vehicletype",
                            .Display = My.Resources.VehicleType,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.Vehicle.GetHashCode(),
                            .Priority = 1
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "vehiclecolor",
                            .Display = My.Resources.LPRVehicleColorTitle,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.Vehicle.GetHashCode(),
                            .Priority = 2
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "direction",
                            .Display = My.Resources.MovingDirectionText,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.Vehicle.GetHashCode(),
                            .Priority = 3
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "countrystate",
                            .Display = My.Resources.CountryState,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.LPR.GetHashCode(),
                            .Priority = 4
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "direction",
                            .Display = My.Resources.MovingDirectionText,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.LPR.GetHashCode(),
                            .Priority = 5
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = False,
                            .Name = "vehiclespeed",
                            .Display = My.Resources.LPRVehicleSpeedTitle,
                            .IsChecked = False,
                            .Type = Constants.AttributeType.LPR.GetHashCode(),
                            .Priority = 116
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "vehicletype",
                            .Display = My.Resources.VehicleType,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.LPR.GetHashCode(),
                            .Priority = 7
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "vehiclecolor",
                            .Display = My.Resources.LPRVehicleColorTitle,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.LPR.GetHashCode(),
                            .Priority = 8
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "brandmodel",
                            .Display = My.Resources.VehicleBrandModelLabel,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.LPR.GetHashCode(),
                            .Priority = 9
                        },
                        New AttributeSettingItem() With {
                            .IsVisible = True,
                            .Name = "owner",
                            .Display = My.Resources.OwnerLabel,
                            .IsChecked = True,
                            .Type = Constants.AttributeType.LPR.GetHashCode(),
                            .Priority = 10
                        }
                    }
            ' These People items are appended after the first list. Their priorities 10 to 12 sort
            ' them after mask (8) when the People view is built, leaving direction last.
            AttributeSettings.AddRange(New List(Of AttributeSettingItem)() From {
                    New AttributeSettingItem() With {
                        .IsVisible = True,
                        .Name = "bag",
                        .Display = My.Resources.DisplayTextBag,
                        .IsChecked = True,
                        .Type = Constants.AttributeType.People.GetHashCode(),
                        .Priority = 10
                        },
                        New AttributeSettingItem() With {
                        .IsVisible = True,
                        .Name = "shoes",
                        .Display = My.Resources.DisplayTextShoes,
                        .IsChecked = True,
                        .Type = Constants.AttributeType.People.GetHashCode(),
                        .Priority = 11
                        },
                        New AttributeSettingItem() With {
                        .IsVisible = True,
                        .Name = "direction",
                        .Display = My.Resources.MovingDirectionText,
                        .IsChecked = True,
                        .Type = Constants.AttributeType.People.GetHashCode(),
                        .Priority = 12
                        }
                    })
            ' Each view compares the enum member's GetHashCode against the item's integer Type,
            ' then orders by Priority. For LPR the order is countrystate(4), direction(5),
            ' vehicletype(7), vehiclecolor(8), brandmodel(9), owner(10), and vehiclespeed(116)
            ' always sorts to the end.
            PeopleAttributeSettings = AttributeSettings.Where(Function(x) Constants.AttributeType.People.GetHashCode().Equals(x.Type)).OrderBy(Function(x) x.Priority).ToList()
            ' Attaching the handler makes every later toggle of an item set IsChangeData. Only the
            ' per-type lists are walked, and each item belongs to exactly one type, so no item
            ' gets the handler twice here.
            For Each p As AttributeSettingItem In PeopleAttributeSettings
                AddHandler p.NotifyAttributeSettingChanged, AddressOf NotifyAttributeSettingChanged
            Next
            FaceAttributeSettings = AttributeSettings.Where(Function(x) Constants.AttributeType.Face.GetHashCode().Equals(x.Type)).OrderBy(Function(x) x.Priority).ToList()
            For Each p As AttributeSettingItem In FaceAttributeSettings
                AddHandler p.NotifyAttributeSettingChanged, AddressOf NotifyAttributeSettingChanged
            Next
            VehicleAttributeSettings = AttributeSettings.Where(Function(x) Constants.AttributeType.Vehicle.GetHashCode().Equals(x.Type)).OrderBy(Function(x) x.Priority).ToList()
            For Each p As AttributeSettingItem In VehicleAttributeSettings
                AddHandler p.NotifyAttributeSettingChanged, AddressOf NotifyAttributeSettingChanged
            Next
            LPRAttributeSettings = AttributeSettings.Where(Function(x) Constants.AttributeType.LPR.GetHashCode().Equals(x.Type)).OrderBy(Function(x) x.Priority).ToList()
            For Each p As AttributeSettingItem In LPRAttributeSettings
                AddHandler p.NotifyAttributeSettingChanged, AddressOf NotifyAttributeSettingChanged
            Next
        Catch ex As Exception
            'Write log error
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Resets every item in the four views to checked, except LPR vehiclespeed, which is forced
    ''' hidden and unchecked as in InitData and LoadConfigAsync. Visibility of other items and all
    ''' priorities are left untouched. The views must already be built; if one is Nothing the
    ''' resulting exception is logged and the remaining loops are skipped.
    ''' </summary>
    Public Sub DefaulAttributeSettings()
        Try
            For Each item As AttributeSettingItem In PeopleAttributeSettings
                item.IsChecked = True
            Next
            For Each item As AttributeSettingItem In FaceAttributeSettings
                item.IsChecked = True
            Next
            For Each item As AttributeSettingItem In VehicleAttributeSettings
                item.IsChecked = True
            Next
            For Each item As AttributeSettingItem In LPRAttributeSettings
                If item.Name.Equals("vehiclespeed") Then
                    item.IsVisible = False
                    item.IsChecked = False
                Else
                    item.IsChecked = True
                End If
            Next
        Catch ex As Exception
            'Write log error
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Handler for every item's change event. It ignores both arguments and only raises the dirty
    ''' flag.
    ''' </summary>
    Public Sub NotifyAttributeSettingChanged(ByVal isChecked As Boolean, ByVal type As Integer)
        Try
            IsChangeData = True
        Catch ex As Exception
            'Write log error
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes each People matching list with a non-empty id on every server collected by
    ''' GetDataWatchlistAllServer, counting outcomes into the caller's counters. A call counts as a
    ''' success only when the response status string is exactly "true"; anything else, including a
    ''' null response, counts as a failure. Clearing the dictionary afterwards keeps a second save
    ''' from deleting the same lists again. If an exception stops the loop, it is logged, the counts
    ''' so far are kept, and the dictionary is not cleared.
    ''' </summary>
    Private Sub DeletePeopleWatchlist(ByRef deleteSuccess As Integer, ByRef deleteFailure As Integer)
        Try
            If PeopleWatchlistItems IsNot Nothing Then
                For Each client In PeopleWatchlistItems
                    For Each item As SectionPeopleGetResponseItem In client.Value.ResultBody.MatchingList
                        If Not String.IsNullOrEmpty(item.matching_list_id) Then
                            ' The system type is sent as the lowercase enum name, scoping the
                            ' delete to the People lists on that specific client.
                            Dim response As DeleteMatchingResponse = RequestAPI.GetInstance().DeleteMatchingList(Constants.SystemType.People.ToString.ToLower(), item.matching_list_id, client.Key)
                            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) Then
                                deleteSuccess += 1
                            Else
                                deleteFailure += 1
                            End If
                        End If
                    Next
                Next
                PeopleWatchlistItems.Clear()
            End If
        Catch ex As Exception
            'Write log error
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as the People deletion, using the Vehicle responses and the lowercase Vehicle
    ''' system type.
    ''' </summary>
    Private Sub DeleteVehicleWatchlist(ByRef deleteSuccess As Integer, ByRef deleteFailure As Integer)
        Try
            If VehicleWatchlistItems IsNot Nothing Then
                For Each client In VehicleWatchlistItems
                    For Each item As SectionVehicleGetResponseItem In client.Value.ResultBody.MatchingList
                        If Not String.IsNullOrEmpty(item.matching_list_id) Then
                            Dim response As DeleteMatchingResponse = RequestAPI.GetInstance().DeleteMatchingList(Constants.SystemType.Vehicle.ToString.ToLower(), item.matching_list_id, client.Key)
                            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) Then
                                deleteSuccess += 1
                            Else
                                deleteFailure += 1
                            End If
                        End If
                    Next
                Next
                VehicleWatchlistItems.Clear()
            End If
        Catch ex As Exception
            'Write log error
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as the People deletion, using the LPR responses and the lowercase LPR system type.
    ''' </summary>
    Private Sub DeleteLPRWatchlist(ByRef deleteSuccess As Integer, ByRef deleteFailure As Integer)
        Try
            If LPRWatchlistItems IsNot Nothing Then
                For Each client In LPRWatchlistItems
                    For Each item As SectionLPRGetResponseItem In client.Value.ResultBody.MatchingList
                        If Not String.IsNullOrEmpty(item.matching_list_id) Then
                            Dim response As DeleteMatchingResponse = RequestAPI.GetInstance().DeleteMatchingList(Constants.SystemType.LPR.ToString.ToLower(), item.matching_list_id, client.Key)
                            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) Then
                                deleteSuccess += 1
                            Else
                                deleteFailure += 1
                            End If
                        End If
                    Next
                Next
                LPRWatchlistItems.Clear()
            End If
        Catch ex As Exception
            'Write log error
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Private Sub AttributeSettingCheckChange()
        Try
            IsChangeData = True
        Catch ex As Exception
            'Write log error
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Rejects a save when a type would have nothing meaningful checked. People and Vehicle must
    ''' keep at least one checked item other than direction, and LPR at least one other than owner.
    ''' For example, People with only direction checked shows the People message and returns False.
    ''' Face is not checked here. The first failing type stops the check, so at most one message
    ''' appears.
    ''' </summary>
    Private Function ValidationAttributeSetting() As Boolean
        Try
            If Not PeopleAttributeSettings.Any(Function(x) x.IsChecked AndAlso Not "direction".Equals(x.Name)) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DisplayTextPeople, String.Empty, Constants.MessageLayoutType.OKLayout, $"{String.Format(My.Resources.AttributeSettingMessage, My.Resources.MovingDirectionText)}", True), False, True, 1.0)
                Return False
            End If
            If Not VehicleAttributeSettings.Any(Function(x) x.IsChecked AndAlso Not "direction".Equals(x.Name)) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.VehicleWatchlistsTabTitle, String.Empty, Constants.MessageLayoutType.OKLayout, $"{String.Format(My.Resources.AttributeSettingMessage, My.Resources.MovingDirectionText)}", True), False, True, 1.0)
                Return False
            End If
            If Not LPRAttributeSettings.Any(Function(x) x.IsChecked AndAlso Not "owner".Equals(x.Name)) Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.LPRTitle, String.Empty, Constants.MessageLayoutType.OKLayout, $"{String.Format(My.Resources.AttributeSettingMessage, My.Resources.OwnerLabel)}", True), False, True, 1.0)
                Return False
            End If
            Return True
        Catch ex As Exception
            'Write log error
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        ' Reached only when an exception was logged, so a failed validation also blocks the save.
        Return False
    End Function

    ''' <summary>
    ''' Replaces all three dictionaries before querying, so results from an earlier call are
    ''' discarded even for servers that now fail. Each AI server connection gets one client and
    ''' three watchlist requests. Servers without a client, or with an empty or missing list, leave
    ''' no entry. Unlike the other methods here, there is no try/catch, so a failing request
    ''' propagates to the caller.
    ''' </summary>
    Public Sub GetDataWatchlistAllServer()
        PeopleWatchlistItems = New Dictionary(Of DefaultClientApi, SectionPeopleGetResponse)
        VehicleWatchlistItems = New Dictionary(Of DefaultClientApi, SectionVehicleGetResponse)
        LPRWatchlistItems = New Dictionary(Of DefaultClientApi, SectionLPRGetResponse)
        For Each data As AIServerConnection In AIServerConnections
            ' Create a request client to call the AI server.
            Dim client As DefaultClientApi = Utilities.GetClientRequest(data)
            If client IsNot Nothing Then
                Dim resPeople As SectionPeopleGetResponse = RequestAPI.GetInstance().GetPeopleWatchlist(New GetMatchingRequest(), client)
                If resPeople IsNot Nothing AndAlso resPeople.ResultBody IsNot Nothing AndAlso resPeople.ResultBody.MatchingList IsNot Nothing AndAlso resPeople.ResultBody.MatchingList.Any() Then
                    PeopleWatchlistItems.Add(client, resPeople)
                End If
                Dim resVehicle As SectionVehicleGetResponse = RequestAPI.GetInstance().GetVehicleWatchlist(New GetMatchingRequest(), client)
                If resVehicle IsNot Nothing AndAlso resVehicle.ResultBody IsNot Nothing AndAlso resVehicle.ResultBody.MatchingList IsNot Nothing AndAlso resVehicle.ResultBody.MatchingList.Any() Then
                    VehicleWatchlistItems.Add(client, resVehicle)
                End If
                Dim resLPR As SectionLPRGetResponse = RequestAPI.GetInstance().GetLPRWatchlist(New GetMatchingRequest(), client)
                If resLPR IsNot Nothing AndAlso resLPR.ResultBody IsNot Nothing AndAlso resLPR.ResultBody.MatchingList IsNot Nothing AndAlso resLPR.ResultBody.MatchingList.Any() Then
                    LPRWatchlistItems.Add(client, resLPR)
                End If
            End If
        Next
    End Sub


#Region "IDisposable Support"
    ''' <summary>
    ''' Set once the first Dispose has run, so the cleanup below happens only once.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Each assignment goes through the property setter and so raises PropertyChanged
                ' with a Nothing value for any bound view.
                AttributeSettings = Nothing
                PeopleAttributeSettings = Nothing
                FaceAttributeSettings = Nothing
                VehicleAttributeSettings = Nothing
                LPRAttributeSettings = Nothing
                PeopleWatchlistItems = Nothing
            End If
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Callers wait on the returned task; the per-type lists stay Nothing until the stored
    ''' settings have been read. An entry that is empty, missing or
    ''' deserializes to Nothing falls back to the InitData defaults.
    ''' </summary>
    Public Async Function LoadConfigAsync() As Task
        Try
            AttributeSettings = New List(Of AttributeSettingItem)()
            Dim settingInfos As List(Of SettingInfo) = Await ASMPluginSetting.GetSettingsAttributeAsync()
            ' The settings entry is picked by its fixed GUID, compared as a string; SaveData
            ' writes under the same ID.
            Dim info As SettingInfo = settingInfos.FirstOrDefault(Function(x) x.SettingID.ToString() = "1a37bee0-ff50-4234-adf4-9ca5c7c607ab")
            If info IsNot Nothing Then
                ' Deserialization may yield Nothing, for example for a JSON "null". The check
                ' below then sends control to InitData, just as a missing entry does through the
                ' empty list set above.
                AttributeSettings = JsonConvert.DeserializeObject(Of List(Of AttributeSettingItem))(info.CharData)
            End If
            If AttributeSettings IsNot Nothing AndAlso AttributeSettings.Any() Then
                ' The returned list replaces the loaded one, so the per-type views are built from
                ' its items.
                AttributeSettings = Utilities.UpdateAttributeSettingDisplay(AttributeSettings)
                PeopleAttributeSettings = AttributeSettings.Where(Function(x) Constants.AttributeType.People.GetHashCode().Equals(x.Type)).OrderBy(Function(x) x.Priority).ToList()
                For Each p As AttributeSettingItem In PeopleAttributeSettings
                    ' Stored People settings are normalised: bag and shoes are forced visible, and
                    ' direction is forced to priority 12. For example, a stored direction at
                    ' priority 9 would otherwise sit between earlier items; after the re-sort it
                    ' comes after shoes at 11.
                    If p.Name.Equals("bag") OrElse p.Name.Equals("shoes") Then
                        If p.IsVisible = False Then
                            p.IsVisible = True
                        End If
                    End If
                    If p.Name.Equals("direction") Then
                        p.Priority = 12
                    End If
                    AddHandler p.NotifyAttributeSettingChanged, AddressOf NotifyAttributeSettingChanged
                Next
                ' Re-sorts because priorities were changed inside the loop after the first
                ' OrderBy.
                PeopleAttributeSettings = PeopleAttributeSettings.OrderBy(Function(x) x.Priority).ToList()
                FaceAttributeSettings = AttributeSettings.Where(Function(x) Constants.AttributeType.Face.GetHashCode().Equals(x.Type)).OrderBy(Function(x) x.Priority).ToList()
                For Each p As AttributeSettingItem In FaceAttributeSettings
                    AddHandler p.NotifyAttributeSettingChanged, AddressOf NotifyAttributeSettingChanged
                Next
                VehicleAttributeSettings = AttributeSettings.Where(Function(x) Constants.AttributeType.Vehicle.GetHashCode().Equals(x.Type)).OrderBy(Function(x) x.Priority).ToList()
                For Each p As AttributeSettingItem In VehicleAttributeSettings
                    AddHandler p.NotifyAttributeSettingChanged, AddressOf NotifyAttributeSettingChanged
                Next
                LPRAttributeSettings = AttributeSettings.Where(Function(x) Constants.AttributeType.LPR.GetHashCode().Equals(x.Type)).OrderBy(Function(x) x.Priority).ToList()
                For Each p As AttributeSettingItem In LPRAttributeSettings
                    ' vehiclespeed is always forced hidden and unchecked, whatever the stored JSON
                    ' says.
                    If p.Name.Equals("vehiclespeed") Then
                        p.IsVisible = False
                        p.IsChecked = False
                    End If
                    AddHandler p.NotifyAttributeSettingChanged, AddressOf NotifyAttributeSettingChanged
                Next
            Else
                InitData()
            End If
            ' The snapshot copies values into new objects, so later toggles on the live items
            ' leave it unchanged and SaveData can see the difference. If an exception skips this
            ' step, the snapshot stays as it was, or Nothing on a first load.
            _OldAttributeSettings = AttributeSettings.Select(Function(c) New AttributeSettingItem() With {.Type = c.Type, .Name = c.Name, .IsChecked = c.IsChecked}).ToList()
            ' Loading and attaching handlers is not a user edit, so the model starts clean.
            IsChangeData = False
        Catch ex As Exception
            'Write log error
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the settings store reports success. A failed validation, a declined
    ''' confirmation or a logged exception all return False. The saved list is the concatenation of
    ''' People, Face, Vehicle and LPR views in their current priority order, not the master list.
    ''' </summary>
    Public Async Function SaveData() As Task(Of Boolean)
        Try
            Dim deleteSuccess As Integer = 0
            Dim deleteFailure As Integer = 0
            Dim isDeletePeople As Boolean
            Dim isDeleteVehicle As Boolean
            Dim isDeleteLRP As Boolean = False
            Dim allSettings As New List(Of AttributeSettingItem)
            allSettings.AddRange(PeopleAttributeSettings)
            allSettings.AddRange(FaceAttributeSettings)
            allSettings.AddRange(VehicleAttributeSettings)
            allSettings.AddRange(LPRAttributeSettings)

            ' Validation runs before any change detection, so an invalid selection never reaches
            ' the deletion prompt.
            If Not ValidationAttributeSetting() Then
                Return False
            End If
            ' A type needs its watchlists removed when any old entry of that type has a same-named
            ' live item of that type whose IsChecked differs. For example, old People gender True
            ' and now False sets this flag. Toggles of direction (People, Vehicle) or owner (LPR)
            ' never count, and Face is not compared, so Face-only edits save without a prompt.
            isDeletePeople = _OldAttributeSettings Is Nothing OrElse (_OldAttributeSettings IsNot Nothing AndAlso _OldAttributeSettings.Any(Function(x) Constants.AttributeType.People.GetHashCode().Equals(x.Type) AndAlso PeopleAttributeSettings.Any(Function(n) n.Name.Equals(x.Name) AndAlso Not n.IsChecked.Equals(x.IsChecked) AndAlso Not "direction".Equals(x.Name))))
            isDeleteVehicle = _OldAttributeSettings Is Nothing OrElse (_OldAttributeSettings IsNot Nothing AndAlso _OldAttributeSettings.Any(Function(x) Constants.AttributeType.Vehicle.GetHashCode().Equals(x.Type) AndAlso VehicleAttributeSettings.Any(Function(n) n.Name.Equals(x.Name) AndAlso Not "direction".Equals(x.Name) AndAlso Not n.IsChecked.Equals(x.IsChecked))))
            isDeleteLRP = _OldAttributeSettings Is Nothing OrElse (_OldAttributeSettings IsNot Nothing AndAlso _OldAttributeSettings.Any(Function(x) Constants.AttributeType.LPR.GetHashCode().Equals(x.Type) AndAlso LPRAttributeSettings.Any(Function(n) n.Name.Equals(x.Name) AndAlso Not "owner".Equals(x.Name) AndAlso Not n.IsChecked.Equals(x.IsChecked))))

            Dim isRemoveWL As Boolean = False
            If isDeletePeople OrElse isDeleteVehicle OrElse isDeleteLRP Then
                ' The resource text carries the encoded newline marker "&amp;#10;", which is
                ' turned into real line breaks here.
                Dim confirm As New MessageBoxUI2($"{My.Resources.AttributeSettingConfirmMessage.Replace("&amp;#10;", Environment.NewLine)}", String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, True, True)
                ' The dialog is owned by the open AttributeSettingWindow if there is one, else by
                ' the owner of the main window, so it stays above the right window.
                Dim currentWindow As Window = Application.Current.Windows.OfType(Of Window)().Where(Function(w) TypeOf w Is AttributeSettingWindow).FirstOrDefault
                If currentWindow IsNot Nothing Then
                    confirm.Owner = currentWindow
                Else
                    confirm.Owner = Application.Current.MainWindow.Owner
                End If
                confirm.ShowInTaskbar = False
                confirm.Topmost = True
                confirm.Focus()
                confirm.Activate()
                Utilities.ScaleWindowDialog(confirm, True, 1.0)
                ' Deletions run only after the user confirms. Dispatcher.Invoke is synchronous, so
                ' the counters updated through ByRef hold their final values once it returns.
                If confirm.ShowDialog() Then
                    Application.Current.Dispatcher.Invoke(
                    Sub()
                        IsLoading = True
                        isRemoveWL = True
                        If isDeletePeople Then
                            DeletePeopleWatchlist(deleteSuccess, deleteFailure)
                        End If
                        If isDeleteVehicle Then
                            DeleteVehicleWatchlist(deleteSuccess, deleteFailure)
                        End If
                        If isDeleteLRP Then
                            DeleteLPRWatchlist(deleteSuccess, deleteFailure)
                        End If
                    End Sub)
                End If
            End If
            ' Builds the result text from the counters; for example 3 successes and 1 failure give
            ' the success line, a line break, then the failure line.
            Dim resultDelete As String = String.Empty
            If deleteSuccess > 0 Then
                resultDelete += String.Format(My.Resources.DeleteItemsSuccessMessage, deleteSuccess) & Environment.NewLine
            End If
            If deleteFailure > 0 Then
                resultDelete += String.Format(My.Resources.DeleteItemsFailureMessage, deleteFailure)
            End If
            ' Saving proceeds when either no type needed deletion, or deletion was needed and the
            ' user confirmed. A declined confirmation falls through to clearing IsLoading and
            ' returning False, leaving the stored settings and the AIPluginViewModel list
            ' unchanged.
            If Not (isDeletePeople OrElse isDeleteVehicle OrElse isDeleteLRP) OrElse ((isDeletePeople OrElse isDeleteVehicle OrElse isDeleteLRP) AndAlso isRemoveWL) Then
                ' The combined list is handed to AIPluginViewModel before the write is attempted,
                ' so the plugin sees the new settings even if the store later reports failure.
                AIPluginViewModel.AttributeSettings = allSettings
                If Not String.IsNullOrEmpty(resultDelete) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(resultDelete, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.ReopenEventMonitorMessage, False), False, True, 1.0)
                Else
                    Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ApplyChangeMessage1, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False), False, True, 1.0)
                End If
                Dim lstSetting As List(Of SettingInfo) = Await ASMPluginSetting.GetSettingsAttributeAsync()
                If allSettings IsNot Nothing And lstSetting IsNot Nothing Then
                    ' The whole settings collection is re-read and written back. Only the entry
                    ' with this GUID is replaced, by dropping the old one and appending the fresh
                    ' JSON, and all other entries are kept as read.
                    lstSetting = lstSetting.Where(Function(x) x.SettingID.ToString() <> "1a37bee0-ff50-4234-adf4-9ca5c7c607ab").ToList()
                    lstSetting.Add(New SettingInfo() With {
                        .SettingID = New Guid("1a37bee0-ff50-4234-adf4-9ca5c7c607ab"),
                        .PluginID = PluginDefinitions.PluginID,
                        .CharData = JsonConvert.SerializeObject(allSettings)
                    })
                End If
                Return Await ASMPluginSetting.SaveAttributeSettingsAsync(lstSetting)
            End If
        Catch ex As Exception
            'Write log error
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        ' Clears the busy flag on the UI thread for every path that did not return earlier.
        Application.Current.Dispatcher.Invoke(Sub() IsLoading = False)
        Return False
    End Function
End Class
