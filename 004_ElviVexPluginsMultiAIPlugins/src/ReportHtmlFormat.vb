''' <summary>
''' Data shapes for an HTML report: HtmlImageItem carries one result's image paths, sizes,
''' similarity, time and text, and ReportHtmlFormat groups a report date, two image strings and a
''' list of such items.
''' </summary>
Public Class HtmlImageItem
	Public Property Width As Double
	Public Property Height As Double
	Public Property WidthRegisterImage As Double
	Public Property HeightRegisterImage As Double
	Public Property CameraIp As String
	Public Property EventName As String
	Public Property RegisteredText As String
	Public Property Detail As String
    Public Property FilePath As String
    Public Property Similarity As String
    Public Property RegisterImageFilePath As String
    Public Property DetectionImageFilePath As String
    Public Property ThumbnailTime As String
End Class
Public Class ReportHtmlFormat
	Public Property ReportDate As String
	''' <summary>
	''' Starts empty rather than Nothing, so items can be added at once.
	''' </summary>
	Public Property ListHtmlImageItem As List(Of HtmlImageItem) = New List(Of HtmlImageItem)()
	Public Property RegisterImage As String
	Public Property DetectionImage As String
End Class
