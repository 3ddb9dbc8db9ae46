' Prepares the data for sharing one detection or thumbnail with mobile users. The constructor
' fills an outgoing request with camera ID, event time and image key from whichever source item is
' given. It also builds the selectable user list when a stored user result with a body and user
' list is present. PushAlarmUser then requires at least one checked user, copies the alert name,
' category and checked IDs into the request, and shows a success or failure message based on the
' stored result's status. UserMobile is the bindable row for one user and carries its checkbox
' state.
Imports System.ComponentModel
Imports System.Windows.Media
Imports ElviVex.Media.Components

Public Class ShareMobileViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _AdminSetup As AdminSetupViewModel
    Private _UserResult As UserResultResponse
    Private _AlarmUser As AlarmUserRequest 'AlarmUser là đối tượng đẩy lên Mobile
    Private _ListUser As List(Of UserMobile)
    Public Property ListUser As List(Of UserMobile)
        Get
            Return _ListUser
        End Get
        Set(value As List(Of UserMobile))
            _ListUser = value
            OnPropertyChanged("ListUser")
        End Set
    End Property

    Private _ImgSource As ImageSource
    Public Property ImgSource As ImageSource
        Get
            Return _ImgSource
        End Get
        Set(value As ImageSource)
            _ImgSource = value
            OnPropertyChanged("ImgSource")
        End Set
    End Property

    Private _AlertName As String
    Public Property AlertName As String
        Get
            Return _AlertName
        End Get
        Set(value As String)
            _AlertName = value
            OnPropertyChanged("AlertName")
        End Set
    End Property

    ''' <summary>
    ''' Both arguments are optional. Fields are assigned directly, so no PropertyChanged fires for
    ''' ImgSource or ListUser during construction.
    ''' </summary>
    Public Sub New(Optional ByVal alarmItem As AlarmItemViewModel = Nothing,
                   Optional ByVal baseThumbnailItem As BaseThumbnail = Nothing)
        _AdminSetup = New AdminSetupViewModel

        ' The list is built only when the result, its body and its user list are all present, and
        ' each entry starts unchecked. Otherwise _ListUser stays Nothing.
        If _UserResult IsNot Nothing AndAlso
            _UserResult.ResultBody IsNot Nothing AndAlso _UserResult.ResultBody.ListUser IsNot Nothing Then
            _ListUser = Nothing
            _ListUser = New List(Of UserMobile)
            For Each item As UserItemResult In _UserResult.ResultBody.ListUser
                _ListUser.Add(New UserMobile With {.IsChecked = False,
                                                   .UserId = item.UserID,
                                                   .UserName = item.UserName})
            Next
        End If

        _AlarmUser = New AlarmUserRequest
        ' Fixed label for the first image, set regardless of which source item is given.
        _AlarmUser.Image1Name = "Admin message"
        ' Its ticks are subtracted from the event's UTC ticks to give milliseconds since this
        ' instant.
        Dim epoch = New DateTime(1970, 1, 1, 0, 0, 0)
        If alarmItem IsNot Nothing Then
            _ImgSource = alarmItem.BitmapDetection
            _AlarmUser.CameraID = alarmItem.CameraInfo.CameraID
            ' Worked example: an event one second after the epoch gives a tick difference of
            ' 10,000,000, and dividing by TicksPerMillisecond (10,000) yields 1000. The "/"
            ' operator produces a Double.
            _AlarmUser.EventTime = (alarmItem.DateItem.ToUniversalTime().Ticks - epoch.Ticks) / TimeSpan.TicksPerMillisecond
            _AlarmUser.Image1URL = alarmItem.DetectedThumbnailKey
        End If
        ' This is checked after alarmItem, so when both are passed, the thumbnail's image, camera,
        ' time and key overwrite the alarm's.
        If baseThumbnailItem IsNot Nothing Then
            _ImgSource = baseThumbnailItem.ThumbnailImage
            _AlarmUser.CameraID = baseThumbnailItem.CameraInfo.CameraID
            _AlarmUser.EventTime = (baseThumbnailItem.DateThumbnailItem.ToUniversalTime().Ticks - epoch.Ticks) / TimeSpan.TicksPerMillisecond
            _AlarmUser.Image1URL = baseThumbnailItem.ThumbnailKey
        End If
    End Sub

    ''' <summary>
    ''' Returns False without touching the request when no user is checked. Otherwise it fills the
    ''' request and returns True only when the stored result's status is exactly "true".
    ''' </summary>
    Public Function PushAlarmUser() As Boolean
        ' For a list of three unchecked users, Any is False, so the NoUserSelected message shows
        ' and the method stops here.
        If Not _ListUser.Any(Function(x) x.IsChecked) Then
            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.NoUserSelected, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
            Return False
        End If

        _AlarmUser.AlertName = AlertName
        ' Every request built here gets category "1".
        _AlarmUser.Category = "1"
        ' Only the IDs of checked users go in, in list order. For example, users A (checked), B
        ' and C (checked) give [A, C].
        _AlarmUser.UserIDList = _ListUser.Where(Function(x) x.IsChecked).Select(Function(x) x.UserId).ToList

        ' String.Equals is ordinal and case-sensitive, so "True" or "TRUE" falls into the failure
        ' branch.
        If _UserResult IsNot Nothing AndAlso
            _UserResult.StatusBody IsNot Nothing AndAlso "true".Equals(_UserResult.StatusBody.Status) Then
            Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.Resources.ShareMobileSuccess, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, False), False, True, 1.0)
            Return True
        Else
            ' The resource text is replaced by the status body's message only when that body
            ' exists and its message is non-empty.
            Dim message As String = My.Resources.Resources.ShareMobileFailed
            If _UserResult IsNot Nothing AndAlso _UserResult.StatusBody IsNot Nothing Then
                If Not String.IsNullOrEmpty(_UserResult.StatusBody.Message) Then
                    message = _UserResult.StatusBody.Message
                End If
            End If
            Utilities.ShowMessageBox(New MessageBoxUI(message, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
            Return False
        End If
    End Function

#Region " IDisposable Support "
    ' To detect redundant calls
    Private _DisposedValue As Boolean
    ''' <summary>
    ''' Only sets the flag; nothing is released here.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dont change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) Function
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' A selectable user row, where IsChecked decides whether this UserId is included by PushAlarmUser.
''' </summary>
Public Class UserMobile
    Implements INotifyPropertyChanged
    Implements IDisposable

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Starts unchecked, so a new row is excluded until it is ticked.
    ''' </summary>
    Private _IsChecked As Boolean = False
    Public Property IsChecked As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
            OnPropertyChanged("IsChecked")
        End Set
    End Property

    Private _UserId As String
    Public Property UserId As String
        Get
            Return _UserId
        End Get
        Set(value As String)
            _UserId = value
            OnPropertyChanged("UserId")
        End Set
    End Property

    Private _UserName As String
    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            _UserName = value
            OnPropertyChanged("UserName")
        End Set
    End Property

#Region " IDisposable Support "
    ' To detect redundant calls
    Private _DisposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dont change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) Function
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
