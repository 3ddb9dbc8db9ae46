' Hosts Windows Forms content in WPF and clips the hosted window to the visible viewport of its
' nearest ancestor ScrollViewer. When the presentation source changes, the host finds that
' ScrollViewer and subscribes to its Loaded, SizeChanged and ScrollChanged events, which only
' raise the Loading, Resizing and Scrolling flags. The next OnWindowPositionChanged call with any
' flag raised computes the visible rectangle, applies it through SetWindowRgn, and clears all
' three flags. In the RecordingSearch workspace a source change also shifts the grid named "Grid1"
' left by its list item's offset.
Imports System.Windows.Forms.Integration

Public Class WindowsFormHostEx
    Inherits WindowsFormsHost

    ''' <summary>
    ''' Refreshed each time RootVisual is read.
    ''' </summary>
    Private _PresentationSource As System.Windows.PresentationSource
    ''' <summary>
    ''' Fixed at construction; only RecordingSearch triggers the grid shift in
    ''' SourceChangedEventHandler.
    ''' </summary>
    Private _PluginScreenType As Constants.PluginWorkspaceType
    ' Hosted cpntrols (for calculating the region/hole).
    Private _ParentGrid As System.Windows.Controls.Grid
    Private _ParentListview As System.Windows.Controls.ListView
    Private _ParentListViewItem As System.Windows.Controls.ListViewItem
    Private _ParentScrollViewer As System.Windows.Controls.ScrollViewer

    ''' <summary>
    ''' Win32 calls used by SetRegion: CreateRectRgn builds a rectangular region and SetWindowRgn
    ''' makes it the window's visible area.
    ''' </summary>
    Public Declare Auto Function SetWindowRgn Lib "User32.dll" (ByVal hWnd As IntPtr, ByVal hRgn As IntPtr, ByVal bRedraw As Boolean) As Integer
    Public Declare Auto Function CreateRectRgn Lib "gdi32.dll" (ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer) As IntPtr

    Private Property ParentGrid As System.Windows.Controls.Grid
        Get
            Return _ParentGrid
        End Get
        Set
            _ParentGrid = value
        End Set
    End Property

    Private Property ParentListview As System.Windows.Controls.ListView
        Get
            Return _ParentListview
        End Get
        Set
            _ParentListview = value
        End Set
    End Property

    Private Property ParentListViewItem As System.Windows.Controls.ListViewItem
        Get
            Return _ParentListViewItem
        End Get
        Set
            _ParentListViewItem = value
        End Set
    End Property

    Private Property ParentScrollViewer As System.Windows.Controls.ScrollViewer
        Get
            Return _ParentScrollViewer
        End Get
        Set
            _ParentScrollViewer = value
        End Set
    End Property

    ''' <summary>
    ''' Scrolling, Resizing and Loading are raised by the event handlers and cleared together in
    ''' OnWindowPositionChanged; any one of them lets the next position change recompute the clip
    ''' region.
    ''' </summary>
    Private Property Scrolling As Boolean
        Get
            Return _Scrolling
        End Get
        Set
            _Scrolling = value
        End Set
    End Property
    Private _Scrolling As Boolean

    Private Property Resizing As Boolean
        Get
            Return _Resizing
        End Get
        Set
            _Resizing = value
        End Set
    End Property
    Private _Resizing As Boolean

    Private Property Loading As Boolean
        Get
            Return _Loading
        End Get
        Set
            _Loading = value
        End Set
    End Property
    Private _Loading As Boolean

    ''' <summary>
    ''' The workspace type cannot be changed after construction.
    ''' </summary>
    Public Sub New(ByVal pluginWorkspaceType As Constants.PluginWorkspaceType)

        MyBase.New()

        ' Track the current presentation source.
        Call System.Windows.PresentationSource.AddSourceChangedHandler(Me, AddressOf Me.SourceChangedEventHandler)

        _PluginScreenType = pluginWorkspaceType

    End Sub

    Protected Overrides Sub OnWindowPositionChanged(ByVal rcBoundingBox As System.Windows.Rect)

        ' The base positioning runs first, and the clip region is then laid over the new position.
        MyBase.OnWindowPositionChanged(rcBoundingBox)

        ' Without a ScrollViewer ancestor no region is ever set, so the hosted window stays fully
        ' visible.
        If ParentScrollViewer IsNot Nothing Then
            ' We call SetRegion only if the control has finished its
            ' Scroll, Resize or Load operation. This is to avoid flickering.
            If Me.Scrolling OrElse Me.Resizing OrElse Me.Loading Then

                Dim _TransformToVisual As System.Windows.Media.GeneralTransform

                ' Clip the region of the "hole". 
                _TransformToVisual = Me.RootVisual.TransformToDescendant(ParentScrollViewer)
                ' Example: a 400x300 viewport and a host box at (350,250) sized 200x100 intersect
                ' in the 50x50 square at (350,250).
                Dim _Bounds As System.Windows.Rect = System.Windows.Rect.Intersect(New System.Windows.Rect(New System.Windows.Size(ParentScrollViewer.ViewportWidth, ParentScrollViewer.ViewportHeight)), _TransformToVisual.TransformBounds(rcBoundingBox))

                If Not _Bounds.IsEmpty Then
                    ' The visible part is mapped back into the host's own coordinates, so the
                    ' square above becomes (0,0)-(50,50) when the host's top-left sits at
                    ' (350,250).
                    _TransformToVisual = ParentScrollViewer.TransformToDescendant(Me)
                    _Bounds = _TransformToVisual.TransformBounds(_Bounds)
                Else
                    ' When nothing overlaps, the default Rect gives a 0,0,0,0 region, which hides
                    ' the whole hosted window.
                    _Bounds = New System.Windows.Rect()
                End If

                ' CInt rounds each edge to the nearest integer, because the region is built from
                ' whole pixels.
                Dim _X1 As Integer = CInt(_Bounds.Left)
                Dim _Y1 As Integer = CInt(_Bounds.Top)
                Dim _X2 As Integer = CInt(_Bounds.Right)
                Dim _Y2 As Integer = CInt(_Bounds.Bottom)

                Call SetRegion(_X1, _Y1, _X2, _Y2)

                ' Reset the states.
                Me.Scrolling = False
                Me.Resizing = False
                Me.Loading = False

            End If
        End If

    End Sub

    Private Sub ParentScrollViewer_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Loaded raises both flags so the first position change after loading sets an initial
        ' region.
        Resizing = True
        Loading = True


        If ParentScrollViewer IsNot Nothing Then
            ' The handler unhooks itself and runs once per subscription; SourceChangedEventHandler
            ' hooks it again on the next source change.
            RemoveHandler ParentScrollViewer.Loaded, AddressOf ParentScrollViewer_Loaded
        End If
    End Sub
    Private Sub ParentScrollViewer_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs)

        Resizing = True

    End Sub

    Private Sub ParentScrollViewer_ScrollChanged(sender As Object, e As System.Windows.Controls.ScrollChangedEventArgs)

        ' Only real offset or extent changes raise the flag; a ScrollChanged caused purely by
        ' viewport resizing is left to the SizeChanged handler.
        If e.VerticalChange <> 0 OrElse e.HorizontalChange <> 0 OrElse e.ExtentHeightChange <> 0 OrElse e.ExtentWidthChange <> 0 Then
            Scrolling = True
        End If

    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)

        ' The base dispose runs before the handlers are removed and the cached parents are
        ' released.
        MyBase.Dispose(disposing)

        If (disposing) Then

            ' Remove the handlers.
            Call System.Windows.PresentationSource.RemoveSourceChangedHandler(Me, AddressOf Me.SourceChangedEventHandler)

            If ParentScrollViewer IsNot Nothing Then
                RemoveHandler ParentScrollViewer.ScrollChanged, AddressOf ParentScrollViewer_ScrollChanged
                RemoveHandler ParentScrollViewer.SizeChanged, AddressOf ParentScrollViewer_SizeChanged
                RemoveHandler ParentScrollViewer.Loaded, AddressOf ParentScrollViewer_Loaded
            End If

            ' Dropping the cached parents stops the host from holding references to its former
            ' visual tree.
            ParentScrollViewer = Nothing
            ParentGrid = Nothing
            ParentListview = Nothing

            ParentListViewItem = Nothing

        End If

    End Sub

    Private Sub SourceChangedEventHandler(ByVal sender As Object, ByVal e As System.Windows.SourceChangedEventArgs)

        ' Raising Loading makes the first position change after reattachment reapply the clip.
        Loading = True

        ' Unhooking the old viewer first prevents duplicate subscriptions and events from a viewer
        ' the host no longer sits in.
        If ParentScrollViewer IsNot Nothing Then
            RemoveHandler ParentScrollViewer.ScrollChanged, AddressOf ParentScrollViewer_ScrollChanged
            RemoveHandler ParentScrollViewer.SizeChanged, AddressOf ParentScrollViewer_SizeChanged
            RemoveHandler ParentScrollViewer.Loaded, AddressOf ParentScrollViewer_Loaded
        End If
        ParentScrollViewer = FindParentScrollViewer()
        If ParentScrollViewer IsNot Nothing Then
            AddHandler ParentScrollViewer.ScrollChanged, AddressOf ParentScrollViewer_ScrollChanged
            AddHandler ParentScrollViewer.SizeChanged, AddressOf ParentScrollViewer_SizeChanged
            AddHandler ParentScrollViewer.Loaded, AddressOf ParentScrollViewer_Loaded
        End If

        Select Case _PluginScreenType
            Case Constants.PluginWorkspaceType.RecordingSearch
                ParentGrid = FindParentGrid()
                ParentListViewItem = FindListViewItem()
                ParentListview = FindListView()
                If ParentGrid IsNot Nothing AndAlso ParentListViewItem IsNot Nothing AndAlso ParentListview IsNot Nothing Then
                    Dim relativePoint = ParentListViewItem.TranslatePoint(New System.Windows.Point(0, 0), ParentListview)
                    ' The grid is moved left by the item's X offset within the ListView plus 10;
                    ' an item at X = 25 gives moveLeft = -35.
                    Dim moveLeft As Integer = CInt(0 - relativePoint.X - 10)
                    ' DirectCast requires the grid's current RenderTransform to be a
                    ' TranslateTransform, and the grid then receives a new TranslateTransform
                    ' carrying moveLeft.
                    If DirectCast(ParentGrid.RenderTransform, System.Windows.Media.TranslateTransform) IsNot Nothing Then
                        Dim matrix As New System.Windows.Media.TranslateTransform()
                        matrix.X = moveLeft
                        ParentGrid.RenderTransform = matrix
                    End If
                End If
        End Select

    End Sub

    ''' <summary>
    ''' The search starts at the host itself, stops at the first ListView, and otherwise moves to
    ''' whatever Utilities.FindVisualParent returns; Nothing ends it without a match.
    ''' </summary>
    Private Function FindListView() As System.Windows.Controls.ListView

        Dim _Parent As System.Windows.DependencyObject = Me
        Dim _ParentFound As System.Windows.Controls.ListView = Nothing

        While _Parent IsNot Nothing
            _ParentFound = TryCast(_Parent, System.Windows.Controls.ListView)
            If _ParentFound IsNot Nothing Then Exit While
            _Parent = Utilities.FindVisualParent(Of System.Windows.Controls.ListView)(_Parent, Nothing)
        End While

        Return _ParentFound

    End Function

    ''' <summary>
    ''' Same walk as FindListView, stopping at the first ListViewItem.
    ''' </summary>
    Private Function FindListViewItem() As System.Windows.Controls.ListViewItem

        Dim _Parent As System.Windows.DependencyObject = Me
        Dim _ParentFound As System.Windows.Controls.ListViewItem = Nothing

        While _Parent IsNot Nothing
            _ParentFound = TryCast(_Parent, System.Windows.Controls.ListViewItem)
            If _ParentFound IsNot Nothing Then Exit While
            _Parent = Utilities.FindVisualParent(Of System.Windows.Controls.ListViewItem)(_Parent, Nothing)
        End While

        Return _ParentFound

    End Function


    ''' <summary>
    ''' Only a Grid named "Grid1" ends the walk; any other Grid is discarded, so Nothing comes back
    ''' when no such grid is reached.
    ''' </summary>
    Private Function FindParentGrid() As System.Windows.Controls.Grid

        Dim _Parent As System.Windows.DependencyObject = Me
        Dim _ParentFound As System.Windows.Controls.Grid = Nothing

        While _Parent IsNot Nothing
            _ParentFound = TryCast(_Parent, System.Windows.Controls.Grid)
            If _ParentFound IsNot Nothing Then
                If _ParentFound.Name.Equals("Grid1") Then
                    Exit While
                End If
            End If
            _ParentFound = Nothing

            _Parent = Utilities.FindVisualParent(Of System.Windows.Controls.Grid)(_Parent, Nothing)
        End While

        Return _ParentFound

    End Function

    ''' <summary>
    ''' Same walk as FindListView, stopping at the first ScrollViewer, which makes it the nearest
    ''' one whose viewport clips the host.
    ''' </summary>
    Private Function FindParentScrollViewer() As System.Windows.Controls.ScrollViewer

        Dim _Parent As System.Windows.DependencyObject = Me
        Dim _ParentFound As System.Windows.Controls.ScrollViewer = Nothing

        While _Parent IsNot Nothing
            _ParentFound = TryCast(_Parent, System.Windows.Controls.ScrollViewer)
            If _ParentFound IsNot Nothing Then Exit While
            _Parent = Utilities.FindVisualParent(Of System.Windows.Controls.ScrollViewer)(_Parent, Nothing)
        End While

        Return _ParentFound

    End Function

    ''' <param name="x1">Left value of the rectagle.</param><param name="y1">Top value of the rectanlge.</param><param name="x2">Right value of the rectangle.</param><param name="y2">Bottom value of the rectangle.</param>
    Private Sub SetRegion(ByVal x1 As Int32, ByVal y1 As Int32, ByVal x2 As Int32, ByVal y2 As Int32)

        ' bRedraw is True, so the window repaints immediately with the new region.
        SetWindowRgn(Me.Handle, CreateRectRgn(x1, y1, x2, y2), True)

    End Sub

    Private ReadOnly Property RootVisual As System.Windows.Media.Visual

        Get

            ' Requires the host to be connected to a presentation source, because FromVisual
            ' yields Nothing otherwise and RootVisual is then read from Nothing.
            _PresentationSource = System.Windows.PresentationSource.FromVisual(Me)
            Return _PresentationSource.RootVisual

        End Get

    End Property

End Class
