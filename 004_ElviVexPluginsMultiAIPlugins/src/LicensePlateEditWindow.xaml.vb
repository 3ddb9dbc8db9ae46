' Edit window for a license plate entry that shares one LicensePlateListViewModel with an embedded
' LicensePlateEditControl. The constructor sets the view model's flags and loads group data before
' binding it, then builds the control and places it in bdBody. The header lets the user drag the
' window. The close button closes it only when the selected item has no edits; otherwise a modal
' notice is shown and the window stays open.
Imports System.Windows
Imports System.Windows.Media

Partial Public Class LicensePlateEditWindow
  Private _RelativePoint As Point
  Private _StartPoint As Point
  Private _Origin As Point
  Private _ViewModel As LicensePlateListViewModel
  Private _CurrenRotation As System.Windows.Media.Imaging.Rotation

  Public Sub New(viewModel As LicensePlateListViewModel, Optional isNewRegistration As Boolean = False)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    _ViewModel = viewModel
    ' Flags are set and group data loaded before DataContext is assigned, so bindings read these
    ' values when it is set.
    viewModel.IsNewRegistration = isNewRegistration
    viewModel.IsEnableFeatureItem = True
    viewModel.GroupViewModel = New LPRGroupViewModel(False)
    viewModel.GetGroupData()
    DataContext = _ViewModel
    Dim newGroup As TransformGroup = New System.Windows.Media.TransformGroup()
    newGroup.Children.Add(New System.Windows.Media.ScaleTransform())
    newGroup.Children.Add(New System.Windows.Media.TranslateTransform())
    Dim uControl As New LicensePlateEditControl(viewModel, True)
    uControl.PanelAction.Margin = New Thickness(0, 0, 0, 13)
    ' With the owner section hidden, the photo and drag areas get fixed margins and a fixed
    ' height.
    If viewModel.IsVisibleOwner = False Then
      uControl.bdPhoto.Margin = New Thickness(0, 20, 0, 0)
      uControl.borderDrag.Margin = New Thickness(0, 40, 0, 0)
      uControl.borderDrag.Height = 310
      uControl.imageDrag.Margin = New Thickness(20, 60, 0, 20)
    End If
    bdBody.Child = uControl
  End Sub

  Private Sub WindowHeader_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
    ' Only single clicks start a drag, so DragMove is skipped for double clicks.
    If e.ClickCount = 1 Then
      Me.DragMove()
    End If
  End Sub

  Private Sub ClosePopupButton_Click(sender As Object, e As RoutedEventArgs)
    Try
      If _ViewModel.LicensePlateItemSelected.IsEdited Then
        Dim msBox As MessageBoxUI = New MessageBoxUI(My.Resources.LicensePlateUnsavedChanges, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True)
        ' The owner is the first open edit or list window, which can be this window itself, with
        ' the main window as fallback.
        Dim wdListLicensePlateInfo As Window = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) TypeOf w Is LicensePlateEditWindow Or TypeOf w Is LicensePlateListWindow)
        If wdListLicensePlateInfo IsNot Nothing Then
          msBox.Owner = wdListLicensePlateInfo
        Else
          msBox.Owner = Application.Current.MainWindow
        End If
        msBox.ShowInTaskbar = False
        msBox.Topmost = True
        msBox.WindowStartupLocation = WindowStartupLocation.CenterOwner
        msBox.ShowDialog()
      Else
        Me.Close()
      End If
    Catch ex As Exception
      ' Errors are logged with the method name rather than rethrown, so a failure leaves the
      ' window open.
      Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Try
  End Sub

End Class
