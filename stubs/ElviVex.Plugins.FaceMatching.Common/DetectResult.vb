' Stand-in for the maker's DetectResult: one face the detection engine found in a frame.
Namespace ElviVex.Plugins.FaceMatching.Common

    Public Class DetectResult
        Public Property TrackingID As Integer
        ''' <summary>Face rectangle in the frame.</summary>
        Public Property X As Integer
        Public Property Y As Integer
        Public Property W As Integer
        Public Property H As Integer
        ''' <summary>Display thumbnail around the face (image bytes) and its top-left corner in the frame.</summary>
        Public Property DispThumb As Byte()
        Public Property DispThumbX As Integer
        Public Property DispThumbY As Integer
    End Class

End Namespace
