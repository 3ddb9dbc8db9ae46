''' <summary>
''' Holds one CSV report row's text fields and camera search counts; CameraSearchByHour starts as 24
''' zeros, indexed 0 to 23.
''' </summary>
Public Class ReportCsvFormat
    Public Property EventTime As String
    Public Property EventName As String
    Public Property Similarity As String
    Public Property Details As String
	Public Property CameraName As String
	Public Property CameraSearchCount As Integer = 0
	Public Property CameraSearchByHour As List(Of Integer) = New List(Of Integer)(New Integer(23){})
End Class
