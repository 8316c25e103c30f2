Imports PNMLUtilities

Public Class UtilitiesTests

    <Fact>
    Public Sub ErrorLoggerCountsErrorsButNotWarnings()
        Dim log As New ErrorLogger("reading")
        log.NonFatal.Log("a warning")
        Assert.Equal(0, log.Count)
        log.Log("an error")
        Assert.Equal(1, log.Count)
        Assert.Equal("reading: an error", log.ToString())
    End Sub

End Class
