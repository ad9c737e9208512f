Public Class SmokeTests
    <Fact>
    Public Sub GainCapsAtTwelveDecibels()
        Assert.Equal(CSng(10 ^ (12.0 / 20)), Flex_Voicekeyer.PeakNormalizer.GainForPeak(0.001F), 3)
    End Sub
End Class
