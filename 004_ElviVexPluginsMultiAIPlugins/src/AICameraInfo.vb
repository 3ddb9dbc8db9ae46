''' <summary>
''' Serializable, mutable record of one camera: the address, model, brand and login of the camera
''' itself, the server it belongs to, and separate sets of equipment and NXR connection details.
''' Every ordinary property reads and writes its backing field directly, with no validation or
''' change notification. The two read-only properties, WebAccessLink and FullIPAddress, build
''' addresses from CameraIP and HTTPPort, and they treat the port differently. Dispose only records
''' that it has run; the class releases no resources and clears none of its fields.
''' </summary>
<Serializable()>
Public Class AICameraInfo
    Implements IDisposable

    ''' <summary>
    ''' All fields start as Nothing, except _EquipmentID, which starts as 0. They change only
    ''' through the matching property setters.
    ''' </summary>
    Private _ServerIP As String
    Private _ServerID As String
    Private _ServerName As String
    Private _CameraID As String
    Private _CameraIP As String
    Private _CameraModel As String
    Private _CameraBrand As String
    Private _CameraName As String
    ''' <summary>
    ''' The port is kept as text, so the checks against "80" and "0" below compare strings exactly;
    ''' for example "080" or " 80" is not treated as the default port.
    ''' </summary>
    Private _HTTPPort As String
    Private _Username As String
    Private _Password As String
    ''' <summary>
    ''' This is Nothing until a list is assigned. The setter stores the list reference it is given,
    ''' so later changes the caller makes to that list are visible through this property too.
    ''' </summary>
    Private _Capability As List(Of String)
    Private _ChannelID As String
    Private _NotifyPort As String
    Private _EquipmentType As String
    Private _EquipmentName As String
    Private _EquipmentIP As String
    Private _EquipmentID As Integer
    ''' <summary>
    ''' The NXR address, port, channel and credentials are stored apart from the camera's own
    ''' values; nothing in this class copies or checks one set against the other.
    ''' </summary>
    Private _NXRChannel As String
    Private _NXRIPAddr As String
    Private _NXRPort As String
    Private _NXRUsername As String
    Private _NXRPassword As String

    Public Property ServerIP As String
        Get
            Return _ServerIP
        End Get
        Set(ByVal value As String)
            _ServerIP = value
        End Set
    End Property
    Public Property ServerID As String
        Get
            Return _ServerID
        End Get
        Set(ByVal value As String)
            _ServerID = value
        End Set
    End Property
    Public Property ServerName As String
        Get
            Return _ServerName
        End Get
        Set(ByVal value As String)
            _ServerName = value
        End Set
    End Property
    Public Property CameraID As String
        Get
            Return _CameraID
        End Get
        Set(ByVal value As String)
            _CameraID = value
        End Set
    End Property
    Public Property CameraIP As String
        Get
            Return _CameraIP
        End Get
        Set(ByVal value As String)
            _CameraIP = value
        End Set
    End Property
    Public Property CameraModel As String
        Get
            Return _CameraModel
        End Get
        Set(ByVal value As String)
            _CameraModel = value
        End Set
    End Property
    Public Property CameraBrand As String
        Get
            Return _CameraBrand
        End Get
        Set(ByVal value As String)
            _CameraBrand = value
        End Set
    End Property
    Public Property CameraName As String
        Get
            Return _CameraName
        End Get
        Set(ByVal value As String)
            _CameraName = value
        End Set
    End Property
    Public Property HTTPPort As String
        Get
            Return _HTTPPort
        End Get
        Set(ByVal value As String)
            _HTTPPort = value
        End Set
    End Property
    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            _Username = value
        End Set
    End Property
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property
    Public Property Capability As List(Of String)
        Get
            Return _Capability
        End Get
        Set(ByVal value As List(Of String))
            _Capability = value
        End Set
    End Property

    Public Property ChannelID As String
        Get
            Return _ChannelID
        End Get
        Set(ByVal value As String)
            _ChannelID = value
        End Set
    End Property
    Public Property NotifyPort As String
        Get
            Return _NotifyPort
        End Get
        Set(value As String)
            _NotifyPort = value
        End Set
    End Property
    Public ReadOnly Property WebAccessLink As String
        Get
            Return String.Format("http://{0}{1}", Me.CameraIP, IIf(Me.HTTPPort <> "80", ":" & Me.HTTPPort, String.Empty))
        End Get
    End Property
    ''#Purpose : Return FullIPAddress   
    Public ReadOnly Property FullIPAddress() As String
        Get
            If Me.HTTPPort = "80" OrElse Me.HTTPPort = "0" Then
                Return Me.CameraIP
            End If
            Return Me.CameraIP & ":" & Me.HTTPPort
        End Get
    End Property

    ''#Purpose : Setup Equipment 相關資訊
    Public Property EquipmentType As String
        Get
            Return _EquipmentType
        End Get
        Set(ByVal value As String)
            _EquipmentType = value
        End Set
    End Property
    Public Property EquipmentName As String
        Get
            Return _EquipmentName
        End Get
        Set(ByVal value As String)
            _EquipmentName = value
        End Set
    End Property
    Public Property EquipmentIP As String
        Get
            Return _EquipmentIP
        End Get
        Set(ByVal value As String)
            _EquipmentIP = value
        End Set
    End Property
    Public Property EquipmentID As Integer
        Get
            Return _EquipmentID
        End Get
        Set(ByVal value As Integer)
            _EquipmentID = value
        End Set
    End Property

    ''#Purpose : Setup NXR 相關資訊
    Public Property NXRChannel As String
        Get
            Return _NXRChannel
        End Get
        Set(value As String)
            _NXRChannel = value
        End Set
    End Property
    Public Property NXRIPAddr As String
        Get
            Return _NXRIPAddr
        End Get
        Set(value As String)
            _NXRIPAddr = value
        End Set
    End Property
    Public Property NXRPort As String
        Get
            Return _NXRPort
        End Get
        Set(value As String)
            _NXRPort = value
        End Set
    End Property
    Public Property NXRUsername As String
        Get
            Return _NXRUsername
        End Get
        Set(value As String)
            _NXRUsername = value
        End Set
    End Property
    Public Property NXRPassword As String
        Get
            Return _NXRPassword
        End Get
        Set(value As String)
            _NXRPassword = value
        End Set
    End Property


    ' IDisposable
    Private _DisposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Dispose(Boolean disposing) executes in two distinct scenarios.
    ''' If disposing equals true, the method has been called directly
    ''' or indirectly by a user's code. Managed and unmanaged resources
    ''' can be disposed.
    ''' If disposing equals false, the method has been called by the
    ''' runtime from inside the finalizer and you should not reference
    ''' other objects. Only unmanaged resources can be disposed.
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposing argument is never consulted and no state is released, so the only effect
        ' is that the flag becomes True. Repeated calls do nothing more.
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' This keeps a finalizer that a derived class might declare from running after Dispose has
        ' already been called.
        GC.SuppressFinalize(Me)
    End Sub
End Class
