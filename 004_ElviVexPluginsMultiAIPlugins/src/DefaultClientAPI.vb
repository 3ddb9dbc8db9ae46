''' <summary>
''' Adds nothing to BaseClientApi; the constructor passes its seven arguments, port as a string,
''' straight through.
''' </summary>
Public Class DefaultClientApi
    Inherits BaseClientApi
    Public Sub New(schema As String, ipServer As String, port As String, path As String, user As String, pass As String, version As String)
        MyBase.New(schema, ipServer, port, path, user, pass, version)

    End Sub

End Class
