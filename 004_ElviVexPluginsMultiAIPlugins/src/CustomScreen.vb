' Plain data holder for one display's geometry, name, primary flag and DPI scale.
Imports System.Drawing
Imports System.Windows
Public Class CustomScreen
    Public WorkingArea As Rectangle
    Public VirtualResolution As Rectangle
    Public RealResolution As Rectangle
    Public DeviceName As String
    Public Primary As Boolean
    Public DpiScale As DpiScale
End Class
