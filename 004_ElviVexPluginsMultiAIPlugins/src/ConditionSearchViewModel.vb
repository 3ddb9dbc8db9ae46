Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' Search of the registered faces (the face matching list of an AI server) by first name, last
''' name, age and category, shown by ConditionSearchControl in the recording face search, the event
''' monitor's face-alarm filter, the face watchlist, face registration and the face-watchlist copy.
''' Results come from matchinglist/list, are kept whole and are shown a page at a time.
''' </summary>
Public Class ConditionSearchViewModel
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>A face was chosen; while IsLoadingDataFaceExport, raised for every loaded face.</summary>
    Public Event OnHandleSetWatchlistItem(faceRegisteredItem As FaceRegisteredItem)
    Public Event OnHandleSetFaceSimilarity(similarity As String)
    ''' <summary>A search started: the owner locks its buttons.</summary>
    Public Event OnHandleDisableButton()
    ''' <summary>A search ended or the selection changed: the owner sets its buttons again.</summary>
    Public Event OnHandleUpdateStatusButton()

    Private Const PageSize As Integer = 20
    Private Const DefaultSimilarity As String = "50"

    ''' <summary>Its token is passed by InformationRegistrationWindow to SearchActionAsync.</summary>
    Public _CancelTokenSource As CancellationTokenSource = New CancellationTokenSource()
    Private _SearchResults As New List(Of SectionFaceGetResponseItem)
    Private _DisposedValue As Boolean

    Public Sub New(pluginWorkspaceType As Constants.PluginWorkspaceType, isShowSimilarity As Boolean)
        Me.PluginWorkspaceType = pluginWorkspaceType
        Me.IsShowSimilarity = isShowSimilarity
        Me.FaceRegisteredList = New ObservableCollection(Of FaceRegisteredItem)()
        Me.CategoryList = New ObservableCollection(Of String)()
    End Sub

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region "Properties"
    Public Property PluginWorkspaceType As Constants.PluginWorkspaceType

    Private _FirstName As String = String.Empty
    Public Property FirstName As String
        Get
            Return _FirstName
        End Get
        Set(value As String)
            _FirstName = value
            OnPropertyChanged("FirstName")
        End Set
    End Property

    Private _LastName As String = String.Empty
    Public Property LastName As String
        Get
            Return _LastName
        End Get
        Set(value As String)
            _LastName = value
            OnPropertyChanged("LastName")
        End Set
    End Property

    Private _Age As String = String.Empty
    Public Property Age As String
        Get
            Return _Age
        End Get
        Set(value As String)
            _Age = value
            OnPropertyChanged("Age")
        End Set
    End Property

    Private _CategorySelected As String
    Public Property CategorySelected As String
        Get
            Return _CategorySelected
        End Get
        Set(value As String)
            _CategorySelected = value
            OnPropertyChanged("CategorySelected")
        End Set
    End Property

    Private _CategoryList As ObservableCollection(Of String)
    Public Property CategoryList As ObservableCollection(Of String)
        Get
            Return _CategoryList
        End Get
        Set(value As ObservableCollection(Of String))
            _CategoryList = value
            OnPropertyChanged("CategoryList")
        End Set
    End Property

    Private _FaceRegisteredList As ObservableCollection(Of FaceRegisteredItem)
    Public Property FaceRegisteredList As ObservableCollection(Of FaceRegisteredItem)
        Get
            Return _FaceRegisteredList
        End Get
        Set(value As ObservableCollection(Of FaceRegisteredItem))
            _FaceRegisteredList = value
            OnPropertyChanged("FaceRegisteredList")
        End Set
    End Property

    Private _Similarity As String = DefaultSimilarity
    Public Property Similarity As String
        Get
            Return _Similarity
        End Get
        Set(value As String)
            _Similarity = value
            OnPropertyChanged("Similarity")
            RaiseEvent OnHandleSetFaceSimilarity(value)
        End Set
    End Property

    Private _IsShowSimilarity As Boolean
    Public Property IsShowSimilarity As Boolean
        Get
            Return _IsShowSimilarity
        End Get
        Set(value As Boolean)
            _IsShowSimilarity = value
            OnPropertyChanged("IsShowSimilarity")
        End Set
    End Property

    Private _IsShowFaceRegisteredResult As Boolean
    Public Property IsShowFaceRegisteredResult As Boolean
        Get
            Return _IsShowFaceRegisteredResult
        End Get
        Set(value As Boolean)
            _IsShowFaceRegisteredResult = value
            OnPropertyChanged("IsShowFaceRegisteredResult")
        End Set
    End Property

    Private _HasFaceSelected As Boolean
    Public Property HasFaceSelected As Boolean
        Get
            Return _HasFaceSelected
        End Get
        Set(value As Boolean)
            _HasFaceSelected = value
            OnPropertyChanged("HasFaceSelected")
        End Set
    End Property

    Private _IsSelectFaceRegisted As Boolean
    Public Property IsSelectFaceRegisted As Boolean
        Get
            Return _IsSelectFaceRegisted
        End Get
        Set(value As Boolean)
            _IsSelectFaceRegisted = value
            OnPropertyChanged("IsSelectFaceRegisted")
        End Set
    End Property

    Private _IsSearching As Boolean
    Public Property IsSearching As Boolean
        Get
            Return _IsSearching
        End Get
        Set(value As Boolean)
            _IsSearching = value
            OnPropertyChanged("IsSearching")
        End Set
    End Property

    Private _TotalResult As String = String.Empty
    Public Property TotalResult As String
        Get
            Return _TotalResult
        End Get
        Set(value As String)
            _TotalResult = value
            OnPropertyChanged("TotalResult")
        End Set
    End Property

    Private _ClearSearchMargin As Thickness
    Public Property ClearSearchMargin As Thickness
        Get
            Return _ClearSearchMargin
        End Get
        Set(value As Thickness)
            _ClearSearchMargin = value
            OnPropertyChanged("ClearSearchMargin")
        End Set
    End Property

    ''' <summary>Loads every result at once and hands each face to OnHandleSetWatchlistItem (face-watchlist copy).</summary>
    Public Property IsLoadingDataFaceExport As Boolean
    ''' <summary>Client of the server to read from; Nothing reads from the current AI server.</summary>
    Public Property ClientToSysnFace As DefaultClientApi
#End Region

#Region "Search"
    ''' <summary>
    ''' The matchinglist/list request of the current conditions: first and last name contained,
    ''' age and category equal; no condition lists every registered face.
    ''' </summary>
    Public Function CreateFaceRegisteredRequest() As GetMatchingRequest
        Dim request As New GetMatchingRequest()
        request.SrvId = AppConstant.AIServerID
        request.SectionFace = New SectionFaceGetRequest()
        request.SectionFace.SearchType = "list"
        request.SectionFace.Cond = New List(Of SectionFaceItemGetRequest)()
        If Not String.IsNullOrWhiteSpace(Me.FirstName) Then
            request.SectionFace.Cond.Add(New SectionFaceItemGetRequest() With {.ColumnSearch = "first_name", .Comp = "contain", .OptionSearch = "and", .Value = Me.FirstName.Trim()})
        End If
        If Not String.IsNullOrWhiteSpace(Me.LastName) Then
            request.SectionFace.Cond.Add(New SectionFaceItemGetRequest() With {.ColumnSearch = "last_name", .Comp = "contain", .OptionSearch = "and", .Value = Me.LastName.Trim()})
        End If
        If Not String.IsNullOrWhiteSpace(Me.Age) Then
            request.SectionFace.Cond.Add(New SectionFaceItemGetRequest() With {.ColumnSearch = "age", .Comp = "equal", .OptionSearch = "and", .Value = Me.Age.Trim()})
        End If
        If Not String.IsNullOrEmpty(Me.CategorySelected) Then
            request.SectionFace.Cond.Add(New SectionFaceItemGetRequest() With {.ColumnSearch = "category", .Comp = "equal", .OptionSearch = "and", .Value = Me.CategorySelected})
        End If
        Return request
    End Function

    Private Function ReadFaceRegistered(request As GetMatchingRequest, client As DefaultClientApi) As SectionFaceGetResponse
        If client Is Nothing Then
            Return ResponseWrapper.GetFaceRegisteredFromServer(request)
        End If
        Return ResponseWrapper.GetFaceRegisteredFromServer(request, client)
    End Function

    Public Sub SearchFaceRegistered(Optional isWindowStartup As Boolean = False)
        SearchFaceRegistered(Me.ClientToSysnFace, isWindowStartup)
    End Sub

    ''' <summary>
    ''' Reads the faces matching the conditions and shows the first page (all of them while
    ''' IsLoadingDataFaceExport). A failed read on a user's search (not at window start-up) tells
    ''' the user the server could not be reached.
    ''' </summary>
    Public Sub SearchFaceRegistered(client As DefaultClientApi, isWindowStartup As Boolean)
        Try
            RaiseEvent OnHandleDisableButton()
            IsSearching = True
            Dim response As SectionFaceGetResponse = ReadFaceRegistered(CreateFaceRegisteredRequest(), client)
            _SearchResults = New List(Of SectionFaceGetResponseItem)()
            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) AndAlso response.ResultBody IsNot Nothing AndAlso response.ResultBody.MatchingList IsNot Nothing Then
                _SearchResults = response.ResultBody.MatchingList
            ElseIf Not isWindowStartup Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ConnectToServerErrorMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1D)
            End If
            FaceRegisteredList = New ObservableCollection(Of FaceRegisteredItem)()
            LoadMoreFaceRegistered()
            IsShowFaceRegisteredResult = True
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            IsSearching = False
            RaiseEvent OnHandleUpdateStatusButton()
        End Try
    End Sub

    Public Async Function SearchActionAsync(token As CancellationToken, isWindowStartup As Boolean) As Task
        Await Task.Run(Sub() SearchFaceRegistered(isWindowStartup), token)
    End Function

    ''' <summary>Adds the next page of the kept results (all of them while IsLoadingDataFaceExport).</summary>
    Public Sub LoadMoreFaceRegistered()
        If FaceRegisteredList Is Nothing OrElse _SearchResults Is Nothing Then
            Return
        End If
        Dim token As CancellationToken = _CancelTokenSource.Token
        Dim count As Integer = If(IsLoadingDataFaceExport, _SearchResults.Count, PageSize)
        For Each responseItem As SectionFaceGetResponseItem In _SearchResults.Skip(FaceRegisteredList.Count).Take(count).ToList()
            If token.IsCancellationRequested Then
                Exit For
            End If
            Dim item As FaceRegisteredItem = CreateFaceRegisteredItem(responseItem, ClientToSysnFace)
            FaceRegisteredList.Add(item)
            If IsLoadingDataFaceExport Then
                RaiseEvent OnHandleSetWatchlistItem(item)
            End If
        Next
        UpdateDisplayText()
    End Sub

    ''' <summary>One registered face from the server, with the thumbnail of each of its images.</summary>
    Public Function CreateFaceRegisteredItem(responseItem As SectionFaceGetResponseItem, client As DefaultClientApi) As FaceRegisteredItem
        Dim item As New FaceRegisteredItem() With {
            .MatchingListId = responseItem.matching_list_id,
            .FirstName = responseItem.FirstName,
            .LastName = responseItem.LastName,
            .FaceName = String.Format("{0} {1}", responseItem.FirstName, responseItem.LastName).Trim(),
            .Age = responseItem.Age,
            .Gender = responseItem.Gender,
            .Category = responseItem.Category,
            .Remarks = responseItem.Remarks,
            .Similarity = responseItem.Similarity,
            .ExpiredDate = responseItem.ExpireDate,
            .DeleteType = responseItem.DeleteType,
            .MatchingStatus = responseItem.MatchingStatus,
            .Sequential = responseItem.Sequential,
            .PluginScreenType = Me.PluginWorkspaceType
        }
        item.EnableMatching = "enable".Equals(responseItem.MatchingStatus)
        If responseItem.ImageIDList IsNot Nothing Then
            For Each image As ImageIDListResponse In responseItem.ImageIDList
                Dim imageItem As New FaceImageIdItem() With {
                    .ImageId = image.ImageID,
                    .ImageRepresentive = image.ImageRepresentive,
                    .ThumbnailKey = image.ThumbnailKey,
                    .FaceCoordinateX = image.FaceCoordinateX,
                    .FaceCoordinateY = image.FaceCoordinateY,
                    .FaceWidth = image.FaceWidth,
                    .FaceHeight = image.FaceHeight,
                    .Feature = image.Feature,
                    .L2_norm = image.L2_norm,
                    .Base64ThumbnailResponse = ResponseWrapper.GetThumbnailImageToBase64(image.ThumbnailKey, client)
                }
                item.ImageIdList.Add(imageItem)
            Next
            ' The representative image ("yes") is the face shown; else the first one.
            Dim shown As FaceImageIdItem = item.ImageIdList.FirstOrDefault(Function(x) "yes".Equals(x.ImageRepresentive))
            If shown Is Nothing Then
                shown = item.ImageIdList.FirstOrDefault()
            End If
            If shown IsNot Nothing AndAlso Not String.IsNullOrEmpty(shown.Base64ThumbnailResponse) Then
                item.Base64FaceImage = shown.Base64ThumbnailResponse
                item.FaceImage = BaseViewModel.Base64ToImage(shown.Base64ThumbnailResponse)
            End If
        End If
        Return item
    End Function

    Public Sub UpdateDisplayText()
        Dim shownCount As Integer = If(FaceRegisteredList Is Nothing, 0, FaceRegisteredList.Count)
        Dim totalCount As Integer = Math.Max(shownCount, If(_SearchResults Is Nothing, 0, _SearchResults.Count))
        TotalResult = String.Format("{0} {1} {2} {3}", shownCount, My.Resources.OfResult, totalCount, My.Resources.Results)
    End Sub

    ''' <summary>Shows or hides the result list and the similarity part before a search.</summary>
    Public Sub FaceRegisteredSearchResult(isShowResult As Boolean, isShowSimilarity As Boolean)
        IsShowFaceRegisteredResult = isShowResult
        IsShowSimilarity = isShowSimilarity
    End Sub

    ''' <summary>The categories of all registered faces, plus those added since.</summary>
    Public Sub RefreshFaceCategoryList()
        Try
            Dim request As New GetMatchingRequest() With {.SrvId = AppConstant.AIServerID, .SectionFace = New SectionFaceGetRequest() With {.SearchType = "list", .Cond = New List(Of SectionFaceItemGetRequest)()}}
            Dim response As SectionFaceGetResponse = ReadFaceRegistered(request, ClientToSysnFace)
            If response IsNot Nothing AndAlso response.ResultBody IsNot Nothing AndAlso response.ResultBody.MatchingList IsNot Nothing Then
                For Each category As String In response.ResultBody.MatchingList.Select(Function(x) x.Category).Where(Function(x) Not String.IsNullOrEmpty(x)).Distinct()
                    InsertNewCategory(category)
                Next
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Public Sub InsertNewCategory(newCategory As String)
        If Not String.IsNullOrEmpty(newCategory) AndAlso CategoryList IsNot Nothing AndAlso Not CategoryList.Contains(newCategory) Then
            CategoryList.Add(newCategory)
        End If
    End Sub

    ''' <summary>Reads one face again after it was saved: the shown entry is replaced, or a new one added first.</summary>
    Public Sub GetFaceRegisteredByMatchingId(matchingListId As String)
        Try
            Dim request As New GetMatchingRequest() With {.SrvId = AppConstant.AIServerID, .SectionFace = New SectionFaceGetRequest() With {.SearchType = "list", .Cond = New List(Of SectionFaceItemGetRequest)()}}
            request.SectionFace.Cond.Add(New SectionFaceItemGetRequest() With {.ColumnSearch = "matching_list_id", .Comp = "equal", .OptionSearch = "and", .Value = matchingListId})
            Dim response As SectionFaceGetResponse = ReadFaceRegistered(request, ClientToSysnFace)
            If response Is Nothing OrElse response.ResultBody Is Nothing OrElse response.ResultBody.MatchingList Is Nothing OrElse response.ResultBody.MatchingList.Count = 0 Then
                Return
            End If
            Dim newItem As FaceRegisteredItem = CreateFaceRegisteredItem(response.ResultBody.MatchingList(0), ClientToSysnFace)
            Dim oldItem As FaceRegisteredItem = FaceRegisteredList.FirstOrDefault(Function(x) matchingListId.Equals(x.MatchingListId))
            If oldItem IsNot Nothing Then
                newItem.IsSelected = oldItem.IsSelected
                FaceRegisteredList(FaceRegisteredList.IndexOf(oldItem)) = newItem
            Else
                FaceRegisteredList.Insert(0, newItem)
                _SearchResults.Insert(0, response.ResultBody.MatchingList(0))
            End If
            UpdateDisplayText()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
#End Region

#Region "Selection and changes"
    ''' <summary>Selects the face only (context menu).</summary>
    Public Sub SelectFaceRegistered(target As FaceRegisteredItem)
        For Each item As FaceRegisteredItem In FaceRegisteredList
            item.IsSelected = item Is target
        Next
        IsSelectFaceRegisted = True
        RaiseEvent OnHandleUpdateStatusButton()
    End Sub

    ''' <summary>Selects the face and makes it the searched face.</summary>
    Public Sub SelectFaceRegisteredByTarget(target As FaceRegisteredItem)
        SelectFaceRegistered(target)
        HasFaceSelected = True
        RaiseEvent OnHandleSetWatchlistItem(target)
    End Sub

    Private Function SelectedFace() As FaceRegisteredItem
        If FaceRegisteredList Is Nothing Then
            Return Nothing
        End If
        Return FaceRegisteredList.FirstOrDefault(Function(x) x.IsSelected)
    End Function

    ''' <summary>Turns matching on or off for the selected face on the server.</summary>
    Public Sub MatchingStatusChanged(isEnable As Boolean)
        Dim item As FaceRegisteredItem = SelectedFace()
        If item Is Nothing Then
            Return
        End If
        Try
            Dim oldStatus As String = item.MatchingStatus
            item.MatchingStatus = If(isEnable, "enable", "disable")
            Dim request As New SetMatchingRequest() With {.SectionFace = ResponseWrapper.CreateParameterSearchFaceRegisteredRequest(item)}
            Dim response As SetMatchingResponse = RequestAPI.GetInstance().UpdateMatchingList(request, item.MatchingListId)
            If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) Then
                item.EnableMatching = isEnable
            Else
                item.MatchingStatus = oldStatus
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>Deletes the selected face on the server and from the list.</summary>
    Public Sub DeleteFaceRegistered()
        Dim item As FaceRegisteredItem = SelectedFace()
        If item Is Nothing Then
            Return
        End If
        Try
            Dim response As DeleteMatchingResponse = RequestAPI.GetInstance().DeleteMatchingList(Constants.SystemType.Face.ToString().ToLower(), item.MatchingListId)
            If response IsNot Nothing Then
                _SearchResults.RemoveAll(Function(x) item.MatchingListId.Equals(x.matching_list_id))
                FaceRegisteredList.Remove(item)
                HasFaceSelected = False
                IsSelectFaceRegisted = False
                UpdateDisplayText()
                RaiseEvent OnHandleUpdateStatusButton()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Public Sub ClearConditionSearch()
        FirstName = String.Empty
        LastName = String.Empty
        Age = String.Empty
        CategorySelected = Nothing
        If IsShowSimilarity Then
            Similarity = DefaultSimilarity
        End If
    End Sub

    ''' <summary>Stops the loading of faces and drops the kept results.</summary>
    Public Sub ClearFaceRegistrationData()
        _CancelTokenSource.Cancel()
        _CancelTokenSource = New CancellationTokenSource()
        _SearchResults = New List(Of SectionFaceGetResponseItem)()
        HasFaceSelected = False
        IsSelectFaceRegisted = False
        TotalResult = String.Empty
    End Sub
#End Region

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                _CancelTokenSource.Cancel()
                If FaceRegisteredList IsNot Nothing Then
                    For Each item As FaceRegisteredItem In FaceRegisteredList
                        item.Dispose()
                    Next
                    FaceRegisteredList.Clear()
                End If
                _SearchResults = Nothing
            End If
            _DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
