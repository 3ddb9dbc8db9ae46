' Stand-in for the maker's SourceSystemInfo, one connected source system of the face matching library.
' The plug-in only holds a list of them (AppSettings.SourceSystems) and reads no member.
Namespace ElviVex.Plugins.FaceMatching.Common

    Public Class SourceSystemInfo
    End Class

End Namespace
