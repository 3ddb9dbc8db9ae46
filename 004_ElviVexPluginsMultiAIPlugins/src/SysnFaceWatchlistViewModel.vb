' Backs a WPF screen that reads registered face watchlist entries from one AI server, lets the
' user narrow them with age ranges and per-column filter lists, and copies the selected entries to
' another server. GetMatchingFaceByServer runs the search through a ConditionSearchViewModel and
' stores the sorted result in ListFaceRegisteredFromServer. That view model's per-item event also
' streams entries into the displayed ListFaceRegistered on the dispatcher thread. The
' Get*FilterList methods derive filter choices from the fetched list, and they must run before
' FilterFaceRegistered, which rebuilds the displayed list from those choices. CopyData walks the
' selected entries, turns each into a request with CreateFaceRegisteredItemRequest, sends it
' through SaveMatchingDataAsync, and tallies outcomes in counters and progress text.
Imports System
Imports System.Net
Imports System.Windows
Imports System.Text
Imports System.Threading
Imports System.Net.Security
Imports System.Security.AccessControl
Imports System.Linq.Expressions
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Threading.Tasks
Imports System.IO

''' <summary>
''' Subscribes to its ConditionSearch in the constructor; Dispose unsubscribes from it and disposes
''' it, which is what releases that link.
''' </summary>
Public Class SysnFaceWatchlistViewModel
    Implements INotifyPropertyChanged, IDisposable


#Region "Constants"
    Public Const NumberZero As Integer = 0
    Public Const NumberOne As Integer = 1
    ''' <summary>
    ''' Used as the process-wide HTTP connection limit in CheckSeverAIComunicate.
    ''' </summary>
    Public Const Limited As Integer = 1000
    Public Enum Gender
        All
        Male
        Female
        Arbitrary
    End Enum
    Public Enum Matching
        All
        Enable
        Disable
    End Enum
    Public Enum DeleteType
        All
        DeleteRegistration
        DisableMatching
    End Enum
    Public Const GenderUnknow As String = "unknown"
    Public Const DisableMatching As String = "disable matching"
    Public Const DeleteRegistration As String = "delete registration"
#End Region
#Region "Property"
    ''' <summary>
    ''' Server whose watchlist GetMatchingFaceByServer reads; it starts as an empty connection
    ''' object rather than Nothing.
    ''' </summary>
    Private _ServerSourceSelected As AIServerConnection = New AIServerConnection()
    Public Property ServerSourceSelected() As AIServerConnection
        Get
            Return _ServerSourceSelected
        End Get
        Set(ByVal value As AIServerConnection)
            _ServerSourceSelected = value
            OnPropertyChanged("ServerSourceSelected")
        End Set
    End Property
    ''' <summary>
    ''' Server that CopyData writes to; it is captured once at the start of each copy run.
    ''' </summary>
    Private _ServerTargetSelected As AIServerConnection = New AIServerConnection()
    Public Property ServerTargetSelected() As AIServerConnection
        Get
            Return _ServerTargetSelected
        End Get
        Set(ByVal value As AIServerConnection)

            _ServerTargetSelected = value
            OnPropertyChanged("ServerTargetSelected")

            ' Copy is enabled only when a target with an AIServer is chosen and at least one entry
            ' is displayed. For example, choosing a target while the list is empty leaves the
            ' button disabled.
            If _ServerTargetSelected IsNot Nothing AndAlso
               _ServerTargetSelected.AIServer IsNot Nothing AndAlso
               ListFaceRegistered IsNot Nothing AndAlso
               ListFaceRegistered.Count > 0 Then
                Me.IsActiveCopyButton = True
            Else
                Me.IsActiveCopyButton = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Displayed, possibly filtered entries. FilterFaceRegistered replaces the whole instance
    ''' rather than editing it, and CopyData reads IsSelectToCopy from it.
    ''' </summary>
    Private _ListFaceRegistered As ObservableCollection(Of FaceRegisteredItem)
    Public Property ListFaceRegistered() As ObservableCollection(Of FaceRegisteredItem)
        Get
            Return Me._ListFaceRegistered
        End Get
        Set(ByVal value As ObservableCollection(Of FaceRegisteredItem))
            Me._ListFaceRegistered = value
            OnPropertyChanged("ListFaceRegistered")
        End Set
    End Property
    Private _ListCategory As ObservableCollection(Of String)
    Public Property ListCategory() As ObservableCollection(Of String)
        Get
            Return _ListCategory
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _ListCategory = value
            OnPropertyChanged("ListCategory")
        End Set
    End Property
    ''' <summary>
    ''' Total-result text from the search. GetMatchingFaceByServer compares it with a zero-result
    ''' template to decide whether copying is allowed.
    ''' </summary>
    Private _ResultDisplay As String = String.Empty
    Public Property ResultDisplay() As String
        Get
            Return _ResultDisplay
        End Get
        Set(ByVal value As String)
            _ResultDisplay = value
            OnPropertyChanged("ResultDisplay")
        End Set
    End Property
    ''' <summary>
    ''' Progress text that CopyData rewrites after each visited entry, built from a counter such as
    ''' 3/10.
    ''' </summary>
    Private _CopyResultString As String = String.Empty
    Public Property CopyResultString() As String
        Get
            Return _CopyResultString
        End Get
        Set(ByVal value As String)
            _CopyResultString = value
            OnPropertyChanged("CopyResultString")
        End Set
    End Property
    ''' <summary>
    ''' Current filter inputs read by FilterFaceRegistered; InitItemSearch replaces it with a fresh
    ''' instance.
    ''' </summary>
    Private _SearchItem As New FaceWatchlistSearch()
    Public Property SearchItem As FaceWatchlistSearch
        Get
            Return Me._SearchItem
        End Get
        Set(ByVal value As FaceWatchlistSearch)
            Me._SearchItem = value
            OnPropertyChanged("SearchItem")
        End Set
    End Property

    Private _UIHasError As Boolean = False
    Public Property UIHasError As Boolean
        Get
            Return _UIHasError
        End Get
        Set(ByVal value As Boolean)
            _UIHasError = value
            OnPropertyChanged("UIHasError")
        End Set
    End Property

    ''' <summary>
    ''' Open or closed state of each column filter popup, bound by the view.
    ''' </summary>
    Private _IsOpenPopupNameFilter As Boolean = False
    Public Property IsOpenPopupNameFilter As Boolean
        Get
            Return _IsOpenPopupNameFilter
        End Get
        Set(ByVal value As Boolean)
            _IsOpenPopupNameFilter = value
            OnPropertyChanged("IsOpenPopupNameFilter")
        End Set
    End Property
    Private _IsOpenPopupAgeFilter As Boolean = False
    Public Property IsOpenPopupAgeFilter As Boolean
        Get
            Return _IsOpenPopupAgeFilter
        End Get
        Set(ByVal value As Boolean)
            _IsOpenPopupAgeFilter = value
            OnPropertyChanged("IsOpenPopupAgeFilter")
        End Set
    End Property
    Private _IsOpenPopupGenderFilter As Boolean = False
    Public Property IsOpenPopupGenderFilter As Boolean
        Get
            Return _IsOpenPopupGenderFilter
        End Get
        Set(ByVal value As Boolean)
            _IsOpenPopupGenderFilter = value
            OnPropertyChanged("IsOpenPopupGenderFilter")
        End Set
    End Property
    Private _IsOpenPopupCategoryFilter As Boolean = False
    Public Property IsOpenPopupCategoryFilter As Boolean
        Get
            Return _IsOpenPopupCategoryFilter
        End Get
        Set(ByVal value As Boolean)
            _IsOpenPopupCategoryFilter = value
            OnPropertyChanged("IsOpenPopupCategoryFilter")
        End Set
    End Property
    Private _IsOpenPopupMatchingFilter As Boolean = False
    Public Property IsOpenPopupMatchingFilter As Boolean
        Get
            Return _IsOpenPopupMatchingFilter
        End Get
        Set(ByVal value As Boolean)
            _IsOpenPopupMatchingFilter = value
            OnPropertyChanged("IsOpenPopupMatchingFilter")
        End Set
    End Property
    Private _IsOpenPopupAlarmThresholdFilter As Boolean = False
    Public Property IsOpenPopupAlarmThresholdFilter As Boolean
        Get
            Return _IsOpenPopupAlarmThresholdFilter
        End Get
        Set(ByVal value As Boolean)
            _IsOpenPopupAlarmThresholdFilter = value
            OnPropertyChanged("IsOpenPopupAlarmThresholdFilter")
        End Set
    End Property
    Private _IsOpenPopupValidityPeriodFilter As Boolean = False
    Public Property IsOpenPopupValidityPeriodFilter As Boolean
        Get
            Return _IsOpenPopupValidityPeriodFilter
        End Get
        Set(ByVal value As Boolean)
            _IsOpenPopupValidityPeriodFilter = value
            OnPropertyChanged("IsOpenPopupValidityPeriodFilter")
        End Set
    End Property
    Private _IsOpenPopupDeleteTypeFilter As Boolean = False
    Public Property IsOpenPopupDeleteTypeFilter As Boolean
        Get
            Return _IsOpenPopupDeleteTypeFilter
        End Get
        Set(ByVal value As Boolean)
            _IsOpenPopupDeleteTypeFilter = value
            OnPropertyChanged("IsOpenPopupDeleteTypeFilter")
        End Set
    End Property

    Private _IsOpenPopupResultFilter As Boolean = False
    Public Property IsOpenPopupResultFilter As Boolean
        Get
            Return _IsOpenPopupResultFilter
        End Get
        Set(ByVal value As Boolean)
            _IsOpenPopupResultFilter = value
            OnPropertyChanged("IsOpenPopupResultFilter")
        End Set
    End Property

    ''' <summary>
    ''' Cleared after each fetch and after each copy run.
    ''' </summary>
    Private _IsSelectAll As Boolean = False
    Public Property IsSelectAll As Boolean
        Get
            Return Me._IsSelectAll
        End Get
        Set(ByVal value As Boolean)
            Me._IsSelectAll = value
            OnPropertyChanged("IsSelectAll")
        End Set
    End Property

    Private _IsShowProcessCopy As Boolean
    Public Property IsShowProcessCopy As Boolean
        Get
            Return _IsShowProcessCopy
        End Get
        Set(ByVal value As Boolean)
            _IsShowProcessCopy = value
            OnPropertyChanged("IsShowProcessCopy")
        End Set
    End Property

    Private _IsShowProcessGet As Boolean
    Public Property IsShowProcessGet As Boolean
        Get
            Return _IsShowProcessGet
        End Get
        Set(ByVal value As Boolean)
            _IsShowProcessGet = value
            OnPropertyChanged("IsShowProcessGet")
        End Set
    End Property

    ''' <summary>
    ''' Set True at the start of CopyData and back to False when it ends, including after an
    ''' exception it catches.
    ''' </summary>
    Private _IsChangeData As Boolean = True
    Public Property IsChangeData As Boolean
        Get
            Return Me._IsChangeData
        End Get
        Set(ByVal value As Boolean)
            Me._IsChangeData = value
            OnPropertyChanged("IsChangeData")
        End Set
    End Property

    ''' <summary>
    ''' True only when the success count of the last copy run equals the item count passed to
    ''' CopyData.
    ''' </summary>
    Private _IsCopiedSuccessAll As Boolean = True
    Public Property IsCopiedSuccessAll As Boolean
        Get
            Return Me._IsCopiedSuccessAll
        End Get
        Set(ByVal value As Boolean)
            Me._IsCopiedSuccessAll = value
            OnPropertyChanged("IsCopiedSuccessAll")
        End Set
    End Property

    ''' <summary>
    ''' Button labels come from resources set in the constructor; GetMatchingFaceByServer restores
    ''' the Get label after a fetch.
    ''' </summary>
    Private _ButtonContent As String
    Public Property ButtonContent() As String
        Get
            Return _ButtonContent
        End Get
        Set(ByVal value As String)
            _ButtonContent = value
            OnPropertyChanged("ButtonContent")
        End Set
    End Property

    Private _ButtonGetContent As String
    Public Property ButtonGetContent() As String
        Get
            Return _ButtonGetContent
        End Get
        Set(ByVal value As String)
            _ButtonGetContent = value
            OnPropertyChanged("ButtonGetContent")
        End Set
    End Property
    ''' <summary>
    ''' Starts True here, but the constructor sets it False, so copying stays disabled until a fetch
    ''' or a target selection enables it.
    ''' </summary>
    Private _IsActiveCopyButton As Boolean = True
    Public Property IsActiveCopyButton As Boolean
        Get
            Return Me._IsActiveCopyButton
        End Get
        Set(ByVal value As Boolean)
            Me._IsActiveCopyButton = value
            OnPropertyChanged("IsActiveCopyButton")
        End Set
    End Property
    Private _IsActiveGetButton As Boolean = True
    Public Property IsActiveGetButton As Boolean
        Get
            Return Me._IsActiveGetButton
        End Get
        Set(ByVal value As Boolean)
            Me._IsActiveGetButton = value
            OnPropertyChanged("IsActiveGetButton")
        End Set
    End Property
    ''' <summary>
    ''' Set back to True when GetMatchingFaceByServer finishes a fetch.
    ''' </summary>
    Private _IsEnabledServerSourceSelector As Boolean = True
    Public Property IsEnabledServerSourceSelector() As Boolean
        Get
            Return _IsEnabledServerSourceSelector
        End Get
        Set(ByVal value As Boolean)
            _IsEnabledServerSourceSelector = value
            OnPropertyChanged("IsEnabledServerSourceSelector")
        End Set
    End Property
    Private _IsEnabledServerTargetSelector As Boolean = True
    Public Property IsEnabledServerTargetSelector() As Boolean
        Get
            Return _IsEnabledServerTargetSelector
        End Get
        Set(ByVal value As Boolean)
            _IsEnabledServerTargetSelector = value
            OnPropertyChanged("IsEnabledServerTargetSelector")
        End Set
    End Property

    ''' <summary>
    ''' Built once by InitItemSearch and kept across later calls.
    ''' </summary>
    Private _AgeFromList As ObservableCollection(Of String)
    Public Property AgeFromList() As ObservableCollection(Of String)
        Get
            Return Me._AgeFromList
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            Me._AgeFromList = value
            OnPropertyChanged("AgeFromList")
        End Set
    End Property

    Private _AgeToList As ObservableCollection(Of String)
    Public Property AgeToList() As ObservableCollection(Of String)
        Get
            Return Me._AgeToList
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            Me._AgeToList = value
            OnPropertyChanged("AgeToList")
        End Set
    End Property

    ''' <summary>
    ''' Replaced with a new collection at the start of each copy run. Within CopyData it receives
    ''' only the error item written when the run stops on an exception.
    ''' </summary>
    Private _MessageDataResult As ObservableCollection(Of MessageItem)
    Public Property MessageDataResult As ObservableCollection(Of MessageItem)
        Get
            Return Me._MessageDataResult
        End Get
        Set(ByVal value As ObservableCollection(Of MessageItem))
            Me._MessageDataResult = value
            OnPropertyChanged("MessageDataResult")
        End Set
    End Property
    ''' <summary>
    ''' Filter choices derived from the fetched entries. Each ItemFilter's IsSelected decides
    ''' whether entries with that Name survive FilterFaceRegistered.
    ''' </summary>
    Private _ListGenderToFilter As ObservableCollection(Of ItemFilter)
    Public Property ListGenderToFilter As ObservableCollection(Of ItemFilter)
        Get
            Return Me._ListGenderToFilter
        End Get
        Set(ByVal value As ObservableCollection(Of ItemFilter))
            Me._ListGenderToFilter = value
            OnPropertyChanged("ListGenderToFilter")
        End Set
    End Property

    Private _ListCategoryToFilter As ObservableCollection(Of ItemFilter)
    Public Property ListCategoryToFilter As ObservableCollection(Of ItemFilter)
        Get
            Return Me._ListCategoryToFilter
        End Get
        Set(ByVal value As ObservableCollection(Of ItemFilter))
            Me._ListCategoryToFilter = value
            OnPropertyChanged("ListCategoryToFilter")
        End Set
    End Property

    Private _ListMatchingToFilter As ObservableCollection(Of ItemFilter)
    Public Property ListMatchingToFilter As ObservableCollection(Of ItemFilter)
        Get
            Return Me._ListMatchingToFilter
        End Get
        Set(ByVal value As ObservableCollection(Of ItemFilter))
            Me._ListMatchingToFilter = value
            OnPropertyChanged("ListMatchingToFilter")
        End Set
    End Property
    Private _ListDeleteTypeToFilter As ObservableCollection(Of ItemFilter)
    Public Property ListDeleteTypeToFilter As ObservableCollection(Of ItemFilter)
        Get
            Return Me._ListDeleteTypeToFilter
        End Get
        Set(ByVal value As ObservableCollection(Of ItemFilter))
            Me._ListDeleteTypeToFilter = value
            OnPropertyChanged("ListDeleteTypeToFilter")
        End Set
    End Property

    Private _ListValidityPeriodToFilter As ObservableCollection(Of ItemFilter)
    Public Property ListValidityPeriodToFilter As ObservableCollection(Of ItemFilter)
        Get
            Return Me._ListValidityPeriodToFilter
        End Get
        Set(ByVal value As ObservableCollection(Of ItemFilter))
            Me._ListValidityPeriodToFilter = value
            OnPropertyChanged("ListValidityPeriodToFilter")
        End Set
    End Property

    ''' <summary>
    ''' Performs the server search and raises the per-item event handled by
    ''' SetFaceWatchListItemExport.
    ''' </summary>
    Private _ConditionSearch As ConditionSearchViewModel
    Public Property ConditionSearch As ConditionSearchViewModel
        Get
            Return Me._ConditionSearch
        End Get
        Set(ByVal value As ConditionSearchViewModel)
            Me._ConditionSearch = value
            OnPropertyChanged("ConditionSearch")
        End Set
    End Property

    ''' <summary>
    ''' Must be assigned by the caller before CopyData, whose Task.Run calls take its token. If it
    ''' is Nothing, CopyData stops at the first selected entry and records an error item in
    ''' MessageDataResult.
    ''' </summary>
    Public CancelTokenSource As CancellationTokenSource
    Public Property CopyResult As String
    ''' <summary>
    ''' Per-run tallies reset at the start of CopyData. Any outcome that is neither success nor
    ''' not-copied lands in NotCopiedOver1000Count.
    ''' </summary>
    Public Property CopySuccessCount As Integer = 0
    Public Property NotCopiedCount As Integer = 0
    Public Property NotCopiedOver1000Count As Integer = 0
    ''' <summary>
    ''' Unfiltered entries from the last fetch, sorted by FaceName; this is the source for the
    ''' filter lists and for FilterFaceRegistered.
    ''' </summary>
    Public Property ListFaceRegisteredFromServer As ObservableCollection(Of FaceRegisteredItem)
    ''' <summary>
    ''' Both server lists hold the same connection objects taken from the plugin configuration.
    ''' </summary>
    Public Property ListServerSource As ObservableCollection(Of AIServerConnection)
    Public Property ListServerTarget As ObservableCollection(Of AIServerConnection)

#End Region
#Region "Contructors"
    Public Sub New()
        ListFaceRegistered = New ObservableCollection(Of FaceRegisteredItem)()
        ListServerSource = New ObservableCollection(Of AIServerConnection)
        ListServerTarget = New ObservableCollection(Of AIServerConnection)
        ListCategoryToFilter = New ObservableCollection(Of ItemFilter)()
        ListMatchingToFilter = New ObservableCollection(Of ItemFilter)()
        ListGenderToFilter = New ObservableCollection(Of ItemFilter)()
        ListDeleteTypeToFilter = New ObservableCollection(Of ItemFilter)()
        ListValidityPeriodToFilter = New ObservableCollection(Of ItemFilter)()
        ' Created with a fixed workspace type and flag; GetMatchingFaceByServer recreates it with
        ' the same arguments if it has become Nothing.
        ConditionSearch = New ConditionSearchViewModel(Constants.PluginWorkspaceType.RecordingSearch, False)
        Me.UIHasError = False
        Me.IsShowProcessCopy = True
        Me.IsShowProcessGet = True
        Me.IsActiveGetButton = True
        ' Copy stays off until data has been fetched.
        Me.IsActiveCopyButton = False
        Me.ButtonContent = My.Resources.Resources.Copy
        Me.ButtonGetContent = My.Resources.Resources.BtnGet

        Try
            ' Null entries are skipped. The same object is added to both the source and target
            ' lists, so a change through one list is visible through the other.
            Dim listConnection = PluginConfigUtils.AIServerConnections
            If listConnection IsNot Nothing Then
                For Each item As AIServerConnection In listConnection
                    If item IsNot Nothing Then
                        ListServerSource.Add(item)
                        ListServerTarget.Add(item)
                    End If
                Next
            End If
            ' Each watchlist item the search reports is routed to SetFaceWatchListItemExport. A
            ' failure here or while loading connections is only logged, so construction still
            ' completes.
            AddHandler ConditionSearch.OnHandleSetWatchlistItem, AddressOf SetFaceWatchListItemExport
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#End Region
#Region "Methods"
    ''' <summary>
    ''' Resets the search inputs with all genders checked and blank-age filtering off. The age lists
    ''' are built and defaulted to "-" only on the first call. Later calls keep the existing lists
    ''' and leave the new SearchItem's age selections at FaceWatchlistSearch's own defaults.
    ''' </summary>
    Public Sub InitItemSearch()
        Me.SearchItem = New FaceWatchlistSearch()
        Me.SearchItem.IsActiveAgeFromItem = True
        Me.SearchItem.IsActiveAgeToItem = True
        Me.SearchItem.IsFilterByBlankAge = False
        If Me.AgeFromList Is Nothing Then
            ' From values are lower decade bounds and To values the matching upper bounds, so
            ' selecting 20 and 29 gives ages 20 through 29. "-" means no bound, and "100+" has its
            ' plus stripped before comparison.
            Me.AgeFromList = New ObservableCollection(Of String)({"-", "10", "20", "30", "40", "50", "60", "70", "80", "90", "100+"})
            Me.SearchItem.AgeFromItem = Me.AgeFromList(0)
        End If
        If Me.AgeToList Is Nothing Then
            Me.AgeToList = New ObservableCollection(Of String)({"-", "9", "19", "29", "39", "49", "59", "69", "79", "89", "99"})
            Me.SearchItem.AgeToItem = Me.AgeToList(0)
        End If
        Me.SearchItem.IsGenderMale = True
        Me.SearchItem.IsGenderFemale = True
        Me.SearchItem.IsGenderArbitrary = True
    End Sub
    ''' <summary>
    ''' Handles ConditionSearch's per-item event. Dispatcher.Invoke adds the item synchronously on
    ''' the dispatcher thread, as WPF requires for a bound ObservableCollection. Null items and a
    ''' missing list or ConditionSearch are ignored.
    ''' </summary>
    Private Sub SetFaceWatchListItemExport(faceRegisteredItem As FaceRegisteredItem)
        If faceRegisteredItem IsNot Nothing Then
            System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                     If ListFaceRegistered IsNot Nothing AndAlso ConditionSearch IsNot Nothing Then
                                                                         ListFaceRegistered.Add(faceRegisteredItem)
                                                                     End If
                                                                 End Sub)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the gender choices from the distinct GenderDisplay values of the last fetch, all
    ''' selected and sorted by name; for example, Male, Female, Male yields Female then Male.
    ''' ListFaceRegisteredFromServer must already be set, otherwise Count throws, because this
    ''' method has no catch.
    ''' </summary>
    Public Sub GetGenderFilterList()
        ListGenderToFilter.Clear()
        If ListFaceRegisteredFromServer.Count > NumberZero Then
            For Each genderDisplay In ListFaceRegisteredFromServer.Select(Function(x) x.GenderDisplay).ToList().Distinct()
                Me.ListGenderToFilter.Add(New ItemFilter With {.Name = genderDisplay, .IsSelected = True})
            Next
            ' Replaces the instance with a sorted copy, which raises PropertyChanged so the view
            ' rebinds to the new list.
            Me.ListGenderToFilter = New ObservableCollection(Of ItemFilter)(Me.ListGenderToFilter.OrderBy(Function(x) x.Name))
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the gender list, keyed on Category; a filter left with nothing selected
    ''' removes every entry in FilterFaceRegistered.
    ''' </summary>
    Public Sub GetCategoryFilterList()
        ListCategoryToFilter.Clear()
        If ListFaceRegisteredFromServer.Count > NumberZero Then
            For Each category In ListFaceRegisteredFromServer.Select(Function(x) x.Category).ToList().Distinct()
                Me.ListCategoryToFilter.Add(New ItemFilter With {.Name = category, .IsSelected = True})
            Next
            Me.ListCategoryToFilter = New ObservableCollection(Of ItemFilter)(Me.ListCategoryToFilter.OrderBy(Function(x) x.Name))
        End If
    End Sub

    ''' <summary>
    ''' Same pattern, keyed on MatchingStatusDisplay.
    ''' </summary>
    Public Sub GetMatchingFilterList()
        ListMatchingToFilter.Clear()
        If ListFaceRegisteredFromServer.Count > NumberZero Then
            For Each matchStatusDisplay In ListFaceRegisteredFromServer.Select(Function(x) x.MatchingStatusDisplay).ToList().Distinct()
                Me.ListMatchingToFilter.Add(New ItemFilter With {.Name = matchStatusDisplay, .IsSelected = True})
            Next
            Me.ListMatchingToFilter = New ObservableCollection(Of ItemFilter)(Me.ListMatchingToFilter.OrderBy(Function(x) x.Name))
        End If
    End Sub

    ''' <summary>
    ''' Same pattern, keyed on DeleteTypeDisplay.
    ''' </summary>
    Public Sub GetDeleteTypeFilterList()
        ListDeleteTypeToFilter.Clear()
        If ListFaceRegisteredFromServer.Count > NumberZero Then
            For Each deleteTypeDisplay In ListFaceRegisteredFromServer.Select(Function(x) x.DeleteTypeDisplay).ToList().Distinct()
                Me.ListDeleteTypeToFilter.Add(New ItemFilter With {.Name = deleteTypeDisplay, .IsSelected = True})
            Next
            Me.ListDeleteTypeToFilter = New ObservableCollection(Of ItemFilter)(Me.ListDeleteTypeToFilter.OrderBy(Function(x) x.Name))
        End If
    End Sub

    ''' <summary>
    ''' Same pattern, keyed on ExpiredDateDisplay, so each distinct display date becomes its own
    ''' choice.
    ''' </summary>
    Public Sub GetValidityPeriodFilterList()
        ListValidityPeriodToFilter.Clear()
        If ListFaceRegisteredFromServer.Count > NumberZero Then
            For Each expiredDateDisplay In ListFaceRegisteredFromServer.Select(Function(x) x.ExpiredDateDisplay).ToList().Distinct()
                Me.ListValidityPeriodToFilter.Add(New ItemFilter With {.Name = expiredDateDisplay, .IsSelected = True})
            Next
            Me.ListValidityPeriodToFilter = New ObservableCollection(Of ItemFilter)(Me.ListValidityPeriodToFilter.OrderBy(Function(x) x.Name))
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds ListFaceRegistered from the last fetch. It applies the age rule first, then the
    ''' gender, category, matching, alarm threshold, validity period, delete type and copy result
    ''' filters in that order. Each list filter keeps only entries whose display value is among the
    ''' selected names, so an unbuilt or fully unselected filter list removes everything. Any
    ''' exception is logged and leaves ListFaceRegistered pointing at the unfiltered list.
    ''' </summary>
    Public Sub FilterFaceRegistered()
        Try
            ' Starts from the unfiltered list; if SearchItem is Nothing, this is the final result.
            ListFaceRegistered = ListFaceRegisteredFromServer
            Dim FaceRegisteredListFilter = New List(Of FaceRegisteredItem)()
            If SearchItem IsNot Nothing Then
                ''Filter By BlankAge 
                If SearchItem.IsFilterByBlankAge Then
                    ' Blank-age mode ignores the age range and keeps only entries with no age.
                    FaceRegisteredListFilter = ListFaceRegistered.Where(Function(x) String.IsNullOrEmpty(x.Age)).ToList()
                Else
                    ' Filter Age from/ TO
                    If SearchItem.AgeFromItem IsNot Nothing AndAlso SearchItem.AgeToItem IsNot Nothing Then
                        ' The four range branches are mutually exclusive. For example, From "30"
                        ' and To "49" keeps ages 30 to 49, and From "100+" with To "-" keeps ages
                        ' of 100 and above. If either selection is Nothing, no branch runs and the
                        ' list stays empty. Ages go through CInt, so a non-numeric age throws and
                        ' the whole filter falls to the catch.
                        If SearchItem.AgeFromItem.Equals("-") AndAlso SearchItem.AgeToItem.Equals("-") Then
                            FaceRegisteredListFilter = ListFaceRegisteredFromServer.ToList()
                        End If
                        If SearchItem.AgeFromItem.Equals("-") AndAlso Not SearchItem.AgeToItem.Equals("-") Then
                            FaceRegisteredListFilter = ListFaceRegistered.Where(Function(x) Not String.IsNullOrEmpty(x.Age) AndAlso CInt(x.Age) <= CInt(SearchItem.AgeToItem)).ToList()
                        End If
                        If Not SearchItem.AgeFromItem.Equals("-") AndAlso SearchItem.AgeToItem.Equals("-") Then
                            FaceRegisteredListFilter = ListFaceRegistered.Where(Function(x) Not String.IsNullOrEmpty(x.Age) AndAlso CInt(x.Age) >= CInt(SearchItem.AgeFromItem.TrimEnd("+"c))).ToList()
                        End If
                        If Not SearchItem.AgeFromItem.Equals("-") AndAlso Not SearchItem.AgeToItem.Equals("-") Then
                            FaceRegisteredListFilter = ListFaceRegistered.Where(Function(x) Not String.IsNullOrEmpty(x.Age) AndAlso CInt(x.Age) >= CInt(SearchItem.AgeFromItem.TrimEnd("+"c)) AndAlso CInt(x.Age) <= CInt(SearchItem.AgeToItem)).ToList()
                        End If
                        ' Checked last, so whenever the To selection is "100+" it overrides the
                        ' branch chosen above.
                        If SearchItem.AgeToItem.Equals("100+") Then
                            FaceRegisteredListFilter = ListFaceRegistered.Where(Function(x) Not String.IsNullOrEmpty(x.Age) AndAlso CInt(x.Age) >= 100).ToList()
                        End If
                    End If

                End If

                ''Filter Gender 
                Dim ListGender = New ObservableCollection(Of ItemFilter)()
                ' Selected names are copied into a plain list before filtering, and an entry whose
                ' GenderDisplay is not among them is removed.
                ListGender = New ObservableCollection(Of ItemFilter)(Me.ListGenderToFilter.Where(Function(x) x.IsSelected))
                Dim GenderList As List(Of String) = ListGender.Select(Function(x) x.Name).ToList()
                FaceRegisteredListFilter = FaceRegisteredListFilter.Where(Function(x) GenderList.Contains(x.GenderDisplay)).ToList()

                ''Filter category
                Dim ListCategory = New ObservableCollection(Of ItemFilter)()
                ListCategory = New ObservableCollection(Of ItemFilter)(Me.ListCategoryToFilter.Where(Function(x) x.IsSelected))
                Dim CategoryList As List(Of String) = ListCategory.Select(Function(x) x.Name).ToList()
                FaceRegisteredListFilter = FaceRegisteredListFilter.Where(Function(x) CategoryList.Contains(x.Category)).ToList()

                ''Filter Matching
                Dim ListMatchingStatus = New ObservableCollection(Of ItemFilter)()
                ListMatchingStatus = New ObservableCollection(Of ItemFilter)(Me.ListMatchingToFilter.Where(Function(x) x.IsSelected))
                Dim MatchingStatusList As List(Of String) = ListMatchingStatus.Select(Function(x) x.Name).ToList()
                FaceRegisteredListFilter = FaceRegisteredListFilter.Where(Function(x) MatchingStatusList.Contains(x.MatchingStatusDisplay)).ToList()

                ''Filter AlarmThreshold 
                If Not String.IsNullOrEmpty(SearchItem.AlarmThreshold) Then
                    ' Keeps entries whose Similarity equals the entered threshold; an empty
                    ' threshold skips this step.
                    FaceRegisteredListFilter = FaceRegisteredListFilter.Where(Function(x) x.Similarity = SearchItem.AlarmThreshold).ToList()
                End If
                ''Filter ValidityPeriod
                Dim ListValidityPeriod = New ObservableCollection(Of ItemFilter)()
                ListValidityPeriod = New ObservableCollection(Of ItemFilter)(Me.ListValidityPeriodToFilter.Where(Function(x) x.IsSelected))
                Dim ValidityPeriodList As List(Of String) = ListValidityPeriod.Select(Function(x) x.Name).ToList()
                FaceRegisteredListFilter = FaceRegisteredListFilter.Where(Function(x) ValidityPeriodList.Contains(x.ExpiredDateDisplay)).ToList()

                ''Filter DeleteType
                Dim ListDeleteType = New ObservableCollection(Of ItemFilter)()
                ListDeleteType = New ObservableCollection(Of ItemFilter)(Me.ListDeleteTypeToFilter.Where(Function(x) x.IsSelected))
                Dim DeleteTypeList As List(Of String) = ListDeleteType.Select(Function(x) x.Name).ToList()
                FaceRegisteredListFilter = FaceRegisteredListFilter.Where(Function(x) DeleteTypeList.Contains(x.DeleteTypeDisplay)).ToList()

                ' Case-insensitive substring match on the per-entry result that CopyData writes
                ' into CopyResult.
                If Not String.IsNullOrEmpty(SearchItem.Result) Then
                    FaceRegisteredListFilter = FaceRegisteredListFilter.Where(Function(x) x.CopyResult.ToLower().Contains(SearchItem.Result.ToLower())).ToList()
                End If
                ' A new instance raises a single PropertyChanged for the whole result; UIHasError
                ' is cleared only when filtering succeeds.
                ListFaceRegistered = New ObservableCollection(Of FaceRegisteredItem)(FaceRegisteredListFilter)
            End If
            Me.UIHasError = False
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Maps one fetched entry to a create request for the target server. Each image gets a new GUID
    ''' as its ImageId, while the thumbnail, representative flag, feature and norm are carried over.
    ''' If mapping fails, SectionFace is set to Nothing but the request is still returned, so
    ''' callers never receive Nothing. SaveMatchingDataAsync then fails on the missing section and
    ''' reports an error item.
    ''' </summary>
    Public Function CreateFaceRegisteredItemRequest(faceRegistered As FaceRegisteredItem) As SetMatchingRequest
        Dim sectionFace As SectionFaceSetRequest = New SectionFaceSetRequest()
        Dim requestItem = New SetMatchingRequest()
        Try
            For Each item As FaceImageIdItem In faceRegistered.ImageIdList
                Dim imageIdList As ImageIDListRequest = New ImageIDListRequest() With {
                    .Image = item.Base64ThumbnailResponse,
                    .ImageRepresentive = item.ImageRepresentive,
                    .Feature = item.Feature,
                    .L2_norm = item.L2_norm,
                    .ImageId = Guid.NewGuid().ToString()
                }
                sectionFace.ImageIDList.Add(imageIdList)
            Next
            sectionFace.MatchingListId = faceRegistered.MatchingListId
            sectionFace.ExpireDate = faceRegistered.ExpiredDate
            sectionFace.DeleteType = faceRegistered.DeleteType
            sectionFace.FirstName = faceRegistered.FirstName
            sectionFace.LastName = faceRegistered.LastName
            sectionFace.Age = faceRegistered.Age
            sectionFace.Gender = faceRegistered.Gender
            sectionFace.MatchingStatus = faceRegistered.MatchingStatus
            sectionFace.Similarity = faceRegistered.Similarity
            sectionFace.Remarks = faceRegistered.Remarks
            sectionFace.Category = faceRegistered.Category
        Catch ex As Exception
            sectionFace = Nothing
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        requestItem.SectionFace = sectionFace
        Return requestItem
    End Function

    ''' <summary>
    ''' Sets the process-wide ServicePointManager protocol to TLS 1.2, which affects every later
    ''' request in the process.
    ''' </summary>
    Private Shared Sub IgnoreSSL()
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' Handle Check server support face
    ''' </summary>
    ''' <returns></returns>
    Public Function CheckServerSupportFace() As Boolean
        ' Asks the shared RequestAPI instance for the camera list. It returns True at the first
        ' camera whose AICapability contains the lowercase Face system-type name. No list, no
        ' match, or any exception gives False.
        Try
            Dim camerainfoRequest = New CameraInfoRequest()
            Dim response = RequestAPI.GetInstance().GetCameraList(camerainfoRequest)

            If response IsNot Nothing AndAlso
            response.ResultBody IsNot Nothing AndAlso
            response.ResultBody.SystemTypeList IsNot Nothing AndAlso
            response.ResultBody.SystemTypeList.Count >= NumberZero Then

                For Each cameraSystem In response.ResultBody.SystemTypeList
                    For Each item In cameraSystem.SrvIdList
                        For Each camerasInfo In item.Cameras
                            If camerasInfo.AICapability IsNot Nothing AndAlso camerasInfo.AICapability.Contains(Constants.SystemType.Face.ToString().ToLower()) Then
                                Return True
                            End If
                        Next
                    Next
                Next
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Property names are passed as literal strings, so renaming a property means updating the
    ''' string in its setter.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Guards against a second Dispose; once set, later calls do nothing.
    ''' </summary>
    Private _Dispose As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _Dispose Then
            If disposing Then
                ' Unsubscribing before disposing stops further items from being routed to this
                ' instance.
                RemoveHandler ConditionSearch.OnHandleSetWatchlistItem, AddressOf SetFaceWatchListItemExport
                ConditionSearch.Dispose()
                ConditionSearch = Nothing
            End If
            _Dispose = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Fetches the source server's watchlist on a thread-pool task through ConditionSearch,
    ''' recreating it if it is Nothing. The result is stored, sorted by FaceName, in
    ''' ListFaceRegisteredFromServer, and the total text in ResultDisplay. After the await it
    ''' restores the Get button and server selectors, and enables Copy only when the result text
    ''' differs from the zero-result template and a target is chosen. It returns the completed inner
    ''' task, or Nothing on cancellation or error.
    ''' </summary>
    Public Async Function GetMatchingFaceByServer(ByVal token As CancellationToken) As System.Threading.Tasks.Task(Of Task)
        Try
            Dim clientToSysnFace As DefaultClientApi = Utilities.GetClientRequest(Me.ServerSourceSelected)
            ' StartNew checks the token only before the work starts; the search itself does not
            ' receive it. If the token is already cancelled, awaiting throws, and the catch logs
            ' the exception and returns Nothing.
            Dim getDataTask As Task = Task.Factory.StartNew(Sub()
                                                                If Me.ConditionSearch Is Nothing Then
                                                                    Me.ConditionSearch = New ConditionSearchViewModel(Constants.PluginWorkspaceType.RecordingSearch, False)
                                                                End If
                                                                Me.ConditionSearch.IsLoadingDataFaceExport = True
                                                                Me.ConditionSearch.ClientToSysnFace = clientToSysnFace
                                                                Me.ConditionSearch.SearchFaceRegistered(clientToSysnFace, True)
                                                                Me.ResultDisplay = Me.ConditionSearch.TotalResult
                                                                Me.ListFaceRegisteredFromServer = New ObservableCollection(Of FaceRegisteredItem)(Me.ConditionSearch.FaceRegisteredList.OrderBy(Function(x) x.FaceName))
                                                            End Sub, token)
            Await getDataTask

            ' Cancellation requested while the search ran is detected here. The displayed list and
            ' result text are cleared, and the UI reset below is skipped.
            If token.IsCancellationRequested Then
                Me.ListFaceRegistered = New ObservableCollection(Of FaceRegisteredItem)()
                Me.ResultDisplay = Nothing
                Return Nothing
            End If
            Me.IsShowProcessGet = True
            Me.ButtonGetContent = My.Resources.Resources.BtnGet
            Me.IsEnabledServerSourceSelector = True
            Me.IsEnabledServerTargetSelector = True
            ' Result text a fetch with zero results would produce, built from 0 and "0/1000".
            ' Matching it, or an empty text, keeps Copy disabled.
            Dim defaultResultDisplay = String.Format(My.Resources.Resources.SyncFacewatchlist_GetResult, NumberZero, String.Format("{0}/1000", NumberZero))
            If String.IsNullOrEmpty(Me.ResultDisplay) OrElse Me.ResultDisplay.Equals(defaultResultDisplay) Then
                Me.IsActiveCopyButton = False
            ElseIf Me.ServerTargetSelected IsNot Nothing AndAlso Me.ServerTargetSelected.AIServer IsNot Nothing Then
                Me.IsActiveCopyButton = True
            End If
            Me.IsSelectAll = False
            Me.UIHasError = False
            Return getDataTask

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends one request to the given server and turns the outcome into a MessageItem whose Code is
    ''' a resource string that CopyData classifies. An entry without a MatchingListId is sent
    ''' straight away. One with an ID is looked up first and, if the ID already exists on the
    ''' target, reported as not copied without sending. A missing client, or an unhandled detail
    ''' code, ends in the unexpected-error item at the end.
    ''' </summary>
    Private Async Function SaveMatchingDataAsync(server As AIServerConnection, itemRequest As SetMatchingRequest) As Task(Of MessageItem)
        Try
            Dim TargetClient As DefaultClientApi = Utilities.GetClientRequest(server)
            If TargetClient IsNot Nothing Then
                Dim responseCreate As SetMatchingResponse = Nothing
                If String.IsNullOrEmpty(itemRequest.SectionFace.MatchingListId) Then
                    responseCreate = Await RequestAPI.SetMatchingListAsync(TargetClient, itemRequest)
                Else
                    If RequestAPI.IsMatchingListIdExistAsync(TargetClient, itemRequest.SectionFace.MatchingListId) Then
                        Return New MessageItem With {.ServerID = server.AIServer.ServerName, .IPAddress = server.AIServer.IPAddress, .Code = My.Resources.Resources.SyncFacewatchlist_ErrorNotCopied, .Message = "-", .MatchingListID = itemRequest.SectionFace.MatchingListId, .CategoryID = itemRequest.SectionFace.Category}
                    End If
                    responseCreate = Await RequestAPI.SetMatchingListAsync(TargetClient, itemRequest)
                End If
                If responseCreate IsNot Nothing AndAlso responseCreate.StatusBody IsNot Nothing Then
                    ' Status is compared as the exact lowercase string "true".
                    If "true".Equals(responseCreate.StatusBody.Status) Then
                        Return New MessageItem With {.ServerID = server.AIServer.ServerName, .IPAddress = server.AIServer.IPAddress, .Code = My.Resources.Resources.ResponseAPIMessageSuccess, .Message = "-", .MatchingListID = itemRequest.SectionFace.MatchingListId, .CategoryID = itemRequest.SectionFace.Category}
                    ElseIf responseCreate.StatusBody.Details IsNot Nothing Then
                        ' Only codes S0011, X0001 and 00002 produce a specific message. The first
                        ' of these found in Details wins, and other details fall through to the
                        ' generic error below.
                        For Each item As ItemDetails In responseCreate.StatusBody.Details
                            Select Case (item.Code)
                                Case "S0011"
                                    Return New MessageItem With {.ServerID = server.AIServer.ServerName, .IPAddress = server.AIServer.IPAddress, .Code = My.Resources.Resources.SyncFacewatchlist_ErrorOver1000, .Message = item.Message}
                                Case "X0001", "00002"
                                    Return New MessageItem With {.ServerID = server.AIServer.ServerName, .IPAddress = server.AIServer.IPAddress, .Code = My.Resources.Resources.ErrorText, .Message = String.Format("{0}{1}{2}", My.Resources.Resources.FaceRegisteredInvalidMessage1, Environment.NewLine, My.Resources.Resources.FaceRegisteredInvalidMessage2)}
                            End Select
                        Next
                    End If
                Else
                    Return New MessageItem With {.ServerID = server.AIServer.ServerName, .IPAddress = server.AIServer.IPAddress, .Code = My.Resources.Resources.ErrorText, .Message = My.Resources.Resources.UnexpectedlyError}
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' The exception text becomes the message while Code stays the generic error text,
            ' which CopyData counts under NotCopiedOver1000Count.
            Return New MessageItem With {.ServerID = server.AIServer.ServerName, .IPAddress = server.AIServer.IPAddress, .Code = My.Resources.Resources.ErrorText, .Message = ex.Message}
        End Try
        Return New MessageItem With {.ServerID = server.AIServer.ServerName, .IPAddress = server.AIServer.IPAddress, .Code = My.Resources.Resources.ErrorText, .Message = My.Resources.Resources.UnexpectedlyError}
    End Function

    ''' <summary>
    ''' Copies every displayed entry marked IsSelectToCopy to the target one at a time, pausing 20
    ''' ms before each. Each entry's outcome code is written to its CopyResult and its selection is
    ''' cleared. itemCount is used only for the progress text and the all-success check, so it has
    ''' to equal the number of selected entries; for example, 10 selected with 9 successes leaves
    ''' IsCopiedSuccessAll False. It always returns Nothing, so results are read from the counters
    ''' and properties.
    ''' </summary>
    Public Async Function CopyData(itemCount As Integer) As Task(Of MessageItem)
        Try
            Me.IsChangeData = True
            Me.CopySuccessCount = 0
            Me.NotCopiedCount = 0
            Me.NotCopiedOver1000Count = 0
            Me.CopyResultString = String.Empty
            Me.IsCopiedSuccessAll = False
            Me.MessageDataResult = New ObservableCollection(Of MessageItem)

            Dim number As Integer = 1
            ' The target is captured once, so changing the selection mid-run does not redirect
            ' later entries.
            Dim ServerAIConnect As AIServerConnection = Me.ServerTargetSelected
            ' A lazy query, evaluated during the loop against the ListFaceRegistered instance
            ' current at this point.
            Dim selectedCopyItems = Me.ListFaceRegistered.Where(Function(x) x.IsSelectToCopy)
            If selectedCopyItems IsNot Nothing Then
                For Each item As FaceRegisteredItem In selectedCopyItems
                    Await Task.Delay(20)
                    Dim requestItem = Me.CreateFaceRegisteredItemRequest(item)
                    If requestItem IsNot Nothing Then
                        ' Task.Run unwraps the async function's task, so the Await yields the
                        ' MessageItem. Once the token is cancelled, the next Task.Run is cancelled
                        ' and the await throws, which ends the loop through the catch below.
                        Dim status = Await Task.Run(Function()
                                                        Return SaveMatchingDataAsync(ServerAIConnect, requestItem)
                                                    End Function, Me.CancelTokenSource.Token)
                        ' Outcomes are classified by comparing Code with resource strings: the
                        ' not-copied text, the success text, and everything else, generic errors
                        ' included, as over-1000.
                        If status.Code.Equals(My.Resources.Resources.SyncFacewatchlist_ErrorNotCopied) Then
                            Me.NotCopiedCount += 1
                        ElseIf status.Code.Equals(My.Resources.Resources.ResponseAPIMessageSuccess) Then
                            Me.CopySuccessCount += 1
                        Else
                            Me.NotCopiedOver1000Count += 1
                        End If
                        item.CopyResult = status.Code
                        item.IsSelectToCopy = False
                    End If
                    ' Progress counts every visited entry; for example, the third of 10 shows
                    ' 3/10.
                    Dim copyResultMsg As String = number.ToString() & "/" & itemCount.ToString()
                    Me.CopyResultString = String.Format(My.Resources.Resources.SyncFacewatchlist_Copying, copyResultMsg)
                    number += 1
                Next
            End If
            Me.IsCopiedSuccessAll = IIf(Me.CopySuccessCount = itemCount, True, False)
            Me.IsSelectAll = False
        Catch ex As Exception
            ' An exception, cancellation included, stops the run and is recorded as one error item
            ' with ServerID "-". The counters keep the values reached so far.
            Me.MessageDataResult.Add(New MessageItem() With {.ServerID = "-", .Code = My.Resources.Resources.ErrorText, .Message = ex.Message})
        End Try
        ' Reached on both the normal and the exception path, marking the run finished.
        Me.IsChangeData = False
        Return Nothing
    End Function
    Public Shared Async Function CheckSeverAIComunicate(ByVal serverItem As AIConnectionSetting, Optional ByVal token As CancellationToken = Nothing) As Task(Of TestServerResult)
        Dim retObj = New TestServerResult()
        Try
            Dim protocol As String = If(serverItem.HttpCheck, "http", "https")
            Dim port As String = If(serverItem.HttpCheck, (If(serverItem.HttpPort, "8090")), (If(serverItem.HttpsPort, "8091")))
            Dim hostText As String = Utilities.GetUrlHost(serverItem.IPAddress)
            retObj.Url = New System.Text.StringBuilder().Append(protocol).Append(":").Append("//").Append(hostText).Append(":").Append(port)
            retObj.Url.Append("/ai/")
            Dim httpRequest As System.Net.HttpWebRequest = CType(WebRequest.Create(retObj.Url.ToString() & "system/info"), System.Net.HttpWebRequest)
            httpRequest.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            httpRequest.KeepAlive = False
            ' These DefaultWebProxy and ServicePointManager assignments are process-wide, so they
            ' also change every later web request in the process.
            WebRequest.DefaultWebProxy = Nothing
            httpRequest.Proxy = WebRequest.DefaultWebProxy
            ServicePointManager.UseNagleAlgorithm = False
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = Limited
            httpRequest.ServicePoint.UseNagleAlgorithm = False
            httpRequest.ServicePoint.Expect100Continue = False
            httpRequest.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            httpRequest.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.BypassCache)
            httpRequest.Method = "GET"
            httpRequest.ContentType = "application/json;charset=UTF-8"
            httpRequest.Timeout = 7000
            ' HttpsCheck is read separately from HttpCheck, which chose the protocol above.
            If serverItem.HttpsCheck Then
                IgnoreSSL()
            End If
            If Not String.IsNullOrEmpty(serverItem.Username) AndAlso
               Not String.IsNullOrEmpty(serverItem.Password) Then
                ' The stored password is decrypted with its salt; with no salt, the credential
                ' uses an empty password.
                Dim _Password As String = If(Not String.IsNullOrEmpty(serverItem.Password) AndAlso Not String.IsNullOrEmpty(serverItem.Salt), Utilities.AES256Decrypt(serverItem.Password, serverItem.Salt), String.Empty)
                httpRequest.Credentials = New NetworkCredential(serverItem.Username, _Password)
            Else
                ' Without both a username and a password, the current user's default credentials
                ' are sent.
                httpRequest.Credentials = CredentialCache.DefaultCredentials
            End If
            Dim responseHttpWebReq = Await httpRequest.GetResponseAsync()
            Using dataStream = responseHttpWebReq.GetResponseStream()
                Using reader As StreamReader = New StreamReader(dataStream)
                    retObj.Result = reader.ReadToEnd()
                End Using
            End Using
            ' The body has already been read in full, so the request and response are released
            ' here.
            httpRequest.Abort()
            responseHttpWebReq.Close()
        Catch ex As WebException
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
            retObj.Result = CStr(2)
        End Try
        Return retObj
    End Function
#End Region

End Class
