Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports ElviVex.Plugins.MultiAIPlugins.Constants

''' <summary>
''' Contains functions that support generating report 
''' Include functions to generate csv and html report
''' </summary>
''' <remarks></remarks>
Public Class ReportUtils

    ''' <summary>
    ''' Define the text separator of csv format
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CSVSeparator As String = ","

    ''' <summary>
    ''' Define the single quote of csv format
    ''' </summary>
    ''' <remarks></remarks>
    Public Const SingleQuoteSeparator As String = """"

    ''' <summary>
    ''' Define image max width value for HTML file
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ImageMaxWidth As Integer = 200

    ''' <summary>
    ''' Define image max height value for HTML file
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ImageMaxHeight As Integer = 100

#Region " HTML delimiters and parameters "

    ''' <summary>
    ''' Define camera name parameter for HTML file
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CameraNameParam As String = "@CameraName"

    ''' <summary>
    ''' Define image width parameter for HTML file
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ImgWidthParam As String = "@ImgWidth"

    ''' <summary>
    ''' Define image height parameter for HTML file
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ImgHeightParam As String = "@ImgHeight"

#End Region

#Region " Variables "

    ''' <summary>
    ''' Define html tag for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const StartHtml As String = "<html>"
    Private Const EndHtml As String = "</html>"

    ''' <summary>
    ''' Define body tag for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartBody As String = "<body>"
    Private Const _EndBody As String = "</body>"

    ''' <summary>
    ''' Define table tag for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartTable As String = "<table>"
    Private Const _EndTable As String = "</table>"

    ''' <summary>
    ''' Define th tag for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartTh As String = "<th>"
    Private Const _EndTh As String = "</th>"

    ''' <summary>
    ''' Define tr tag for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartTr As String = "<tr>"

    ''' <summary>
    ''' Define tr tag for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartTrImage As String = "<tr height=""120"">"
    ''' <summary>
    ''' A row height of 120 leaves room for a thumbnail capped at ImageMaxHeight plus the 8px top
    ''' and bottom td padding from the stylesheet: 100 + 16 = 116.
    ''' </summary>
    Private Const _EndTr As String = "</tr>"

    ''' <summary>
    ''' Define td tag for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartTd As String = "<td>"

    ''' <summary>
    ''' Define td tag for genrating cell containing camera name for HTML file
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartTdCameraName As String = "<td class=""cameraName"">"

    ''' <summary>
    ''' Define td tag for genrating cell containing plate number info for LPD event in HTML file
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartTdLRP As String = "<td class='container'>"

    ''' <summary>
    ''' Define div tag for genrating cell containing plate number info for LPD event in HTML file
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartDivLRP As String = "<div class='bottom-right'>"
    Private Const _EndDivLRP As String = "</div>"

    ''' <summary>
    ''' Define td tag for generating content for Headers info
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartTdHeader As String = "<td width=""200"">"
    Private Const _EndTd As String = "</td>"

    ''' <summary>
    ''' Define div tag for genrating cell containing details of project
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartDivDetails As String = "<div class=""details"">"
    Private Const _EndDivDetails As String = "</div>"

    ''' <summary>
    ''' Define div tags for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartDiv As String = "<div>"
    Private Const _StartDivRow As String = "<div class=""row"">"
    Private Const _StartDivColumn As String = "<div class=""column"">"
    Private Const _StartDivCamera As String = "<div title=""@CameraName"" class=""cameraName"">"
    Private Const _StartDivCameraEvenMonitor As String = "<div title=""@CameraName"" class=""eventMonitor_cameraName"">"
    Private Const _EndDiv As String = "</div>"

    ''' <summary>
    ''' Define image tag with base 64 for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartImgBase64 As String = "<img height=""@ImgHeight"" width=""@ImgWidth"" src=""data:image/png;base64,"
    ''' <summary>
    ''' Same as _StartImgBase64 but with a grey border, so that light swatches such as white stay
    ''' visible against the page.
    ''' </summary>
    Private Const _StartImgColorBase64 As String = "<img style= ""border: 1px solid #555"" height=""@ImgHeight"" width=""@ImgWidth"" src=""data:image/png;base64,"
    ''' <summary>
    ''' Closes both the src attribute and the img tag. The raw base64 text goes between the start
    ''' constant and this one, with nothing else in between.
    ''' </summary>
    Private Const _EndImgBase64 As String = """/>"

    ''' <summary>
    ''' Define p tag for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _StartTagP As String = "<p style=""font-family: arial, sans-serif"">"
    Private Const _EndTagP As String = "</p>"

    ''' <summary>
    ''' Define br tag for generating an HTML document
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _Br As String = "</br>"

    ''' <summary>
    ''' Define label tag for updating resource string
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _DevItem As String = "<div style=""width:100%; float:left"">"
    ''' <summary>
    ''' The 45px label plus the 135px content div come to 180px, which fits inside the 200px
    ''' .cameraName cell.
    ''' </summary>
    Private Const _DevItemLabel As String = "<div style=""width:45px; float:left; text-align:right"">"

    ''' <summary>
    ''' Define camara view content tag for updating resource string
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _DevItemContent As String = "<div title=""@CameraName"" style=""float:left; text-align:left;width:135px;overflow: hidden;text-overflow: ellipsis"">"

    ''' <summary>
    ''' Defines style of table in HTML file
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _Header As String =
        "<head>
    <style>
		.row {
		  margin-left:-5px;
		  margin-right:-5px;
		}
		.column {
		  float: left;
		  padding: 3px;
          height: 180px;
		}

        .cameraName {
		  width: 200px;
		  height:55px;		 
		  font-size:11px;	  
		  vertical-align: middle;
		  white-space: nowrap;
		  overflow: hidden;
		  text-overflow: ellipsis;
		}

        .eventMonitor_cameraName{
		  text-align: left;
		  padding: 8px;
		  word-wrap:break-word;
          width: 400px;
         }
        .details {
		  text-align: left;
		  padding: 8px;
		  word-wrap:break-word;
          width: 800px;
		}
        .container {
		  position: relative;
		  text-align: center;
		  color: white;
		}
		.bottom-right {
		  position: absolute;
		  bottom: 1px;
		  right: 1px;
		  background:#fff;
		  color:#000;
		  padding:3px;
		  border:1px solid #000
		}
		table {
		  font-family: arial, sans-serif;
		  border-collapse: collapse;
		}

		td, th {
		  border: 1px solid #dddddd;
		  text-align: left;
		  padding: 8px;
		  word-wrap:break-word;
		}
    </style>
</head>"

    ''' <summary>
    ''' Black color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64Black As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAYAAAAfSC3RAAAABGdBTUEAALGPC/xhBQAAAAlwSFlzAAAOwgAADsIBFShKgAAAACFJREFUOE9jZGBg+A/EJAMmKE0yGNWIB4xqxAPorZGBAQBF1QEbe1a8pgAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Black Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64BlackExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAYAAAAfSC3RAAAABGdBTUEAALGPC/xhBQAAAAlwSFlzAAAOwgAADsIBFShKgAAAAGFJREFUOE+d0sENgDAIQFHcw6P7b+YM2F9jFIFaNHmxhfxbFxHRpvTt69b/hNNadJ39MvOIYJeZVwRzCQUR3MBIIoTDbhAhHH5F8MOJCHYwGeG+FCKch2KEX5HyYOPFkOgBOO3GwZTs/e8AAAAASUVORK5CYII="

    ''' <summary>
    ''' Gray color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64Gray As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAAUSURBVChTY2ggGowqHVVKtNKGBgDEkSYQ8DEzSAAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Gray Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64GrayExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAABfSURBVChTjcq7EYAwDMBQhzkoGYuSlh28Ay0l67ED4sjxCY4dVSpeUlVpaF63Lq8bbpnGmF6OCejtyKNvR1VaOLLp35FBTUclrTn6UMfRQ31HmYaOTtriKO390OJE5ADduynIxtNi3wAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' White color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64White As String = "iVBORw0KGgoAAAANSUhEUgAAAkEAAAA8CAIAAADuRfnMAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAADySURBVHhe7dUBCQAADASh9Q/9LMeBlvAGAE0OA6DKYQBUOQyAKocBUOUwAKocBkCVwwCochgAVQ4DoMphAFQ5DIAqhwFQ5TAAqhwGQJXDAKhyGABVDgOgymEAVDkMgCqHAVDlMACqHAZAlcMAqHIYAFUOA6DKYQBUOQyAKocBUOUwAKocBkCVwwCochgAVQ4DoMphAFQ5DIAqhwFQ5TAAqhwGQJXDAKhyGABVDgOgymEAVDkMgCqHAVDlMACqHAZAlcMAqHIYAFUOA6DKYQBUOQyAKocBUOUwAKocBkCVwwCochgAVQ4DoMphAFQ5DICm7QEn3qAnCcz49QAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' White Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64WhiteExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAGQAAABkCAYAAABw4pVUAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsQAAA7EAZUrDhsAAAI6SURBVHhe7dYxUsMwEEZhJzegZ6gY7n8eSnqGGzjwgyEksR1ZllYr6b1qa30zuzqM43gayLyPp5dpOvfw9jocp5kMm8P4DRDj1jAUIIatYWhdKUCMCsFQgBgUiqEAydwWDAVIxrZiKEAyFYOhAMlQLIYCJHF7MBQgCduLoQBJVAoMBUiCUmEoQHaWEkMBsqPUGAqQyHJgKEAiyoWhANlYTgwFyIZyYyhAArPAUIAEZIWhALmTJYYCZCVrDAXIQiUwFCAzlcJQgFxVEkMB8q/SGAqQKQ8YCpCvvGCo7kE8YaiuQbxhqG5BPGKoLkG8YqjuQDxjqK5AvGOobkBqwFBdgNSCoZoHqQlDNQ1SG4ZqFqRGDNUkSK0YqjmQmjFUUyC1Y6hmQFrAUE2AtIKhqgdpCUNVDdIahqoWpEUMVSVIqxiqOpCWMVRVIK1jqGpAesBQVYD0gqHcg/SEoVyD9Iah3IL0iKFcgvSKodyB9IyhXIH0jqHcgIDxkwsQMM4VBwHjsqIgYNxWDASM+YqAgLGcOQgY65mCgHE/MxAwwjIBASO87CBgbCsrCBjbywYCRlxZQMCILzkIGPtKCgLG/pKBgJGmJCBgpGs3CBhp2wUCRvqiQcDIUxQIGPnaDAJG3jaBgJG/YBAwbAoCAcOuuyBg2LYKAoZ9iyBglGkWBIxy3YCAUbYLEDDK9wcCho++QcDw0+H98fk0zTeBYd/sL0uBUaZZEDDKdbx+fDDKdhjHcfGGkH2LN4RKNAyfFjcqWjz961gAAAAASUVORK5CYII="

    ''' <summary>
    ''' SaddleBrown color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64SaddleBrown As String = "iVBORw0KGgoAAAANSUhEUgAAAdoAAAA7CAIAAABT6dxrAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAADlSURBVHhe7dRBDQAgDAAxnMzObOEcGdyjSTX03B0AvtMxQIKOARJ0DJCgY4AEHQMk6BggQccACToGSNAxQIKOARJ0DJCgY4AEHQMk6BggQccACToGSNAxQIKOARJ0DJCgY4AEHQMk6BggQccACToGSNAxQIKOARJ0DJCgY4AEHQMk6BggQccACToGSNAxQIKOARJ0DJCgY4AEHQMk6BggQccACToGSNAxQIKOARJ0DJCgY4AEHQMk6BggQccACToGSNAxQIKOARJ0DJCgY4AEHQMk6BggQccACToGSNAxQIKOAQJ2HsjJBf6XBZTvAAAAAElFTkSuQmCC"

    ''' <summary>
    ''' SaddleBrown Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64SaddleBrownExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAGQAAABkCAIAAAD/gAIDAAAABGdBTUEAALGPC/xhBQAAAAlwSFlzAAAOwwAADsMBx2+oZAAAAsVJREFUeF7t1EFu3DAQBVEfJIA3OYyvlQPnDpFRhqypaMYaDUWymwTeglD/VS309ufjfXrg76/fWN4z1iNrKcxYd6nUYsbap0yYsXaoEZbvM5apETjNWDfUCOt1xvqmRtgOZqwvagRtZqxPagRtFjPW0VKL0WOpEbRZDR1LjaDN1rix1AjayKCx1Aja/G/EWGoEbXYNF0uNoM09Y8VSI2jzwECx1AjaPDZKLDWCNj8aIpYaQZsj8sdSI2hzUPJYagRtjsscS42gzVPSxlIjaPOsnLHUCNqckDCWGkGbc7LFUiNoc1qqWGoEbV6RJ5YaQZsXJYmlRtDmdRliqRG0KSJ8LDWCNqXEjqVG0KagwLHUCNqUFTWWGkGb4kLGUiNoc4V4sdQI2lwkWCw1gjbXiRRLjaDNpcLEUiNoc7UYsdQI2lQQIJYaQZs6eo+lRtCmmq5jqRG0qanfWGoEbSrrNJYaQZv6eoylRtCmie5iqRG0aaWvWGoEbRrqKJYaQZu2eomlRtCmuS5iqRG06UH7WGoEbTrROJYaQZt+tIylRtCmK81iqRG06U2bWGoEbTrUIJYaQZs+1Y6lRtCmW1VjqRG06Vm9WGoEbTpXKZYaQZv+1YilRtAmhMtjqRG0ieLaWGoEbQK5MJYaQZtYroqlRtAmnEtiqRG0iah8LDWCNkEVjqVG0CaukrHUCNqEViyWGkGb6MrEUiNok0CBWGoEbXJ4NZYaQZs0XoqlRtAmk/Ox1AjaJHMylhpBm3zOxFIjaJPS07HUCNpk9VwsNYI2iT0RS42gTW5HY6kRtEnvUCw1gjYj+DmWGkGbQfwQS42gzTgexVIjaDOUu7HUCNqMZj+WGkGbAe3EUiNoMybHUiNoM6ybWGqE7WBw37HUCOt1WnzFUiOsowmfsdQI29GENzWCRhN2YmkxrRxL52nr5p+1PUz28f4P1qghg3LwJsAAAAAASUVORK5CYII="

    ''' <summary>
    ''' Orange color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64Orange As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAAuSURBVChTjcfBCQAgDACx7r9H59R/wEPIJ3P2lw8++OCDDz744IMPPvjgg3/aufIMQaDIOOT+AAAAAElFTkSuQmCC"

    ''' <summary>
    ''' Orange Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64OrangeExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAABdSURBVChTjcq7EYAwDMBQhxGoKdmRGRiErVgBVgDlyPEJjm1VKl46Fom0T2NX1gzXz6tPL8c49HZk0bejJq0c6fTvSKGqo5q2HH2o4eihtqNCXUeZRhylbQg5ETkB5H4p7AdLztEAAAAASUVORK5CYII="

    ''' <summary>
    ''' Yellow color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64Yellow As String = "iVBORw0KGgoAAAANSUhEUgAAAjYAAABOCAIAAAC8OsvnAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAE3SURBVHhe7dVBCQAwEASxijz/UpbamEcgHvK2A4AgRQEQpSgAohQFQJSiAIhSFABRigIgSlEARCkKgChFARClKACiFAVAlKIAiFIUAFGKAiBKUQBEKQqAKEUBEKUoAKIUBUCUogCIUhQAUYoCIEpRAEQpCoAoRQEQpSgAohQFQJSiAIhSFABRigIgSlEARCkKgChFARClKACiFAVAlKIAiFIUAFGKAiBKUQBEKQqAKEUBEKUoAKIUBUCUogCIUhQAUYoCIEpRAEQpCoAoRQEQpSgAohQFQJSiAIhSFABRigIgSlEARCkKgChFARClKACiFAVAlKIAiFIUAFGKAiBKUQBEKQqAKEUBEKUoAKIUBUCUogCIUhQAUYoCIEpRAEQpCoAoRQEQpSgAohQFQJSiAIhSFABJuw+KFOOTryvSkwAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Yellow Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64YellowExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAGQAAABkCAIAAAD/gAIDAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAALCSURBVHhe7dbLbSJBGIVRBzLLCcn5ZzApoGnrWoCPG2igH/WSzqr+u/pW9XE6fQ6z/v35e216GbHmUWoyPY5YM8gU0/uIJRpFTiPWDzSK83XEuqBRXA9GrG80CjYj1hcaBZvJiLW01KT3WDQKNmddx6JRsLnWbywaBRt0GotGwea3HmPRKNjM6i4WjYLNLX3FolGwuaOjWDQKNvf1EotGweahLmLRKNgs0X4sGgWbhRqPRaNgs1zLsWgUbJ7SbCwaBZtntRmLRsHmBQ3GolGweU1rsWgUbF7WVCwaBZt3tBOLRsHmTY3EolGweV8LsWgUbFZRfSwaBZu11B2LRsFmRRXHolGwWVetsWgUbFZXZSwaBZst1BeLRsFmI5XFolGw2U5NsWgUbDZVTSwaBZut1RGLRsFmBxXEolGw2UfpsWgUbHZTdCwaBZs9lRuLRsFmZ4XGolGw2V+JsWgUbA5RXCwaBZujlBWLRsHmQAXFolGwOVYpsWgUbA5XRCwaBZsSHB+LRsGmEAfHolGwKceRsWgUbIpyWCwaBZvSHBOLRsGmQAfEolGwKdPesWgUbIq1aywaBZuS7ReLRsGmcDvFolGwKd8esWgUbKqweSwaBZtabBuLRsGmIhvGolGwqctWsWgUbKqzSSwaBZsarR+LRsGmUivHolGwqdeasWgUbKq2WiwaBZvarROLRsGmASvEolGwacO7sWgUbJrxViwaBZuWvB6LRsGmMS/GolGwac8rsWgUbJr0dCwaBZtWPReLRsGmYU/EolGwadvSWDQKNs1bFItGwaYHj2PRKNh04kEsGgWbftyLRaNg05WbsWgUbHozH4tGwaZDM7FoFGz6ZCwaBZtu/YhFo7gedO4Si0Zxvg6T71g0ivNoiK9YNIrr0RAfNApGQ8zEYjGcGYvzcO1HLG4DLrE4DL/5gx9uOn3+B4L8VSKcGYK9AAAAAElFTkSuQmCC"

    ''' <summary>
    ''' Green color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64Green As String = "iVBORw0KGgoAAAANSUhEUgAAAhcAAABQCAIAAAAlecDiAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAErSURBVHhe7dVBDQAwCACxacHE3KEdD/duUg99fwcAGosA0FkEgM4iAHQWAaCzCACdRQDoLAJAZxEAOosA0FkEgM4iAHQWAaCzCACdRQDoLAJAZxEAOosA0FkEgM4iAHQWAaCzCACdRQDoLAJAZxEAOosA0FkEgM4iAHQWAaCzCACdRQDoLAJAZxEAOosA0FkEgM4iAHQWAaCzCACdRQDoLAJAZxEAOosA0FkEgM4iAHQWAaCzCACdRQDoLAJAZxEAOosA0FkEgM4iAHQWAaCzCACdRQDoLAJAZxEAOosA0FkEgM4iAHQWAaCzCACdRQDoLAJAZxEAOosA0FkEgM4iAHQWAaCzCACdRQDoLAJAZxEAOosA0FkEgM4iAHQWAaCzCACdRQDoLAJAtXOG5XGF1fmaaAAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Green Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64GreenExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAGQAAABkCAIAAAD/gAIDAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAALCSURBVHhe7dRBctswEAVRHyQrV+6Q2/nGuUPkahdNdWiKokAAM0DVW2H+qhd4+/PxPu34++v3Ysbasy41Y+1RqZsZa5syYcbaoEa4vc9YpkbgNGPdUSMs1xnrmxphPZixvqgRtJmxPqkRtLmZsY6Wuhk9lhpBm8XQsdQI2qyNG0uNoI0MGkuNoM3/RoylRtBm03Cx1Aja/GSsWGoEbXYMFEuNoM2+UWKpEbR5aIhYagRtjsgfS42gzUHJY6kRtDkucyw1gjZPSRtLjaDNs3LGUiNoc0LCWGoEbc7JFkuNoM1pqWKpEbR5RZ5YagRtXpQklhpBm9dliKVG0KaI8LHUCNqUEjuWGkGbggLHUiNoU1bUWGoEbYoLGUuNoM0V4sVSI2hzkWCx1AjaXCdSLDWCNpcKE0uNoM3VYsRSI2hTQYBYagRt6ug9lhpBm2q6jqVG0KamfmOpEbSprNNYagRt6usxlhpBmya6i6VG0KaVvmKpEbRpqKNYagRt2uollhpBm+a6iKVG0KYH7WOpEbTpRONYagRt+tEylhpBm640i6VG0KY3bWKpEbTpUINYagRt+lQ7lhpBm25VjaVG0KZn9WKpEbTpXKVYagRt+lcjlhpBmxAuj6VG0CaKa2OpEbQJ5MJYagRtYrkqlhpBm3AuiaVG0Cai8rHUCNoEVTiWGkGbuErGUiNoE1qxWGoEbaIrE0uNoE0CBWKpEbTJ4dVYagRt0ngplhpBm0zOx1IjaJPMyVhqBG3yORNLjaBNSk/HUiNok9VzsdQI2iT2RCw1gja5HY2lRtAmvUOx1AjajOBxLDWCNoN4EEuNoM049mKpEbQZyo+x1AjajGY7lhpBmwFtxFIjaDMmx1IjaDOsu1hqhPVgcN+x1AjLdbr5iqVGWEYTPmOpEdajCW9qBI0mbMTSYlo4ls7T2t2ftT5M9vH+DzE5tyqP1qUQAAAAAElFTkSuQmCC"

    ''' <summary>
    ''' Blue color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64Blue As String = "iVBORw0KGgoAAAANSUhEUgAAAWkAAAA7CAIAAAA2KOxRAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAC5SURBVHhe7cehEYAAEASx779eCsCv4fCZicndPQD/9QCLHmDRAyx6gEUPsOgBFj3AogdY9ACLHmDRAyx6gEUPsOgBFj3AogdY9ACLHmDRAyx6gEUPsOgBFj3AogdY9ACLHmDRAyx6gEUPsOgBFj3AogdY9ACLHmDRAyx6gEUPsOgBFj3AogdY9ACLHmDRAyx6gEUPsOgBFj3AogdY9ACLHmDRAyx6gEUPsOgBFj3AogdY9ACLHuDLPS/JE1E+QYFIxgAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Blue Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64BlueExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAGQAAABkCAIAAAD/gAIDAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAK6SURBVHhe7dRJbttQFERRLSTD7H9nmXkBsVWRTZ6oo8Tmd8ABxIdfozvQ6XT6GO748+v3txHrnmmpEeseSn0asa4jU4xYV9Aozk/z3UCjuLxOdgONYjL4+eodjWK+mR39olGwGbG+0CjYnHl3h0bB5sK7LzQKNhPeHaFRsJnz7gWNgs1/vLtAo2BzjXf7aBRsbvBuHI2CzW3eLaNRsLnLu1k0CjaPeLeJRsHmCd4NolGweY53a2gUbJ7m3RQaBZslvNtBo2CzkHcjaBRslvNuAY2CzUu8q0ejYPMq77rRKNi8wbtiNAo27/GuFY2Czdu8q0SjYLMG7/rQKNisxLsyNAo26/GuCY2Czaq8q0GjYLM27zrQKNhswLsCNAo22/AuHY2CzWa8i0ajYLMl73LRKNhszLtQNAo22/MuEY2CzS68i0OjYLMX77LQKNjsyLsgNAo2+/IuBY2Cze68i0CjYHME7+PRKNgcxPtgNAo2x/E+Eo2CzaG8D0OjYHM072PQKNgUwPsANAo2ZfDeG42CTTG8d0WjYFMS7/3QKNgUxnsnNAo25fHeA42CTZG8N0ejYFMq723RKNgUzHtDNAo2ZfPeCo2CTfG8N0GjYFMD7/XRKNhUwntlNAo29fBeE42CTVW8V0OjYFMb73XQKNhUyHsFNAo2dfJ+F42CTbW830KjYFMz79fRKNhUzvtFNAo29fN+BY2CTRO8F6NRsGmF9zI0CjYN8V6ARsGmLd7PolGwaY73U2gUbFrk/RiNgk2jvB+gUbBpl/c9NAo2TfO+iUbBpnXe19Eo2HTA+woaBZs+eItGwaYb3jM0CjY98f5Bo2DTGe9/aBRs+uP9hUbBpkveo9Qd85tGwaZjk4NGMR107/JFo/h+Hc7OPzSKyWiIUep5NApHQ5Dpk4vh2yi1xOQ/a/4wzJ0+/gL3uNZjFH7b5gAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Dark Violet color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64DarkViolet As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAAXSURBVChTY5jCcJlINKp0VCnRShkuAwARtxLsY2CuywAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Dark Violet Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64DarkVioletExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAABfSURBVChTjcq7EYAwDMBQhzlSshAle7EDJcOwAi07II4cn+DYVqXipUlWCTTmoStrhpu3xaeXYxx6O7Lo21GTVo50+nekUNVRTVuOPtRw9FDbUaGuo5NGHKU99xEnIgeqXSmvaH3buwAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Hot Pink color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64HotPink As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAAaSURBVChTY/yfuYWBOMAEpYkAo0pHulIGBgAVfAI4uWJNzQAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Hot Pink Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64HotPinkExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAABgSURBVChTjcrNFUAwEADhjRKcHbWjEDel6IW2aEHGk+cnkt2d0xy+cIyrONqXqUmrhmuH2aaXYwx6O9Lo21GVZo7K9O+oQIuOclpz9KGKo4fqjhI1HZ3U4yhsXe9xIhIBJi8qZKNJ2o4AAAAASUVORK5CYII="

    ''' <summary>
    ''' Orange-Red color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64OrangeRed As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAAuSURBVChTjcfBCQAgDACxLtf9R9J/wEPIJ3P2lw8++OCDDz744IMPPvjgg3/auYGC+BE5ntYhAAAAAElFTkSuQmCC"

    ''' <summary>
    ''' Orange-Red Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64OrangeRedExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAABcSURBVChTjcq7EYAwDMBQhxGoKWkYhP1LGlaAFUA5cnyCY1uVipeOWSLty9iVNcP10+rTyzEOvR1Z9O2oSStHOv07UqjqqKYtRx9qOHqo7ahQ11GmEUdpG0JORE7VHimM9O6epwAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Gold color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64Gold As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAAuSURBVChTjcfBCQAgDACx7r9gx9F/wEPIJ3P2lw8++OCDDz744IMPPvjgg3/aufdXZ+jDJvqgAAAAAElFTkSuQmCC"

    ''' <summary>
    ''' Gold Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64GoldExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAIAAACQKrqGAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAABcSURBVChTjcq7EYAwDMBQhxGoKVmFqRmEhhVgBVCOHJ/g2Fal4qVjkUj7NHZlzXD9vPr0coxDb0cWfTtq0sqRTv+OFKo6qmnL0Ycajh5qOyrUdZRpxFHahpATkRPsgCoe4VzfVQAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Golden color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64Golden As String = "iVBORw0KGgoAAAANSUhEUgAAABoAAAAaCAIAAAAmKNuZAAAACXBIWXMAAA7EAAAOxAGVKw4bAAAAB3RJTUUH5wcRBgUqP1EsUQAAAAd0RVh0QXV0aG9yAKmuzEgAAAAMdEVYdERlc2NyaXB0aW9uABMJISMAAAAKdEVYdENvcHlyaWdodACsD8w6AAAADnRFWHRDcmVhdGlvbiB0aW1lADX3DwkAAAAJdEVYdFNvZnR3YXJlAF1w/zoAAAALdEVYdERpc2NsYWltZXIAt8C0jwAAAAh0RVh0V2FybmluZwDAG+aHAAAAB3RFWHRTb3VyY2UA9f+D6wAAAAh0RVh0Q29tbWVudAD2zJa/AAAABnRFWHRUaXRsZQCo7tInAAAAJUlEQVRIiWN82MPNQD3AREWzRo0bNW7UuFHjRo0bNW7UOJoaBwCgDAGs22eGnwAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Golden Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64GoldenExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAABoAAAAaCAYAAACpSkzOAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsQAAA7EAZUrDhsAAAAHdElNRQfnBxEGBSo/USxRAAAAB3RFWHRBdXRob3IAqa7MSAAAAAx0RVh0RGVzY3JpcHRpb24AEwkhIwAAAAp0RVh0Q29weXJpZ2h0AKwPzDoAAAAOdEVYdENyZWF0aW9uIHRpbWUANfcPCQAAAAl0RVh0U29mdHdhcmUAXXD/OgAAAAt0RVh0RGlzY2xhaW1lcgC3wLSPAAAACHRFWHRXYXJuaW5nAMAb5ocAAAAHdEVYdFNvdXJjZQD1/4PrAAAACHRFWHRDb21tZW50APbMlr8AAAAGdEVYdFRpdGxlAKju0icAAACcSURBVEhLtc0rDoNgFAXhC7ZsoAmSBXYhCLZYVYXDQ6YpBCiP/3HPqHFf8W4fo4mruqeVv5cFMrw+WmhGSAatEZJAe4TcoSOEXKEzhNygK4RcoDuEsqEQhLKgUISSoRiEkqBYhKKhFISioFSEgqEchIKgXIRuIQ+ELiEvhE4hT4QOIW+E/iAFQhtIhdACKRH6QmqEir5uRjViZjYBrnZP1mvHgDIAAAAASUVORK5CYII="

    ''' <summary>
    ''' Beige color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64Beige As String = "iVBORw0KGgoAAAANSUhEUgAAABoAAAAZCAIAAACgvKk3AAAACXBIWXMAAA7EAAAOxAGVKw4bAAAAB3RJTUUH5wcRBgccwt3bSgAAAAd0RVh0QXV0aG9yAKmuzEgAAAAMdEVYdERlc2NyaXB0aW9uABMJISMAAAAKdEVYdENvcHlyaWdodACsD8w6AAAADnRFWHRDcmVhdGlvbiB0aW1lADX3DwkAAAAJdEVYdFNvZnR3YXJlAF1w/zoAAAALdEVYdERpc2NsYWltZXIAt8C0jwAAAAh0RVh0V2FybmluZwDAG+aHAAAAB3RFWHRTb3VyY2UA9f+D6wAAAAh0RVh0Q29tbWVudAD2zJa/AAAABnRFWHRUaXRsZQCo7tInAAAAJElEQVQ4jWM8vjCdgXqAiYpmjRo3atyocaPGjRo3atyocagAALojAgGsgTL1AAAAAElFTkSuQmCC"

    ''' <summary>
    ''' Orange LPR color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64OrangeLPR As String = "iVBORw0KGgoAAAANSUhEUgAAABoAAAAaCAIAAAAmKNuZAAAACXBIWXMAAA7EAAAOxAGVKw4bAAAAB3RJTUUH5wcRBwkYWvFY6gAAAAd0RVh0QXV0aG9yAKmuzEgAAAAMdEVYdERlc2NyaXB0aW9uABMJISMAAAAKdEVYdENvcHlyaWdodACsD8w6AAAADnRFWHRDcmVhdGlvbiB0aW1lADX3DwkAAAAJdEVYdFNvZnR3YXJlAF1w/zoAAAALdEVYdERpc2NsYWltZXIAt8C0jwAAAAh0RVh0V2FybmluZwDAG+aHAAAAB3RFWHRTb3VyY2UA9f+D6wAAAAh0RVh0Q29tbWVudAD2zJa/AAAABnRFWHRUaXRsZQCo7tInAAAAJUlEQVRIiWN8FaLBQD3AREWzRo0bNW7UuFHjRo0bNW7UOJoaBwAPsAGaF8LJSAAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Orange LPR Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64OrangeLPRExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAABoAAAAaCAYAAACpSkzOAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsQAAA7EAZUrDhsAAAAHdElNRQfnBxEHCRha8VjqAAAAB3RFWHRBdXRob3IAqa7MSAAAAAx0RVh0RGVzY3JpcHRpb24AEwkhIwAAAAp0RVh0Q29weXJpZ2h0AKwPzDoAAAAOdEVYdENyZWF0aW9uIHRpbWUANfcPCQAAAAl0RVh0U29mdHdhcmUAXXD/OgAAAAt0RVh0RGlzY2xhaW1lcgC3wLSPAAAACHRFWHRXYXJuaW5nAMAb5ocAAAAHdEVYdFNvdXJjZQD1/4PrAAAACHRFWHRDb21tZW50APbMlr8AAAAGdEVYdFRpdGxlAKju0icAAACWSURBVEhLvc3REYIwEAbhAynGEizEoq2FGnR0lhEGkIRLcr/7tG9fN96vbxN3eTyt/74skNdt0EIzQjJojZAE2iMUDh0hFAqlEAqDcgiFQGcINUMehJogL0LVUAlCVVApQsVQDUJFUC1CbqgFIRfUitApFIFQFopCKAlFInQIRSP0AykQ2kAqhBZIidAEqRHq/4GYmX0AwLxPYDnqQGQAAAAASUVORK5CYII="

    ''' <summary>
    ''' Red LPR color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64RedLPR As String = "iVBORw0KGgoAAAANSUhEUgAAABoAAAAaCAIAAAAmKNuZAAAACXBIWXMAAA7EAAAOxAGVKw4bAAAAB3RJTUUH5wcRBwsVFnZG1QAAAAd0RVh0QXV0aG9yAKmuzEgAAAAMdEVYdERlc2NyaXB0aW9uABMJISMAAAAKdEVYdENvcHlyaWdodACsD8w6AAAADnRFWHRDcmVhdGlvbiB0aW1lADX3DwkAAAAJdEVYdFNvZnR3YXJlAF1w/zoAAAALdEVYdERpc2NsYWltZXIAt8C0jwAAAAh0RVh0V2FybmluZwDAG+aHAAAAB3RFWHRTb3VyY2UA9f+D6wAAAAh0RVh0Q29tbWVudAD2zJa/AAAABnRFWHRUaXRsZQCo7tInAAAAJUlEQVRIiWO8wMLCQD3AREWzRo0bNW7UuFHjRo0bNW7UOJoaBwCdNwEMXKv50QAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Red LPR Excluded color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64RedLPRExcluded As String = "iVBORw0KGgoAAAANSUhEUgAAABoAAAAaCAYAAACpSkzOAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsQAAA7EAZUrDhsAAAAHdElNRQfnBxEHCxUWdkbVAAAAB3RFWHRBdXRob3IAqa7MSAAAAAx0RVh0RGVzY3JpcHRpb24AEwkhIwAAAAp0RVh0Q29weXJpZ2h0AKwPzDoAAAAOdEVYdENyZWF0aW9uIHRpbWUANfcPCQAAAAl0RVh0U29mdHdhcmUAXXD/OgAAAAt0RVh0RGlzY2xhaW1lcgC3wLSPAAAACHRFWHRXYXJuaW5nAMAb5ocAAAAHdEVYdFNvdXJjZQD1/4PrAAAACHRFWHRDb21tZW50APbMlr8AAAAGdEVYdFRpdGxlAKju0icAAACYSURBVEhLtc3JDYNAEAXRxpp8kA+OwgdHSxxARGMVshE7s/SvU91eM4QQTVz7ftrj97JAxq7XQn+EZNASIQm0RcgdOkLIFTpDyA26QsgFukOoGkpBqApKRagYykGoCMpFKBsqQSgLKkUoGapBKAmqRegW8kDoEvJC6BTyROgQ8kZoBykQWkEqhGZIidAEqRFq4ucV1YiZ2RfBFE+MRYJ7zwAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Violet color image base 64 value
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Base64Violet As String = "iVBORw0KGgoAAAANSUhEUgAAAA4AAAAOCAYAAAAfSC3RAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsQAAA7EAZUrDhsAAAAhSURBVDhPY2yXPPWfgQzABKVJBqMa8YBRjXgAvTUyMAAAq2YChVmChGwAAAAASUVORK5CYII="

#End Region

    ''' <summary>
    ''' Write data to CSV file
    ''' </summary>
    ''' <param name="fileName">The filename to write</param>
    ''' <param name="headers">The list of headers</param>
    ''' <param name="contents">The list of data</param>
    ''' <remarks></remarks>
    Public Shared Sub WriteCSV(ByVal fileName As String,
                               ByVal headers As List(Of String),
                               ByVal contents As List(Of List(Of String)))
        Dim sw As StreamWriter = Nothing
        Try
            ' False means an existing file is overwritten, not appended to. A StreamWriter opened
            ' on a path writes UTF-8 without a byte order mark.
            sw = New StreamWriter(fileName, False)
            ' Fields are joined exactly as given, with no quoting or escaping. Any field
            ' containing a comma, a double quote or a line break must already be quoted by the
            ' caller.
            sw.Write(String.Join(CSVSeparator, headers))

            ' Each inner list becomes one row. Row lengths are not checked against the number of
            ' headers.
            For Each itm In contents
                ' Each row is preceded by a newline rather than followed by one, so the file ends
                ' without a trailing line break.
                sw.Write(sw.NewLine)
                sw.Write(String.Join(CSVSeparator, itm))
            Next
        Catch ex As Exception
            ' Failures are logged, not rethrown. The caller gets no signal, and a partly written
            ' file may remain on disk.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            ' sw is Nothing when the constructor itself failed, for example on a bad path or a
            ' locked file. Otherwise whatever was written so far is flushed and the file is
            ' closed.
            If Not IsNothing(sw) Then
                sw.Flush()
                sw.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Write recorded thumbnail into an html file
    ''' </summary>
    ''' <param name="fileName">The filename of the html file</param>
    ''' <param name="headers">The info list of project</param>
    ''' <remarks></remarks>
    Public Shared Sub WriteRecordedThumbnailAsHtml(ByVal fileName As String,
                                                ByVal headers As Dictionary(Of String, String),
                                                ByVal contents As ObservableCollection(Of ThumbnailSearchItem))

        Dim sw As StreamWriter = Nothing
        Try
            ' False overwrites any existing report file of the same name.
            sw = New StreamWriter(fileName, False)

            ' Write HTML stating elements 
            sw.Write(StartHtml)
            sw.Write(sw.NewLine)

            ' Write image style 
            sw.Write(_Header)
            sw.Write(sw.NewLine)

            ' Write HTML strating body elements 
            sw.Write(_StartBody)
            sw.Write(sw.NewLine)

            ' Adds empty line continue the paragraph
            sw.Write(_Br)

            ' Writes header info
            WriteHtmlHeader(headers, sw)
            sw.Write(sw.NewLine)

            ' Adds empty line continue the paragraph
            sw.Write(_Br)

            ' Writes image list of recorded thumbnail
            WriteHtmlContent(contents, sw)
            sw.Write(sw.NewLine)

            ' Write HTML ending body elements     
            sw.Write(_EndBody)
            sw.Write(sw.NewLine)

            ' Write HTML ending elements 
            sw.Write(EndHtml)
        Catch ex As Exception
            ' Logged and not rethrown. Because output stops at the point of failure, the file can
            ' be left without its closing body and html tags.
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            ' Runs after both success and failure, so the partial output is kept on disk.
            If Not IsNothing(sw) Then
                sw.Flush()
                sw.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Write header info into an html file
    ''' </summary>
    ''' <param name="headers">The info list of project</param>
    ''' <param name="streamWriter">The information of streamWriter</param>
    ''' <remarks></remarks>
    Private Shared Sub WriteHtmlHeader(ByVal headers As Dictionary(Of String, String),
                                   ByVal streamWriter As StreamWriter)

        ' Write HTML strating table elements 
        streamWriter.Write(streamWriter.NewLine)
        streamWriter.Write(_StartTable)

        ' Writes one two-cell row per entry, in the dictionary's enumeration order. Keys and
        ' values are written without encoding, so any markup in them is interpreted as HTML.
        For Each headerItem In headers

            streamWriter.Write(streamWriter.NewLine)
            streamWriter.Write(_StartTr)

            streamWriter.Write(streamWriter.NewLine)
            streamWriter.Write(_StartTdHeader)
            streamWriter.Write(headerItem.Key)
            streamWriter.Write(_EndTd)

            ' Write html paragraph which wraps text after reaching the end of the row
            streamWriter.Write(streamWriter.NewLine)
            streamWriter.Write(_StartTd)

            ' A Nothing value leaves the value cell empty instead of throwing.
            If Not IsNothing(headerItem.Value) Then
                ' Each line of the value gets its own div, so multi-line values keep their line
                ' breaks in HTML.
                For Each detail In headerItem.Value.Split(Environment.NewLine)
                    streamWriter.Write(_StartDiv)
                    streamWriter.Write(detail)
                    streamWriter.Write(_EndDiv)
                    streamWriter.Write(streamWriter.NewLine)
                Next
            End If
            streamWriter.Write(_EndTd)

            streamWriter.Write(streamWriter.NewLine)
            streamWriter.Write(_EndTr)
        Next

        ' Write HTML ending table elements 
        streamWriter.Write(streamWriter.NewLine)
        streamWriter.Write(_EndTable)
        streamWriter.Write(streamWriter.NewLine)
    End Sub

    ''' <summary>
    ''' Write image list info into an html file
    ''' </summary>
    ''' <param name="contents">The recorded thumbnail list</param>
    ''' <param name="streamWriter">The information of streamWriter</param>
    ''' <remarks></remarks>
    Private Shared Sub WriteHtmlContent(ByVal contents As ObservableCollection(Of ThumbnailSearchItem),
                                  ByVal streamWriter As StreamWriter)
        Dim dtfi As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
        ' Uses the current culture's short date plus long time pattern, read once per report.
        ' Under en-US this gives "M/d/yyyy h:mm:ss tt".
        Dim dateTimePattern As String = String.Intern(String.Format("{0} {1}", dtfi.ShortDatePattern, dtfi.LongTimePattern))

        streamWriter.Write(streamWriter.NewLine)
        streamWriter.Write(_StartDivRow)
        ' Every thumbnail of every item goes into one row div as its own floated column, in
        ' collection order. An empty collection produces an empty row div.
        For Each data As ThumbnailSearchItem In contents
            For Each thumbnail In data.ListThumbnail
                ' Write div column
                streamWriter.Write(streamWriter.NewLine)
                streamWriter.Write(_StartDivColumn)

                ' Write HTML strating table elements 
                streamWriter.Write(streamWriter.NewLine)
                streamWriter.Write(_StartTable)

                ' Write HTML strating tr elements 
                streamWriter.WriteLine(_StartTr)

                ' Write html td genration for Camera Name
                streamWriter.WriteLine(_StartTdCameraName)

                ' Write div date item
                streamWriter.WriteLine(_DevItem)
                ' The label div is 45px wide and right-aligned, so the labels line up at the
                ' colon. Label text comes from resources and is written without encoding.
                streamWriter.WriteLine(String.Format("{0} {1}:&nbsp;{2}", _DevItemLabel, My.Resources.Resources.DateLabel, _EndDiv))
                streamWriter.WriteLine(String.Format("{0} {1} {2}", _DevItemContent, thumbnail.DateThumbnailItem.ToString(dateTimePattern), _EndDiv))
                streamWriter.WriteLine(_EndDiv)

                ' Write div camera item
                streamWriter.WriteLine(_DevItem)
                streamWriter.WriteLine(String.Format("{0} {1}:&nbsp;{2}", _DevItemLabel, My.Resources.Resources.Camera, _EndDiv))
                ' An exception from here on stops the report at this card. The caller logs it and
                ' closes the file without writing the closing tags.
                Dim encodedCameraName As String = WebUtility.HtmlEncode(thumbnail.CameraInfo.CameraName)
                ' The same encoded name fills the title attribute and the visible text. HtmlEncode
                ' escapes quotes as well as angle brackets and ampersands, so a name containing a
                ' double quote cannot end the title attribute early. The content div clips long
                ' names with an ellipsis, so the title tooltip is where the full name shows.
                streamWriter.WriteLine(String.Format("{0} {1}{2}", _DevItemContent.Replace(CameraNameParam, encodedCameraName), encodedCameraName, _EndDiv))
                streamWriter.WriteLine(_EndDiv)

                ' write html td genration for plate number (licence-plate thumbnails carry one)
                Dim plateNumber = TryCast(thumbnail, LPRThumbnail)?.PlateNumber
                If Not String.IsNullOrEmpty(plateNumber) Then
                    streamWriter.WriteLine(_DevItem)
                    streamWriter.WriteLine(String.Format("{0} {1}:&nbsp;{2}", _DevItemLabel, My.Resources.Resources.PlateLabel, _EndDiv))
                    ' The plate text is encoded the same way as the camera name, so markup
                    ' characters appear as text.
                    streamWriter.WriteLine(String.Format("{0} {1}{2}", _DevItemContent, WebUtility.HtmlEncode(plateNumber), _EndDiv))
                    streamWriter.WriteLine(_EndDiv)
                End If

                streamWriter.WriteLine(_EndTd)
                streamWriter.WriteLine(_EndTr)

                ' Write HTML strating tr elements 
                streamWriter.WriteLine(_StartTrImage)

                ' Define starting elements for generate cell contatinaing thumbnail
                Dim isLPREvent As Boolean = thumbnail.SourceType.ToString().ToLower().Equals(SystemType.LPR.ToString().ToLower())
                ' LPR cells use the "container" class, which is position: relative. Absolutely
                ' positioned children such as the bottom-right plate box are then placed against
                ' this cell.
                streamWriter.WriteLine(IIf(isLPREvent, _StartTdLRP, _StartTd))

                ' Scaling image
                Dim width As Integer = thumbnail.ThumbnailImage.Width
                Dim height As Integer = thumbnail.ThumbnailImage.Height
                If width > ImageMaxWidth Then
                    ' Scales the height by the same factor as the width to keep the aspect ratio.
                    ' "/" gives a Double, which is rounded when stored in an Integer. For example,
                    ' 400x300 becomes 200x150 here.
                    height = (height * ImageMaxWidth) / width
                    width = ImageMaxWidth
                End If
                If height > ImageMaxHeight Then
                    ' This second pass works on the already narrowed size, so both limits hold
                    ' afterwards: 200x150 becomes 133x100 (200*100/150 = 133.3, rounded). Images
                    ' already within 200x100 keep their own size and are never enlarged. The guard
                    ' conditions mean the divisor is never zero.
                    width = (width * ImageMaxHeight) / height
                    height = ImageMaxHeight
                End If
                ' The integers are written as decimal text in the attributes, for example
                ' height="100" width="133".
                streamWriter.Write(_StartImgBase64.Replace(ImgWidthParam, width).Replace(ImgHeightParam, height))
                ' The thumbnail data is written straight into the data URI that the start constant
                ' declares as PNG.
                streamWriter.Write(thumbnail.ThumbnailBase64)
                streamWriter.Write(_EndImgBase64)
                streamWriter.Write(streamWriter.NewLine)

                streamWriter.WriteLine(_EndTd)
                streamWriter.WriteLine(_EndTr)

                ' Write HTML ending table elements 
                streamWriter.WriteLine(_EndTable)

                ' Write html ending div tag
                streamWriter.WriteLine(_EndDiv)

            Next
        Next
        ' Closes the single row div opened before the loop.
        streamWriter.Write(streamWriter.NewLine)
        streamWriter.Write(_EndDiv)
    End Sub

    ''' <summary>
    ''' Generate the content of color
    ''' </summary>
    ''' <param name="colorName">The value of color</param>
    ''' <remarks></remarks>
    Public Shared Function CreateHtmlImageColor(ByVal colorName As String, ByVal isExcluded As Boolean, Optional ByVal isLPR As Boolean = False) As String
        Dim imageColor As New StringBuilder
        ' Fixed 13x13 display size. The browser scales each swatch to this size whatever its
        ' stored pixel size.
        Dim width As Integer = 13
        Dim height As Integer = 13
        imageColor.Append(_StartImgColorBase64.Replace(ImgWidthParam, width).Replace(ImgHeightParam, height))

        ' colorName must not be Nothing, because ToLower is called on it. The input is lower-cased
        ' and each hex literal is lower-cased too, so "#FF69B4" and "#ff69b4" both match. The
        ' ColorValue names match only if they are declared in lower case.
        Select Case colorName.ToLower
            Case ColorValue.black.ToString, "#000000".ToLower
                If isExcluded Then
                    imageColor.Append(Base64BlackExcluded)
                Else
                    imageColor.Append(Base64Black)
                End If
            Case ColorValue.gray.ToString, "#808080".ToLower
                If isExcluded Then
                    imageColor.Append(Base64GrayExcluded)
                Else
                    imageColor.Append(Base64Gray)
                End If
            Case ColorValue.white.ToString, "#FEFEFE".ToLower
                If isExcluded Then
                    imageColor.Append(Base64WhiteExcluded)
                Else
                    imageColor.Append(Base64White)
                End If
            Case ColorValue.brown.ToString, "#81481F".ToLower
                If isExcluded Then
                    imageColor.Append(Base64SaddleBrownExcluded)
                Else
                    imageColor.Append(Base64SaddleBrown)
                End If
            ' Orange maps to the LPR orange images, not to Base64Orange.
            Case ColorValue.orange.ToString, "#EA5428".ToLower
                If isExcluded Then
                    imageColor.Append(Base64OrangeLPRExcluded)
                Else
                    imageColor.Append(Base64OrangeLPR)
                End If
            Case ColorValue.yellow.ToString, "#FEFE54".ToLower
                If isExcluded Then
                    imageColor.Append(Base64YellowExcluded)
                Else
                    imageColor.Append(Base64Yellow)
                End If
            Case ColorValue.green.ToString, "#377E22".ToLower
                If isExcluded Then
                    imageColor.Append(Base64GreenExcluded)
                Else
                    imageColor.Append(Base64Green)
                End If
            Case ColorValue.blue.ToString, "#0000F4".ToLower
                If isExcluded Then
                    imageColor.Append(Base64BlueExcluded)
                Else
                    imageColor.Append(Base64Blue)
                End If
            Case ColorValue.purple.ToString, "#9400D3".ToLower
                If isExcluded Then
                    imageColor.Append(Base64DarkVioletExcluded)
                Else
                    imageColor.Append(Base64DarkViolet)
                End If
            Case ColorValue.pink.ToString, "#FF69B4".ToLower
                If isExcluded Then
                    imageColor.Append(Base64HotPinkExcluded)
                Else
                    imageColor.Append(Base64HotPink)
                End If
            ' Red maps to the LPR red images.
            Case ColorValue.red.ToString, "#D00404".ToLower
                If isExcluded Then
                    imageColor.Append(Base64RedLPRExcluded)
                Else
                    imageColor.Append(Base64RedLPR)
                End If
            ' "golden" and "gold" share one swatch.
            Case ColorValue.golden.ToString, ColorValue.gold.ToString, "#E18C0B".ToLower
                If isExcluded Then
                    imageColor.Append(Base64GoldenExcluded)
                Else
                    imageColor.Append(Base64Golden)
                End If
            ' Beige and violet have no excluded image, so isExcluded has no effect for them.
            Case ColorValue.beige.ToString, "#C7A167".ToLower
                imageColor.Append(Base64Beige)
            Case ColorValue.violet.ToString, "#8719CA".ToLower
                imageColor.Append(Base64Violet)
        End Select
        ' Always appended, even when no case matched. An unknown colour name therefore yields an
        ' img tag with an empty base64 payload.
        imageColor.Append(_EndImgBase64)

        Return imageColor.ToString()
    End Function

    ''' <summary>
    ''' Generate the content of Face Filter thumbnail
    ''' </summary>
    ''' <param name="imageBase64String">The thumbnail base 64 Filter</param><remarks></remarks>
    Public Shared Function CreateFaceFilterImage(ByVal imageBase64String As String)
        Dim imageFaceFilter As New StringBuilder
        ' Face-filter thumbnails are shown at 36x36 regardless of their real size or aspect ratio.
        ' imageBase64String is inserted as given and is declared as PNG by the data URI prefix.
        Dim width As Integer = 36
        Dim height As Integer = 36
        imageFaceFilter.Append(_StartImgBase64.Replace(ImgWidthParam, width).Replace(ImgHeightParam, height))
        imageFaceFilter.Append(imageBase64String)
        imageFaceFilter.Append(_EndImgBase64)

        Return imageFaceFilter.ToString()
    End Function
End Class
