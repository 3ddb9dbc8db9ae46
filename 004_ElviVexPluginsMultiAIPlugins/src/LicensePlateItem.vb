' Holds one license-plate watchlist entry as a bindable object: each setter stores its value and
' raises PropertyChanged, and the setters for entry data also set IsEdited so a caller can tell
' the entry was changed. Some setters derive other state. Country looks up a display name in
' AIPluginViewModel.Countries, and ExpireDate parses into ExpireDateValue using the format from
' LPRWatchlistViewModel. DeleteType maps onto the IsDeleteRegistration and IsDisableMatching
' flags, and IsChecked also raises LicensePlateItemChecked. Dispose clears the fields through the
' same setters, so subscribers are notified during teardown.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Media
Imports ASMVideoUI
Imports ASMResources
<Serializable> _
Public Class LicensePlateItem : Implements IDisposable, INotifyPropertyChanged

    ' Create the OnPropertyChanged method to raise the event
    Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        ' With no subscribers, RaiseEvent does nothing, so setters are safe to call before any
        ' binding exists.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Marked NonSerialized so that subscribers, often UI objects, are left out when the entry is
    ''' serialized.
    ''' </summary>
    <NonSerialized> Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Carries the new checked state to listeners that track selection separately from
    ''' PropertyChanged.
    ''' </summary>
    Public Delegate Sub NotifyLicensePlateChecked(isChecked As Boolean)

    Public Event LicensePlateItemChecked As NotifyLicensePlateChecked
    Private _PlateListID As String
    Public Property PlateListID As String
        Get
            Return _PlateListID
        End Get
        Set(value As String)
            _PlateListID = value
            OnPropertyChanged("PlateListID")
        End Set
    End Property

    Private _Image As String
    Public Property Image As String
        Get
            Return _Image
        End Get
        Set(value As String)
            _Image = value
            OnPropertyChanged("Image")
            Me.IsEdited = True
        End Set
    End Property

    Private _LicensePlateNumber As String
    Public Property LicensePlateNumber As String
        Get
            Return _LicensePlateNumber
        End Get
        Set(value As String)
            _LicensePlateNumber = value
            OnPropertyChanged("LicensePlateNumber")
            Me.IsEdited = True
        End Set
    End Property

    Private _Country As String
    Public Property Country As String
        Get
            Return _Country
        End Get
        Set(value As String)
            _Country = value
            If Not String.IsNullOrEmpty(value) Then
                If AIPluginViewModel.Countries IsNot Nothing Then
                    ' Compares case-insensitively by lowering both sides, and the first match
                    ' wins; for example "ab" matches an entry whose ValueText is "AB". If the list
                    ' is Nothing or nothing matches, CountryName keeps its previous value.
                    Dim targetDataItem = AIPluginViewModel.Countries.FirstOrDefault(Function(x) value.ToLower().Equals(x.ValueText.ToLower()))
                    If targetDataItem IsNot Nothing Then
                        ' Setting CountryName raises its own notification before the one for
                        ' Country below.
                        Me.CountryName = targetDataItem.DisplayText
                    End If
                End If
            End If
            OnPropertyChanged("Country")
            Me.IsEdited = True
        End Set
    End Property

    Private _CountryName As String
    Public Property CountryName As String
        Get
            Return _CountryName
        End Get
        Set(value As String)
            _CountryName = value
            OnPropertyChanged("CountryName")
        End Set
    End Property

    Private _IssuingEntity As String
    Public Property IssuingEntity As String
        Get
            Return _IssuingEntity
        End Get
        Set(value As String)
            _IssuingEntity = value
            OnPropertyChanged("IssuingEntity")
            Me.IsEdited = True
        End Set
    End Property

    Private _OwnerFirstName As String
    Public Property OwnerFirstName As String
        Get
            Return _OwnerFirstName
        End Get
        Set(value As String)
            _OwnerFirstName = value
            OnPropertyChanged("OwnerFirstName")
            Me.IsEdited = True
        End Set
    End Property

    Private _OwnerLastName As String
    Public Property OwnerLastName As String
        Get
            Return _OwnerLastName
        End Get
        Set(value As String)
            _OwnerLastName = value
            OnPropertyChanged("OwnerLastName")
            Me.IsEdited = True
        End Set
    End Property

    Private _GroupName As String
    Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(value As String)
            _GroupName = value
            OnPropertyChanged("GroupName")
            Me.IsEdited = True
        End Set
    End Property

    Private _ExpireDate As String
    Public Property ExpireDate As String
        Get
            Return _ExpireDate
        End Get
        Set(value As String)
            _ExpireDate = value
            Dim tmpValue As DateTime
            Dim dateFormat As String = LPRWatchlistViewModel.GetDefaultDateFormat
            ' Parsing is exact and culture-invariant, so a string with extra parts, such as a
            ' trailing time, fails. An empty value or a failed parse leaves ExpireDateValue as
            ' Nothing.
            If Not String.IsNullOrEmpty(_ExpireDate) AndAlso DateTime.TryParseExact(_ExpireDate, dateFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, tmpValue) Then
                ' Writes the backing field directly, bypassing the ExpireDateValue setter, so both
                ' notifications are raised explicitly below.
                _ExpireDateValue = tmpValue
            Else
                _ExpireDateValue = Nothing
            End If
            OnPropertyChanged("ExpireDate")
            OnPropertyChanged("ExpireDateValue")
            Me.IsEdited = True
        End Set
    End Property

    Private _ExpireDateValue As Nullable(Of DateTime)
    ''' <summary>
    ''' Syncing runs only from the ExpireDate string to this value; setting it here does not rewrite
    ''' ExpireDate and does not set IsEdited.
    ''' </summary>
    Public Property ExpireDateValue As Nullable(Of DateTime)
        Get
            Return _ExpireDateValue
        End Get
        Set(value As Nullable(Of DateTime))
            _ExpireDateValue = value
            OnPropertyChanged("ExpireDateValue")
        End Set
    End Property

    Private _DeleteType As String
    Public Property DeleteType As String
        Get
            Return _DeleteType
        End Get
        Set(value As String)
            _DeleteType = value
            ' Only the exact string "stop-matching" keeps the registration and disables matching.
            ' Any other value, including Nothing or an empty string, selects deleting the
            ' registration. No notification is raised for DeleteType itself; the two flag setters
            ' notify.
            Select Case _DeleteType
                Case "stop-matching"
                    Me.IsDeleteRegistration = False
                    Me.IsDisableMatching = True
                Case Else
                    Me.IsDeleteRegistration = True
                    Me.IsDisableMatching = False
            End Select
            Me.IsEdited = True
        End Set
    End Property

    Private _Remarks As String
    Public Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set(value As String)
            ' The limit is checked on the trimmed text, and values within it are stored untrimmed.
            ' A 252-character value with 3 trailing spaces trims to 249 and is kept as given. A
            ' 260-character value with 5 leading spaces trims to 255, so the user is warned and
            ' the first 250 trimmed characters are stored.
            If Not String.IsNullOrEmpty(value) AndAlso value.Trim().Length > 250 Then
                Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.PeopleWatchlistRemarkExceedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), False, True, 1.0)
                value = value.Trim().Substring(0, 250)
            End If
            _Remarks = value
            OnPropertyChanged("Remarks")
            Me.IsEdited = True
        End Set
    End Property

    ''' <summary>
    ''' Set by the data setters but not by CountryName, ExpireDateValue, the visibility, checked and
    ''' flag setters, or IsExpiredDateItem, so those changes alone do not mark the entry edited.
    ''' </summary>
    Private _IsEdited As Boolean = False
    Public Property IsEdited As Boolean
        Get
            Return _IsEdited
        End Get
        Set(value As Boolean)
            _IsEdited = value
            OnPropertyChanged("IsEdited")
        End Set
    End Property

    Private _ModifiedTextType As String
    Public Property ModifiedTextType As String
        Get
            Return _ModifiedTextType
        End Get
        Set(value As String)
            _ModifiedTextType = value
            OnPropertyChanged("ModifiedTextType")
        End Set
    End Property

    Private _IsVisibled As Boolean = True
    Public Property IsVisibled As Boolean
        Get
            Return _IsVisibled
        End Get
        Set(value As Boolean)
            _IsVisibled = value
            OnPropertyChanged("IsVisibled")
        End Set
    End Property

    Private _IsChecked As Boolean = False
    Public Property IsChecked As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
            OnPropertyChanged("IsChecked")
            ' Raised on every assignment, even when the value is unchanged, and only after
            ' PropertyChanged has gone out.
            RaiseEvent LicensePlateItemChecked(IsChecked)
        End Set
    End Property

    Private _BitmapOwnerPhoto As ImageSource
    Public Property BitmapOwnerPhoto As ImageSource
        Get
            Return _BitmapOwnerPhoto
        End Get
        Set(value As ImageSource)
            _BitmapOwnerPhoto = value
            OnPropertyChanged("BitmapOwnerPhoto")
        End Set
    End Property

    Private _IsExpiredDateItem As Boolean
    Public Property IsExpiredDateItem As Boolean
        Get
            Return _IsExpiredDateItem
        End Get
        Set(value As Boolean)
            _IsExpiredDateItem = value
            ' Switching expiry on with no date fills in one month from now; AddMonths moves the
            ' day back to the target month's last day when needed. This goes through the
            ' ExpireDateValue setter, so the ExpireDate string stays unchanged. Switching expiry
            ' off leaves any date in place.
            If _IsExpiredDateItem Then
                If Not Me.ExpireDateValue.HasValue Then
                    Me.ExpireDateValue = DateTime.Now.AddMonths(1)
                End If

            End If
            OnPropertyChanged("IsExpiredDateItem")
        End Set
    End Property

    ''' <summary>
    ''' Together with IsDeleteRegistration defaulting to False, these defaults match the
    ''' "stop-matching" branch of DeleteType until DeleteType is set.
    ''' </summary>
    Private _IsDisableMatching As Boolean = True
    Public Property IsDisableMatching As Boolean
        Get
            Return _IsDisableMatching
        End Get
        Set(value As Boolean)
            _IsDisableMatching = value
            OnPropertyChanged("IsDisableMatching")
        End Set
    End Property

    Private _IsDeleteRegistration As Boolean = False
    Public Property IsDeleteRegistration As Boolean
        Get
            Return _IsDeleteRegistration
        End Get
        Set(value As Boolean)
            _IsDeleteRegistration = value
            OnPropertyChanged("IsDeleteRegistration")
        End Set
    End Property

    Private _IsEnableLinkDelete As Boolean = False
    Public Property IsEnableLinkDelete As Boolean
        Get
            Return _IsEnableLinkDelete
        End Get
        Set(value As Boolean)
            _IsEnableLinkDelete = value
            OnPropertyChanged("IsEnableLinkDelete")
        End Set
    End Property

    Private _MultiAIServerName As String
    Public Property MultiAIServerName As String
        Get
            Return _MultiAIServerName
        End Get
        Set(value As String)
            ' Unlike the other setters, this one raises no PropertyChanged, so bindings do not see
            ' changes made after they first read the value.
            _MultiAIServerName = value
        End Set
    End Property

    Private _DisposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The guard makes repeated Dispose calls harmless after the first one.
        If Not _DisposedValue Then
            If disposing Then
                ' Clearing goes through the setters, so each clear raises notifications, and most
                ' of them set IsEdited along the way. Clearing Country skips the lookup, and
                ' clearing Remarks skips the length check.
                Me.PlateListID = Nothing
                Me.Image = Nothing
                Me.LicensePlateNumber = Nothing
                Me.Country = Nothing
                Me.IssuingEntity = Nothing
                Me.OwnerFirstName = Nothing
                Me.OwnerLastName = Nothing
                Me.GroupName = Nothing
                Me.Remarks = Nothing
                Me.ExpireDate = Nothing
                ' Nothing falls into DeleteType's Case Else, which sets IsDeleteRegistration to
                ' True; the explicit resets below then set both flags back to False.
                Me.DeleteType = Nothing
                Me.ModifiedTextType = Nothing
                ' Must follow the data setters, because each of them sets IsEdited to True.
                Me.IsEdited = False
                Me.IsVisibled = False
                Me.MultiAIServerName = Nothing
                Me.IsDisableMatching = False
                Me.IsDeleteRegistration = False
                Me.BitmapOwnerPhoto = Nothing
            End If


        End If
        ' Set even when disposing is False, so a later call with True will not clear the fields.
        _DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance, including one a derived
        ' class might add.
        GC.SuppressFinalize(Me)
    End Sub
End Class
