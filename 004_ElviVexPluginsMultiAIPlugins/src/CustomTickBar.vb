' Three WPF tick bars that draw text labels along a slider's track and then let the base class
' draw the tick marks on top. Each override takes the usable width as ActualWidth minus
' ReservedSpace and works out the pixel distance between ticks. It then centres its text
' horizontally on a tick. The first bar gives each tick one of three localized strings in order,
' the second draws one fixed string at the first tick after Minimum, and the third draws an empty
' string at that same spot.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Public Class CustomTickBar
    Inherits TickBar

    Protected Overrides Sub OnRender(dc As DrawingContext)
        ' Labels run low, average, high; only three exist, so any tick beyond the third gets an
        ' empty label.
        Dim mTickBarTextList As List(Of String) = New List(Of String) From {My.Resources.Resources.DisplayTextLow, My.Resources.Resources.DisplayTextAverage, My.Resources.Resources.DisplayTextHigh}
        Dim mTickBarTextArray As String() = mTickBarTextList.ToArray()

        Dim text As FormattedText
        Dim ts As Size = New Size(Me.ActualWidth, Me.ActualHeight)
        Dim range As Double = Maximum - Minimum
        Dim offset As Double = ReservedSpace * 0.5
        ts.Width = ts.Width - ReservedSpace
        ' This is the pixel distance per tick step. With ActualWidth 220, ReservedSpace 20,
        ' Minimum 0, Maximum 2 and TickFrequency 1, segment is 200 * 1 / 2 = 100, and the
        ' half-ReservedSpace offset of 10 puts the labels at x = 10, 110 and 210.
        Dim segment As Double = ts.Width * TickFrequency / (Maximum - Minimum)

        Dim Index As Integer = 0
        For i As Double = 0 To range Step TickFrequency
            Dim mTickBarText As String
            Try
                mTickBarText = mTickBarTextArray(Index)
            Catch ex As System.IndexOutOfRangeException
                mTickBarText = String.Empty
                Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            End Try
            text = New FormattedText(mTickBarText,
                                     Globalization.CultureInfo.CurrentCulture,
                                     FlowDirection.LeftToRight,
                                     New Typeface("Roboto"),
                                  12,
                                  New BrushConverter().ConvertFrom("#E5E5E5"),
                                  VisualTreeHelper.GetDpi(Me).PixelsPerDip)
            ' Position comes from the label counter, not the loop value; half the text width is
            ' subtracted so the label's centre sits on the tick, 45 pixels down.
            dc.DrawText(text, New Point((segment * Index) + offset - text.Width / 2, 45))
            Index += 1
        Next
        MyBase.OnRender(dc)
    End Sub

End Class

Public Class CustomTickBarAdjustAll
    Inherits TickBar
    Private ReadOnly TickBarText As String = My.Resources.Resources.DisplayTextAdjustAll
    Protected Overrides Sub OnRender(dc As DrawingContext)
        Dim text As FormattedText
        Dim ts As Size = New Size(Me.ActualWidth, Me.ActualHeight)
        Dim range As Double = Maximum - Minimum
        Dim offset As Double = ReservedSpace * 0.5
        ts.Width = ts.Width - ReservedSpace
        Dim segment As Double = ts.Width * TickFrequency / (Maximum - Minimum)
        Dim mTickBarText As String = TickBarText
        text = New FormattedText(mTickBarText,
                            Globalization.CultureInfo.CurrentCulture,
                            FlowDirection.LeftToRight,
                            New Typeface("Verdana"),
                            8,
                            Brushes.White,
                            VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        ' One segment from the start, so the label centres on the first tick after Minimum, 10
        ' pixels down.
        dc.DrawText(text, New Point((segment) + offset - text.Width / 2, 10))

        MyBase.OnRender(dc)
    End Sub
End Class

Public Class CustomerTickBarNonTitle
    Inherits TickBar

    Protected Overrides Sub OnRender(dc As DrawingContext)
        Dim text As FormattedText
        Dim ts = New Size(Me.ActualWidth, Me.ActualHeight)
        Dim range = Maximum - Minimum
        Dim offset = ReservedSpace * 0.5
        ts.Width = ts.Width - ReservedSpace
        Dim segment = ts.Width * TickFrequency / (Maximum - Minimum)

        Dim mTickBarText As String = String.Empty
        text = New FormattedText(mTickBarText,
                            Globalization.CultureInfo.CurrentCulture,
                            FlowDirection.LeftToRight,
                            New Typeface("Verdana"),
                            8,
                            Brushes.White,
                            VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        dc.DrawText(text, New Point(segment + offset - (text.Width) / 2, 10))
        MyBase.OnRender(dc)
    End Sub
End Class
