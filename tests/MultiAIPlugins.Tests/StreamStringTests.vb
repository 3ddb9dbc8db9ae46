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
End Class
