' A WPF timeline control that maps a UTC time window, held by an injected data provider, onto the
' width of its canvas. It draws stacked layers for ticks, sequences, motions, the not-yet-elapsed
' future and a highlighted fired event. Dragging the canvas pans the window, the wheel zooms
' between 30 seconds and one day, and clicks or thumb drags move a cursor time that the host hears
' about through CursorTimeChanged and the drag events. Every range change in this class goes
' through SetTimelineRange, which updates the provider and redraws all layers, while provider data
' events redraw only their own layer. Initalize must run before any code path that reads the time
' bounds, including the first tick of the future timer started in the constructor; Dispose
' detaches the provider handlers and stops that timer.
Imports Genetec.Sdk.Media
Imports Genetec.Sdk
Imports System.Windows.Threading
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class GenetecVideoTimeline
    Implements IDisposable

#Region "Fields"

    ''' <summary>
    ''' Upper bound, in seconds, for the visible span when zooming out; 86400 seconds is one day.
    ''' </summary>
    Private Const MaximumRange As Integer = 86400
    ''' <summary>
    ''' Lower bound, in seconds, for the visible span when zooming in.
    ''' </summary>
    Private Const MinimumRange As Integer = 30
    ''' <summary>
    ''' Fraction of the span used as the auto-scroll margin; a 600-second window gives a 30-second
    ''' near margin and a 570-second far margin.
    ''' </summary>
    Private Const ScrollThreshold As Double = 0.05
    ''' <summary>
    ''' Interval of the timer that throttles CursorTimeChanged while the thumb is being dragged.
    ''' </summary>
    Private Const CursorTimeChangedRefreshRate As Integer = 500 ' Milliseconds
    ''' <summary>
    ''' Set by each drag delta and cleared when the throttle timer raises the event, so a tick with
    ''' no movement raises nothing.
    ''' </summary>
    Private _CursorDragged As Boolean
    ''' <summary>
    ''' Kept in UTC; DateTime.MinValue equals Nothing, so AutoScroll does nothing until a cursor
    ''' time is set.
    ''' </summary>
    Private _CursorTime As DateTime = DateTime.MinValue
    Private _SnapToCursor As Boolean
    ''' <summary>
    ''' Created fresh at each drag start and stopped at drag completion.
    ''' </summary>
    Private _TimerCursorTimeChanged As DispatcherTimer
    'Drawing
    Private _OldPtClicked As Point
    ''' <summary>
    ''' Pan baseline: the previous mouse position, so each move shifts the window only by the
    ''' increment since the last move.
    ''' </summary>
    Private _OldPtMoving As Point
    ''' <summary>
    ''' Drawn from DataProvider.Sequences and cleared on every redraw.
    ''' </summary>
    Private _LayerSequences As EventsLayer
    ''' <summary>
    ''' Drawn from DataProvider.Motions and cleared on every redraw.
    ''' </summary>
    Private _LayerMotions As EventsLayer

    ''' <summary>
    ''' Holds one shaded rectangle from the current time to the right edge.
    ''' </summary>
    Private _LayerFuture As VisualsLayer ' use event visuals layer
    Private _LayerTick As TicksLayer

    ''' <summary>
    ''' Holds the yellow five-second band that starts at FiredEventTime.
    ''' </summary>
    Private _LayerFiredEvent As VisualsLayer

    '------------PlayBack-Settings----------
    Private _PlaybackViewModel As PlaybackViewModel
    ''' <summary>
    ''' Loaded in the constructor and changed by OnPlaybackConfigChanged; when false, DrawFireArea
    ''' returns immediately.
    ''' </summary>
    Private _PlaybackMode As Boolean
    ''' <summary>
    ''' Seconds before the fired event that the playback area begins.
    ''' </summary>
    Private _PrePlaybackTime As Integer
    ''' <summary>
    ''' Seconds after the fired event that the playback area ends.
    ''' </summary>
    Private _PostPlaybackTime As Integer
    ''' <summary>
    ''' Added to TimelineEvent only while playback mode is on, and removed when it is turned off.
    ''' </summary>
    Private _LayerFiredArea As VisualsLayer

    '------------Bracket Options------------
    Private _BracketColor As SolidColorBrush = New SolidColorBrush(Color.FromRgb(175, 175, 175))

    ''' <summary>
    ''' Redraws the future shading every three seconds so its boundary follows the clock.
    ''' </summary>
    Private _DrawFutureTimer As DispatcherTimer

    Private _DataProvider As ITimelineDataProvider

#End Region

#Region "Controls Events"

    Public Event CursorDragCompleted As EventHandler
    Public Event CursorDragStarted As EventHandler
    Public Event CursorTimeChanged As EventHandler

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Reads and writes go straight to the provider, so Initalize must have run first.
    ''' </summary>
    Public Property CameraID As Guid
        Get
            Return DataProvider.CameraID
        End Get
        Set(ByVal value As Guid)
            DataProvider.CameraID = value
        End Set
    End Property

    ''' <summary>
    ''' While true, the CursorTime setter and the canvas press and pan handlers ignore input, so
    ''' only the thumb moves the cursor.
    ''' </summary>
    Public Property IsDragging As Boolean

    ''' <summary>
    ''' Set only through Initalize.
    ''' </summary>
    Public Property DataProvider As ITimelineDataProvider
        Get
            Return _DataProvider
        End Get
        Private Set(ByVal value As ITimelineDataProvider)
            _DataProvider = value
        End Set
    End Property

    ''' <summary>
    ''' The visible window's start comes from the provider, so a range change is seen by every draw
    ''' call without copying.
    ''' </summary>
    Private ReadOnly Property BeginTime As DateTime
        Get
            Return DataProvider.BeginTime
        End Get
    End Property

    Private ReadOnly Property EndTime As DateTime
        Get
            Return DataProvider.EndTime
        End Get
    End Property
    ''' <summary>
    ''' Auto-property; DrawFiredEvent reads its backing field, and Nothing (MinValue) means no event
    ''' is shown.
    ''' </summary>
    Property FiredEventTime As DateTime

#End Region

#Region "Internal Properties"

    ''' <summary>
    ''' Clamped so an unmeasured layer yields zero rather than a negative or NaN size.
    ''' </summary>
    Private ReadOnly Property InternalHeight As Double
        Get
            Dim dHeight As Double = TimelineLayer.ActualHeight
            Return If(dHeight > 0, dHeight, 0)
        End Get
    End Property

    ''' <summary>
    ''' The pixel width used by every time-to-x conversion; zero before layout.
    ''' </summary>
    Private ReadOnly Property InternalWidth As Double
        Get
            Dim dWidth As Double = TimelineLayer.ActualWidth
            Return If(dWidth > 0, dWidth, 0)
        End Get
    End Property

    ''' <summary>
    ''' The setter calls AutoScroll only on a false-to-true change, so a repeated True does not
    ''' scroll again.
    ''' </summary>
    Private Property IsSnapToCursor As Boolean
        Get
            Return _SnapToCursor
        End Get
        Set(ByVal value As Boolean)
            Dim bChanged As Boolean = _SnapToCursor
            _SnapToCursor = value
            If _SnapToCursor AndAlso bChanged <> _SnapToCursor Then
                AutoScroll()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns 1 when the width is zero to avoid dividing by zero; a 600-second window over 1200
    ''' pixels gives 500 milliseconds per pixel.
    ''' </summary>
    Private ReadOnly Property MillisecondsPerPixel As Double
        Get
            If InternalWidth = 0 Then
                Return 1
            End If

            Dim dtTotalTime As TimeSpan = EndTime - BeginTime

            Return dtTotalTime.TotalMilliseconds / InternalWidth
        End Get
    End Property

    ''' <summary>
    ''' Picks which edge AutoScroll keeps the cursor near: the left edge when false, the right edge
    ''' when true.
    ''' </summary>
    Property IsRewind As Boolean

    Property CursorTime As DateTime
        Get
            Return _CursorTime
        End Get
        Set(ByVal value As DateTime)
            ' External updates are dropped during a thumb drag so they do not pull the thumb away
            ' from the pointer.
            If IsDragging Then
                Return
            End If

            ' A non-UTC value is relabelled by its ticks, not converted, so a Local 10:00 is
            ' stored as 10:00 UTC.
            If value.Kind <> DateTimeKind.Utc Then
                _CursorTime = New DateTime(value.Ticks, DateTimeKind.Utc)
            Else
                _CursorTime = value
            End If

            ' Runs with the previous snap state; if snapping was off and the cursor is inside the
            ' window, setting IsSnapToCursor below triggers a second AutoScroll.
            AutoScroll()

            ' When the given time is within timeline bounds, snap to cursor
            If _CursorTime >= BeginTime AndAlso _CursorTime <= EndTime Then
                IsSnapToCursor = True
            End If

            ' Repositions the thumb against the possibly scrolled window.
            UpdateCursorPosition()
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Layers are added in order, so later children (future, then fired event) draw over sequences
    ''' and motions.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        _PlaybackMode = Utilities.GetPlaybackOptionMode()
        _PrePlaybackTime = Utilities.GetPrePlaybackTime()
        _PostPlaybackTime = Utilities.GetRepeatEndTime()

        ' The view model backs the hover popup's text and visibility through data binding.
        _PlaybackViewModel = New PlaybackViewModel
        DataContext = _PlaybackViewModel

        _LayerSequences = New EventsLayer()
        _LayerSequences.SnapsToDevicePixels = True
        TimelineEvent.Children.Add(_LayerSequences)

        _LayerMotions = New EventsLayer()
        _LayerMotions.SnapsToDevicePixels = True
        TimelineEvent.Children.Add(_LayerMotions)

        _LayerFuture = New VisualsLayer() ' use event visuals layer
        _LayerFuture.SnapsToDevicePixels = True
        TimelineEvent.Children.Add(_LayerFuture)

        _LayerTick = New TicksLayer()
        TimelineTick.Children.Add(_LayerTick)

        _LayerFiredEvent = New VisualsLayer()
        _LayerFiredEvent.SnapsToDevicePixels = True
        TimelineEvent.Children.Add(_LayerFiredEvent)

        ' Starts the three-second future-shading timer.
        UpdateDrawTimeline()
    End Sub

#End Region

 
    ''' <summary>
    ''' Stores the provider and subscribes to its data events; Dispose removes the same handlers.
    ''' </summary>
    Public Sub Initalize(ByVal timelineProvider As ITimelineDataProvider)
        DataProvider = timelineProvider

        AddHandler DataProvider.SequencesReceived, AddressOf OnProviderSequencesReceived
        AddHandler DataProvider.MotionsReceived, AddressOf OnProviderMotionsReceived
    End Sub

    ''' <summary>
    ''' Does no validation of the dates; the provider stores them and every layer is redrawn against
    ''' the new bounds.
    ''' </summary>
    Public Sub SetTimelineRange(ByVal beginDate As DateTime, ByVal endDate As DateTime)
        DataProvider.SetTimeLineRange(beginDate, endDate)
        DrawLayers()
    End Sub

    ''' <summary>
    ''' Redraws because the time-to-pixel mapping depends on the current width.
    ''' </summary>
    Protected Overrides Sub OnRenderSizeChanged(ByVal sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        DrawLayers()
    End Sub

#Region "Auto Scroll"

    ''' <summary>
    ''' Keeps a snapped cursor inside the window. With 10:00:00–10:10:00 (margins 30 s and 570 s)
    ''' moving forward, a cursor past 10:09:30 gives a new window from cursor−30 s to cursor+570 s,
    ''' placing it 5% from the left; in rewind, a cursor before 10:00:30 gives cursor−570 s to
    ''' cursor+30 s.
    ''' </summary>
    Private Sub AutoScroll()
        ' No not scroll when the timeline or the cursor is not defined
        If BeginTime = Nothing OrElse EndTime = Nothing OrElse CursorTime = Nothing Then
            Return
        End If

        ' No not scroll when the timeline has not been set yet
        If EndTime <= BeginTime Then
            Return
        End If

        ' No not scroll when the cursor is not snapped
        If Not IsSnapToCursor Then
            Return
        End If

        Dim bScroll As Boolean = False
        Dim dtRange As TimeSpan = EndTime - BeginTime
        ' Margins are whole seconds, rounded toward the window's interior.
        Dim iAutoScrollThresholdBegin As Integer = CInt(Math.Floor(dtRange.TotalSeconds * ScrollThreshold))
        Dim iAutoScrollThresholdEnd As Integer = CInt(Math.Ceiling(dtRange.TotalSeconds * (1 - ScrollThreshold)))

        Dim dtNewBeginTime As DateTime = BeginTime
        Dim dtNewEndTime As DateTime = EndTime

        If IsRewind Then
            ' A cursor already past the end also triggers a re-centre.
            If (CursorTime < BeginTime + New TimeSpan(0, 0, 0, iAutoScrollThresholdBegin)) OrElse CursorTime > EndTime Then
                dtNewBeginTime = CursorTime - New TimeSpan(0, 0, 0, iAutoScrollThresholdEnd)
                dtNewEndTime = CursorTime + New TimeSpan(0, 0, 0, iAutoScrollThresholdBegin)
                bScroll = True
            End If
        End If

        If Not IsRewind Then
            ' A cursor before the start also triggers a re-centre, so a jump backward while
            ' playing forward still scrolls.
            If (CursorTime > (EndTime - New TimeSpan(0, 0, 0, iAutoScrollThresholdBegin))) OrElse CursorTime < BeginTime Then
                dtNewBeginTime = CursorTime - New TimeSpan(0, 0, 0, iAutoScrollThresholdBegin)
                dtNewEndTime = CursorTime + New TimeSpan(0, 0, 0, iAutoScrollThresholdEnd)
                bScroll = True
            End If
        End If


        If bScroll Then
            SetTimelineRange(dtNewBeginTime, dtNewEndTime)
        End If
    End Sub


#End Region

#Region "Functions"

    ''' <summary>
    ''' Linear map from pixels to time with millisecond resolution; on a 600-second window 1200
    ''' pixels wide, x = 300 gives BeginTime + 150000 ms, which is 2:30 in.
    ''' </summary>
    Private Function GetTimeFromX(ByVal from As Double) As DateTime
        Dim totalTime As TimeSpan = EndTime - BeginTime
        Return BeginTime + New TimeSpan(0, 0, 0, 0, CInt(from * totalTime.TotalMilliseconds / InternalWidth))
    End Function

    Private Function GetXFromTime(ByVal fromDate As DateTime) As Double
        Return GetXFromTime(fromDate, BeginTime, EndTime, InternalWidth)
    End Function

    ''' <summary>
    ''' Returns 0 for an empty range; times outside the window give x below zero or beyond the
    ''' width, which callers clamp as needed.
    ''' </summary>
    Private Function GetXFromTime(ByVal fromDate As DateTime, ByVal beginTime As DateTime, ByVal endTime As DateTime,
                                           ByVal width As Double) As Double
        If endTime = beginTime Then
            Return 0
        End If

        Dim elapsed As TimeSpan = fromDate - beginTime
        Dim total As TimeSpan = endTime - beginTime

        Return elapsed.TotalMilliseconds * width / total.TotalMilliseconds
    End Function

#End Region


#Region "Draw Layers Functions"

    Private Sub DrawTicks()
        _LayerTick.Draw(BeginTime, EndTime, DataProvider.TimeZone)
    End Sub

    ''' <summary>
    ''' When now is before the window the whole width is shaded; when it is after, the width clamps
    ''' to zero and an empty visual is added.
    ''' </summary>
    Private Sub DrawFuture()
        _LayerFuture.Clear()
        Dim fHighlight As New DrawingVisual()
        Dim ctx As DrawingContext = fHighlight.RenderOpen()

        Dim startFuture As Integer = CInt(Math.Round(GetXFromTime(DateTime.UtcNow)))
        If startFuture < 0 Then
            startFuture = 0
        End If


        Dim widthFuture As Integer = CInt(Math.Round(InternalWidth)) - startFuture
        If widthFuture < 0 Then
            widthFuture = 0
        End If

        If widthFuture > 0 Then
            ctx.DrawRectangle(New SolidColorBrush(Color.FromRgb(102, 51, 255)), Nothing,
                              New Rect(startFuture, 0, widthFuture, InternalHeight))
        End If

        ctx.Close()

        _LayerFuture.AddChild(fHighlight)
    End Sub

    Private Sub DrawSequences()
        ' Queued on the UI dispatcher so it can be triggered from provider events, and it reads
        ' the bounds current when it runs.
        Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal,
                                                   New Action(
                                                       Sub()
                                                           _LayerSequences.Clear()
                                                           _LayerSequences.Draw(BeginTime, EndTime,
                                                                                DataProvider.Sequences)
                                                       End Sub))
    End Sub

    Private Sub DrawMotions()

        ' Queued like DrawSequences, so it runs after the synchronous layers in DrawLayers.
        Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal,
                                                   New Action(
                                                       Sub()
                                                           _LayerMotions.Clear()
                                                           _LayerMotions.Draw(BeginTime, EndTime,
                                                                              DataProvider.Motions)
                                                       End Sub))
    End Sub

    Private Sub UpdateCursorPosition()
        Dim posX As Double = GetXFromTime(CursorTime)
        ' Subtracts half the thumb width so the thumb is centred on the cursor time.
        TimelineThumb.SetValue(Canvas.LeftProperty, posX - (TimelineThumb.ActualWidth / 2))
    End Sub

    ''' <summary>
    ''' Draws a yellow band from the event time to five seconds later; on 500 ms per pixel that is
    ''' about 10 pixels wide.
    ''' </summary>
    Private Sub DrawFiredEvent()
        _LayerFiredEvent.Clear()
        If _FiredEventTime = Nothing Then
            Return
        End If
        Dim fHighlight As New DrawingVisual()
        Dim ctx As DrawingContext = fHighlight.RenderOpen()

        Dim startFiredEvent As Integer = CInt(Math.Round(GetXFromTime(_FiredEventTime)))
        If startFiredEvent < 0 Then
            startFiredEvent = 0
        End If
        ' The end is not clamped, so a band wholly left of the window gives a negative width and
        ' draws nothing.
        Dim widthFiredEvent As Integer = CInt(Math.Round(GetXFromTime(_FiredEventTime.AddSeconds(5)))) - startFiredEvent
        If widthFiredEvent < 0 Then
            widthFiredEvent = 0
        End If
        If widthFiredEvent > 0 Then
            ctx.DrawRectangle(Brushes.Yellow, Nothing, New Rect(startFiredEvent, 0, widthFiredEvent, InternalHeight))
        End If
        ctx.Close()

        _LayerFiredEvent.AddChild(fHighlight)
    End Sub

    ''' <summary>
    ''' Same band as DrawFiredEvent, but with no empty-time check and with the end clamped to zero
    ''' before the width is taken.
    ''' </summary>
    Private Sub DrawFiredEvent2()
        _LayerFiredEvent.Clear()
        Dim fHighlight As New DrawingVisual()
        Dim ctx As DrawingContext = fHighlight.RenderOpen()

        Dim startFiredEvent As Integer = CInt(Math.Round(GetXFromTime(_FiredEventTime)))
        If startFiredEvent < 0 Then
            startFiredEvent = 0
        End If
        Dim endFiredEvent As Integer = CInt(Math.Round(GetXFromTime(_FiredEventTime.AddSeconds(5))))
        If endFiredEvent < 0 Then
            endFiredEvent = 0
        End If

        Dim firedEventWidth As Integer = endFiredEvent - startFiredEvent

        If firedEventWidth < 0 Then
            firedEventWidth = 0
        End If

        If firedEventWidth > 0 Then
            ctx.DrawRectangle(Brushes.Yellow, Nothing,
                              New Rect(startFiredEvent, 0, firedEventWidth, InternalHeight))
        End If
        ctx.Close()

        _LayerFiredEvent.AddChild(fHighlight)
    End Sub


    ''' <summary>
    ''' Darkens everything outside the playback span at 40% opacity and draws a bracket at each edge
    ''' of the span, all within a fixed height of 40.
    ''' </summary>
    Private Sub DrawFireArea()
        If Not _PlaybackMode Then
            Return
        End If

        _LayerFiredArea.Clear()
        Dim fHighlight As New DrawingVisual()
        Dim ctx As DrawingContext = fHighlight.RenderOpen()


        ' With pre 5 and post 10 seconds and an event at 12:00:00, the span runs from 11:59:55 to
        ' 12:00:10.
        Dim prePlayBeginTime As DateTime = _FiredEventTime.AddSeconds(-1 * _PrePlaybackTime)
        Dim postPlayBeginTime As DateTime = _FiredEventTime.AddSeconds(_PostPlaybackTime)

        Dim preX As Integer = CInt(Math.Round(GetXFromTime(prePlayBeginTime)))
        If preX < 0 Then
            preX = 0
        End If

        Dim postX As Integer = CInt(Math.Round(GetXFromTime(postPlayBeginTime)))
        If postX < 0 Then
            postX = 0
        End If

        ' The opacity applies only to the two shading rectangles; Pop restores full opacity before
        ' the brackets.
        ctx.PushOpacity(0.4)

        Dim leftWidth As Integer = preX
        If leftWidth < 0 Then
            leftWidth = 0
        End If
        ctx.DrawRectangle(Brushes.Black, Nothing, New Rect(0, 0, leftWidth, 40))

        Dim rightWidth As Integer = CInt(Math.Round(InternalWidth)) - postX
        If rightWidth < 0 Then
            rightWidth = 0
        End If
        ctx.DrawRectangle(Brushes.Black, Nothing, New Rect(postX, 0, rightWidth, 40))

        ctx.Pop()

        'pre bracket
        Dim preRect As New Rect(preX, 0, 10, 40)
        Dim preGeo As New CombinedGeometry(GeometryCombineMode.Exclude, New RectangleGeometry(preRect),
                                           New EllipseGeometry(New Point(preX + 10, 20), 6, 16))
        ctx.DrawGeometry(_BracketColor, New Pen(Brushes.Black, 1.5), preGeo)

        'post bracket
        Dim postRect As New Rect(postX - 10, 0, 10, 40)
        Dim postGeo As New CombinedGeometry(GeometryCombineMode.Exclude, New RectangleGeometry(postRect),
                                            New EllipseGeometry(New Point(postX - 10, 20), 6, 16))
        ctx.DrawGeometry(_BracketColor, New Pen(Brushes.Black, 1.5), postGeo)

        ctx.Close()

        _LayerFiredArea.AddChild(fHighlight)
    End Sub

#End Region


    ' ReSharper disable UnusedMember.Global
    Private Sub OnPlaybackConfigChanged(ByVal playMode As Boolean, ByVal startTime As Integer, ByVal endTime As Integer)
        ' Stores the new settings; the Contains check keeps the layer from being added twice when
        ' playback is switched on again.
        _PlaybackMode = playMode
        _PrePlaybackTime = startTime
        _PostPlaybackTime = endTime

        If _PlaybackMode Then
            If Not TimelineEvent.Children.Contains(_LayerFiredArea) Then
                TimelineEvent.Children.Add(_LayerFiredArea)
            End If
            DrawFireArea()
        Else
            TimelineEvent.Children.Remove(_LayerFiredArea)
        End If

    End Sub

    ''' <summary>
    ''' The Tick handler is attached after Start, which is still before any tick because ticks run
    ''' on the dispatcher.
    ''' </summary>
    Private Sub UpdateDrawTimeline()

        _DrawFutureTimer = New System.Windows.Threading.DispatcherTimer
        _DrawFutureTimer.Interval = TimeSpan.FromSeconds(3)
        _DrawFutureTimer.Start()
        AddHandler _DrawFutureTimer.Tick, AddressOf DrawFutureTimer_Tick
    End Sub

    Private Sub DrawFutureTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        DrawFuture()
    End Sub

#Region "Layers Draw"

    ''' <summary>
    ''' Ticks, future, fired event and cursor draw now; sequences and motions are queued and finish
    ''' later.
    ''' </summary>
    Private Sub DrawLayers()
        DrawTicks()
        DrawFuture()
        DrawSequences()
        DrawMotions()
        DrawFiredEvent()
        UpdateCursorPosition()
    End Sub

#End Region

#Region "Data Providers"

    ''' <summary>
    ''' Provider data arrivals redraw only their own layer, leaving ticks and cursor alone.
    ''' </summary>
    Private Sub OnProviderMotionsReceived(ByVal sender As Object, ByVal e As EventArgs)
        DrawMotions()
    End Sub

    Private Sub OnProviderSequencesReceived(ByVal sender As Object, ByVal e As EventArgs)
        DrawSequences()
    End Sub

#End Region


#Region "Canvas Event"
    ''' <summary>
    ''' Records the press point as both the click target for button-up and the baseline for panning.
    ''' </summary>
    Private Sub OnCanvasMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        If IsDragging Then
            Return
        End If

        Dim point As Point = e.GetPosition(TimelineLayer)
        _OldPtClicked = point
        _OldPtMoving = point

    End Sub

    ''' <summary>
    ''' Zooming in halves the span while keeping the time under the pointer at the same pixel;
    ''' zooming out doubles it around the window's midpoint. A 600-second window with the pointer at
    ''' 25% becomes 300 seconds: the anchor is begin+150 s, the new window runs from anchor−75 s to
    ''' anchor+225 s, and the anchor stays at 25%.
    ''' </summary>
    Private Sub OnCanvasMouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        e.Handled = True

        Dim ptMouse As Point = e.GetPosition(TimelineLayer)

        Dim posTime As DateTime = GetTimeFromX(ptMouse.X)

        If e.Delta > 0 Then
            ' Round-tripping through time recovers the pointer's fraction of the width.
            Dim dRatio As Double = GetXFromTime(posTime) / InternalWidth
            Dim dtTotalRange As TimeSpan = EndTime - BeginTime

            'don't zoom in if already maxed out
            If dtTotalRange.TotalSeconds <= MinimumRange Then
                Return
            End If

            ' Holds seconds: half the rounded current span, clamped below to the minimum.
            Dim iNewRangeMilliseconds As Double = CInt(Math.Round(dtTotalRange.TotalSeconds)) / 2

            'Cannot zoom in further than range of MinimumRange
            If iNewRangeMilliseconds < MinimumRange Then
                iNewRangeMilliseconds = MinimumRange
            End If
            Dim tsNewRange As New TimeSpan(0, 0, CInt(Math.Round(iNewRangeMilliseconds)))

            Dim posTimeTotalMilliseconds As DateTime = BeginTime + TimeSpan.FromTicks(CLng(dtTotalRange.Ticks * dRatio))
            Dim posTimeNewRangeMilliseconds As TimeSpan = TimeSpan.FromTicks(CLng(tsNewRange.Ticks * dRatio))

            SetTimelineRange(posTimeTotalMilliseconds - posTimeNewRangeMilliseconds,
                                  posTimeTotalMilliseconds + tsNewRange - posTimeNewRangeMilliseconds)
        Else
            Dim dtTotalRange As TimeSpan = EndTime - BeginTime

            If dtTotalRange.TotalSeconds >= MaximumRange Then
                Return
            End If

            ' Holds seconds; doubling 50000 gives 100000, which is clamped to 86400.
            Dim iNewRangeMilliseconds As Integer = CInt(Math.Round(dtTotalRange.TotalSeconds)) * 2

            'Cannot zoom out further than range of MaximumRange
            If iNewRangeMilliseconds > MaximumRange Then
                iNewRangeMilliseconds = MaximumRange
            End If
            Dim tsNewRange As New TimeSpan(0, 0, iNewRangeMilliseconds)

            Dim posTimeMiddle As DateTime = BeginTime + TimeSpan.FromTicks(CLng(dtTotalRange.Ticks * 0.5))
            Dim posTimeNewRangeMilliseconds As TimeSpan = TimeSpan.FromTicks(CLng(tsNewRange.Ticks * 0.5))

            SetTimelineRange(posTimeMiddle - posTimeNewRangeMilliseconds,
                                  posTimeMiddle + tsNewRange - posTimeNewRangeMilliseconds)
        End If
    End Sub

    ''' <summary>
    ''' The popup always follows the pointer; with the left button held and no thumb drag, the
    ''' window pans so its content follows the pointer, moving right shifting it earlier.
    ''' </summary>
    Private Sub OnCanvasMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim point As Point = e.GetPosition(TimelineLayer)
        UpdatePopupTime(point)

        If IsDragging Then
            Return
        End If

        If Mouse.LeftButton = MouseButtonState.Pressed Then
            Mouse.OverrideCursor = Cursors.SizeWE

            Dim ptCurrent As Point = e.GetPosition(TimelineLayer)
            Dim dtCurrent As DateTime = GetTimeFromX(ptCurrent.X)
            Dim dtLast As DateTime = GetTimeFromX(_OldPtMoving.X)

            ' Panning unsnaps the cursor so AutoScroll stops pulling the window back to it.
            IsSnapToCursor = False

            If dtCurrent > dtLast Then
                Dim tsDifference As TimeSpan = dtCurrent.Subtract(dtLast)
                SetTimelineRange(BeginTime - tsDifference, EndTime - tsDifference)
            Else
                Dim tsDifference As TimeSpan = dtLast.Subtract(dtCurrent)
                SetTimelineRange(BeginTime + tsDifference, EndTime + tsDifference)
            End If

            _OldPtMoving = ptCurrent
        End If
    End Sub

    Private Sub OnCanvasMouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim point As Point = e.GetPosition(TimelineLayer)
        Mouse.OverrideCursor = Cursors.Arrow

        ' Only a release at exactly the press point counts as a click; any movement was a pan.
        If Not point = _OldPtClicked Then Return
        ' Writes the field directly, bypassing the setter, so a click neither scrolls nor snaps;
        ' times after now are clamped to now.
        _CursorTime = GetTimeFromX(point.X)
        If _CursorTime.CompareTo(DateTime.UtcNow) > 0 Then
            _CursorTime = DateTime.UtcNow
        End If

        UpdateCursorPosition()
        RaiseEvent CursorTimeChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Shows the hover time popup through the view model binding.
    ''' </summary>
    Private Sub OnCanvasMouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)
            _PlaybackViewModel.PopupOpen = True
    End Sub

    Private Sub OnCanvasMouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
            _PlaybackViewModel.PopupOpen = False
    End Sub

#End Region

#Region "PopupTime Funtion"

    ''' <summary>
    ''' Queued on the UI dispatcher; the text is local time in 24-hour form followed by the AM/PM
    ''' designator.
    ''' </summary>
    Private Sub UpdatePopupTime(ByVal mPoint As Point)
        Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal,
                                           New Action(
                                               Sub()
                                                   Dim timePoint As DateTime = GetTimeFromX(mPoint.X)
                                                   playTimePopup.HorizontalOffset = mPoint.X - 38
                                                   _PlaybackViewModel.TimeData = timePoint.ToLocalTime().ToString("HH:mm:ss tt")
                                               End Sub))

    End Sub

#End Region


#Region "Timeline Slider"

    ''' <summary>
    ''' Converts the pixel change to time; 20 pixels at 500 ms per pixel moves the cursor 10
    ''' seconds, clamped to now. Writes the field because the setter ignores values while dragging.
    ''' </summary>
    Private Sub OnThumbCursorDragDelta(ByVal sender As Object, ByVal e As DragDeltaEventArgs)
        If Not IsDragging Then
            Return
        End If

        _CursorTime += New TimeSpan(0, 0, 0, 0, CInt(Math.Round(e.HorizontalChange * MillisecondsPerPixel)))
        _CursorDragged = True
        If _CursorTime.CompareTo(DateTime.UtcNow) > 0 Then
            _CursorTime = DateTime.UtcNow
        End If

        UpdateCursorPosition()
    End Sub

    Private Sub OnThumbCursorDragStarted(ByVal sender As Object, ByVal e As DragStartedEventArgs)
        IsDragging = True
        RaiseEvent CursorDragStarted(Me, EventArgs.Empty)
        _CursorDragged = True
        ' This DispatcherTimer constructor starts the timer at once, so throttled events begin
        ' with the drag.
        _TimerCursorTimeChanged = New DispatcherTimer(
            New TimeSpan(0, 0, 0, 0, CursorTimeChangedRefreshRate),
            DispatcherPriority.Normal, AddressOf OnTimerCursorTimeChanged, Dispatcher)
    End Sub

    ''' <summary>
    ''' Raises at most one CursorTimeChanged per interval, and only when the cursor moved since the
    ''' last one.
    ''' </summary>
    Private Sub OnTimerCursorTimeChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not _CursorDragged Then
            Return
        End If

        _CursorDragged = False
        RaiseEvent CursorTimeChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Stops the throttle, then always raises a final CursorTimeChanged before CursorDragCompleted
    ''' so the host sees the end position.
    ''' </summary>
    Private Sub OnThumbCursorDragCompleted(ByVal sender As Object, ByVal e As DragCompletedEventArgs)
        IsDragging = False
        _TimerCursorTimeChanged.Stop()
        _CursorDragged = False
        RaiseEvent CursorTimeChanged(Me, EventArgs.Empty)
        RaiseEvent CursorDragCompleted(Me, EventArgs.Empty)
    End Sub

    Private Sub OnThumbMouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)
        Mouse.OverrideCursor = Cursors.Hand
    End Sub

    Private Sub OnThumbMouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Sets IsDragging on the tunnelling press, before the canvas's press and move handlers run, so
    ''' they return early.
    ''' </summary>
    Private Sub OnThumbPreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        IsDragging = True
    End Sub

#End Region

    ''' <summary>
    ''' Detaches the provider handlers added by Initalize and stops the future-shading timer.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler DataProvider.SequencesReceived, AddressOf OnProviderSequencesReceived
        RemoveHandler DataProvider.MotionsReceived, AddressOf OnProviderMotionsReceived

        _DrawFutureTimer.Stop()

    End Sub
End Class
