Option Strict On
Imports System.Windows.Controls

Partial Public Class FilterStatusControl
    Inherits UserControl
End Class
