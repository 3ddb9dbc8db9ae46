' Holds WPF binding converters that turn view-model values into visual properties. The inputs are
' booleans, integers, bytes, enum text, element widths and alarm item collections, and the outputs
' are visibility, brushes, margins, border thicknesses, z-index, heights and tooltip offsets. Each
' class is stateless and independent, and XAML bindings call its Convert method whenever the
' source changes. Most ConvertBack methods return Binding.DoNothing, so changes on the target are
' not written back to the source. Many Convert methods treat Nothing like false or pick a default
' branch, but the exact rule differs from class to class.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports ASMLibrary

''' <summary>
''' Checkbox control of width height fixed 
''' </summary>
Public Class CheckBoxWidthHeightConverter
    Implements IValueConverter

    ''' <summary>
    ''' The subtraction is late-bound, so a bound width or height of 20 becomes 14. Nothing returns
    ''' Binding.DoNothing, which leaves the target at its current value.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            Return value - 6
        End If

        Return Binding.DoNothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

''' <summary>
''' Boolean ZIndex Converter
''' </summary>
Public Class BooleanToZIndexConverter
    Implements IValueConverter

    ''' <summary>
    ''' True gives z-index 1000, while false or Nothing gives 998, which lifts the true element
    ''' above siblings that stay at 998.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso CBool(value) Then
            Return 1000
        End If

        Return 998
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return 998
    End Function
End Class

''' <summary>
''' ToolTip HorizontalOffset Multi-Value Converter.
''' </summary>
Public Class ToolTipHorizontalOffsetConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' values(0) is the owning element and values(1) is the tooltip width, and the result centers
    ''' the tooltip over the element. For example, an element 200 wide with a tooltip 80 wide gives
    ''' 100 - 40 = 60. Any exception, such as too few values or a width that is not numeric, yields
    ''' 0.0.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            ' This runs on every evaluation of the binding, before any offset is computed.
            Utilities.OverrideTooltipServices()

            ' If values(0) is not a FrameworkElement, for example DependencyProperty.UnsetValue
            ' before layout, CType throws and the Catch returns 0.0.
            Dim element As FrameworkElement = CType(values(0), FrameworkElement)

            If element IsNot Nothing Then
                Dim tooltipWidth As Double = System.Convert.ToDouble(values(1))

                Return element.ActualWidth / 2 - tooltipWidth / 2
            End If

            Return 0.0
        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' Returns one DoNothing for each bound source, so the array length matches what the
        ' MultiBinding expects.
        Return Enumerable.Repeat(Binding.DoNothing, targetTypes.Length).ToArray()
    End Function
End Class
Public Class AIVMDToCollapsedConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Visible only when the value is Nothing or the integer 6, and every other integer
        ' collapses. AIVMDToVisibleConverter below is the exact inverse for non-null values.
        If value IsNot Nothing AndAlso CInt(value) <> 6 Then
            Return Visibility.Collapsed
        End If

        Return Visibility.Visible
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
Public Class AIVMDToVisibleConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Collapses only for 6, and Nothing or any other integer stays visible, so the two
        ' converters can switch a pair of elements.
        If value IsNot Nothing AndAlso CInt(value) = 6 Then
            Return Visibility.Collapsed
        End If

        Return Visibility.Visible
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
Public Class AIVMDIconToCollapsedConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' The value is converted to an integer and then to Constants.SystemType. Only
            ' OtherLabel collapses, while Nothing and every other type stay visible.
            If CType(CInt(value), Constants.SystemType).Equals(Constants.SystemType.OtherLabel) Then
                Return Visibility.Collapsed
            End If
        End If

        Return Visibility.Visible
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
Public Class AIVMDSupportLearningToVisibleConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' The bound value must be an ObservableCollection(Of AlarmEventItem), and any other
            ' type throws InvalidCastException. The result is Visible if at least one item is
            ' OtherLabel or ObjectType, and Collapsed for Nothing, an empty collection or other
            ' types only.
            Dim t = CType(value, ObservableCollection(Of AlarmEventItem))

            If t.Any(Function(x) x.AlarmType.Equals(Constants.SystemType.OtherLabel) OrElse
                                 x.AlarmType.Equals(Constants.SystemType.ObjectType)) Then
                Return Visibility.Visible
            End If
        End If

        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
Public Class AlarmTypeToHeightConverter
    Implements IValueConverter

    ''' <summary>
    ''' The height is chosen by priority: any OtherLabel item gives 430, else any ObjectType item
    ''' gives 360, else 230. For example, a list holding one ObjectType and one OtherLabel gives
    ''' 430, and Nothing or an empty list gives 230.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            Dim t = CType(value, ObservableCollection(Of AlarmEventItem))

            If t.Any(Function(x) x.AlarmType.Equals(Constants.SystemType.OtherLabel)) Then
                Return 430.0
            Else
                Dim a = CType(value, ObservableCollection(Of AlarmEventItem))

                If a.Any(Function(x) x.AlarmType.Equals(Constants.SystemType.ObjectType)) Then
                    Return 360.0
                End If
            End If
        End If

        Return 230.0
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
''' <summary>
''' Filter Foreground Converter
''' </summary>
Public Class FilterForegroundConverterSimilarV2
    Implements IValueConverter

    ''' <summary>
    ''' There is no null check here, but CBool(Nothing) is False in Visual Basic, so Nothing gets
    ''' the #e5e5e5 brush and only True gets #000000.
    ''' </summary>
    Public Function Convert(ByVal values As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If CBool(values) = True Then
            Dim brushConverter As New BrushConverter
            Return CType(brushConverter.ConvertFrom("#000000"), Brush)
        Else
            Dim brushConverter As New BrushConverter
            Return CType(brushConverter.ConvertFrom("#e5e5e5"), Brush)
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class 'Display Thumbnail Background Plate 
Public Class DisplayThumbnailPlateConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CByte accepts only 0 to 255, so a larger or negative number throws OverflowException.
        ' Zero collapses, and Nothing or any other byte stays visible.
        If value IsNot Nothing AndAlso CByte(value) = 0 Then
            Return Visibility.Collapsed
        End If

        Return Visibility.Visible
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
Public Class ModifiedTextTypeConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' The value is parsed as a Constants.ModifiedType name or number. Only Edit yields
            ' True, every other member yields False, and text that matches no member makes
            ' Enum.Parse throw ArgumentException.
            Return IIf(System.Enum.Parse(GetType(Constants.ModifiedType), value) = Constants.ModifiedType.Edit, True, False)
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
Public Class BooleanToWatchlistMarginConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only an explicit False adds a 20 bottom margin, while True or Nothing keeps just the 20
        ' left margin.
        If value IsNot Nothing AndAlso CBool(value) = False Then
            Return New Thickness(20, 0, 0, 20)
        End If

        Return New Thickness(20, 0, 0, 0)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
Public Class BooleanToBorderThickness
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' True draws all four edges. False or Nothing leaves out the bottom edge.
        If value IsNot Nothing AndAlso CBool(value) Then
            Return New Thickness(1, 1, 1, 1)
        End If

        Return New Thickness(1, 1, 1, 0)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

''' <summary>
''' Switch Control Convert 
''' </summary>
Public Class SwitchToggleForegroundEnableConverter
    Implements IValueConverter

    ''' <summary>
    ''' Only True gives #6464E6. False or Nothing gives #585780. The combobox and link converters
    ''' below follow the same two-brush pattern with their own colors.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso CBool(value) = True Then
            Dim brushConverter As New BrushConverter
            Return CType(brushConverter.ConvertFrom("#6464E6"), Brush)
        Else
            Dim brushConverter As New BrushConverter
            Return CType(brushConverter.ConvertFrom("#585780"), Brush)
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

Public Class ComboboxForegroundEnableConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso CBool(value) = True Then
            Dim brushConverter As New BrushConverter
            Return CType(brushConverter.ConvertFrom("#e5e5e5"), Brush)
        Else
            Dim brushConverter As New BrushConverter
            Return CType(brushConverter.ConvertFrom("#7e7e7e"), Brush)
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

Public Class BooleanToCollapseConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a real Boolean True collapses. Nothing, False, and other types such as the string
        ' "True" stay visible, because the TypeOf check runs before CBool.
        If TypeOf value Is Boolean AndAlso CBool(value) Then
            Return Visibility.Collapsed
        End If

        Return Visibility.[Visible]
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As [Type], ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
Public Class IsLastFaceItemConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The bound value must be an item container generated by an ItemsControl, for example
        ' bound through RelativeSource Self. The owner returned here is used without a Nothing
        ' check.
        Dim obj As DependencyObject = CType(value, DependencyObject)
        Dim owner As ItemsControl = ItemsControl.ItemsControlFromItemContainer(obj)
        ' With fewer than three items this returns the integer -1 instead of a Boolean. Otherwise
        ' it returns True only for the container at the last index, for example index 4 of 5
        ' items.
        If owner.Items.Count < 3 Then Return -1
        Return owner.ItemContainerGenerator.IndexFromContainer(obj) = owner.Items.Count - 1
    End Function

    Public Overloads Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class
Public Class LinkButtonEnableConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso CBool(value) = True Then
            Dim brushConverter As New BrushConverter
            Return CType(brushConverter.ConvertFrom("#8D2C78"), Brush)
        Else
            Dim brushConverter As New BrushConverter
            Return CType(brushConverter.ConvertFrom("#999999"), Brush)
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
Public Class BooleanToBorderBrushConverter
    Implements IValueConverter
    ''' <summary>
    ''' Convert
    ''' </summary>
    ''' <param name="value"> Boolean </param>
    ''' <returns> Color </returns>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' True gives a solid #4DA69A brush. False or Nothing gives Transparent, so the border
        ' keeps its thickness but draws nothing.
        If value IsNot Nothing AndAlso CBool(value) = True Then
            Dim OBrush As Brush = New BrushConverter().ConvertFrom("#4DA69A")
            Return OBrush
        Else
            Return Brushes.Transparent
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
