' Chooses a style for each DataGrid row. The row at index zero gets FirstRowStyle, and every other
' row gets DataRowStyle, including the placeholder row for adding a new item. Both styles are
' plain properties set from outside, and either may be Nothing, which leaves the row unstyled.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls.Primitives
Public Class CustomRowStyleSelector
    Inherits StyleSelector

    Private _FirstRowStyle As Style
    Public Property FirstRowStyle() As Style
        Get
            Return _FirstRowStyle
        End Get
        Set(ByVal value As Style)
            _FirstRowStyle = value
        End Set
    End Property
    Private _DataRowStyle As Style
    Public Property DataRowStyle() As Style
        Get
            Return _DataRowStyle
        End Get
        Set(ByVal value As Style)
            _DataRowStyle = value
        End Set
    End Property

    Public Overrides Function SelectStyle(ByVal item As Object, ByVal container As DependencyObject) As Style
        Dim row = TryCast(container, DataGridRow)
        ' A container that is not a DataGridRow also falls through to DataRowStyle.
        If row IsNot Nothing AndAlso Not row.IsNewItem AndAlso row.GetIndex() = 0 Then
            Return FirstRowStyle
        End If
        Return DataRowStyle
    End Function
End Class
