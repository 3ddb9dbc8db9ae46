' Implements a timeline event for the Genetec SDK's timeline that stores a start time, a duration
' and a motion value. It draws that value as a semi-transparent green bar standing on the bottom
' edge of the given area, its height being EventValue percent of the area's height.
Imports System.Windows
Imports System.Windows.Media
Imports Genetec.Sdk.Media.Timeline
Public Class MotionEvent
    Implements ITimelineEvent

    Private _Duration As TimeSpan
    Private _EventTime As Date
    Private _EventValue As UInt32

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

    Public Property EventValue As UInt32
        Get
            Return _EventValue
        End Get
        Private Set(ByVal value As UInt32)
            _EventValue = value
        End Set
    End Property

    Public Sub New(ByVal dateTime As Date, ByVal durationTime As TimeSpan, ByVal motionValue As UInteger)
        EventTime = dateTime
        Duration = durationTime
        EventValue = motionValue
    End Sub

    Public Function GetVisual(ByVal constraint As Rect) As Visual Implements ITimelineEvent.GetVisual
        Dim visual = New DrawingVisual()
        Dim dc = visual.RenderOpen()

        Dim r As Rect = constraint

        ' Example: an area 40 high with EventValue 25 gives a bar 40 * 25 / 100 = 10 high.
        r.Height = constraint.Height * EventValue / 100

        ' With those numbers Y = 40 - 10 = 30, so the bar ends at the bottom edge.
        r.Y = constraint.Height - r.Height

        Dim color = Colors.Green
        ' Alpha 192 of 255 leaves the bar about three quarters opaque.
        color.A = 192

        dc.DrawRectangle(New SolidColorBrush(color), Nothing, r)

        dc.Close()

        Return visual
    End Function
End Class
