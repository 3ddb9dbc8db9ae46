Imports System.Windows

Public Interface ITimelineEvent
    ''' <summary>
    ''' Builds the drawing for an event within the given rectangle.
    ''' </summary>
    Function GetVisual(ByVal constraint As Rect) As System.Windows.Media.Visual

End Interface
