''' <summary>
''' One whole run with the switches off: no date-time ID, no images, no ads, no notification,
''' no display wake and no disconnect program.
''' </summary>
Public Class SwitchedOffRun
    Inherits ProgramRun

    Public Sub New()
        Served("/feed.rss") = ShiftJis.GetBytes(String.Format(
            "<rss><channel><item><image><url>{0}img/photo.bin</url></image><enclosure url=""{0}ads/ad.html"" /></item></channel></rss>", BaseUrl))
        Served("/img/photo.bin") = {1, 2, 3}
        Served("/ads/ad.html") = {65}
        For Each setting In {"NoDateTimeID", "ProofManualUpdate", "NoImage", "NoAds"}
            Settings(setting) = "True"
        Next
        Settings("UseNotification") = "False"
        Settings("AutoDisconnect") = "False"
        ' The next runs are registered about 44 s from here: slot 1 at that minute, slot 3 at the
        ' one after, and slot 2, which is off, with no time at all.
        Settings("UpdateTime1") = DateTime.Now.AddSeconds(44).ToString("H:mm")
        Settings("UpdateTime3") = DateTime.Now.AddSeconds(104).ToString("H:mm")
        Settings.Remove("UpdateTime2")
        Start(BaseUrl & "feed.rss")
        WaitForEnd()
    End Sub
End Class

Public Class SwitchedOffRunTests
    Implements IClassFixture(Of SwitchedOffRun)
    Private ReadOnly run As SwitchedOffRun

    Public Sub New(ByVal run As SwitchedOffRun)
        Me.run = run
    End Sub

    <Fact>
    Public Sub WithoutDateTimeIdTheModeLabelStartsTheQuery()
        Assert.Equal({"/feed.rss?mode=manual"}, run.Requests)
    End Sub

    <Fact>
    Public Sub NoImageAndNoAdsSaveNothing()
        Assert.Equal({"recv.rss"}, Directory.GetFiles(ProgramRun.TmpDir).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub WithoutNotificationNothingIsShown()
        Assert.Empty(run.NotificationTexts)
    End Sub

    <Fact>
    Public Sub WithoutDisplayWakeOrAutoDisconnectNeitherIsCalled()
        Assert.All(File.ReadAllLines(ProgramRun.ProgramFile("coredll.log")), Sub(line) Assert.StartsWith("CeRunAppAtTime", line))
        Assert.False(File.Exists(ProgramRun.ProgramFile("disconnect.log")))
    End Sub

    <Fact>
    Public Sub NextRunsDueNowGoToTomorrowAndASlotThatIsOffNeedsNoTime()
        Dim log = File.ReadAllLines(ProgramRun.ProgramFile("coredll.log"))
        Assert.Equal(3, log.Length)
        Assert.EndsWith("GetWInfo2.exe cleared", log(1))
        For Each line In {log(0), log(2)}
            Assert.InRange(DateTime.ParseExact(line.Substring(line.Length - 19), "yyyy-MM-dd HH:mm:ss", Nothing), DateTime.Now, DateTime.Now.AddDays(1))
        Next
    End Sub
End Class
