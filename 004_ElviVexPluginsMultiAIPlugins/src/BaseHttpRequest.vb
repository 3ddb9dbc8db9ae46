''' <summary>
''' Holds the endpoint settings of a request (schema, server, port, path, credentials and method) in
''' protected fields for derived classes. The constructor stores each argument unchanged and starts
''' the timeout at 5000, while m_version and accessToken are not assigned here. Both Read overloads,
''' ReadForMobile and Close are overridable stubs, so a subclass that does not override one gets 0,
''' an empty string or no action.
''' </summary>
Public MustInherit Class BaseHttpRequest
    Protected m_schema As String
    Protected m_server As String
    Protected m_port As Integer
    Protected m_path As String
    Protected m_userName As String
    Protected m_password As String
    Protected m_method As String
    Protected m_timeOut As Integer
    Protected m_version As String

    Protected accessToken As String
    Public Sub New(ByVal schema As String, ByVal server As String, ByVal port As Integer, ByVal path As String, ByVal userName As String, ByVal password As String, ByVal method As String)
        Me.m_schema = schema
        Me.m_server = server
        Me.m_port = port
        Me.m_path = path
        Me.m_userName = userName
        Me.m_password = password
        Me.m_method = method
        Me.m_timeOut = 5000
    End Sub
    Public Property TimeOut As Integer
        Get
            Return Me.m_timeOut
        End Get
        Set(value As Integer)
            ' Values at or below 5000 are raised to 5000, so 3000 and 5000 both store 5000 while
            ' 8000 is kept; the floor matches the constructor's starting value.
            If value > 5000 Then
                Me.m_timeOut = value
            Else
                Me.m_timeOut = 5000
            End If
        End Set
    End Property
    Public ReadOnly Property Password As String
        Get
            Return Me.m_password
        End Get
    End Property
    Public ReadOnly Property ServerIPAddress As String
        Get
            Return Me.m_server
        End Get
    End Property
    Public Overridable Function Read(ByRef buffer As Byte(), offset As Integer, count As Integer) As Integer
        Return 0
    End Function
    Public Overridable Function Read(ByVal strUri As String, ByRef strJsonData As String) As String
        Return String.Empty
    End Function
    Public Overridable Function ReadForMobile(ByVal strUri As String, ByRef strJsonData As String) As String
        Return String.Empty
    End Function
    Public Overridable Sub Close()

    End Sub

End Class
