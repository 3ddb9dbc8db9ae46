' Provides a WPF user control for picking a range between a low and a high value using two
' sliders. The constructor reads the vehicle speed unit from the registry and uses it to choose
' the overall Maximum. Once the control has loaded, each slider's ValueChanged handler pushes the
' other slider aside so the lower value stays below the upper one. Each handler also clamps
' MinValue or MaxValue to the Minimum/Maximum bounds. Dispose detaches all three handlers.
Imports System.Windows
Imports System.Windows.Controls

Public Class RangeSlider
    Inherits UserControl
    Implements IDisposable

    ''' <summary>
    ''' Minimum defaults to 0 and Maximum to 1. MinValue and MaxValue bind two-way by default, so a
    ''' binding writes slider edits back to its source without setting Mode.
    ''' </summary>
    Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum", GetType(Integer), GetType(RangeSlider), New UIPropertyMetadata(0))
    Public Shared ReadOnly MinValueProperty As DependencyProperty = DependencyProperty.Register("MinValue", GetType(Integer), GetType(RangeSlider), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
    Public Shared ReadOnly MaxValueProperty As DependencyProperty = DependencyProperty.Register("MaxValue", GetType(Integer), GetType(RangeSlider), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
    Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum", GetType(Integer), GetType(RangeSlider), New UIPropertyMetadata(1))
    Public Sub New()
        InitializeComponent()

        Dim strUnit As String = Utilities.VIGetRegistryValue("VehicleSpeedUnit")

        ' A missing or empty registry value falls back to mph. Any unit other than mph or km/h
        ' leaves Maximum at its default of 1.
        If String.IsNullOrEmpty(strUnit) Then strUnit = "mph"
        If strUnit.Equals("mph") Then
            Maximum = 100
        ElseIf strUnit.Equals("km/h") Then
            Maximum = 160
        End If
        ' The ValueChanged handlers are attached in Loaded, once the control has finished loading.
        AddHandler Loaded, AddressOf Slider_Loaded
    End Sub

    Private Sub Slider_Loaded(sender As Object, e As RoutedEventArgs)
        AddHandler lowerSlider.ValueChanged, New RoutedPropertyChangedEventHandler(Of Double)(AddressOf LowerSlider_ValueChanged)
        AddHandler upperSlider.ValueChanged, New RoutedPropertyChangedEventHandler(Of Double)(AddressOf UpperSlider_ValueChanged)
    End Sub

    Private Sub LowerSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' With Maximum 100 and upper at 50, dragging lower to 60 moves upper to 61. If upper is
        ' already at 100, lower is pulled back to 99 instead. Setting the other slider here raises
        ' its own handler, whose condition is then false.
        If (upperSlider.Value < Maximum) AndAlso (lowerSlider.Value >= upperSlider.Value) Then
            upperSlider.Value = lowerSlider.Value + 1
        ElseIf (upperSlider.Value = Maximum) AndAlso (lowerSlider.Value >= upperSlider.Value) Then
            lowerSlider.Value = Maximum - 1
        End If
        ' MinValue equal to Maximum drops to Maximum-1, and MinValue below Minimum is raised to
        ' Minimum.
        If MinValue = Maximum Then
            MinValue = Maximum - 1
        ElseIf MinValue < Minimum Then
            MinValue = Minimum
        End If
    End Sub

    Private Sub UpperSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' This mirrors the lower handler. With Minimum 0 and lower at 0, dragging upper to 0 sets
        ' upper to 1.
        If (lowerSlider.Value > Minimum) AndAlso (upperSlider.Value <= lowerSlider.Value) Then
            lowerSlider.Value = upperSlider.Value - 1
        ElseIf (lowerSlider.Value = Minimum) AndAlso (upperSlider.Value <= lowerSlider.Value) Then
            upperSlider.Value = Minimum + 1
        End If
        If MaxValue = Minimum Then
            MaxValue = Minimum + 1
        ElseIf MaxValue > Maximum Then
            MaxValue = Maximum
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Loaded, AddressOf Slider_Loaded
        ' VB matches the delegate to remove by its target and method, so a new delegate detaches
        ' the one added in Slider_Loaded.
        RemoveHandler lowerSlider.ValueChanged, New RoutedPropertyChangedEventHandler(Of Double)(AddressOf LowerSlider_ValueChanged)
        RemoveHandler upperSlider.ValueChanged, New RoutedPropertyChangedEventHandler(Of Double)(AddressOf UpperSlider_ValueChanged)
    End Sub

    ''' <summary>
    ''' Minimum level of slider
    ''' </summary>
    Public Property Minimum As Integer
        Get
            ' These wrappers only call GetValue and SetValue. WPF bindings and styles set the
            ' value directly, so no logic should be added here.
            Return CInt(GetValue(MinimumProperty))
        End Get
        Set(value As Integer)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Sets the minimum value of the range slider
    ''' </summary>
    Public Property MinValue As Integer
        Get
            Return CInt(GetValue(MinValueProperty))
        End Get
        Set(value As Integer)
            SetValue(MinValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Sets the maximum value of the range slider
    ''' </summary>
    Public Property MaxValue As Integer
        Get
            Return CInt(GetValue(MaxValueProperty))
        End Get
        Set(value As Integer)
            SetValue(MaxValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Overall maximum value of range slider
    ''' </summary>
    Public Property Maximum As Integer
        Get
            Return CInt(GetValue(MaximumProperty))
        End Get
        Set(value As Integer)
            SetValue(MaximumProperty, value)
        End Set
    End Property
End Class
