''' <summary>
''' The timeline's scale: a tick and a time label (in the camera's time zone) at regular steps
''' across the range, about ten per width.
''' </summary>
Public Class TicksLayer
    Inherits VisualsLayer

    Private Shared ReadOnly StepSeconds As Integer() = {1, 5, 10, 30, 60, 300, 600, 1800, 3600, 10800, 21600}

    Public Sub Draw(ByVal beginTime As DateTime, ByVal endTime As DateTime, ByVal timeZone As TimeZoneInfo)
        Clear()
        If endTime <= beginTime OrElse InternalWidth = 0 Then
            Return
        End If
        Dim rangeSeconds As Double = (endTime - beginTime).TotalSeconds
        Dim tickStep As Integer = StepSeconds.FirstOrDefault(Function(s) rangeSeconds / s <= 10)
        If tickStep = 0 Then tickStep = StepSeconds.Last()
        Dim visual As New DrawingVisual()
        Using dc As DrawingContext = visual.RenderOpen()
            Dim pen As New Pen(Brushes.White, 1)
            Dim firstTick As New DateTime((beginTime.Ticks \ TimeSpan.TicksPerSecond \ tickStep + 1) * tickStep * TimeSpan.TicksPerSecond, beginTime.Kind)
            Dim tick As DateTime = firstTick
            While tick < endTime
                Dim x As Double = (tick - beginTime).TotalMilliseconds * InternalWidth / (endTime - beginTime).TotalMilliseconds
                dc.DrawLine(pen, New Point(x, 0), New Point(x, 4))
                Dim label As String = TimeZoneInfo.ConvertTime(DateTime.SpecifyKind(tick, DateTimeKind.Utc), timeZone).ToString("HH:mm:ss")
                dc.DrawText(New FormattedText(label, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), 10, Brushes.White, VisualTreeHelper.GetDpi(Me).PixelsPerDip), New Point(x + 2, 4))
                tick = tick.AddSeconds(tickStep)
            End While
        End Using
        AddChild(visual)
    End Sub

End Class
