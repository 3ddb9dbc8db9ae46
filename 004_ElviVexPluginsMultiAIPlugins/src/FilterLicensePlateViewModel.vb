' Holds the criteria for a license plate search: plate number, owner names, group, country, states
' and an expiry date. Each setter raises PropertyChanged. The text setters enforce a length cap by
' showing a modal message and truncating the input. The constructor runs InitData, which sets the
' expiry one month ahead and installs empty collections, so Groups, Countries and States must be
' filled afterwards. IsDisableState and DateFormat hold no state and are recomputed on every read.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices

Public Class FilterLicensePlateViewModel
    Implements IDisposable
    Implements INotifyPropertyChanged

    Dim disposedValue As Boolean
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _LicensePlateNumber As String
    Public Property LicensePlateNumber() As String
        Get
            Return _LicensePlateNumber
        End Get
        Set(ByVal value As String)
            ' Null and empty values pass through unchanged. Longer input blocks on the dialog
            ' inside the setter and is then cut to its first 32 characters, so a 40-character
            ' entry is stored as 32.
            If Not String.IsNullOrEmpty(value) AndAlso value.Length > 32 Then
                Dim MsgUI = New MessageBoxUI(My.Resources.LicensePlateNumberExceedMessage, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
                MsgUI.ShowDialog()
                value = value.Substring(0, 32)
            End If
            _LicensePlateNumber = value
            OnPropertyChanged()
        End Set
    End Property

    Private _OwnerFirstName As String
    Public Property OwnerFirstName() As String
        Get
            Return _OwnerFirstName
        End Get
        Set(ByVal value As String)
            ' Same pattern with a 512-character cap; the shared message is formatted with the
            ' first-name label so the user sees which field overflowed.
            If Not String.IsNullOrEmpty(value) AndAlso value.Length > 512 Then
                Dim MsgUI = New MessageBoxUI(String.Format(My.Resources.OwnerNameExceedMessage, My.Resources.OwnerFirstName), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
                MsgUI.ShowDialog()
                value = value.Substring(0, 512)
            End If
            _OwnerFirstName = value
            OnPropertyChanged()
        End Set
    End Property

    Private _OwnerLastName As String
    Public Property OwnerLastName() As String
        Get
            Return _OwnerLastName
        End Get
        Set(ByVal value As String)
            ' Identical to the first-name rule, but the message is formatted with the last-name
            ' label.
            If Not String.IsNullOrEmpty(value) AndAlso value.Length > 512 Then
                Dim MsgUI = New MessageBoxUI(String.Format(My.Resources.OwnerNameExceedMessage, My.Resources.OwnerLastName), String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
                MsgUI.ShowDialog()
                value = value.Substring(0, 512)
            End If
            _OwnerLastName = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' The inline instance is replaced by InitData during construction, so bindings receive a
    ''' change notification for the new instance.
    ''' </summary>
    Private _Groups As New ObservableCollection(Of DataItem)
    Public Property Groups() As ObservableCollection(Of DataItem)
        Get
            Return _Groups
        End Get
        Set(ByVal value As ObservableCollection(Of DataItem))
            _Groups = value
            OnPropertyChanged()
        End Set
    End Property

    Private _SelectedGroup As DataItem
    Public Property SelectedGroup() As DataItem
        Get
            Return _SelectedGroup
        End Get
        Set(ByVal value As DataItem)
            _SelectedGroup = value
            OnPropertyChanged()
        End Set
    End Property

    Private _Countries As New ObservableCollection(Of DataItem)
    Public Property Countries() As ObservableCollection(Of DataItem)
        Get
            Return _Countries
        End Get
        Set(ByVal value As ObservableCollection(Of DataItem))
            _Countries = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Declared without a type, so it returns a boxed Boolean as Object. It is True when the
    ''' selected country's ValueText, lowercased, equals an entry of AppConstant.CountryCodeSupport;
    ''' with no country selected it compares an empty string. Equals is case-sensitive, so entries
    ''' must be lowercase to match.
    ''' </summary>
    Public ReadOnly Property IsDisableState
        Get
            Dim selectedCountryCode As String = String.Empty
            If (_SelectedCountry IsNot Nothing) Then
                selectedCountryCode = _SelectedCountry.ValueText.ToLower()
            End If
            Return IIf(AppConstant.CountryCodeSupport.Any(Function(x) x.Equals(selectedCountryCode)), True, False)
        End Get
    End Property

    Private _SelectedCountry As DataItem
    Public Property States() As ObservableCollection(Of DataItem)
        Get
            Return _States
        End Get
        Set(ByVal value As ObservableCollection(Of DataItem))
            _States = value
            OnPropertyChanged()
        End Set
    End Property


    Private _States As New ObservableCollection(Of DataItem)
    Private _ExpireDate As Date?
    Public Property ExpireDate() As Date?
        Get
            Return _ExpireDate
        End Get
        Set(ByVal value As Date?)
            ' An assignment of Nothing is replaced by the current time, so after construction the
            ' property never reads back as Nothing.
            If Not value.HasValue Then
                value = DateTime.Now
            End If
            _ExpireDate = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Joins the culture's short date pattern with its long time pattern minus ":ss". For example,
    ''' "M/d/yyyy" with "h:mm:ss tt" gives "M/d/yyyy h:mm tt". Patterns that use another separator
    ''' before seconds keep their seconds.
    ''' </summary>
    Public ReadOnly Property DateFormat() As String
        Get
            Dim fullDateCulture As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim longTimeComponent = fullDateCulture.LongTimePattern.Split(fullDateCulture.TimeSeparator)
            Dim longTimePattern As String = fullDateCulture.LongTimePattern
            If (fullDateCulture.LongTimePattern.Contains(":ss")) Then
                longTimePattern = fullDateCulture.LongTimePattern.Replace(":ss", String.Empty)
            End If
            ' String.Intern returns the shared instance for equal text, so repeated reads do not
            ' pile up copies.
            Return String.Intern($"{fullDateCulture.ShortDatePattern} {longTimePattern}")
        End Get
    End Property

    ''' <summary>
    ''' Defaults to False; InitData assigns it again so the change notification fires.
    ''' </summary>
    Private _SearchWithExpireDate As Boolean = False
    Public Property SearchWithExpireDate() As Boolean
        Get
            Return _SearchWithExpireDate
        End Get
        Set(ByVal value As Boolean)
            _SearchWithExpireDate = value
            OnPropertyChanged()
        End Set
    End Property

    Public Sub New()
        InitData()
    End Sub

    ''' <summary>
    ''' Runs through the property setters rather than the fields, so each assignment raises
    ''' PropertyChanged, and ExpireDate starts one month ahead instead of at now.
    ''' </summary>
    Private Sub InitData()
        ExpireDate = DateTime.Now.AddMonths(1)
        SearchWithExpireDate = False
        Groups = New ObservableCollection(Of DataItem)
        States = New ObservableCollection(Of DataItem)
        Countries = New ObservableCollection(Of DataItem)
    End Sub

    ''' <summary>
    ''' Only sets the flag; the collections are not cleared here.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
