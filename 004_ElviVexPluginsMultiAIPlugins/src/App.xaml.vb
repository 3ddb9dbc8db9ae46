Imports System.Windows
Imports ElviVex.Media.Log

Partial Public Class App


End Class
