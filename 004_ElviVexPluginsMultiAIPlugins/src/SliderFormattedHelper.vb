' Extends the WPF Slider so the automatic drag tooltip shows formatted text instead of the raw
' value. On drag start and on each drag delta, the base handler runs first and fills the built-in
' tooltip with the slider value. FormatAutoTooltipContent then rewrites that content according to
' FormatType. In CameraPanel mode the values 0, 1 and 2 become the small, normal and large display
' text resources. In RecordingPanel mode, the default set by the constructor, the value minus two
' is shown through AutoTooltipFormat. The tooltip object itself is read from Slider's private
' _autoToolTip field by reflection.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports ElviVex.Plugins.FaceMatching.Common

Public Class SliderFormattedHelper
    Inherits Slider

    Private Const CameraPanel As String = "CameraPanel"

    Public Sub New()
        FormatType = Constants.SliderFormatMode.RecordingPanel
    End Sub

    ''' <summary>
    ''' The base Slider creates its tooltip only on the first drag, so while the cache is Nothing
    ''' every access retries the reflection lookup. If the field is absent, the property stays
    ''' Nothing and no formatting happens.
    ''' </summary>
    Private Property AutoTooltip As ToolTip
        Get
            If _AutoTooltip Is Nothing Then
                Dim fieldAutoTooltip As FieldInfo = GetType(Slider).GetField("_autoToolTip", BindingFlags.Instance Or BindingFlags.NonPublic)
                If fieldAutoTooltip IsNot Nothing Then AutoTooltip = CType(fieldAutoTooltip.GetValue(Me), ToolTip)
            End If
            Return _AutoTooltip
        End Get
        Set(ByVal value As ToolTip)
            _AutoTooltip = value
        End Set
    End Property
    Private _AutoTooltip As ToolTip

    ''' <summary>
    ''' Format of Content displayed in the AutoTooltip.
    ''' This format must contain a {0} placeholder (to be replaced by slider value).
    ''' </summary>
    Public Property AutoTooltipFormat As String

    ''' <summary>
    ''' Selects how the AutoTooltip is formatted while the slider is dragged.
    ''' The value CameraPanel shows the display text size (small, normal, large) instead of the slider value.
    ''' </summary>
    Public Property SliderTooltipFormat As String
        Set(ByVal value As String)
            _SliderTooltipFormat = value
            ' Any value other than CameraPanel leaves FormatType unchanged; it does not switch
            ' back to RecordingPanel.
            If (_SliderTooltipFormat.Equals(CameraPanel)) Then
                FormatType = Constants.SliderFormatMode.CameraPanel
            End If
        End Set
        Get
            Return _SliderTooltipFormat
        End Get
    End Property

    Private _SliderTooltipFormat As String

    Public Property FormatType As Constants.SliderFormatMode
        Get
            Return _FormatType
        End Get
        Set(ByVal value As Constants.SliderFormatMode)
            _FormatType = value
        End Set
    End Property

    Private _FormatType As Constants.SliderFormatMode

    Protected Overloads Overrides Sub OnThumbDragStarted(ByVal e As DragStartedEventArgs)
        MyBase.OnThumbDragStarted(e)
        ' Must follow the base call, which writes the numeric content being replaced.
        FormatAutoTooltipContent()
    End Sub

    Protected Overloads Overrides Sub OnThumbDragDelta(ByVal e As DragDeltaEventArgs)
        MyBase.OnThumbDragDelta(e)
        FormatAutoTooltipContent()
    End Sub

    Private Sub FormatAutoTooltipContent()
        Select Case FormatType
            Case Constants.SliderFormatMode.CameraPanel
                If Not AutoTooltip Is Nothing Then
                    ' Only content exactly equal to "0", "1" or "2" is replaced; any other text,
                    ' such as a value shown with decimals, is left as the base wrote it.
                    Select Case AutoTooltip.Content
                        Case "0"
                            AutoTooltip.Content = String.Format(AutoTooltipFormat, My.Resources.Resources.DisplayTextSmall)
                            Exit Select
                        Case "1"
                            AutoTooltip.Content = String.Format(AutoTooltipFormat, My.Resources.Resources.DisplayTextNormal)
                            Exit Select
                        Case "2"
                            AutoTooltip.Content = String.Format(AutoTooltipFormat, My.Resources.Resources.DisplayTextLarge)
                            Exit Select
                    End Select
                End If
                Exit Select
            Case Constants.SliderFormatMode.RecordingPanel
                If Not String.IsNullOrEmpty(AutoTooltipFormat) AndAlso Not AutoTooltip Is Nothing Then
                    ' Example: base content "5" becomes "3", which is then placed into
                    ' AutoTooltipFormat at {0}. Content that CInt cannot convert throws here.
                    Dim oldValue As String = CStr(CInt(AutoTooltip.Content) - 2)
                    AutoTooltip.Content = String.Format(AutoTooltipFormat, oldValue)
                End If
                Exit Select
        End Select
    End Sub

End Class
