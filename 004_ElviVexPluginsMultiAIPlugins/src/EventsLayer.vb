' Places timeline event visuals on a layer for a visible time window. Draw passes each event to
' InsertEvent. InsertEvent gets the event's rectangle from GetConstraint at the layer's internal
' size. It skips events lying wholly left of zero or starting past the right edge. It trims
' rectangles that begin before zero, then adds the visual at that left position, top zero.
Imports VideoCenter.Common
Imports VideoCenter.Common.Timeline.TimelineEvents
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls

Public Class EventsLayer
    Inherits VisualsLayer

    Public Sub Draw(beginTime As DateTime, endTime As DateTime, events As List(Of ITimelineEvent))
        For Each anEvent In events
            InsertEvent(anEvent, beginTime, endTime)
        Next
    End Sub

    Private Sub InsertEvent(timelineEvent As ITimelineEvent, beginTime As DateTime, endTime As DateTime)
        Dim constraint As Rect = GetConstraint(timelineEvent, InternalWidth, InternalHeight, beginTime, endTime)
        Dim visualWidth As Double = InternalWidth

        'fliter Event which on left side
        If constraint.Left < 0 AndAlso constraint.Right < 0 Then
            Return
        End If

        'fliter Event which on right side
        If constraint.Left > visualWidth Then
            Return
        End If

        Dim x As Double = constraint.X

        'move Event Begin to x=0
        If x < 0 AndAlso constraint.Width + x >= 0 Then
            constraint.Width = constraint.Width + x
            constraint.X = 0
            x = 0
        End If

        Dim visual As Visual = timelineEvent.GetVisual(constraint)

        ' Events that supply no visual are left out of the layer.
        If visual Is Nothing Then
            Return
        End If

        'insert Event

        visual.SetValue(Canvas.LeftProperty, x)
        visual.SetValue(Canvas.TopProperty, CDbl(0))
        AddChild(visual)
    End Sub
End Class
