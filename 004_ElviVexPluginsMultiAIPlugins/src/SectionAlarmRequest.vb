Imports System.Collections.Generic
Public Class SectionAlarmRequest
    Inherits BaseRequest
    ''' <summary>
    ''' Cameras specified in this section
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="cameras")>
    Public Property Cameras As List(Of CameraSectionItem)

    Public Sub New()
        ' Starts as an empty list, so cameras is sent as [] rather than left out.
        Cameras = New List(Of CameraSectionItem)
    End Sub
End Class
