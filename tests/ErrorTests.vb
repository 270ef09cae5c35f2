''' <summary>A failed download shows its message box, and the run goes on to the next runs.</summary>
Public Class ErrorTests

    Private Shared Sub AssertRunWentOn(ByVal run As ProgramRun)
        Assert.True(run.WaitForEnd())
        Assert.Equal(3, File.ReadAllLines(ProgramRun.ProgramFile("coredll.log")).Length)
        Assert.True(File.Exists(ProgramRun.ProgramFile("disconnect.log")))
    End Sub

    <Fact>
    Public Sub UnreachableFeedShowsTheNetworkError()
        Dim run As New ProgramRun()
        run.Start("http://127.0.0.1:1/feed.rss")
        Assert.True(run.WaitFor(Function() run.MessageBoxes.Count > 0, 20))
        Assert.StartsWith("ネットワークエラーです:", run.MessageBoxes(0))
        AssertRunWentOn(run)
    End Sub

    <Fact>
    Public Sub FeedThatIsNotXmlShowsTheXmlError()
        Dim run As New ProgramRun()
        run.Served("/feed.rss") = Encoding.ASCII.GetBytes("not a feed")
        run.Start(run.BaseUrl & "feed.rss")
        Assert.True(run.WaitFor(Function() run.MessageBoxes.Count > 0, 20))
        Assert.StartsWith("XMLの展開エラーです:", run.MessageBoxes(0))
        AssertRunWentOn(run)
    End Sub
End Class
