''' <summary>A failed download shows its message box, and the run goes on to the next runs.</summary>
Public Class ErrorTests

    ''' <summary>
    ''' Shared checks for a download failure. The run must end by itself within a minute, and the
    ''' first message box must begin with the given prefix. The coredll log must hold exactly three
    ''' lines, the three next-run entries written when display wake is off, and the disconnect log
    ''' must exist, so the error did not cut the run short.
    ''' </summary>
    Private Shared Sub AssertErrorShownAndRunWentOn(ByVal run As ProgramRun, ByVal message As String)
        Assert.True(run.WaitForEnd())
        Assert.StartsWith(message, run.MessageBoxes.FirstOrDefault())
        Assert.Equal(3, File.ReadAllLines(ProgramRun.ProgramFile("coredll.log")).Length)
        Assert.True(File.Exists(ProgramRun.ProgramFile("disconnect.log")))
    End Sub

    <Fact>
    Public Sub UnreachableFeedShowsTheNetworkError()
        Dim run As New ProgramRun()
        ' Port 1 on loopback normally has no listener, so the feed request fails at connection
        ' time.
        run.Start("http://127.0.0.1:1/feed.rss")
        AssertErrorShownAndRunWentOn(run, "ネットワークエラーです:")
    End Sub

    <Fact>
    Public Sub FeedThatIsNotXmlShowsTheXmlError()
        Dim run As New ProgramRun()
        ' The served body is plain text, so reading it as XML fails.
        run.Served("/feed.rss") = Encoding.ASCII.GetBytes("not a feed")
        run.Start(run.BaseUrl & "feed.rss")
        AssertErrorShownAndRunWentOn(run, "XMLの展開エラーです:")
    End Sub

    <Fact>
    Public Sub ImageBrokenOffMidwayLeavesNoFileThatLaterRunsWouldSkip()
        ' This image server sends the first 1024 bytes of a chunked answer, then drops the connection.
        Dim imageServer As New Sockets.TcpListener(IPAddress.Loopback, 0)
        imageServer.Start()
        ' Accepts one connection and reads the request without parsing it. It answers with one
        ' chunk of size 400 hex, which is 1024 bytes, never sends the closing zero-size chunk, and
        ' then the Using block drops the socket.
        ThreadPool.QueueUserWorkItem(
            Sub(state)
                Using client = imageServer.AcceptTcpClient(), stream = client.GetStream()
                    stream.Read(New Byte(4095) {}, 0, 4096)
                    Dim answer = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & vbCrLf & "400" & vbCrLf & New String("x"c, 1024) & vbCrLf)
                    stream.Write(answer, 0, answer.Length)
                End Using
            End Sub)
        Dim run As New ProgramRun()
        run.Served("/feed.rss") = Encoding.ASCII.GetBytes("<rss><channel><item><image><url>http://127.0.0.1:" & CType(imageServer.LocalEndpoint, IPEndPoint).Port & "/photo.bin</url></image></item></channel></rss>")
        run.Start(run.BaseUrl & "feed.rss")
        AssertErrorShownAndRunWentOn(run, "ネットワークエラーです:")
        ' A partial file left under the image's name would count as cached, and later runs skip
        ' images already in TmpDir.
        Assert.False(File.Exists(Path.Combine(ProgramRun.TmpDir, "photo.bin")))
    End Sub
End Class
