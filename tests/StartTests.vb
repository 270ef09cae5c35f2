''' <summary>
''' Starts the program with new values for its settings and checks the form's label, its first menu
''' item and the field each setting lands in, then clicks that item and expects the run to end. The
''' values pair with the Settings keys by position, so they follow the order in which ProgramRun
''' lists those keys. A second test clicks the item right after the form appears. It expects the
''' form to hide within three seconds and the notification to be gone, then waits eight seconds more
''' to confirm the server saw no request.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartShowsTheFormAndReadsEverySetting()
        Dim run As New ProgramRun()
        Dim values = {"6:05", "13:40", "21:15", "True", "True", "True", "False", "True", "True", "True", "False", "5", "True", "True"}
        Dim keys = run.Settings.Keys.ToArray()
        For i = 0 To keys.Length - 1
            run.Settings(keys(i)) = values(i)
        Next
        run.Start(run.BaseUrl & "feed.rss")
        Dim form = run.Form
        Assert.True(form.Visible)
        Assert.Equal("W+Info Agent の構成中です...", form.Controls("Label1").Text)
        Assert.Equal("中止", form.Menu.MenuItems(0).Text)
        Assert.Equal({"6:05", "13:40", "21:15"}, {form.strUpdateTime1, form.strUpdateTime2, form.strUpdateTime3})
        Assert.Equal({True, True, True, False, True, True, True, False, True, True},
                     {form.EnableUpdate1, form.EnableUpdate2, form.EnableUpdate3, form.UseNotification, form.WakeupDisplayPoweron,
                      form.NoImage, form.NoAds, form.AutoDisconnect, form.ProofManualUpdate, form.NoDateTimeID})
        Assert.Equal(5, form.DiskCacheLife)
        form.Invoke(New MethodInvoker(AddressOf form.Menu.MenuItems(0).PerformClick))
        Assert.True(run.WaitForEnd())
    End Sub

    <Fact>
    Public Sub CancelInTheFirstSecondsClosesTheProgramBeforeAnyDownload()
        Dim run As New ProgramRun()
        run.Start(run.BaseUrl & "feed.rss")
        Assert.NotNull(run.NotificationWindow())
        run.Form.Invoke(New MethodInvoker(AddressOf run.Form.Menu.MenuItems(0).PerformClick))
        Assert.True(run.WaitFor(Function() Not run.Form.Visible, 3))
        Assert.True(run.WaitForEnd())
        Assert.Null(run.NotificationWindow())
        Thread.Sleep(8000)
        Assert.Empty(run.Requests)
    End Sub
End Class
