''' <summary>The length-prefixed exchange FaceDetectUtils holds with the face-detection helper's pipe.</summary>
Public Class StreamStringTests
    <Fact>
    Public Sub WrittenStringIsReadBackWithItsLengthPrefix()
        Using pipe As New IO.MemoryStream()
            Dim writer As New StreamString(pipe)
            Assert.Equal(6, writer.WriteString("ab"))
            Assert.Equal(New Byte() {0, 4}, pipe.ToArray().Take(2).ToArray())
            pipe.Position = 0
            Assert.Equal("ab", New StreamString(pipe).ReadString())
        End Using
    End Sub

    ' The helper process runs (here: this one) but nothing accepts its pipe: the image analysis
    ' gives up after the connect timeout instead of waiting for ever.
    <Fact>
    Public Sub ImageAnalysisGivesUpWhenTheHelperDoesNotAcceptThePipe()
        Dim codProcess = GetType(Utilities).GetField("_CODProcess", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        codProcess.SetValue(Nothing, Process.GetCurrentProcess())
        Try
            Dim analysis = Task.Run(Function() Utilities.AnalyticImage("frame.jpg"))
            Dim thrown = Assert.Throws(Of AggregateException)(Sub() analysis.Wait(AppConstant.CODPipeConnectTimeOut + 5000))
            Assert.IsType(Of TimeoutException)(thrown.InnerException)
        Finally
            codProcess.SetValue(Nothing, Nothing)
        End Try
    End Sub
End Class
