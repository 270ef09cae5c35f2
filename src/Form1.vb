' Fetches an RSS feed over HTTP, caches the feed and the images and enclosure files it names in a
' Tmp folder beside the executable, then registers up to three daily wake-up runs of helper
' executables before closing. Form1_Load reads settings from the application's .config file,
' optionally forces the power state on, prunes old cache files and starts Timer1. Timer1's tick
' does all the download work and then starts Timer2, whose tick waits thirty seconds, schedules or
' cancels each of the three slots and closes the form. Each timer turns itself off on entry, so
' each stage runs once per launch. WakeUpRun wraps CeRunAppAtTime from coredll.dll for the
' scheduling, and PowerState wraps the power-manager calls used to wake the device.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports Microsoft.Win32
Imports System.Net
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class Form1

    ''' <summary>
    ''' Executing assembly whose code base supplies both the application folder and, with .config
    ''' appended, the settings file read by LoadSettings.
    ''' </summary>
    Dim asm As Assembly = System.Reflection.Assembly.GetExecutingAssembly
    ''' <summary>
    ''' The code base is a URI, so it is turned into a local path before its directory is taken.
    ''' </summary>
    Dim stCurrentDir As String = Path.GetDirectoryName(New Uri(asm.GetName().CodeBase).LocalPath) 'アプリケーションパス
    Dim appConfigPath As String = asm.GetName().CodeBase & ".config"        '設定ファイルのパス
    ''' <summary>
    ''' Cache folder for the feed, images and enclosure files; Form1_Load creates it when absent and
    ''' deletes files older than DiskCacheLife days.
    ''' </summary>
    Public TmpDir As String = Path.Combine(stCurrentDir, "Tmp")  '一時ファイル保存ディレクトリ
    ''' <summary>
    ''' Launched after each fetch attempt, on success or error, but only when the file exists and
    ''' AutoDisconnect is True.
    ''' </summary>
    Public Disconnecter As String = Path.Combine(stCurrentDir, "disconnect.exe")    '切断機能実行ファイルパス
    Private RecvPath As String = Path.Combine(TmpDir, "recv.rss") 'サーバーから読み込んだXMLを文字列として一時的に保存するパス
    ''' <summary>
    ''' Holds the parsed feed after Timer1_Tick loads RecvPath; both the image pass and the
    ''' enclosure pass query it.
    ''' </summary>
    Public doc As New XmlDocument    '一時保存先のXMLファイル
    ''' <summary>
    ''' Each of the three executables is the target of one schedule slot in Timer2_Tick: slot n uses
    ''' WIAPathn, EnableUpdaten and strUpdateTimen together.
    ''' </summary>
    Public WIAPath1 As String = Path.Combine(stCurrentDir, "GetWInfo1.exe") '更新プログラムへのパス
    Public WIAPath2 As String = Path.Combine(stCurrentDir, "GetWInfo2.exe") '更新プログラムへのパス
    Public WIAPath3 As String = Path.Combine(stCurrentDir, "GetWInfo3.exe") '更新プログラムへのパス
    ''' <summary>
    ''' Raw time text from the config; it is parsed into UpdateTime1 to UpdateTime3 only for slots
    ''' that are enabled.
    ''' </summary>
    Public strUpdateTime1 As String = Nothing  '更新時刻
    Public strUpdateTime2 As String = Nothing  '更新時刻
    Public strUpdateTime3 As String = Nothing  '更新時刻
    Public UpdateTime1 As Date    '更新時刻
    Public UpdateTime2 As Date    '更新時刻
    Public UpdateTime3 As Date    '更新時刻
    Public EnableUpdate1 As Boolean = False  'TaskID1の更新をするかどうか
    Public EnableUpdate2 As Boolean = False    'TaskID2の更新をするかどうか
    Public EnableUpdate3 As Boolean = False    'TaskID3の更新をするかどうか
    Public UseNotification As Boolean = True    '更新中メッセージを表示するかどうか
    ''' <summary>
    ''' When True, Form1_Load asks PowerState to force the system power state on before any other
    ''' work.
    ''' </summary>
    Public WakeupDisplayPoweron As Boolean = False
    ''' <summary>
    ''' NoImage and NoAds skip the image pass and the enclosure pass of Timer1_Tick respectively.
    ''' </summary>
    Public NoImage As Boolean = False
    Public NoAds As Boolean = False
    Public AutoDisconnect As Boolean = True 'ネットワーク完了後に自動切断機能を起動する
    ''' <summary>
    ''' Age limit in days for cache files, measured against midnight today rather than the current
    ''' time.
    ''' </summary>
    Public DiskCacheLife As Integer = 3
    ''' <summary>
    ''' When True, mode=manual is added to the request URL.
    ''' </summary>
    Public ProofManualUpdate As Boolean = False
    ''' <summary>
    ''' When False, the request URL gets an ID built from the current year, month, day, hour and
    ''' minute.
    ''' </summary>
    Public NoDateTimeID As Boolean = False
    ''' <summary>
    ''' Runs the application on the default Form1 instance, so the process ends when that form
    ''' closes.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(My.Forms.Form1)
    End Sub

    ''' <summary>
    ''' Settings must load first because the power, cache-life and notification steps all read
    ''' values set by LoadSettings, and Timer1 is enabled last so the fetch starts only once the
    ''' form is configured.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadSettings()  '設定読み込み

        If WakeupDisplayPoweron = True Then
            Dim p As New PowerState
            p.PowerOn()
        End If

        If Not Directory.Exists(TmpDir) Then
            Directory.CreateDirectory(TmpDir)
        End If

        'ディスクキャッシュ削除
        Dim files As String() = Directory.GetFiles(TmpDir, "*.*")
        Dim filePath As String
        For Each filePath In files
            ' A file is deleted when its last write is strictly earlier than midnight of the day
            ' DiskCacheLife days ago; with 0, every file written before today goes.
            If DateTime.Compare(File.GetLastWriteTime(filePath), DateTime.Today.AddDays(-DiskCacheLife)) < 0 Then
                File.Delete(filePath)
            End If
        Next

        Me.Label1.Text = "W+Info Agent の構成中です..."
        ' With notifications off the bubble is hidden, and the later text updates in Timer1_Tick
        ' and Timer2_Tick are skipped.
        If UseNotification = True Then
            Notification1.Icon = Nothing
            Notification1.Caption = "W+Info Agent"
            Notification1.InitialDuration = 360
            Notification1.Text = "W+Infoサーバから記事を取得しています。<br>作業中は一時的に負荷が増大します。<br>完了までしばらくお待ちください... "
            Notification1.Visible = True
        Else
            Notification1.Visible = False
        End If
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Does all network work in one tick: build the request URL, save the feed to RecvPath, fetch
    ''' each image not yet cached, then each enclosure, and finally start Timer2 whatever the
    ''' outcome, since every exception is caught below.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False  '処理中に次が入らないよう止める

        ' The form stays hidden for the rest of the run; only the notification bubble, if enabled,
        ' remains visible.
        Me.Visible = False
        Label1.Text = ""

        Try
            Const FILE_HTTP_ENCODING As String = "Shift_JIS"
            Dim httpEncoding As Encoding = Encoding.GetEncoding(FILE_HTTP_ENCODING)
            Dim UpdateUrl As String = "http://www.google.co.jp/"
            ' The push URL comes from the current user's registry; when the key is missing, the
            ' built-in default URL is used instead.
            Dim reg As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Sharp\FeedBase", False)
            If reg Is Nothing Then
                UpdateUrl = "http://rss1.feeds.example/rss1/rss.asp" '後方互換のために標準セッティング
            Else
                UpdateUrl = reg.GetValue("PushUrl") 'PUSHが設定されたURLを格納
                reg.Close()
            End If

            '_JHProductCode=○？終わりかもしれないのでラベルを除去する
            Dim temp As String() = Split(UpdateUrl, "?", -1, CompareMethod.Text)
            ' Keeps only the part before the first question mark, so any existing query is dropped
            ' before the ID and mode parameters are added; a URL without one is unchanged.
            UpdateUrl = temp(0)

            '時分秒ラベルの追加
            Dim MyDateTime As Date
            MyDateTime = DateTime.Now
            If NoDateTimeID = False Then
                ' Each part shorter than two digits gets a leading zero, so the ID is year, month,
                ' day, hour and minute run together; for example, month 3 and hour 9 contribute 03
                ' and 09, and the four-digit year is kept as is.
                Dim datetimeid = New String() {MyDateTime.Year.ToString(), MyDateTime.Month.ToString(), MyDateTime.Day.ToString(), MyDateTime.Hour.ToString(), MyDateTime.Minute.ToString()}
                Dim idpart As String
                Dim dateid As String = ""
                For Each idpart In datetimeid
                    If idpart.Length = 1 Then
                        idpart = "0" & idpart
                    End If
                    dateid = dateid & idpart
                Next
                UpdateUrl = UpdateUrl & "?ID=" & dateid
            End If

            '手動かどうか判別ラベルの追加
            If ProofManualUpdate = True Then
                ' When the ID was added, the URL already holds a question mark, so mode is
                ' appended with an ampersand; with NoDateTimeID set, mode starts the query.
                If UpdateUrl.IndexOf("?") >= 0 Then
                    UpdateUrl = UpdateUrl & "&mode=manual"
                Else
                    UpdateUrl = UpdateUrl & "?mode=manual"
                End If
            End If

            Dim httpreq As HttpWebRequest = WebRequest.Create(UpdateUrl)
            httpreq.UserAgent = "FeedBase Middle"

            ' The feed is read as Shift_JIS text and written back to RecvPath in the same
            ' encoding, so doc.Load parses it from disk afterwards.
            Using response As WebResponse = httpreq.GetResponse()
                Using objStream As Stream = response.GetResponseStream
                    Using reader As New StreamReader(objStream, httpEncoding)
                        Dim str As String = reader.ReadToEnd()
                        'StreamWriterでオープン.
                        Using sw As StreamWriter = New StreamWriter(RecvPath, False, httpEncoding)
                            '書き込み
                            sw.Write(str)
                        End Using  'AutoDispose
                    End Using  'AutoDispose
                End Using  'AutoDispose
            End Using  'AutoDispose

            If UseNotification = True Then
                Notification1.Text = "W+Infoサーバから画像を取得しています。<br>もうしばらくお待ちください... "
            End If

            ' With no resolver, external resources referenced by the feed are not fetched while it
            ' loads.
            doc.XmlResolver = Nothing
            doc.Load(RecvPath)    '取得したファイルからDocumentオブジェクト生成
            Dim Nodes As XmlNodeList
            ' Selects the image URLs under every item; the list is only walked when NoImage is
            ' False.
            Nodes = doc.SelectNodes("/rss/channel/item/image/url")
            If NoImage = False Then
                Dim publicimage As String = Nothing
                For Each Node As XmlNode In Nodes  'For文でノードをループ
                    ' The node text is percent-decoded first, so the cached file name is the
                    ' decoded last path segment of the URL.
                    publicimage = Uri.UnescapeDataString(Node.InnerText)
                    If publicimage <> Nothing Then
                        Dim image As String = Path.GetFileName(publicimage)
                        ' An image counts as cached by file name alone; a file of that name in
                        ' TmpDir causes a jump to image_Skip with no request made.
                        If System.IO.File.Exists(Path.Combine(TmpDir, image)) Then
                            'すでに取得している場合は処理を継続する
                            GoTo image_Skip
                        End If
                        ' --------------------------------------------
                        ' URLからファイルを取得
                        ' --------------------------------------------
                        Dim req As HttpWebRequest = WebRequest.Create(publicimage)
                        req.UserAgent = "FeedBase Middle"
                        ' 取得したファイルを引数にてGetResponseメソッドを実行
                        Using rps As WebResponse = req.GetResponse()
                            ' --------------------------------------------
                            ' DL内容を読み込み、ファイルに保存
                            ' --------------------------------------------
                            Using objStream As Stream = rps.GetResponseStream()
                                ' FileStream生成 ： ファイル作成モード
                                Using fs As New FileStream(Path.Combine(TmpDir, image), FileMode.Create)
                                    ' Declares 1025 bytes, since VB array bounds are inclusive;
                                    ' each Read fills at most that many, and the loop stops when
                                    ' Read returns 0 at end of stream.
                                    Dim data(1024) As Byte
                                    Dim count As Integer = 0
                                    Try
                                        Do
                                            'ファイルに書き込む
                                            count = objStream.Read(data, 0, data.Length)
                                            fs.Write(data, 0, count)
                                        Loop While Not count = 0
                                    Catch
                                        ' A download broken off midway leaves no part file that
                                        ' later runs would take as already fetched.
                                        fs.Close()
                                        File.Delete(fs.Name)
                                        Throw
                                    End Try
                                End Using
                            End Using
                        End Using
' Target of the skip above; control continues with the next image node.
image_Skip:
                    End If
                Next
            End If

            If NoAds = False Then
                Dim ads_url As String = Nothing
                ' Nodes is reused for enclosure elements; each one's url attribute names a file
                ' that is downloaded on every run and written to TmpDir, replacing any file of the
                ' same name.
                Nodes = doc.SelectNodes("/rss/channel/item/enclosure")
                For Each Node As XmlNode In Nodes  'For文でノードをループ
                    Dim attr_srh As XmlAttributeCollection = Node.Attributes
                    Dim AttrCnt As Integer
                    Dim attr_ads As XmlAttribute
                    ' Attributes are walked by zero-based index; only a non-empty attribute named
                    ' url triggers a download, and all others are ignored.
                    For AttrCnt = 1 To Node.Attributes.Count
                        attr_ads = attr_srh.Item(AttrCnt - 1)
                        If attr_ads.Name = "url" And attr_ads.InnerText <> "" Then
                            ads_url = Uri.UnescapeDataString(attr_ads.InnerText)
                            '広告ファイル名取得
                            Dim ads_file As String = Path.GetFileName(ads_url)

                            '広告ファイル取得
                            Dim req As HttpWebRequest = WebRequest.Create(ads_url)
                            req.UserAgent = "FeedBase Middle"
                            ' 取得したファイルを引数にてGetResponseメソッドを実行
                            Using rps As WebResponse = req.GetResponse()
                                ' --------------------------------------------
                                ' DL内容を読み込み、ファイルに保存
                                ' --------------------------------------------
                                ' Streamオブジェクト取得
                                Using objStream As Stream = rps.GetResponseStream()
                                    ' StreamReaderオブジェクト生成
                                    Using sr As New StreamReader(objStream, httpEncoding)
                                        ' The enclosure body is read as Shift_JIS text and
                                        ' rewritten in the same encoding under its decoded file
                                        ' name.
                                        Dim str As String = sr.ReadToEnd()
                                        'StreamWriterでオープン.
                                        Using sw As StreamWriter = New StreamWriter(Path.Combine(TmpDir, ads_file), False, httpEncoding)
                                            '書き込み
                                            sw.Write(str)
                                        End Using  'AutoDispose
                                    End Using  'AutoDispose
                                End Using  'AutoDispose
                            End Using  'AutoDispose
                        End If
                    Next
                Next
            End If

        Catch err As System.Net.WebException
            ' Each handler launches the disconnect executable under the same condition before
            ' showing its message, so the disconnect step also runs when a fetch fails.
            If File.Exists(Disconnecter) And AutoDisconnect = True Then
                '切断プログラムを実行する
                Dim startInfo1 As New System.Diagnostics.ProcessStartInfo()
                startInfo1.FileName = Disconnecter
                System.Diagnostics.Process.Start(startInfo1)
            End If
            MessageBox.Show("ネットワークエラーです:" & err.Message, "おしらせ", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)

        Catch err As System.Xml.XmlException
            If File.Exists(Disconnecter) And AutoDisconnect = True Then
                '切断プログラムを実行する
                Dim startInfo2 As New System.Diagnostics.ProcessStartInfo()
                startInfo2.FileName = Disconnecter
                System.Diagnostics.Process.Start(startInfo2)
            End If
            MessageBox.Show("XMLの展開エラーです:" & err.Message, "おしらせ", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)

        Catch err As System.Exception
            If File.Exists(Disconnecter) And AutoDisconnect = True Then
                '切断プログラムを実行する
                Dim startInfo3 As New System.Diagnostics.ProcessStartInfo()
                startInfo3.FileName = Disconnecter
                System.Diagnostics.Process.Start(startInfo3)
            End If
            MessageBox.Show("エラーが発生しました：" & err.Message, "おしらせ", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)

        End Try
        ' Reached both after success and after every handled error; Timer2 is then enabled to
        ' schedule the next runs.
        If File.Exists(Disconnecter) And AutoDisconnect = True Then
            '切断プログラムを実行する
            Dim startInfo As New System.Diagnostics.ProcessStartInfo()
            startInfo.FileName = Disconnecter
            System.Diagnostics.Process.Start(startInfo)
        End If
        Timer2.Enabled = True
    End Sub

    ''' <summary>
    ''' Final stage: waits, registers or clears the three wake-up entries from the current settings,
    ''' hides the notification, and closes the form, which ends the application.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Timer2.Enabled = False

        If UseNotification = True Then
            Me.Notification1.Text = "W+Info Agentの更新は終了しました。<br>次回の更新の予約登録をしてから終了します..."
        End If

        ' Pauses thirty seconds on the UI thread before scheduling begins.
        Thread.Sleep(30000)

        '次回のイベント登録へ
        Dim formats As String() = {"HH:mm", "H:mm"}  '設定可能なフォーマット（時刻と日付）
        ' The UpdateTime key of each enabled slot must be present and in H:mm or HH:mm form, for
        ' example 7:05 or 19:30, as nothing here catches a parse failure. A disabled slot needs none.
        If EnableUpdate1 = True Then UpdateTime1 = DateTime.ParseExact(strUpdateTime1, formats, Nothing, System.Globalization.DateTimeStyles.None)
        If EnableUpdate2 = True Then UpdateTime2 = DateTime.ParseExact(strUpdateTime2, formats, Nothing, System.Globalization.DateTimeStyles.None)
        If EnableUpdate3 = True Then UpdateTime3 = DateTime.ParseExact(strUpdateTime3, formats, Nothing, System.Globalization.DateTimeStyles.None)

        ' A disabled slot has its entry cleared rather than left in place, so turning a slot off
        ' in the config takes effect on the next run.
        Dim WakeUpAppRun As New WakeUpRun()
        If EnableUpdate1 = True Then
            ' uDay 1 means the next occurrence of the given hour and minute, either today or
            ' tomorrow.
            WakeUpAppRun.ScheduleApp(WIAPath1, 1, UpdateTime1.Hour, UpdateTime1.Minute)
        Else
            WakeUpAppRun.CancelSchedule(WIAPath1)
        End If
        If EnableUpdate2 = True Then
            WakeUpAppRun.ScheduleApp(WIAPath2, 1, UpdateTime2.Hour, UpdateTime2.Minute)
        Else
            WakeUpAppRun.CancelSchedule(WIAPath2)
        End If
        If EnableUpdate3 = True Then
            WakeUpAppRun.ScheduleApp(WIAPath3, 1, UpdateTime3.Hour, UpdateTime3.Minute)
        Else
            WakeUpAppRun.CancelSchedule(WIAPath3)
        End If

        If UseNotification = True Then
            Notification1.Visible = False
        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Reads every add element under configuration/appSettings and stores its value by key; unknown
    ''' keys are ignored, a repeated key keeps its last value, and fields not named keep their
    ''' declared defaults. Boolean and Integer fields receive the string through VB's implicit
    ''' conversion, so values such as True, False or 3 are expected.
    ''' </summary>
    Public Sub LoadSettings()   '設定ファイルデータを読み込んでアップデート条件を決定
        Dim DocConf As New XmlDocument
        DocConf.Load(appConfigPath)

        For Each ChildNode As XmlNode In DocConf.Item("configuration").Item("appSettings")
            If ChildNode.Name = "add" Then
                ' An add element without a key attribute gets Nothing from GetNamedItem, and
                ' reading Value then throws.
                Dim attr_key As String = ChildNode.Attributes.GetNamedItem("key").Value
                Select Case attr_key
                    Case "UpdateTime1"
                        strUpdateTime1 = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "UpdateTime2"
                        strUpdateTime2 = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "UpdateTime3"
                        strUpdateTime3 = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "EnableUpdate1"
                        EnableUpdate1 = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "EnableUpdate2"
                        EnableUpdate2 = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "EnableUpdate3"
                        EnableUpdate3 = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "UseNotification"
                        UseNotification = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "WakeupDisplayPoweron"
                        WakeupDisplayPoweron = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "NoImage"
                        NoImage = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "NoAds"
                        NoAds = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "AutoDisconnect"
                        AutoDisconnect = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "DiskCacheLife"
                        DiskCacheLife = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "ProofManualUpdate"
                        ProofManualUpdate = ChildNode.Attributes.GetNamedItem("value").Value
                    Case "NoDateTimeID"
                        NoDateTimeID = ChildNode.Attributes.GetNamedItem("value").Value
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Menu exit: both timers are stopped first so neither stage fires again while the form closes.
    ''' </summary>
    Private Sub MenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        Me.Timer1.Enabled = False
        Me.Timer2.Enabled = False
        Notification1.Visible = False
        Me.Close()
    End Sub

End Class

''' <summary>
''' Computes the next local time for a given hour and minute and registers an executable to run at
''' that time through CeRunAppAtTime; passing a null time clears that registration.
''' </summary>
Friend Class WakeUpRun
    ''' <summary>
    ''' Holds the computed run time between the steps of ScheduleApp; each call starts it again from
    ''' Now.
    ''' </summary>
    Private NewDate As Date     '計画中のスケジュール
    ''' <summary>
    ''' Sequential layout, so the eight 16-bit fields marshal in the order the native SYSTEMTIME
    ''' expects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SYSTEMTIME
        Public wYear As Short               '４桁の年。
        Public wMonth As Short              '月。1月が#1になる。
        Public wDayOfWeek As Short          '曜日。指定しなくてもよいが実時間に一致させるべき。
        Public wDay As Short                '月の中の日。
        Public wHour As Short               '時（常に24時間制）。
        Public wMinute As Short             '分。
        Public wSecond As Short             '秒。
        Public wMilliseconds As Short       'ミリ秒。
    End Structure
    Private wakeuptime As SYSTEMTIME
    ''' <summary>
    ''' Two overloads of the same export: this one passes a filled SYSTEMTIME to set a time, and the
    ''' IntPtr one below lets CancelSchedule pass a null pointer.
    ''' </summary>
    Public Declare Function CeRunAppAtTime Lib "coredll.dll" (ByVal AppName As String, ByRef ExecTime As SYSTEMTIME) As Boolean
    '第2引数にwakeuptime渡し（参照渡し）
    Public Declare Function CeRunAppAtTime Lib "coredll.dll" (ByVal AppName As String, ByVal ExecTime As IntPtr) As Boolean

    Public Sub ScheduleApp(ByVal uPath As String, ByVal uDay As Integer, ByVal uHour As Integer, ByVal uMinute As Integer)
        NewDate = Now
        ' The gaps may be negative; they are applied as offsets to the current time, so the
        ' seconds and milliseconds of Now carry over into the result.
        Dim HourGap As Integer = uHour - NewDate.Hour
        Dim MinuteGap As Integer = uMinute - NewDate.Minute
        ' A target no later than the next minute moves to the next day, so the registration, one
        ' minute early, never falls on or before now.
        If HourGap * 60 + MinuteGap <= 1 Then
            NewDate = DateAdd(DateInterval.Day, 1, NewDate)
        End If
        NewDate = DateAdd(DateInterval.Hour, HourGap, NewDate)
        NewDate = DateAdd(DateInterval.Minute, MinuteGap - 1, NewDate)
        ' A uDay above 1 pushes the run further by uDay minus 1 days; 1 or less adds nothing.
        If uDay > 1 Then
            NewDate = DateAdd(DateInterval.Day, uDay - 1, NewDate)
        End If

        wakeuptime.wDay = NewDate.Day
        ' DayOfWeek counts Sunday as 0, matching the SYSTEMTIME numbering.
        wakeuptime.wDayOfWeek = NewDate.DayOfWeek
        wakeuptime.wHour = NewDate.Hour
        wakeuptime.wMilliseconds = NewDate.Millisecond
        wakeuptime.wMinute = NewDate.Minute
        wakeuptime.wMonth = NewDate.Month
        wakeuptime.wSecond = NewDate.Second
        wakeuptime.wYear = NewDate.Year
        '予定したイベントが実際の現地時刻から１分経過していないと、１年後に同期しないと思われるため、
        '分を差し引いておく
        Dim result As Boolean = CeRunAppAtTime(uPath, wakeuptime)
        ' A False return from the native call is only reported to the user; the method makes no
        ' retry.
        If Not result Then
            MessageBox.Show("システムイベントの登録に失敗しました。")
        End If
    End Sub
    Public Sub CancelSchedule(ByVal uPath As String)
        ' The same API called with a null time clears the entry registered for uPath. The result
        ' is not examined.
        CeRunAppAtTime(uPath, IntPtr.Zero)
    End Sub
End Class

''' <summary>
''' Wraps power-manager calls from coredll.dll; both public routines first send the unattended-mode
''' notification and then force a system power state.
''' </summary>
Friend Class PowerState
    ''' <summary>
    ''' Message codes for PowerPolicyNotify; only PPN_UNATTENDEDMODE is sent in this class.
    ''' </summary>
    Enum PPN_Message As Integer
        PPN_POWERBUTTONPRESSED = 4 '0x4  // Power button has been pressed (received by power manager only)
        PPN_UNATTENDEDMODE = 3 '0x3  // Power was switched to on with unattended mode set because of POWER_STATE_UNATTENDED state request
        PPN_OEMBASE = 65536    '0x10000 // Winbase reserves message types from 0x1000 to 0x1FFFF
        PPN_REEVALUATESTATE = 1 '0x1  // Reevaluate power state
        PPN_POWERCHANGE = 2 '0x2  // Power change notification has been sent
        PPN_SUSPENDKEYPRESSED = 4 '0x4  // SUSPEND key has been pressed
        PPN_SUSPENDKEYRELEASED = 5 '0x5  // SUSPEND key has been released
        PPN_APPBUTTONPRESSED = 6 '0x6  // App button has been pressed (received by power manager only)
    End Enum

    ''' <summary>
    ''' Option flags for SetSystemPowerState; only POWER_FORCE is passed in this class.
    ''' </summary>
    Enum PowerRequirement As Integer
        POWER_NAME = 1 '0x00000001
        POWER_FORCE = 4096 '0x00001000
        POWER_DUMPDW = 8192 '0x00002000
    End Enum

    <DllImport("coredll.dll", EntryPoint:="PowerPolicyNotify", CharSet:=CharSet.Unicode)> _
    Public Shared Function PowerPolicyNotify(ByVal dwMessage As Integer, ByVal dwData As Integer) As Boolean
    End Function
    Public Declare Function SetSystemPowerState Lib "coredll.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal psState As String, ByVal StateFlags As Integer, ByVal Options As Integer) As Integer

    ''' <summary>
    ''' Single-bit values used as the StateFlags argument of SetSystemPowerState.
    ''' </summary>
    Enum PowerStateFlags As Integer
        POWER_STATE_ON = &H10000
        POWER_STATE_OFF = &H20000
        POWER_STATE_CRITICAL = &H40000
        POWER_STATE_BOOT = &H80000
        POWER_STATE_IDLE = &H100000
        POWER_STATE_SUSPEND = &H200000
        POWER_STATE_UNATTENDED = &H400000  '(&H100000*4)
        POWER_STATE_RESET = &H800000 '  (&H80000*16)
        POWER_STATE_USERIDLE = &H1000000
        POWER_STATE_PASSWORD = &H10000000
    End Enum

    ''' <summary>
    ''' Forces the system to the on state and is called by Form1_Load when WakeupDisplayPoweron is
    ''' set; the state name is Nothing, so the flag value selects the state.
    ''' </summary>
    Sub PowerOn()
        '通知を有効にする。
        PowerPolicyNotify(PPN_Message.PPN_UNATTENDEDMODE, 1)
        SetSystemPowerState(Nothing, PowerStateFlags.POWER_STATE_ON, PowerRequirement.POWER_FORCE)
    End Sub
    ''' <summary>
    ''' Same sequence as PowerOn, but it requests the reset state instead.
    ''' </summary>
    Sub SystemReset()
        '通知を有効にする。
        PowerPolicyNotify(PPN_Message.PPN_UNATTENDEDMODE, 1)
        SetSystemPowerState(Nothing, PowerStateFlags.POWER_STATE_RESET, PowerRequirement.POWER_FORCE)
    End Sub

End Class
