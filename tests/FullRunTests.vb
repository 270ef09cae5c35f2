''' <summary>
''' One whole run with every part on: display wake, the cache, the feed with its images and ad,
''' the disconnect program and the next runs, watched from the start until the program ends.
''' </summary>
Public Class FullRun
    Inherits ProgramRun
    Public ReadOnly Feed As Byte()
    ''' <summary>
    ''' The 3000 bytes cycle through 0 to 255, including values above 127, so the saved file matches
    ''' only if it was written as raw bytes.
    ''' </summary>
    Public ReadOnly Image As Byte() = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 256)).ToArray()
    Public ReadOnly Ad As Byte() = ShiftJis.GetBytes("<html>広告です</html>")
    ''' <summary>
    ''' Field initializers run before the constructor body starts the program, so this time is the
    ''' lower bound for the feed ID check.
    ''' </summary>
    Public ReadOnly Started As DateTime = DateTime.Now
    Public ReadOnly EndedByItself As Boolean

    Public Sub New()
        ' Three items: an image whose path holds an encoded space plus an ad enclosure, an item
        ' with an empty image URL, and an image already in the cache.
        Feed = ShiftJis.GetBytes(String.Format(
            "<?xml version=""1.0"" encoding=""Shift_JIS""?><rss><channel><title>記事</title>" &
            "<item><image><url>{0}img/photo%201.bin</url></image><enclosure url=""{0}ads/ad.html"" /></item>" &
            "<item><image><url></url></image></item><item><image><url>{0}img/cached.gif</url></image></item>" &
            "</channel></rss>", BaseUrl))
        Served("/feed.rss") = Feed
        Served("/img/photo%201.bin") = Image
        Served("/img/cached.gif") = Image
        Served("/ads/ad.html") = Ad
        Settings("WakeupDisplayPoweron") = "True"
        Settings("ProofManualUpdate") = "True"
        Settings("DiskCacheLife") = "2"
        ' Slot 1 is two hours ahead and stays today. Slot 3 is two hours past, so its next run
        ' moves to tomorrow. Slot 2 is disabled by default and gets cleared.
        Settings("UpdateTime1") = DateTime.Now.AddHours(2).ToString("H:mm")
        Settings("UpdateTime3") = DateTime.Now.AddHours(-2).ToString("H:mm")
        ' Pre-seeded with "cached": cached.gif shows that existing images are not fetched again,
        ' and ad.html shows that ads are overwritten anyway.
        For Each name In {"old.txt", "new.txt", "cached.gif", "ad.html"}
            File.WriteAllText(Path.Combine(TmpDir, name), "cached")
        Next
        ' With DiskCacheLife 2 the boundary is midnight two days ago. The file written one minute
        ' before it must go, and the one written one minute after it must stay.
        File.SetLastWriteTime(Path.Combine(TmpDir, "old.txt"), DateTime.Today.AddDays(-2).AddMinutes(-1))
        File.SetLastWriteTime(Path.Combine(TmpDir, "new.txt"), DateTime.Today.AddDays(-2).AddMinutes(1))
        ' The session query on PushUrl is expected to be replaced by only the ID and mode
        ' parameters.
        Start(BaseUrl & "feed.rss?session=1")
        EndedByItself = WaitForEnd()
    End Sub

    ''' <summary>The next occurrence of an H:mm setting, one minute early, as the log shows it.</summary>
    Public Shared Function NextRun(ByVal setting As String) As String
        ' Example: setting "9:30" checked at 10:00 lies in the past, so it becomes tomorrow 9:30
        ' and is returned as tomorrow at 09:29.
        Dim time = DateTime.Today.Add(TimeSpan.Parse(setting))
        If time < DateTime.Now Then time = time.AddDays(1)
        Return time.AddMinutes(-1).ToString("yyyy-MM-dd HH:mm")
    End Function
End Class

Public Class FullRunTests
    Implements IClassFixture(Of FullRun)
    Private ReadOnly run As FullRun

    Public Sub New(ByVal run As FullRun)
        Me.run = run
    End Sub

    <Fact>
    Public Sub CacheCleanupDeletesFilesWrittenBeforeMidnightDiskCacheLifeDaysAgo()
        Assert.False(File.Exists(Path.Combine(ProgramRun.TmpDir, "old.txt")))
        Assert.True(File.Exists(Path.Combine(ProgramRun.TmpDir, "new.txt")))
    End Sub

    <Fact>
    Public Sub NotificationShowsItsCaptionAndTheTextOfEachStepUntilTheEnd()
        Dim expected = {"W+Infoサーバから記事を取得しています。<br>作業中は一時的に負荷が増大します。<br>完了までしばらくお待ちください... ",
                        "W+Infoサーバから画像を取得しています。<br>もうしばらくお待ちください... ",
                        "W+Info Agentの更新は終了しました。<br>次回の更新の予約登録をしてから終了します..."}
        ' Each text is prefixed with the caption and a line feed, matching how ProgramRun records
        ' the window title and its label.
        Assert.Equal(expected.Select(Function(text) "W+Info Agent" & vbLf & text.Replace("<br>", Environment.NewLine)), run.NotificationTexts)
        ' The notification window must be hidden once the run ends.
        Assert.Null(run.NotificationWindow())
    End Sub

    <Fact>
    Public Sub DisplayWakeMakesBothPowerCalls()
        Dim log = File.ReadAllLines(ProgramRun.ProgramFile("coredll.log"))
        ' The first two log lines are the power calls made for display wake.
        Assert.Equal({"PowerPolicyNotify 3 1", "SetSystemPowerState (null) 0x10000 0x1000"}, log.Take(2))
    End Sub

    <Fact>
    Public Sub FeedIsFetchedWithItsIdAndModeLabelsAndSavedAsShiftJis()
        Dim query = run.Requests(0)
        Assert.Matches("^/feed\.rss\?ID=\d{12}&mode=manual$", query)
        ' "/feed.rss?ID=" is 13 characters long, so the 12-digit ID starts at index 13.
        Dim id = DateTime.ParseExact(query.Substring(13, 12), "yyyyMMddHHmm", Nothing)
        ' The ID has minute precision, so the lower bound goes back one minute.
        Assert.InRange(id, run.Started.AddMinutes(-1), DateTime.Now)
        Assert.Equal(run.Feed, File.ReadAllBytes(Path.Combine(ProgramRun.TmpDir, "recv.rss")))
    End Sub

    <Fact>
    Public Sub ImagesAreSavedAsRawBytesOnceAndAnEmptyUrlIsSkipped()
        Assert.Equal(run.Image, File.ReadAllBytes(Path.Combine(ProgramRun.TmpDir, "photo 1.bin")))
        Assert.Equal("cached", File.ReadAllText(Path.Combine(ProgramRun.TmpDir, "cached.gif")))
        Assert.DoesNotContain("/img/cached.gif", run.Requests)
        Assert.Empty(run.MessageBoxes)
    End Sub

    <Fact>
    Public Sub AdsAreFetchedOnEveryRunAndSavedAsShiftJisText()
        Assert.Equal(run.Ad, File.ReadAllBytes(Path.Combine(ProgramRun.TmpDir, "ad.html")))
    End Sub

    <Fact>
    Public Sub DisconnectProgramIsStartedAfterTheDownloads()
        Assert.True(File.Exists(ProgramRun.ProgramFile("disconnect.log")))
    End Sub

    <Fact>
    Public Sub NextRunsAreRegisteredOrClearedAndTheProgramEnds()
        ' Skips the two power calls; the remaining lines are the next-run entries for slots 1 to
        ' 3, in order.
        Dim log = File.ReadAllLines(ProgramRun.ProgramFile("coredll.log")).Skip(2).ToArray()
        Assert.Equal(3, log.Length)
        Assert.StartsWith("CeRunAppAtTime " & ProgramRun.ProgramFile("GetWInfo1.exe") & " " & FullRun.NextRun(run.Settings("UpdateTime1")), log(0))
        Assert.Equal("CeRunAppAtTime " & ProgramRun.ProgramFile("GetWInfo2.exe") & " cleared", log(1))
        Assert.StartsWith("CeRunAppAtTime " & ProgramRun.ProgramFile("GetWInfo3.exe") & " " & FullRun.NextRun(run.Settings("UpdateTime3")), log(2))
        Assert.True(run.EndedByItself)
    End Sub
End Class
