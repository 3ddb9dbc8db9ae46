Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports MahApps.Metro.Controls
Imports MediaControl

''' <summary>
'''  User control for AI Servers list
''' </summary>
Public Class ServerSearchControl : Inherits UserControl : Implements IDisposable

    ''' <summary>
    ''' ViewModel reference to define common function and properties which are used in usercontrol
    ''' </summary>
    Private _ViewModel As ServerSearchViewModel

#Region "Custom Events"

    ''' <summary>
    ''' It is used to update border brush color of camera search filter background when popup opened/closed
    ''' </summary>
    ''' <param name="IsOpenPopup"></param>
    ''' <param name="filterControl"></param>
    Public Event OnHandleUpdateBorderBrushColor(ByVal IsOpenPopup As Boolean, filterControl As Constants.FilterSearchItemType)

    ''' <summary>
    ''' It is used to fetch coordinates of border button from camera search filter
    ''' </summary>
    ''' <param name="rect"></param>
    Public Event OnHandleRenderPositionLayout(ByRef rect As Rect)

    ''' <summary>
    ''' It is used to stop parent scroll/mouse wheel when mouse move/leave from camera info list if parameter value is false means restore scrollviewer.
    ''' If it is true then stop the parent scroll.
    ''' </summary>
    ''' <param name="stopParentScroll"></param>
    Public Event OnHandleStopParentScrollForCamera(ByVal stopParentScroll As Boolean)

    ''' <summary>
    ''' It is used to stop the parent scroll of map list scroll viewer when mouse enter on any map image.
    ''' </summary>
    ''' <param name="stopParentScroll"></param>
    Public Event OnHandleStopParentScrollForMapList(ByVal stopParentScroll As Boolean)

    ''' <summary>
    ''' It triggers when Selection changed in list.
    ''' </summary>
    Public Event OnHandleServerSelectionChanged()

#End Region

    ''' <summary>
    ''' User control constructor to initialize and Bind View model
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _ViewModel = New ServerSearchViewModel
        Me.DataContext = _ViewModel

    End Sub

    ''' <summary>
    ''' Camera popup button click handler for open popup with camera availability list. In this handler Show popup all time when button click only. No need to check Popup is open or close.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CameraPopupButton_Click(sender As Object, e As RoutedEventArgs)
        ' The popup size and offsets must be set before opening, because
        ' SetHeightForAvailableCamera reads MultiServerPopup.Height.
        DrawingRectangleBorder()
        RaiseEvent OnHandleUpdateBorderBrushColor(True, Constants.FilterSearchItemType.CameraSearch)
        ' The popup is always set open here, so a second click leaves it open rather than
        ' toggling it.
        MultiServerPopup.IsOpen = True
        ' This runs after opening so that the header row's ActualHeight has a measured value.
        SetHeightForAvailableCamera()
    End Sub

#Region "Popup Camera Selection"

    ''' <summary>
    ''' Manage Camera Available list/Selected list Height when popup open
    ''' </summary>
    Private Sub SetHeightForAvailableCamera()

        ' Size of the available cameras grid as being the height of the popup minus the size of the row 0 and a margin.
        BorderCameraAvailable.Height = MultiServerPopup.Height - GridCamera.RowDefinitions(0).ActualHeight - 50

        ' Set the size of the selected cameras grid as being the size of the available list minus a 5 pixel separation.
        ServerAIConnection.Height = BorderCameraAvailable.Height - 5

    End Sub

    ''' <summary>
    ''' Declare Popup and handle the position of the popup
    ''' </summary>
    Private Sub DrawingRectangleBorder()

        ' Rect is a structure, and the event passes it ByRef, so handlers fill in the host's
        ' layout rectangle here.
        Dim positionOnWindow As Rect
        RaiseEvent OnHandleRenderPositionLayout(positionOnWindow)

        ' Layout is forced first so the absolute placement below reflects the border's current
        ' size and position.
        BorderServerLayoutParent.InvalidateMeasure()
        BorderServerLayoutParent.InvalidateArrange()
        BorderServerLayoutParent.InvalidateVisual()
        BorderServerLayoutParent.UpdateLayout()


        Dim servericon As Rect = Utilities.GetAbsolutePlacement(BorderServerLayoutParent, True)
        Dim dpi As DpiScale = VisualTreeHelper.GetDpi(BorderServerLayoutParent)
        ' This starts at 1, so the divisions below leave values unchanged if it stays 1.
        Dim m_driver_ptz As Double = 1
        Plugin.PluginSDK.GetDisplayMagnification(m_driver_ptz)

        ' Dividing by the DPI scale turns pixels into device-independent units. Example: Y 300
        ' at 150% gives 200.
        MultiServerPopup.VerticalOffset = positionOnWindow.Y / dpi.DpiScaleY
        ' This places the popup just right of the icon, overlapping it by 2. Example: Left 150
        ' at 1.5 and Width 40 give 100 + 40 - 2 = 138.
        MultiServerPopup.HorizontalOffset = ((servericon.Left) / dpi.DpiScaleX + servericon.Width) - 2

        Dim delta_height As Integer = 2
        ' This is the icon's top measured from the popup's top, pushed down by delta_height.
        Dim delta_y = ((servericon.Top) / dpi.DpiScaleY - MultiServerPopup.VerticalOffset) + delta_height
        MultiServerPopup.Height = positionOnWindow.Height / m_driver_ptz - 9

        BorderCommon.Margin = New Thickness(0, delta_y / m_driver_ptz, 0, 0)
        ' The height is trimmed by delta_height at the top and bottom. Example: icon height 40
        ' with a factor of 1 gives 36.
        BorderCommon.Height = (servericon.Height / m_driver_ptz) - delta_height * 2

    End Sub

#End Region

    ''' <summary>
    ''' Handle selection changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ServerAIConnection_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        RaiseEvent OnHandleServerSelectionChanged()
    End Sub

    ''' <summary>
    ''' Close popup when popup close is click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
        MultiServerPopup.IsOpen = False
        ' Focus goes back to the icon button once the popup is closed.
        BtnIconCameraServer.Focus()
    End Sub

    ''' <summary>
    ''' Close popup if Esc button pressed and this event triggered from Escape
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CameraPopup_KeyDown(sender As Object, e As KeyEventArgs)
        ' Other keys are not handled and keep routing.
        If e.Key = Key.Escape Then
            MultiServerPopup.IsOpen = False
            BtnIconCameraServer.Focus()
        End If
    End Sub

    ''' <summary>
    ''' MouseLeave handler of popup to update border brush color if popup is not pin
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CameraPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        ' This only notifies the host. The popup stays open.
        RaiseEvent OnHandleUpdateBorderBrushColor(False, Constants.FilterSearchItemType.CameraSearch)
    End Sub

    ''' <summary>
    ''' CameraInfoList mouse leave handler to stop the parent process
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CameraInfoList_MouseLeave(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleStopParentScrollForCamera(True)
    End Sub

    ''' <summary>
    ''' CameraInfoList mouse move handler to stop the parent process
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CameraInfoList_MouseMove(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHandleStopParentScrollForCamera(False)
    End Sub

#Region "Handle the Dispose specific code"

    'To detect redundant calls
    Private _DisposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType = GetType(CameraSearchViewModel) Then
                    CType(Me.DataContext, CameraSearchViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
            End If
        End If
        ' The flag is set even when disposing is False, so later calls do nothing.
        _DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region

End Class
