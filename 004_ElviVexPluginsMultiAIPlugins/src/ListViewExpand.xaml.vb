' A ListView that creates ListViewExpandItem rows and passes each one the two templates set on the
' list. WPF calls GetContainerForItemOverride to build a row container, then
' PrepareContainerForItemOverride to fill it. The override binds the row's Item property to the
' row's own data context and copies the main and detail templates into it. The shared constructor
' makes the control look up its default style by its own type rather than by ListView.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data

Public Class ListViewExpand
    Inherits ListView


    ''' <summary>
    ''' Backs ItemMainTemplate. Its value is copied into each row as the row is prepared, not bound,
    ''' so changing it later does not reach rows that were already prepared.
    ''' </summary>
    Public Shared ItemMainTemplateProperty As DependencyProperty = DependencyProperty.Register("ItemMainTemplate", GetType(DataTemplate), GetType(ListViewExpand))



    ''' <summary>
    ''' Backs ItemDetailTemplate. Like the main template, it is copied into rows only when they are
    ''' prepared.
    ''' </summary>
    Public Shared ItemDetailTemplateProperty As DependencyProperty = DependencyProperty.Register("ItemDetailTemplate", GetType(DataTemplate), GetType(ListViewExpand))

    'Custom event
    Public Event ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs)

    Shared Sub New()
        'Override style key
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ListViewExpand), New FrameworkPropertyMetadata(GetType(ListViewExpand)))
    End Sub


    'Item Template - Main Content
    Public Property ItemMainTemplate() As DataTemplate
        Get
            Return CType(GetValue(ItemMainTemplateProperty), DataTemplate)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(ItemMainTemplateProperty, value)
        End Set
    End Property

    'Item Template - Expanded Content
    Public Property ItemDetailTemplate() As DataTemplate
        Get
            Return CType(GetValue(ItemDetailTemplateProperty), DataTemplate)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(ItemDetailTemplateProperty, value)
        End Set
    End Property


    'Define element as custom item (ListViewExpandItem in this case)
    Protected Overrides Sub PrepareContainerForItemOverride(ByVal element As DependencyObject, ByVal item As Object)
        MyBase.PrepareContainerForItemOverride(element, item)
        Dim currentItem = TryCast(element, ListViewExpandItem)

        ' 為了增加拉照片顯示檔名
        Dim myBinding = New Binding()
        ' A Binding with no path and no source binds to the row's DataContext, which WPF sets to
        ' the data item. This makes Item follow the item, so the detail part can show it.
        currentItem.SetBinding(ListViewExpandItem.ItemProperty, myBinding)

        ' Both templates must be on the row before its control template is applied, because the
        ' row's OnApplyTemplate reads them only at that point.
        currentItem.DetailTemplate = ItemDetailTemplate
        currentItem.MainTemplate = ItemMainTemplate
    End Sub

    'Return the custom item
    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        ' Returning the custom type makes every generated row a ListViewExpandItem, which the
        ' preparation step above relies on.
        Return New ListViewExpandItem()
    End Function
End Class
