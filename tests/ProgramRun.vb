' Runs the program in this process as Form1.Main does, against a feed served on loopback, and
' records what it shows: the message boxes (closed as they come) and the notification texts.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProgramRun
    Public Shared ReadOnly ProgramDir As String = Path.GetDirectoryName(New Uri(GetType(W_InfoAgent.Form1).Assembly.CodeBase).LocalPath)
    Public Shared ReadOnly TmpDir As String = Path.Combine(ProgramDir, "Tmp")
    Public Shared ReadOnly ShiftJis As Encoding = Encoding.GetEncoding(932)

    Public ReadOnly Settings As New Dictionary(Of String, String) From {
        {"UpdateTime1", "7:00"}, {"UpdateTime2", "12:00"}, {"UpdateTime3", "19:00"},
        {"EnableUpdate1", "True"}, {"EnableUpdate2", "False"}, {"EnableUpdate3", "True"},
        {"UseNotification", "True"}, {"WakeupDisplayPoweron", "False"}, {"NoImage", "False"},
        {"NoAds", "False"}, {"AutoDisconnect", "True"}, {"DiskCacheLife", "3"},
        {"ProofManualUpdate", "False"}, {"NoDateTimeID", "False"}}
    ''' <summary>Bodies the loopback server answers with, by path.</summary>
    Public ReadOnly Served As New Dictionary(Of String, Byte())
    ''' <summary>Path and query of each request the server saw.</summary>
    Public ReadOnly Requests As New List(Of String)
    Public ReadOnly MessageBoxes As New List(Of String)
    Public ReadOnly NotificationTexts As New List(Of String)
    Public Form As W_InfoAgent.Form1
    Public ReadOnly BaseUrl As String
    Private ReadOnly listener As New HttpListener
    Private program As Thread

    Public Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        BaseUrl = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        listener.Prefixes.Add(BaseUrl)
        listener.Start()
        Dim server As New Thread(AddressOf Serve) With {.IsBackground = True}
        server.Start()
        Directory.CreateDirectory(TmpDir)
        For Each name In Directory.GetFiles(TmpDir).Concat({"coredll.log", "disconnect.log"})
            File.Delete(Path.Combine(ProgramDir, name))
        Next
    End Sub

    Private Sub Serve()
        While listener.IsListening
            Dim context = listener.GetContext()
            SyncLock Requests
                Requests.Add(context.Request.Url.PathAndQuery)
            End SyncLock
            ' Each answer takes a moment, as over a real network, so each step stays on screen.
            Thread.Sleep(500)
            Dim body As Byte() = Nothing
            If Served.TryGetValue(context.Request.Url.AbsolutePath, body) Then
                context.Response.OutputStream.Write(body, 0, body.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        End While
    End Sub

    ''' <summary>Writes the settings, points PushUrl at pushUrl and starts Form1.Main.</summary>
    Public Sub Start(ByVal pushUrl As String)
        Dim config As New StringBuilder("<configuration><appSettings>")
        For Each setting In Settings
            config.AppendFormat("<add key=""{0}"" value=""{1}"" />", setting.Key, setting.Value)
        Next
        File.WriteAllText(Path.Combine(ProgramDir, "WInfoAgent.exe.config"), config.Append("</appSettings></configuration>").ToString())
        Registry.CurrentUser.CreateSubKey("Software\Sharp\FeedBase").SetValue("PushUrl", pushUrl)
        program = New Thread(AddressOf W_InfoAgent.Form1.Main)
        program.SetApartmentState(ApartmentState.STA)
        program.Start()
        WaitFor(Function() Form IsNot Nothing AndAlso Form.Visible, 10)
    End Sub

    ''' <summary>Watches the screen until the condition holds or the seconds have passed.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do
            Look()
            If condition() Then Return True
            Thread.Sleep(100)
        Loop While DateTime.Now < deadline
        Return False
    End Function

    ''' <summary>Waits for the run to end by itself; False if it is still going after a minute.</summary>
    Public Function WaitForEnd() As Boolean
        Return WaitFor(Function() Not program.IsAlive, 60)
    End Function

    Public Function NotificationWindow() As Form
        Return OpenForms().FirstOrDefault(Function(f) f.Visible AndAlso Not TypeOf f Is W_InfoAgent.Form1 AndAlso f.Text <> "おしらせ")
    End Function

    Private Sub Look()
        For Each f In OpenForms()
            If TypeOf f Is W_InfoAgent.Form1 Then
                Form = f
            ElseIf f.Text = "おしらせ" AndAlso f.Visible AndAlso f.Tag Is Nothing Then
                ' Mono keeps a message box's text in this field of its own form.
                MessageBoxes.Add(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                f.Tag = "answered"
                f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
            End If
        Next
        Dim window = NotificationWindow()
        If window IsNot Nothing AndAlso (NotificationTexts.Count = 0 OrElse NotificationTexts.Last() <> window.Text & vbLf & window.Controls(0).Text) Then
            NotificationTexts.Add(window.Text & vbLf & window.Controls(0).Text)
        End If
    End Sub

    Private Shared Function OpenForms() As Form()
        Try
            Return Application.OpenForms.Cast(Of Form)().ToArray()
        Catch ex As InvalidOperationException
            Return {}
        End Try
    End Function

    Public Shared Function ProgramFile(ByVal name As String) As String
        Return Path.Combine(ProgramDir, name)
    End Function
End Class
