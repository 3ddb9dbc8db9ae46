''' <summary>
''' Live video of an alarm's camera (AlarmParam, LiveEventResultViewModel): the extended playback
''' window of the same shape, started at the present moment, with its recorder on the model the
''' callers compare channels by.
''' </summary>
Public Class LiveVideoWindow
    Inherits ASM300ExtendPlayback

    Public Sub New(recorder As RecoderInfo)
        MyBase.New(AtPresent(recorder))
        Dim model = TryCast(Me.DataContext, PlaybackModel)
        If model IsNot Nothing Then model.Recorder = recorder
    End Sub

    Private Shared Function AtPresent(recorder As RecoderInfo) As RecoderInfo
        recorder.PlayDate = Date.Now
        Return recorder
    End Function
End Class
