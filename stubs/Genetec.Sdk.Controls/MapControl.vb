' Stand-in for the Genetec host SDK's map control (assembly Genetec.Sdk.Controls). It draws no map;
' it keeps the workspace it shows, the centre it is asked to show and its overlay switches.

Namespace Genetec.Sdk.Controls.Maps

    Public Class MapControl
        Inherits System.Windows.FrameworkElement

        Public Property IsSendToTilesControlVisible As Boolean = True
        Public Property IsNavigationControlVisible As Boolean = True
        Public Property IsPresetsControlVisible As Boolean = True
        Public Property IsSmartClickControlVisible As Boolean = True
        Public Property IsZoomControlVisible As Boolean = True
        Private _Workspace As Genetec.Sdk.Workspace.Workspace
        Private _Center As Genetec.Sdk.GeoCoordinate

        Public Sub Initialize(workspace As Genetec.Sdk.Workspace.Workspace)
            _Workspace = workspace
        End Sub

        Public Sub ForceCenter(center As Genetec.Sdk.GeoCoordinate)
            _Center = center
        End Sub
    End Class

End Namespace
