' Shows an image, loaded either from a file name or from an already detected item, in a
' face-detection view model so the user can check or rotate it. The selected detected item is then
' passed to the caller through OnHandleInsertDetectImage. The view model is both the DataContext
' and the _ViewModel field, and the title-bar handlers keep its restore and maximize flags matched
' to WindowState. When the window closes, the Closed handler calls Dispose, which deletes
' fixed-name temporary bitmaps beside the assembly and disposes the view model.
Imports System.Windows
Imports System.Windows.Input
Imports ASM300PluginSDK
Imports ElviVex.Plugins.FaceMatching.Common

Public Class NewRegistrationControl
    Implements IDisposable


    Private _ViewModel As NewRegistrationViewModel
    ''' <summary>
    ''' Raised by OKClicked with the view model's selected item, just before the window closes; it
    ''' is not raised on cancel or when nothing is selected.
    ''' </summary>
    Public Event OnHandleInsertDetectImage(itemDetectFace As BaseDetectItem)
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Review mode for an existing detected item: the view model starts from the item's image, the
    ''' eye mask is reset and the action grid is hidden. DataContext is set last, so bindings attach
    ''' to a view model that is already set up.
    ''' </summary>
    Public Sub New(item As BaseDetectItem)

        ' This call is required by the designer.
        InitializeComponent()
        Title = My.Resources.DisplayTextCheckTheImage
        _ViewModel = New NewRegistrationViewModel(item.ItemImage)
        _ViewModel.ResetEyeMask()
        _ViewModel.SetImageControl(imageCanvas, faceRecTangle)
        _ViewModel.SystemTypeDetect = Constants.SystemTypeDetect.Face
        DataContext = _ViewModel
        GridActionControl.Visibility = Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Registration mode: the view model loads the named file onto imageCanvas, and the action grid
    ''' stays visible.
    ''' </summary>
    Public Sub New(filename As String)

        ' This call is required by the designer.
        InitializeComponent()
        Title = My.Resources.DisplayTextNewRegistration
        _ViewModel = New NewRegistrationViewModel(filename, imageCanvas, Constants.SystemTypeDetect.Face)
        _ViewModel.SetImageControl(imageCanvas, faceRecTangle)
        _ViewModel.SystemTypeDetect = Constants.SystemTypeDetect.Face
        DataContext = _ViewModel
    End Sub

    Private Sub CancelClicked(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
    Private Sub WindowClosed(sender As Object, e As EventArgs) Handles Me.Closed
        Dispose()
    End Sub
    Private Sub OKClicked(sender As Object, e As RoutedEventArgs)
        ' The type test is exact, so a subclass of NewRegistrationViewModel would not pass; with
        ' no selected item the window stays open and no event is raised.
        If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(NewRegistrationViewModel) Then
            Dim itemDetect As BaseDetectItem = CType(DataContext, NewRegistrationViewModel).DetectItemSelected
            If itemDetect Is Nothing Then
                Exit Sub
            End If
            RaiseEvent OnHandleInsertDetectImage(itemDetect)
            Me.Close()
        End If
    End Sub
    Private Sub SuitableExampleClicked(sender As Object, e As RoutedEventArgs)
        ' Returns early while a SuitablExampleControl window is already active, so a second one is
        ' not opened from here.
        If Utilities.IsWindowActivated(Of SuitablExampleControl) Then
            Exit Sub
        End If
        Utilities.OpenSubWindowDialog(New SuitablExampleControl())
    End Sub

    Private Sub RotateImage_Click(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(NewRegistrationViewModel) Then
            DirectCast(DataContext, NewRegistrationViewModel).RotateImage()
        End If
    End Sub
    Private Sub DeleteFileTemp(filename As String)
        ' Any error in the check or the delete is swallowed, so Dispose still goes on to the
        ' remaining files and the view model.
        Try
            If String.IsNullOrEmpty(filename) Then
                Return
            End If
            If IO.File.Exists(filename) Then
                IO.File.Delete(filename)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        ' Disposing and then closing makes the Closed handler call Dispose again; the
        ' _DisposedValue guard turns that second call into a no-op.
        Dispose(True)
        Me.Close()
    End Sub
    Private Sub Maximize_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Maximized
        _ViewModel.IsVisbleRestore = True
        _ViewModel.IsVisbleMaximize = False
    End Sub
    Private Sub Minimize_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Minimized
    End Sub
    Private Sub Restore_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Normal
        _ViewModel.IsVisbleRestore = False
        _ViewModel.IsVisbleMaximize = True
    End Sub

    Private Sub WindowBar_MouseDown(sender As Object, e As MouseButtonEventArgs)

        ' One click drags the window; a double click toggles between maximized and normal and sets
        ' the same flags as Maximize_Click and Restore_Click.
        If e.ClickCount = 1 Then
            Me.DragMove()

        ElseIf e.ClickCount = 2 Then

            If Me.WindowState = WindowState.Maximized Then
                Me.WindowState = WindowState.Normal
                _ViewModel.IsVisbleRestore = False
                _ViewModel.IsVisbleMaximize = True
            Else
                Me.WindowState = WindowState.Maximized
                _ViewModel.IsVisbleRestore = True
                _ViewModel.IsVisbleMaximize = False
            End If
        End If

    End Sub

    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            If disposing Then
                ' The paths depend only on the assembly's directory, so every instance of this
                ' window deletes the same three files.
                Dim filename As String = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "detect_face.bmp")
                DeleteFileTemp(filename)
                Dim filenameSelect As String = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "detect_face_select.bmp")
                DeleteFileTemp(filenameSelect)
                Dim filenameRectArea As String = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "detect_face_area.bmp")
                DeleteFileTemp(filenameRectArea)
                If DataContext IsNot Nothing AndAlso DataContext.GetType() = GetType(NewRegistrationViewModel) Then
                    CType(DataContext, NewRegistrationViewModel).Dispose()
                    DataContext = Nothing
                End If
                If (_ViewModel IsNot Nothing) Then
                    _ViewModel = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so any later call skips all cleanup.
        Me._DisposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
