' Code-behind for a WPF search control with a list of registered faces and a similarity threshold
' box; it turns clicks, key presses, scrolling and text input into calls on a
' ConditionSearchViewModel. Nearly every handler first checks that the DataContext's runtime type
' is exactly ConditionSearchViewModel and otherwise does nothing. The view model holds the state,
' such as the Similarity string and the selection flags. Scrolling to the end of the list asks for
' more items, and threshold input is kept to whole numbers from 0 to 100. Dispose only records
' that it has run.
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MahApps.Metro.Controls

Public Class ConditionSearchControl
    Implements IDisposable

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' Both listed workspace types get the same 465 width and 350 maximum height; any other value
    ''' leaves the sizes from the XAML unchanged.
    ''' </summary>
    Public Sub SetWidthFaceRegisteredList(pluginworkspaceType As Constants.PluginWorkspaceType)
        Select Case pluginworkspaceType
            Case Constants.PluginWorkspaceType.EventMonitor
                Me.FaceRegisteredList.Width = 465
                Me.FaceSearchThresholdGrid.Width = 465
                Me.FaceRegisteredList.MaxHeight = 350
            Case Constants.PluginWorkspaceType.RecordingFaceSearch
                Me.FaceRegisteredList.Width = 465
                Me.FaceSearchThresholdGrid.Width = 465
                Me.FaceRegisteredList.MaxHeight = 350
        End Select
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        ' The check compares exact types, so a DataContext of a class derived from
        ' ConditionSearchViewModel is ignored here.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() = GetType(ConditionSearchViewModel) Then
            TryCast(Me.DataContext, ConditionSearchViewModel).ClearConditionSearch()
        End If
    End Sub
    ''' <summary>
    ''' The selection flags are cleared before the search, and False marks it as not a
    ''' window-startup search.
    ''' </summary>
    Private Sub SearchFaceRegistered_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() = GetType(ConditionSearchViewModel) Then
            TryCast(Me.DataContext, ConditionSearchViewModel).HasFaceSelected = False
            TryCast(Me.DataContext, ConditionSearchViewModel).IsSelectFaceRegisted = False
            TryCast(Me.DataContext, ConditionSearchViewModel).SearchFaceRegistered(False)
        End If
    End Sub
    Private Sub EnableMatchingFaceRegisteredItem_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() = GetType(ConditionSearchViewModel) Then
            TryCast(Me.DataContext, ConditionSearchViewModel).MatchingStatusChanged(True)
        End If
    End Sub
    Private Sub DisableMatchingFaceRegisteredItem_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() = GetType(ConditionSearchViewModel) Then
            TryCast(Me.DataContext, ConditionSearchViewModel).MatchingStatusChanged(False)
        End If
    End Sub
    Private Sub DeleteFaceRegisteredItem_Click(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() = GetType(ConditionSearchViewModel) Then
            ' The face is deleted only when the Yes/No confirmation returns True.
            If Utilities.ShowMessageBox(New MessageBoxUI(My.Resources.DeletePresetItemConfirmMessage, String.Empty, Constants.MessageLayoutType.YesNoLayout, Nothing, False), False, True, 1) Then
                TryCast(Me.DataContext, ConditionSearchViewModel).DeleteFaceRegistered()
            End If
        End If
    End Sub
    Private Sub FaceImage_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() = GetType(ConditionSearchViewModel) Then
            Dim selectedItem As FaceRegisteredItem = Nothing
            ' Only a click whose original source is an Image selects a face, so clicks elsewhere
            ' in the item template are ignored.
            If e.OriginalSource.[GetType]() = GetType(Image) Then
                Dim theOtherElement As Image = DirectCast(e.OriginalSource, Image)
                If theOtherElement IsNot Nothing Then
                    ' DirectCast throws InvalidCastException if the image's DataContext is not a
                    ' FaceRegisteredItem.
                    selectedItem = DirectCast(theOtherElement.DataContext, FaceRegisteredItem)
                End If
            End If
            If selectedItem IsNot Nothing Then
                TryCast(Me.DataContext, ConditionSearchViewModel).SelectFaceRegisteredByTarget(selectedItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opening the menu selects the item it belongs to before any of its commands run.
    ''' </summary>
    Private Sub ContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() = GetType(ConditionSearchViewModel) Then
            Dim contextMenuItem As ContextMenu = DirectCast(sender, ContextMenu)
            If contextMenuItem IsNot Nothing Then
                Dim target As FaceRegisteredItem = contextMenuItem.DataContext
                If target IsNot Nothing Then
                    TryCast(Me.DataContext, ConditionSearchViewModel).SelectFaceRegistered(target)
                End If
            End If
        End If
    End Sub
#Region "Validation"
    Private Sub Fields_PreviewTextInput(ByVal sender As Object, ByVal e As TextCompositionEventArgs)
        ' Setting Handled to True cancels the input, so any non-digit character is blocked: "a" is
        ' rejected and "7" passes.
        e.Handled = Regex.IsMatch(e.Text, "[^0-9]+")
    End Sub
#End Region
    Private Sub FaceRegisteredItem_KeyDown(sender As Object, e As KeyEventArgs)
        ' Space or Enter marks the focused item as selected and checked on the item itself, then
        ' passes it to the view model.
        If (e.Key = Key.Space OrElse e.Key = Key.[Return]) Then
            Dim itemSelected = DirectCast(sender, Border)
            If itemSelected IsNot Nothing Then
                Dim target As FaceRegisteredItem = itemSelected.DataContext
                target.IsSelected = True
                target.IsChecked = True
                If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() = GetType(ConditionSearchViewModel) Then
                    TryCast(Me.DataContext, ConditionSearchViewModel).SelectFaceRegisteredByTarget(target)
                End If
            End If
        End If
    End Sub


    Private Sub FaceRegisteredList_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() = GetType(ConditionSearchViewModel) Then
            Dim listScrollViewer = Utilities.FindVisualChild(Of ScrollViewer)(DirectCast(sender, ListBox))
            ' More items load only at the very bottom; the offset > 0 test skips a list too short
            ' to scroll, where offset 0 equals ScrollableHeight 0.
            If listScrollViewer IsNot Nothing AndAlso listScrollViewer.VerticalOffset = listScrollViewer.ScrollableHeight AndAlso listScrollViewer.VerticalOffset > 0 Then
                TryCast(Me.DataContext, ConditionSearchViewModel).LoadMoreFaceRegistered()
            End If
        End If
    End Sub

    Private Sub TextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        Dim txtTarget As TextBox = DirectCast(sender, TextBox)
        Dim outOfRange As Boolean = False
        ' When the box is empty, no range check runs, so a single digit typed into an empty box is
        ' always accepted.
        If Not String.IsNullOrWhiteSpace(e.Text) AndAlso Not String.IsNullOrWhiteSpace(txtTarget.Text) Then
            Dim value As Integer
            ' Example: current text "10" plus "5" typed at the end parses as 105 and is rejected;
            ' "9" plus "5" gives 95 and is accepted. Selected text is replaced by the typed text.
            Integer.TryParse(Utilities.GetTextAfterInput(txtTarget, e.Text), value)
            ' If parsing fails, value stays 0 and counts as in range.
            outOfRange = IIf(value <= 100, False, True)
        End If
        ' Or evaluates both sides, and either a non-digit or an out-of-range result cancels the
        ' input.
        e.Handled = Regex.IsMatch(e.Text, "[^0-9]+") Or outOfRange
    End Sub

    Private Sub ArrowUp_Click(sender As Object, e As RoutedEventArgs)
        SetSimilarityValue(True)
    End Sub


    Private Sub ArrowDown_Click(sender As Object, e As RoutedEventArgs)
        SetSimilarityValue(False)
    End Sub
    ''' <summary>
    ''' An empty Similarity does nothing; for example, "100" stepped up gives 101 and "0" stepped
    ''' down gives -1, and both are dropped, leaving the value unchanged.
    ''' </summary>
    Public Sub SetSimilarityValue(isUpValue As Boolean)
        If String.IsNullOrEmpty(TryCast(Me.DataContext, ConditionSearchViewModel).Similarity) Then
            Return
        End If
        ' IIf evaluates both branches, so the current value is parsed twice before one result is
        ' picked.
        Dim similarity As Integer = CInt(IIf(isUpValue, CInt(TryCast(Me.DataContext, ConditionSearchViewModel).Similarity) + 1, CInt(TryCast(Me.DataContext, ConditionSearchViewModel).Similarity) - 1))

        If similarity >= 0 AndAlso similarity <= 100 Then
            TryCast(Me.DataContext, ConditionSearchViewModel).Similarity = CStr(similarity)
        End If
    End Sub

    Private Sub txtFirstName_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)

    End Sub

    Private Sub PreviewPasteExecuted(sender As Object, e As ExecutedRoutedEventArgs)

    End Sub
    ''' <summary>
    ''' Public entry point for the host; it resets the same flags as the search button and passes
    ''' the startup flag through to the view model.
    ''' </summary>
    Public Sub SearchFaceRegistered(Optional isWindowStarup As Boolean = False)
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.[GetType]() = GetType(ConditionSearchViewModel) Then
            TryCast(Me.DataContext, ConditionSearchViewModel).HasFaceSelected = False
            TryCast(Me.DataContext, ConditionSearchViewModel).IsSelectFaceRegisted = False
            TryCast(Me.DataContext, ConditionSearchViewModel).SearchFaceRegistered(isWindowStarup)

        End If
    End Sub
#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose call; no resources are released.
    ''' </summary>
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            _DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Suppressing finalization does nothing visible here, as the class declares no finalizer.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
