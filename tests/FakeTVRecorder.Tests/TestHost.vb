Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports FakeTVRecorder

' フォームもモジュール変数も一つしかないので、テストは順に実行する
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestHost
    ' 一時作業フォルダを作ってカレントにする（プログラムは相対パスで読み書きする）
    Function NewWorkDir() As String
        ' A GUID name gives every test an empty folder, so ini, log and data files left by earlier
        ' tests are not seen.
        Dim d As String = Path.Combine(Path.GetTempPath(), "ftvr_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Environment.CurrentDirectory = d
        Return d
    End Function

    Function FreePort() As Integer
        ' Port 0 lets the system pick a free loopback port; it is released at once so the server
        ' under test can bind it.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ' 条件が満たされるまでメッセージを回す
    Function Pump(cond As Func(Of Boolean), Optional ms As Integer = 15000) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' The condition is checked first, so one already true returns at once; DoEvents runs
        ' Form1's timers and handlers on this thread, as there is no Application.Run here.
        Do Until cond()
            If sw.ElapsedMilliseconds > ms Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' The ini, the log, the .ch2 files and window_status.txt are written or read in this encoding.
    ''' </summary>
    Public ReadOnly SJIS As Text.Encoding = Text.Encoding.GetEncoding("shift_jis")

    ' 前のテストが残したモジュール変数を起動直後の値に戻す
    Sub ResetState()
        LogText = "" : log1_dummy = ""
        TV_station = Nothing : TV_station_search = Nothing : ch_list = Nothing : html_cache = Nothing
        BonDrivers_path = Nothing : get_program_doing = 0 : last_update_utime = 0
        last_get_BS = 0 : last_get_CS110 = 0 : last_get_CSP = 0
        last_data_program = "" : last_data_station = "" : NGStation_str = "" : stations_sorted_str = ""
        skip_get_stations_list = 0 : fast_get = 1 : start_ok = 0 : TVRVLauncherFirsttime = 1
        next_interval_count = -1 : refresh_TV_station_search = 0
        chiiki_code_str = "" : DigitalOnAir = 1 : BsEnabled = 1 : Cs110Enabled = 1 : CsPremiumEnabled = 0
        close2min = 1 : page_count_limit = 400 : fast_get_count = 15
        ' Bounds 7 and 499 make an 8 × 500 array.
        grid_dummy = New cellstructure(7, 499) {}
    End Sub

    ' プログラムの起動と同じく、作業フォルダの ini で Form1 を作って表示する
    Function StartForm(ini As String) As Form1
        ResetState()
        ' The ini must be in the current folder before Form1 is created.
        File.WriteAllText("FakeTVRecorder.ini", ini, SJIS)
        Dim f As New Form1()
        f.Show()
        f.Activate()  'Application.Run と同じく前面に出す
        ' Waits up to 15 s for Timer1 to be enabled; a timeout is not reported here.
        Pump(Function() f.Timer1.Enabled)
        Return f
    End Function

    ' トレイメニューの「終了」で閉じる
    Sub Quit(f As Form1)
        If Not f.IsDisposed Then
            ' OnItemClicked is protected, so reflection raises ItemClicked on the tray menu with
            ' the quit item, as a real click would.
            GetType(ToolStrip).GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(f.ContextMenuStrip1, {New ToolStripItemClickedEventArgs(f.quit)})
        End If
        Assert.True(Pump(Function() f.IsDisposed, 5000), "終了しません")
    End Sub

    ' 番組表サイトのスタンドインを、テストの番組表（タブ区切りの行）で空きポートに起動し、プログラムをそこへ向ける
    Function StartSite(ParamArray lines As String()) As HttpListener
        File.WriteAllLines("chart_site.tsv", lines, Text.Encoding.UTF8)
        Dim port As Integer = FreePort()
        ' Points the program at ChartSite on a fresh port and sends pings to loopback.
        chart_url = "http://127.0.0.1:" & port & "/chart/"
        ping_ip = "127.0.0.1"
        Return ChartSite.start_site(port, "chart_site.tsv")
    End Function

    ' action の間に開いたダイアログ（MessageBox など）を閉じ（「いいえ」）、その本文を返す
    Function AnswerDialogs(action As Action) As List(Of String)
        Dim texts As New List(Of String)
        ' A Windows Forms timer ticks inside the modal loop of a MessageBox opened by action, so
        ' it can close that dialog from the same thread.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each d As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If TypeOf d Is Form1 Then Continue For
                                   Dim fi As Reflection.FieldInfo = d.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                   ' Dialogs with a private msgbox_text field report that text,
                                   ' others their window title; every dialog is answered No.
                                   texts.Add(If(fi Is Nothing, d.Text, CStr(fi.GetValue(d))))
                                   d.DialogResult = DialogResult.No
                                   d.Close()
                               Next
                           End Sub
        t.Start()
        Try
            action()
        Finally
            t.Stop()
        End Try
        Return texts
    End Function

    ' BonDriver フォルダ：2つの BonDriver とその .ch2（shift_jis。見出し行、サービスID 0 の行、短い行を含む）
    Function MakeBonDriver() As String
        Dim d As String = Path.Combine(Environment.CurrentDirectory, "BonDriver")
        Directory.CreateDirectory(d)
        File.WriteAllText(Path.Combine(d, "BonDriver_T.dll"), "")
        ' The header, the service ID 0 row and the three-field row are there so the channel-list
        ' test can expect them dropped.
        File.WriteAllLines(Path.Combine(d, "BonDriver_T.ch2"), {
            "名称,チューナ空間,チャンネル,リモコン番号,サービスタイプ,サービスID,ネットワークID,TSID,状態",
            "総合,0,13,1,1,1024,32736,32736,1", "データ,0,13,1,192,0,32736,32736,1", "短い行,0,13", "教育,0,12,2,1,1032,32737,32737,1"}, SJIS)
        File.WriteAllText(Path.Combine(d, "BonDriver_S.dll"), "")
        File.WriteAllLines(Path.Combine(d, "BonDriver_S.ch2"), {"BS局,1,5,6,1,161,4,16401,1"}, SJIS)
        Return d
    End Function

    ' 番組一つ（概要は「番組名の内容」）
    Function P(title As String, start As Integer, minutes As Integer, Optional genre As String = "102001") As TV_program4stationStructure
        ' utime and dtime come from the same start, so they always agree.
        Return New TV_program4stationStructure With {.title = title, .content = title & "の内容", .utime = start, .dtime = unix2time(start), .duration = minutes, .genre1 = genre}
    End Function

    Function GetText(url As String) As String
        ' WebClient throws WebException on error statuses and refused connections, which the
        ' second-instance test catches while waiting.
        Dim wc As New WebClient()
        wc.Encoding = Text.Encoding.UTF8
        Return wc.DownloadString(url)
    End Function
End Module
