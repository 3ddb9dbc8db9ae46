Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' View model of the licence-plate group manager (LPRGroupManageWindow). It holds the groups read
''' from the AI server, keeps adds, renames and removals in LPRGroupItems until SaveLPRGroup sends
''' them, and tells the plate list and the LPR watchlist through LPRGroupsChanged.
''' </summary>
Public Class LPRGroupViewModel
    Implements IDisposable
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Delegate Sub NotifyGetGroups(data As ObservableCollection(Of LPRGroupItem))
    Public Event LPRGroupsChanged As NotifyGetGroups

    ''' <summary>
    ''' The same limit as a watchlist name.
    ''' </summary>
    Const _GroupNameMaxLength As Integer = 64
    ''' <summary>
    ''' Saved groups removed in the window; SaveLPRGroup deletes them on the server.
    ''' </summary>
    Private _DeletedLPRGroupItems As New List(Of LPRGroupItem)
    Private _DisposedValue As Boolean

    Private _LPRGroupItems As New ObservableCollection(Of LPRGroupItem)
    Public Property LPRGroupItems As ObservableCollection(Of LPRGroupItem)
        Get
            Return _LPRGroupItems
        End Get
        Set(value As ObservableCollection(Of LPRGroupItem))
            _LPRGroupItems = value
            OnPropertyChanged()
        End Set
    End Property

    Private _LPRGroupItemSelected As LPRGroupItem
    ''' <summary>
    ''' Selecting a group puts its name in the text box, ready to be renamed or removed.
    ''' </summary>
    Public Property LPRGroupItemSelected As LPRGroupItem
        Get
            Return _LPRGroupItemSelected
        End Get
        Set(value As LPRGroupItem)
            _LPRGroupItemSelected = value
            OnPropertyChanged()
            IsSelectToUpdateRemove = value IsNot Nothing
            If value IsNot Nothing Then
                GroupName = value.LPRGroupName
            End If
        End Set
    End Property

    Private _GroupName As String
    Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(value As String)
            _GroupName = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsChangedData As Boolean
    Public Property IsChangedData As Boolean
        Get
            Return _IsChangedData
        End Get
        Set(value As Boolean)
            _IsChangedData = value
            OnPropertyChanged()
        End Set
    End Property

    Private _IsSelectToUpdateRemove As Boolean
    Public Property IsSelectToUpdateRemove As Boolean
        Get
            Return _IsSelectToUpdateRemove
        End Get
        Set(value As Boolean)
            _IsSelectToUpdateRemove = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Reads the groups from the AI server at once, so the lists built right after construction
    ''' already hold them.
    ''' </summary>
    Public Sub New(isChangedData As Boolean)
        GetLPRGroupsFromServer()
        Me.IsChangedData = isChangedData
    End Sub

    ''' <summary>
    ''' Replaces LPRGroupItems with the server's groups and forgets pending removals. An unreachable
    ''' server leaves the list empty.
    ''' </summary>
    Public Sub GetLPRGroupsFromServer()
        Dim items As New ObservableCollection(Of LPRGroupItem)
        Try
            Dim response As LPRGroupGetResponse = RequestAPI.GetInstance().GetLPRGroupList()
            If response IsNot Nothing AndAlso response.ResultBody IsNot Nothing AndAlso response.ResultBody.LPRGroups IsNot Nothing Then
                For Each group In response.ResultBody.LPRGroups
                    items.Add(New LPRGroupItem With {.LPRGroupID = group.GroupID, .LPRGroupName = group.GroupName})
                Next
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        _DeletedLPRGroupItems.Clear()
        LPRGroupItems = items
    End Sub

    ''' <summary>
    ''' Called as the user types: False once the name has reached the length limit.
    ''' </summary>
    Public Sub ValidationGroupName(groupName As String, ByRef isValid As Boolean)
        isValid = groupName Is Nothing OrElse groupName.Length < _GroupNameMaxLength
    End Sub

    ''' <summary>
    ''' Checks a name typed for a new or renamed group. A blank name is refused with a message, a
    ''' name another group has (ignoring case) is refused too.
    ''' </summary>
    Private Function IsNewGroupNameValid(groupName As String, item As LPRGroupItem) As Boolean
        If String.IsNullOrWhiteSpace(groupName) Then
            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.ValidationGroupNameMessage, My.Resources.ManageGroupTitle, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1)
            Return False
        End If
        Return Not LPRGroupItems.Any(Function(x) x IsNot item AndAlso groupName.Trim().Equals(x.LPRGroupName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Adds a group with the typed name to the list; it is sent to the server by SaveLPRGroup.
    ''' </summary>
    Public Function AddOrCopyLPRGroup(groupName As String) As Boolean
        If Not IsNewGroupNameValid(groupName, Nothing) Then
            Return False
        End If
        LPRGroupItems.Add(New LPRGroupItem With {.LPRGroupName = groupName.Trim(), .ModifiedTextType = Constants.ModifiedType.AddNew})
        LPRGroupItemSelected = Nothing
        GroupName = String.Empty
        IsChangedData = True
        Return True
    End Function

    ''' <summary>
    ''' Renames the selected group. LPRGroupItem marks a renamed saved group as Edit.
    ''' </summary>
    Public Function UpdateLPRGroup(groupName As String) As Boolean
        If LPRGroupItemSelected Is Nothing OrElse Not IsNewGroupNameValid(groupName, LPRGroupItemSelected) Then
            Return False
        End If
        LPRGroupItemSelected.LPRGroupName = groupName.Trim()
        LPRGroupItemSelected = Nothing
        GroupName = String.Empty
        IsChangedData = True
        Return True
    End Function

    ''' <summary>
    ''' Takes the selected group off the list. A group the server already has is deleted there by
    ''' SaveLPRGroup.
    ''' </summary>
    Public Sub RemoveLPRGroup()
        If LPRGroupItemSelected Is Nothing Then
            Return
        End If
        If Not String.IsNullOrEmpty(LPRGroupItemSelected.LPRGroupID) Then
            _DeletedLPRGroupItems.Add(LPRGroupItemSelected)
        End If
        LPRGroupItems.Remove(LPRGroupItemSelected)
        LPRGroupItemSelected = Nothing
        GroupName = String.Empty
        IsChangedData = True
    End Sub

    ''' <summary>
    ''' Sends the pending changes: removals first, then new groups (POST) and renamed ones (PUT).
    ''' Each change that the server accepts is cleared; if any failed, IsChangedData stays True and
    ''' the failure message is shown. The listeners are told in either case.
    ''' </summary>
    Public Function SaveLPRGroup() As Boolean
        Dim isSuccess As Boolean = True
        For Each item In _DeletedLPRGroupItems.ToList()
            If RequestAPI.GetInstance().DeleteLPRGroup(item.LPRGroupID) IsNot Nothing Then
                _DeletedLPRGroupItems.Remove(item)
            Else
                isSuccess = False
            End If
        Next
        For Each item In LPRGroupItems
            If String.IsNullOrEmpty(item.LPRGroupID) OrElse item.ModifiedTextType = Constants.ModifiedType.Edit Then
                Dim response As LPRGroupSetResponse = RequestAPI.GetInstance().SetLPRGroup(New LPRGroupSetRequest With {.GroupName = item.LPRGroupName}, item.LPRGroupID)
                If response IsNot Nothing AndAlso response.StatusBody IsNot Nothing AndAlso "true".Equals(response.StatusBody.Status) Then
                    If String.IsNullOrEmpty(item.LPRGroupID) Then
                        item.LPRGroupID = response.ResultBody.GroupID
                    End If
                    item.ModifiedTextType = Constants.ModifiedType.None
                Else
                    isSuccess = False
                End If
            End If
        Next
        IsChangedData = Not isSuccess
        Utilities.ShowMessageBox(New MessageBoxUI(IIf(isSuccess, My.Resources.DisplayTextSaveSuccess, My.Resources.DisplayTextSaveFailure), My.Resources.ManageGroupTitle, Constants.MessageLayoutType.OKLayout, Nothing, Not isSuccess), False, True, 1)
        NotifyGroupChanged()
        Return isSuccess
    End Function

    ''' <summary>
    ''' Drops the unsaved changes by reading the groups from the server again.
    ''' </summary>
    Public Sub CancelChanges()
        LPRGroupItemSelected = Nothing
        GroupName = String.Empty
        GetLPRGroupsFromServer()
    End Sub

    Public Sub NotifyGroupChanged()
        RaiseEvent LPRGroupsChanged(LPRGroupItems)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                _DeletedLPRGroupItems.Clear()
                If LPRGroupItems IsNot Nothing Then
                    For Each item In LPRGroupItems
                        item.Dispose()
                    Next
                End If
                _LPRGroupItemSelected = Nothing
            End If
        End If
        _DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
