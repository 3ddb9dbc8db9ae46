''' <summary>
''' A timeline layer that shows the drawing visuals added to it, over its own area.
''' </summary>
Public Class VisualsLayer
    Inherits FrameworkElement

    Private ReadOnly _Visuals As VisualCollection

    Public Sub New()
        _Visuals = New VisualCollection(Me)
    End Sub

    Public ReadOnly Property InternalWidth As Double
        Get
            Return If(ActualWidth > 0, ActualWidth, 0)
        End Get
    End Property

    Public ReadOnly Property InternalHeight As Double
        Get
            Return If(ActualHeight > 0, ActualHeight, 0)
        End Get
    End Property

    ''' <summary>
    ''' The event's span in layer pixels when beginTime..endTime fills the width: X may be negative or
    ''' beyond the width for events outside the range.
    ''' </summary>
    Public Function GetConstraint(ByVal timelineEvent As ITimelineEvent, ByVal width As Double, ByVal height As Double, ByVal beginTime As DateTime, ByVal endTime As DateTime) As Rect
        If endTime <= beginTime Then
            Return New Rect(0, 0, 0, height)
        End If
        Dim pixelsPerMillisecond As Double = width / (endTime - beginTime).TotalMilliseconds
        Dim x As Double = (timelineEvent.EventTime - beginTime).TotalMilliseconds * pixelsPerMillisecond
        Return New Rect(x, 0, Math.Max(0, timelineEvent.Duration.TotalMilliseconds * pixelsPerMillisecond), height)
    End Function

    Public Sub AddChild(ByVal visual As Visual)
        _Visuals.Add(visual)
    End Sub

    Public Sub Clear()
        _Visuals.Clear()
    End Sub

    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            Return _Visuals.Count
        End Get
    End Property

    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        Return _Visuals(index)
    End Function

End Class
