''' <summary>The plug-in's resource file as the code reads it: through the generated My.Resources class.</summary>
Public Class ResourcesTests
    ' NewRegistrationViewModel and FaceRegistrationViewModel fill this message with a line break
    ' and the selected image's width.
    <Fact>
    Public Sub PixelMessageTakesTheLineBreakAndWidthItsCallersPass()
        Dim message = String.Format(ElviVex.Plugins.MultiAIPlugins.My.Resources.Resources.FaceNotMeetRecommendedPixelMessages, vbCrLf, 42)
        Assert.Contains(vbCrLf, message)
        Assert.Contains("42", message)
        Assert.DoesNotContain("{", message)
    End Sub
End Class
