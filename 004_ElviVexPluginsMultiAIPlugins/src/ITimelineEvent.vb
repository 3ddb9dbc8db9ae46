' Describes one timeline event by its start time and duration, and draws it as a WPF visual within
' a given rectangle.
Imports System.Windows

Public Interface ITimelineEvent
    ReadOnly Property EventTime As Date
    ReadOnly Property Duration As TimeSpan
    Function GetVisual(ByVal constraint As Rect) As System.Windows.Media.Visual

End Interface
