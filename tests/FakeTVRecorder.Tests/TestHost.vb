Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports FakeTVRecorder

' フォームもモジュール変数も一つしかないので、テストは順に実行する
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestHost
    ' 一時作業フォルダを作ってカレントにする（プログラムは相対パスで読み書きする）
    Function NewWorkDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "ftvr_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Environment.CurrentDirectory = d
        Return d
    End Function

    Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ' 条件が満たされるまでメッセージを回す
    Function Pump(cond As Func(Of Boolean), Optional ms As Integer = 15000) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until cond()
            If sw.ElapsedMilliseconds > ms Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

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
        grid_dummy = New cellstructure(7, 499) {}
    End Sub

    ' プログラムの起動と同じく、作業フォルダの ini で Form1 を作って表示する
    Function StartForm(ini As String) As Form1
        ResetState()
        File.WriteAllText("FakeTVRecorder.ini", ini)
        Dim f As New Form1()
        f.Show()
        Pump(Function() f.Timer1.Enabled)
        Return f
    End Function

    ' トレイメニューの「終了」で閉じる
    Sub Quit(f As Form1)
        If Not f.IsDisposed Then f.quit.PerformClick()
        Pump(Function() f.IsDisposed, 5000)
    End Sub

    ' 番組表サイトのスタンドインを、テストの番組表（タブ区切りの行）で空きポートに起動し、プログラムをそこへ向ける
    Function StartSite(ParamArray lines As String()) As HttpListener
        File.WriteAllLines("chart_site.tsv", lines, Text.Encoding.UTF8)
        Dim port As Integer = FreePort()
        chart_url = "http://127.0.0.1:" & port & "/chart/"
        ping_ip = "127.0.0.1"
        Return ChartSite.start_site(port, "chart_site.tsv")
    End Function

    Function GetText(url As String) As String
        Dim wc As New WebClient()
        wc.Encoding = Text.Encoding.UTF8
        Return wc.DownloadString(url)
    End Function
End Module
