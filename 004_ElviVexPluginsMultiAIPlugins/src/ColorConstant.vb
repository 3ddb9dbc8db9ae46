''' <summary>
''' Names fourteen colors as #RRGGBB hex strings, the form WPF's color and brush converters parse.
''' Being constants, the values are copied into callers at compile time, so callers in other
''' assemblies must be rebuilt after a value changes.
''' </summary>
Public Class ColorConstant
    Public Const BlackColor As String = "#000000"
    Public Const GrayColor As String = "#808080"
    Public Const WhiteColor As String = "#FEFEFE"
    Public Const BrownColor As String = "#81481F"
    Public Const OrangeColor As String = "#EA5428"
    Public Const GoldColor As String = "#E18C0B"
    Public Const YellowColor As String = "#FEFE54"
    Public Const GreenColor As String = "#377E22"
    Public Const BlueColor As String = "#0000F4"
    Public Const RedColor As String = "#D00404"
    Public Const PinkColor As String = "#FF69B4"
    Public Const PurpleColor As String = "#9400D3"
    Public Const VioletColor As String = "#8719CA"
    Public Const BeigeColor As String = "#C7A167"
End Class
