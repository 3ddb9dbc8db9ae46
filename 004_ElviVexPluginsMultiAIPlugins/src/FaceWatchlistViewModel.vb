' Backs a face watchlist screen by wrapping a ConditionSearchViewModel and turning its events into
' two button-enable flags that the view binds to through PropertyChanged. The search model raises
' one event while a search runs, which disables both buttons, and another afterwards, which
' re-enables registration and enables change only when exactly one registered face is selected.
' OpenInformationFaceWatchlist opens a registration dialog for either a new entry or the selected
' one. The dialog's callbacks then update the shared search model's list and categories. Dispose
' unhooks the search model's events before disposing it.
Imports System.ComponentModel

Public Class FaceWatchlistViewModel
    Implements INotifyPropertyChanged, IDisposable
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Each setter passes its property name as a string literal, so renaming a property means
    ''' changing that literal too, or bindings stop updating.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region "Properties"
    Private _ConditionSearchModel As ConditionSearchViewModel
    Public Property ConditionSearchModel() As ConditionSearchViewModel
        Get
            Return _ConditionSearchModel
        End Get
        Set(ByVal value As ConditionSearchViewModel)
            _ConditionSearchModel = value
            Call OnPropertyChanged("ConditionSearchModel")
        End Set
    End Property

    Private _IsEnableChangeButton As Boolean
    Public Property IsEnableChangeButton As Boolean
        Get
            Return (_IsEnableChangeButton)
        End Get
        Set(ByVal value As Boolean)
            _IsEnableChangeButton = value
            Call OnPropertyChanged("IsEnableChangeButton")
        End Set
    End Property

    ''' <summary>
    ''' Registration starts enabled and change starts disabled, because nothing is selected before
    ''' the first status event.
    ''' </summary>
    Private _IsEnableNewRegistrationButton As Boolean = True
    Public Property IsEnableNewRegistrationButton As Boolean
        Get
            Return (_IsEnableNewRegistrationButton)
        End Get
        Set(ByVal value As Boolean)
            _IsEnableNewRegistrationButton = value
            Call OnPropertyChanged("IsEnableNewRegistrationButton")
        End Set
    End Property
#End Region
    Public Sub New()
        ' Handlers are attached here and detached in Dispose with the same method references; both
        ' places must change together.
        _ConditionSearchModel = New ConditionSearchViewModel(Constants.PluginWorkspaceType.RecordingSearch, False)
        AddHandler _ConditionSearchModel.OnHandleDisableButton, AddressOf UpdateStatusButtonWhenSearching
        AddHandler _ConditionSearchModel.OnHandleUpdateStatusButton, AddressOf UpdateStatusButton
    End Sub

    ''' <summary>
    ''' Example: three faces with one selected gives Count 1, so change is enabled; with two or zero
    ''' selected it is disabled. Registration is always re-enabled here.
    ''' </summary>
    Private Sub UpdateStatusButton()
        IsEnableNewRegistrationButton = True
        If ConditionSearchModel IsNot Nothing AndAlso ConditionSearchModel.FaceRegisteredList IsNot Nothing Then
            Dim faceRegisteredSelected = ConditionSearchModel.FaceRegisteredList.Where(Function(x) x.IsSelected = True)
            If faceRegisteredSelected IsNot Nothing _
                AndAlso faceRegisteredSelected.Count = 1 Then
                IsEnableChangeButton = True
            Else
                IsEnableChangeButton = False
            End If
        Else
            IsEnableChangeButton = False
        End If
    End Sub

    ''' <summary>
    ''' Runs while a search is in progress, so neither dialog can be opened against a list that is
    ''' still changing.
    ''' </summary>
    Private Sub UpdateStatusButtonWhenSearching()
        IsEnableChangeButton = False
        IsEnableNewRegistrationButton = False
    End Sub

#Region "Open information dlg"
    ''' <summary>
    ''' Any exception from building or showing the dialog is logged with this method's name and
    ''' swallowed, so callers get no error.
    ''' </summary>
    Public Sub OpenInformationFaceWatchlist(ByVal isAddNewItem As Boolean)
        Try
            Dim informationWindow As InformationRegistrationWindow = Nothing
            Dim categoryList As New List(Of String)
            If ConditionSearchModel IsNot Nothing Then
                ' ToList gives the dialog its own list copy; new categories reach the search model
                ' only through HandleUpdateCategoryList.
                categoryList = ConditionSearchModel.CategoryList.ToList
            End If
            If isAddNewItem = False Then
                ' Edit mode passes Nothing here when zero or several items are selected, because
                ' GetFaceMatchingSelected requires exactly one.
                Dim faceRegisteredInfo = GetFaceMatchingSelected()
                informationWindow = New InformationRegistrationWindow(Nothing, faceRegisteredInfo, categoryList, _ConditionSearchModel)
                AddHandler informationWindow.OnHandleUpdateFaceRegisteredItem, AddressOf HandleUpdateFaceRegisterItem
                ' Only edit mode can delete, so only it subscribes the delete callback.
                AddHandler informationWindow.OnHandleDeleteFaceRegisteredItem, AddressOf HandleDeleteFaceRegisteredItem
            Else
                informationWindow = New InformationRegistrationWindow(Nothing, categoryList, _ConditionSearchModel)
                AddHandler informationWindow.OnHandleUpdateFaceRegisteredItem, AddressOf HandleUpdateFaceRegisterItem
            End If
            If informationWindow IsNot Nothing Then
                ' Both modes can add categories, so this subscription is shared.
                AddHandler informationWindow.OnHandleUpdateCategoryList, AddressOf HandleUpdateCategoryList
                Utilities.OpenSubWindowDialog(informationWindow)
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub HandleDeleteFaceRegisteredItem()
        If ConditionSearchModel IsNot Nothing _
            AndAlso ConditionSearchModel.FaceRegisteredList IsNot Nothing Then
            ' Removes the first selected item, then refreshes the search model's display text so
            ' it matches the shortened list.
            Dim deletedItem = ConditionSearchModel.FaceRegisteredList.FirstOrDefault(Function(x) x.IsSelected = True)
            ConditionSearchModel.FaceRegisteredList.Remove(deletedItem)
            ConditionSearchModel.UpdateDisplayText()
        End If
    End Sub

    Private Sub HandleUpdateCategoryList(ByVal newCategory As String)
        If ConditionSearchModel IsNot Nothing Then
            ConditionSearchModel.InsertNewCategory(newCategory)
        End If
    End Sub

    Private Sub HandleUpdateFaceRegisterItem(ByVal matchingListId As String)
        If ConditionSearchModel IsNot Nothing Then
            ' The search model reloads the saved entry by its matching-list id after the dialog
            ' reports an update.
            ConditionSearchModel.GetFaceRegisteredByMatchingId(matchingListId)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Example: if two items are selected, Count is 2, so the function returns Nothing rather than
    ''' choosing one of them.
    ''' </summary>
    Public Function GetFaceMatchingSelected() As FaceRegisteredItem
        If ConditionSearchModel IsNot Nothing _
            AndAlso ConditionSearchModel.FaceRegisteredList IsNot Nothing Then
            Dim faceRegisteredSelected = ConditionSearchModel.FaceRegisteredList.Where(Function(x) x.IsSelected = True)
            If faceRegisteredSelected IsNot Nothing _
                AndAlso faceRegisteredSelected.Count = 1 Then
                Return ConditionSearchModel.FaceRegisteredList.FirstOrDefault(Function(x) x.IsSelected = True)
            End If
        End If
        Return Nothing
    End Function

#Region "IDisposable Support"
    Private _DisposedValue As Boolean
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                ' The handlers are removed before disposal so the disposed search model can no
                ' longer call back into this instance. Setting the property to Nothing also raises
                ' PropertyChanged for bound views.
                If _ConditionSearchModel IsNot Nothing Then
                    RemoveHandler _ConditionSearchModel.OnHandleDisableButton, AddressOf UpdateStatusButtonWhenSearching
                    RemoveHandler _ConditionSearchModel.OnHandleUpdateStatusButton, AddressOf UpdateStatusButton
                    ConditionSearchModel.Dispose()
                    ConditionSearchModel = Nothing
                End If
            End If
        End If
        _DisposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
