' Implements a timeline event for the Genetec SDK's timeline that marks a span of time by its
' start and duration. It renders as a solid white rectangle filling the whole area the timeline
' gives it.
Imports System.Windows
Imports System.Windows.Media
Imports Genetec.Sdk.Media.Timeline

Public Class Sequences
    Implements ITimelineEvent

    Private _Duration As TimeSpan
    Private _EventTime As Date

    Public Property Duration As TimeSpan Implements ITimelineEvent.Duration
        Get
            Return _Duration
        End Get
        Private Set(ByVal value As TimeSpan)
            _Duration = value
        End Set
    End Property

    Public Property EventTime As Date Implements ITimelineEvent.EventTime
        Get
            Return _EventTime
        End Get
        Private Set(ByVal value As Date)
            _EventTime = value
        End Set
    End Property

    ''' <summary>
    ''' The duration is end minus begin; an end before the begin yields a negative TimeSpan that is
    ''' stored unchanged.
    ''' </summary>
    Public Sub New(ByVal beginTime As Date, ByVal endTime As Date)
        Me.New(beginTime, endTime - beginTime)
    End Sub

    Public Sub New(ByVal dateTime As Date, ByVal durationTime As TimeSpan)
        EventTime = dateTime
        Duration = durationTime
    End Sub

    Public Function GetVisual(ByVal constraint As Rect) As Visual Implements ITimelineEvent.GetVisual
        Dim visual = New DrawingVisual()
        Dim dc = visual.RenderOpen()

        'Rectangle drawing area
        dc.DrawRectangle(New SolidColorBrush(Colors.White), Nothing, constraint)

        ' Closing the drawing context commits the rectangle into the visual before it is returned.
        dc.Close()

        Return visual
    End Function
End Class
