' A WPF user control that creates an AnalysisInformationViewModel, makes it the DataContext and
' passes the host's calls on to it: loading camera and thumbnail data, choosing the detected-info
' tab, setting the body height and opening web access when the link is clicked. The view model's
' mouse-wheel notification is raised again as this control's own event, so the host only
' subscribes here. Tab widths are recalculated on every size change, based on whether the
' detected-info tab is shown. Disposing disposes the view model, clears the DataContext and
' unhooks the forwarded handler.
Imports System.Windows.Controls
Imports ElviVex.Media.Player
Imports ElviVex.Plugins.Common
Imports ElviVex.Plugins.Common.Controls
Partial Public Class AnalysisInformation
    Inherits UserControl
    Implements IDisposable
    ''' <summary>
    ''' Kept apart from DataContext so the handler can still be removed on dispose, even if
    ''' DataContext was replaced or cleared.
    ''' </summary>
    Private _ViewModel As AnalysisInformationViewModel
    Public Event OnHandlePreventMouseWheel(ByVal isStopSroll As Boolean)
    Public Sub New()
        InitializeComponent()
        _ViewModel = New AnalysisInformationViewModel
        AddHandler _ViewModel.OnHandlePreventMouseWheel, AddressOf HandlePreventMouseWheel
        Me.DataContext = _ViewModel
    End Sub
    Private Sub HandlePreventMouseWheel(ByVal isStopSroll As Boolean)
        RaiseEvent OnHandlePreventMouseWheel(isStopSroll)
    End Sub
    Public Sub LoadAnalysisInforamation(ByVal cameraInfo As AICameraInfo, ByVal thumbnailInfo As ThumbnailResponse, ByVal sourceType As String)
        ' The check matches the exact type, so a derived view model or any other DataContext turns
        ' this method into a no-op.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() Is GetType(AnalysisInformationViewModel) Then
            CType(Me.DataContext, AnalysisInformationViewModel).LoadDataControl(cameraInfo, thumbnailInfo, sourceType)
            ' The map is sized from the map item's minimum width and the body height the view
            ' model already holds, so SetActualHeightBody should be called before loading.
            CType(Me.DataContext, AnalysisInformationViewModel).LoadMapContainerInfo(cameraInfo.CameraID, Me.MapItemControl.MinWidth, CType(Me.DataContext, AnalysisInformationViewModel).ActualHeightBody)
        End If
    End Sub

    Public Sub SetDisplayDetectedInfoTab(ByVal pluginWorkspaceType As Constants.PluginWorkspaceType, Optional tab As Constants.EventMonitorTabSelected = Constants.EventMonitorTabSelected.None, Optional eventType As Constants.SystemType = Constants.SystemType.None)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() Is GetType(AnalysisInformationViewModel) Then
            CType(Me.DataContext, AnalysisInformationViewModel).DisplayDetectedInfoTab(tab, eventType)
            ' The tab is chosen before the workspace type is stored on the view model.
            CType(Me.DataContext, AnalysisInformationViewModel).PluginScreenType = pluginWorkspaceType
        End If
    End Sub

    Public Sub SetActualHeightBody(ByVal height As Double)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() Is GetType(AnalysisInformationViewModel) Then
            CType(Me.DataContext, AnalysisInformationViewModel).ActualHeightBody = height
        End If
    End Sub
    Private Sub LinkWebAccess_Click(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() Is GetType(AnalysisInformationViewModel) Then
            CType(Me.DataContext, AnalysisInformationViewModel).OpenWebAccessCamera()
        End If
    End Sub

    Private Sub AnalysisControlSizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() Is GetType(AnalysisInformationViewModel) Then
            Dim totalWidth As Double = Me.AnalysisTabControl.ActualWidth
            ' For example, a 900-wide tab control gives three tabs 300 each; with the
            ' detected-info tab hidden, the other two get 450 each and its width is left
            ' unchanged.
            Dim width As Double = totalWidth / 3
            If CType(Me.DataContext, AnalysisInformationViewModel).IsShowDetectedInfoTab = False Then
                width = totalWidth / 2
                Me.TabMapContainer.Width = width
                Me.TabCameraInfo.Width = width
            Else
                Me.TabMapContainer.Width = width
                Me.TabDetectedInfo.Width = width
                Me.TabCameraInfo.Width = width
            End If

        End If
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() Is GetType(AnalysisInformationViewModel) Then
                    ' The view model is disposed before the DataContext is cleared, because
                    ' clearing it first would skip this branch.
                    CType(Me.DataContext, AnalysisInformationViewModel).Dispose()
                    Me.DataContext = Nothing
                End If
                If (_ViewModel IsNot Nothing) Then
                    RemoveHandler _ViewModel.OnHandlePreventMouseWheel, AddressOf HandlePreventMouseWheel
                    _ViewModel = Nothing
                End If
            End If
            ' Set even when disposing is False, so a second Dispose call does nothing.
            Me._DisposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
