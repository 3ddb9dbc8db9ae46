Public Class GenetecServer
    Public Property ServerID As Guid
    Public Property Name As String

    ''' <summary>
    ''' PublicEndPoint without its scheme ("tcp://"), split at every colon.
    ''' </summary>
    Private Function SplitEndPoint() As String()
        Dim endPoint As String = PublicEndPoint
        If endPoint.Contains("://") Then endPoint = endPoint.Substring(endPoint.IndexOf("://") + 3)
        Return Split(endPoint, ":")
    End Function
    ''' <summary>
    ''' Recomputed from PublicEndPoint on every read. Nothing when PublicEndPoint is null, empty
    ''' or has no colon.
    ''' </summary>
    Public ReadOnly Property IPAddress As String
        Get
            If Not String.IsNullOrEmpty(PublicEndPoint) AndAlso PublicEndPoint.Contains(":") Then
                'tcp://192.168.100.153:5500
                Dim publicEdps As String() = SplitEndPoint()
                ' Split cuts at every colon, so this is the text before the first colon after the scheme.
                Return publicEdps(0)
            End If

            Return Nothing
        End Get
    End Property
    Public ReadOnly Property CommandPort As String
        Get
            If Not String.IsNullOrEmpty(PublicEndPoint) AndAlso PublicEndPoint.Contains(":") Then
                'tcp://192.168.100.153:5500
                Dim publicEdps As String() = SplitEndPoint()
                ' After the scheme, this is the text between the first and second colon, or up to
                ' the end if there is only one colon.
                If publicEdps.Length > 1 Then Return publicEdps(1)
            End If

            Return Nothing
        End Get
    End Property
    Public Property DataPort As String
    Public Property IsMainServer As Boolean
    Public Property Version As String
    Public Property Status As String
    Public Property PrivateEndPoint As String
    Public Property PublicEndPoint As String
    Public Property IsOnline As Boolean
End Class
