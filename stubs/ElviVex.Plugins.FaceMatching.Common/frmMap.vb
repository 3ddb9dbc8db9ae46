' Stand-in for the maker's frmMap, the map window of the face matching library. The plug-in only looks
' for an open one among the application's windows and reads its Height and Top, which come from Window.
Imports System.Windows

Namespace ElviVex.Plugins.FaceMatching.Common

    Public Class frmMap
        Inherits Window
    End Class

End Namespace
