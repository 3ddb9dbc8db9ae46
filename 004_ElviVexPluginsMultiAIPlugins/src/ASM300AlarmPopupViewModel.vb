' Carries the data shown in an alarm popup: titles, camera and source names, a count, a time with
' a zone and a summer-time flag, numeric ids, and two caption and image-URL pairs. Every setter
' stores its value and then raises PropertyChanged through OnPropertyChanged, so bindings refresh
' one field at a time as a caller fills in the object. RegisterDetailName is the one setter with a
' side effect: it also sets IsShowRegisterDetailName, which a view can use to hide an empty detail
' line. Dispose only marks the object as disposed and releases nothing.
Imports System.ComponentModel

Public Class ASM300AlarmPopupViewModel
    Implements IDisposable
    Implements INotifyPropertyChanged
#Region "Propertise"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the change event under the given name. The name must match the property name exactly,
    ''' because bindings match on the string and a misspelled name refreshes nothing.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Title As String
    Public Property Title() As String
        Get
            Return Me._Title
        End Get
        Set(ByVal value As String)
            Me._Title = value
            Me.OnPropertyChanged("Title")
        End Set
    End Property

    Private _CameraName As String
    Public Property CameraName() As String
        Get
            Return Me._CameraName
        End Get
        Set(ByVal value As String)
            Me._CameraName = value
            Me.OnPropertyChanged("CameraName")
        End Set
    End Property

    Private _CountAlarm As Integer
    Public Property CountAlarm() As Integer
        Get
            Return Me._CountAlarm
        End Get
        Set(ByVal value As Integer)
            Me._CountAlarm = value
            Me.OnPropertyChanged("CountAlarm")
        End Set
    End Property

    Private _RegisterDetailName As String
    Public Property RegisterDetailName() As String
        Get
            Return Me._RegisterDetailName
        End Get
        Set(ByVal value As String)
            Me._RegisterDetailName = value

            ' Null and "" both count as empty. Clearing the detail name therefore hides it, while
            ' any non-empty text, even a single space, shows it. The flag's change is raised
            ' before RegisterDetailName's own change, and the new text is already stored at that
            ' point, so a listener reacting to the flag can read it.
            If String.IsNullOrEmpty(value) Then
                IsShowRegisterDetailName = False
            Else
                IsShowRegisterDetailName = True
            End If

            Me.OnPropertyChanged("RegisterDetailName")
        End Set
    End Property

    Private _IsShowRegisterDetailName As Boolean
    Public Property IsShowRegisterDetailName() As Boolean
        Get
            Return Me._IsShowRegisterDetailName
        End Get
        Set(ByVal value As Boolean)
            Me._IsShowRegisterDetailName = value
            Me.OnPropertyChanged("IsShowRegisterDetailName")
        End Set
    End Property

    Private _LastName As String
    Public Property LastName() As String
        Get
            Return Me._LastName
        End Get
        Set(ByVal value As String)
            Me._LastName = value
            Me.OnPropertyChanged("LastName")
        End Set
    End Property

    ''' <summary>
    ''' GMT, TimeZone and SummerTime are stored exactly as given and are never converted here, so a
    ''' caller that wants local time must combine them itself.
    ''' </summary>
    Private _GMT As Date
    Public Property GMT() As Date
        Get
            Return Me._GMT
        End Get
        Set(ByVal value As Date)
            Me._GMT = value
            Me.OnPropertyChanged("GMT")
        End Set
    End Property

    Private _TimeZone As Integer
    Public Property TimeZone() As Integer
        Get
            Return Me._TimeZone
        End Get
        Set(ByVal value As Integer)
            Me._TimeZone = value
            Me.OnPropertyChanged("TimeZone")
        End Set
    End Property

    Private _SummerTime As Boolean
    Public Property SummerTime() As Boolean
        Get
            Return Me._SummerTime
        End Get
        Set(ByVal value As Boolean)
            Me._SummerTime = value
            Me.OnPropertyChanged("SummerTime")
        End Set
    End Property

    Private _SourceName As String
    Public Property SourceName() As String
        Get
            Return Me._SourceName
        End Get
        Set(ByVal value As String)
            Me._SourceName = value
            Me.OnPropertyChanged("SourceName")
        End Set
    End Property

    Private _EquipmentId As Integer
    Public Property EquipmentId() As Integer
        Get
            Return Me._EquipmentId
        End Get
        Set(ByVal value As Integer)
            Me._EquipmentId = value
            Me.OnPropertyChanged("EquipmentId")
        End Set
    End Property

    Private _CameraId As Integer
    Public Property CameraId() As Integer
        Get
            Return Me._CameraId
        End Get
        Set(ByVal value As Integer)
            Me._CameraId = value
            Me.OnPropertyChanged("CameraId")
        End Set
    End Property

    ''' <summary>
    ''' Each caption and image URL is an independent string. Nothing checks that a URL is set when
    ''' its caption is, or that the URL is well formed.
    ''' </summary>
    Private _InfoTitle1 As String
    Public Property InfoTitle1() As String
        Get
            Return Me._InfoTitle1
        End Get
        Set(ByVal value As String)
            Me._InfoTitle1 = value
            Me.OnPropertyChanged("InfoTitle1")
        End Set
    End Property

    Private _InfoTitle2 As String
    Public Property InfoTitle2() As String
        Get
            Return Me._InfoTitle2
        End Get
        Set(ByVal value As String)
            Me._InfoTitle2 = value
            Me.OnPropertyChanged("InfoTitle2")
        End Set
    End Property

    Private _InfoImageUrl1 As String
    Public Property InfoImageUrl1() As String
        Get
            Return Me._InfoImageUrl1
        End Get
        Set(ByVal value As String)
            Me._InfoImageUrl1 = value
            Me.OnPropertyChanged("InfoImageUrl1")
        End Set
    End Property

    Private _InfoImageUrl2 As String
    Public Property InfoImageUrl2() As String
        Get
            Return Me._InfoImageUrl2
        End Get
        Set(ByVal value As String)
            Me._InfoImageUrl2 = value
            Me.OnPropertyChanged("InfoImageUrl2")
        End Set
    End Property
#End Region
    Public Sub New()

    End Sub
#Region "Dispose"
    Private _DisposedValue As Boolean = False        ' To detect redundant calls
    ''' <summary>
    ''' Only sets the flag on the first call. The parameter is not read and nothing else is cleaned
    ''' up, so repeated calls change nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal dispose As Boolean)
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    ''' <summary>
    ''' Calls the overridable overload so a subclass can add cleanup, then tells the garbage
    ''' collector not to run a finalizer for this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region 'IDisposable Support
End Class
