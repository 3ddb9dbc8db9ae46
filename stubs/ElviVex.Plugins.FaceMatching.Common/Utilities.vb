' Stand-in for the maker's FaceMatching.Common Utilities: the one member the plug-in calls.
Imports System.Windows
Imports System.Windows.Interop

Namespace ElviVex.Plugins.FaceMatching.Common

    Public NotInheritable Class Utilities

        ''' <summary>The screen that shows the given window.</summary>
        Public Shared Function GetScreenFrom(window As Window) As System.Windows.Forms.Screen
            Return System.Windows.Forms.Screen.FromHandle(New WindowInteropHelper(window).Handle)
        End Function
    End Class

End Namespace
