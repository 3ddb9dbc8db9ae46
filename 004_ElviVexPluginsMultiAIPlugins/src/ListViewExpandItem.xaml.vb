' A list row that shows its data through two template parts and lets the user drag a thumbnail out
' as a temporary bitmap file. Pressing the left button records the press point, unless the data is
' a face, people or vehicle thumbnail that cannot be saved. When the mouse then moves more than 5
' units and the current user may export, the row writes the thumbnail's Base64 image to a file and
' starts a file drag. It deletes the file once the drag returns. Releasing the button clears the
' press point. OnApplyTemplate places the main template and the item into the PART_Main and
' PART_Detail parts.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports ElviVex.Plugins.FaceMatching.Common
Imports System.IO
Imports System.Collections.Specialized

''' <summary>
''' These declare the named parts that OnApplyTemplate looks up. A style that omits a part only
''' leaves that part unfilled.
''' </summary>
<TemplatePart(Name:="PART_Main", Type:=GetType(ContentControl))> _
<TemplatePart(Name:="PART_Detail", Type:=GetType(ContentControl))> _
Public Class ListViewExpandItem
    Inherits ListViewItem
    'Custom property for the item content
    Public Shared ItemProperty As DependencyProperty = DependencyProperty.Register("Item", GetType(Object), GetType(ListViewExpand))


    Public Shared DetailTemplateProperty As DependencyProperty = DependencyProperty.Register("DetailTemplate", GetType(DataTemplate), GetType(ListViewExpandItem))

    Public Shared MainTemplateProperty As DependencyProperty = DependencyProperty.Register("MainTemplate", GetType(DataTemplate), GetType(ListViewExpandItem))

    'Custom event
    Public Event ItemDrag()


    ' 用來記錄是否在拖動ListView項目的判斷
    Private dragSource As ListBox = Nothing
    ''' <summary>
    ''' Press point relative to this row, or Nothing when no drag is pending. It is set on button
    ''' down and cleared on button up or after a drag finishes.
    ''' </summary>
    Private potentialDragStartPoint As Point? = Nothing

    Shared Sub New()
        'Override style key
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ListViewExpandItem), New FrameworkPropertyMetadata(GetType(ListViewExpandItem)))
    End Sub

    'Item content
    Public Property Item() As Object
        Get
            Return GetValue(ItemProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ItemProperty, value)
        End Set
    End Property


    Public Property DetailTemplate() As DataTemplate
        Get
            Return CType(GetValue(DetailTemplateProperty), DataTemplate)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(DetailTemplateProperty, value)
        End Set
    End Property

    Public Property MainTemplate() As DataTemplate
        Get
            Return CType(GetValue(MainTemplateProperty), DataTemplate)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(MainTemplateProperty, value)
        End Set
    End Property

    'ListView 拖照片到Folder
    Private Sub ListViewItem_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles Me.PreviewMouseMove
        ' A drag can start only while a press is recorded and the export permission holds.
        ' Otherwise mouse moves do nothing.
        If potentialDragStartPoint IsNot Nothing AndAlso ASM300Service.GetCurrentUser.AllowExport Then

            ' The next test measures the straight-line distance from the press point. A move from
            ' (10,10) to (13,14) gives exactly 5 and starts nothing, while (14,14) gives about
            ' 5.66 and starts the drag.
            Dim currentItem As ListViewExpandItem = CType(sender, ListViewExpandItem)
            ' 確保移動超過了拖動的閾值
            If (e.GetPosition(currentItem) - potentialDragStartPoint.Value).Length > 5 Then
                If TypeOf sender Is ListViewExpandItem AndAlso sender.DataContext IsNot Nothing Then

                    Dim files As String = String.Empty
                    Dim imgName As String = String.Empty
                    ' Only BaseThumbnail data that can be saved starts a drag. For other data the
                    ' press point stays set, so each later move repeats these checks.
                    Dim thumbnail = TryCast(sender.Datacontext, BaseThumbnail)
                    If thumbnail IsNot Nothing AndAlso thumbnail.IsCanSaveThumbnail Then
                        files = thumbnail.ThumbnailBase64
                        ' The file name comes from the thumbnail's date and time, down to the
                        ' second, plus a .bmp extension. Two thumbnails from the same second get
                        ' the same name.
                        imgName = thumbnail.DateThumbnailItem.ToString("yyyyMMdd_HH_mm_ss") & ".bmp"

                        If Not String.IsNullOrEmpty(files) Then
                            ' An empty path from the write skips the drag and leaves the press
                            ' point set.
                            Dim pp = Utilities.WriteBase64ImgToFile(files, imgName)
                            If Not String.IsNullOrEmpty(pp) Then

                                Dim data As New DataObject()
                                Dim strList = New StringCollection()
                                strList.Add(pp)
                                ' Putting the path in a file-drop list lets any drop target that
                                ' accepts files receive the image.
                                data.SetFileDropList(strList)

                                ' 执行拖动
                                DragDrop.DoDragDrop(sender, data, DragDropEffects.Move)

                                ' 清除记录的开始拖动点，因为操作要么完成，要么取消
                                Me.potentialDragStartPoint = Nothing

                                ' 清理
                                If File.Exists(pp) Then File.Delete(pp)

                            End If
                        End If
                    End If


                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' sender is typed Object, so DataContext is resolved at run time. For the three thumbnail
    ''' types, an item that cannot be saved returns early, because no press point was recorded for
    ''' it. The type test matches the exact type, so subclasses fall through to the clearing step.
    ''' </summary>
    Private Sub ListViewItem_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonUp

        Dim type = sender.DataContext.[GetType]()
        If type = GetType(FaceThumbnail) Then
            Dim item = TryCast(sender.DataContext, FaceThumbnail)
            If item IsNot Nothing AndAlso item.IsCanSaveThumbnail = False Then Return
        ElseIf type = GetType(PeopleThumbnail) Then
            Dim item = TryCast(sender.DataContext, PeopleThumbnail)
            If item IsNot Nothing AndAlso item.IsCanSaveThumbnail = False Then Return
        ElseIf type = GetType(VehicleThumbnail) Then
            Dim item = TryCast(sender.DataContext, VehicleThumbnail)
            If item IsNot Nothing AndAlso item.IsCanSaveThumbnail = False Then Return
        End If
        Me.potentialDragStartPoint = Nothing

    End Sub

    ''' <summary>
    ''' This applies the same exact-type save check as button up before recording a point.
    ''' </summary>
    Private Sub ListViewItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown

        Dim type = sender.DataContext.[GetType]()
        If type = GetType(FaceThumbnail) Then
            Dim item = TryCast(sender.DataContext, FaceThumbnail)
            If item IsNot Nothing AndAlso item.IsCanSaveThumbnail = False Then Return
        ElseIf type = GetType(PeopleThumbnail) Then
            Dim item = TryCast(sender.DataContext, PeopleThumbnail)
            If item IsNot Nothing AndAlso item.IsCanSaveThumbnail = False Then Return
        ElseIf type = GetType(VehicleThumbnail) Then
            Dim item = TryCast(sender.DataContext, VehicleThumbnail)
            If item IsNot Nothing AndAlso item.IsCanSaveThumbnail = False Then Return
        End If

        ' Only the first press is kept. A second press while a drag is pending keeps the original
        ' point, so the distance is still measured from it.
        If Me.potentialDragStartPoint Is Nothing Then
            Dim item As ListViewExpandItem = CType(sender, ListViewExpandItem)
            Me.potentialDragStartPoint = New Point?(e.GetPosition(item))

        End If
    End Sub

    ''' <summary>
    ''' This runs when the control template is applied. Template values changed after that are not
    ''' pushed into the parts here.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()

        MyBase.OnApplyTemplate()

        ' Template.FindName gives Nothing for a missing part, and DirectCast passes Nothing
        ' through. The null checks therefore cover templates that lack the part.
        Dim MainContent As ContentControl = DirectCast(Template.FindName("PART_Main", Me), ContentControl)
        If MainContent IsNot Nothing AndAlso MainTemplate IsNot Nothing Then
            ' Only the template is assigned to the main part, and its Content is not set in this
            ' method.
            MainContent.ContentTemplate = MainTemplate
        End If

        ' Detail
        Dim DetailContent As ContentControl = DirectCast(Template.FindName("PART_Detail", Me), ContentControl)
        If DetailContent IsNot Nothing AndAlso DetailTemplate IsNot Nothing Then
            ' The detail part receives the item as content only when a detail template exists. The
            ' template itself is not assigned to the part in this method.
            DetailContent.Content = Item
        End If


    End Sub
End Class
