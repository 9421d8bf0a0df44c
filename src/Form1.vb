' Main window of a program-guide collector. On load it rejects a second running copy, reads the
' ini file and saved control values, and starts an embedded HTTP server on its own thread. On
' Shown it restores saved station and program data, then enables Timer1. From then on, each change
' in the value of time2unix(Now) seen by a Timer1 tick counts down the startup delay and the
' next-collection interval, and calls get_TV_program_multi when the interval runs out. The grid
' mirrors TV_station_search in the order kept in station_sort.txt, and data_backup on close writes
' the three files that data_load reads on the next start.
Imports System.Net
Public Class Form1
    ''' <summary>
    ''' Thread running _worker.Web_Start; FormClosed aborts it after asking the worker to stop.
    ''' </summary>
    Private _webThread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' HTTP server object built from WebRootPath and WebPort, so it can only be created after
    ''' read_ini has run.
    ''' </summary>
    Private _worker As WebRemocon = Nothing
    ''' <summary>
    ''' Last second value handled by Timer1_Tick. The countdown block runs only when time2unix(Now)
    ''' differs from it, so several ticks inside one second still refresh the status and log but
    ''' count down once.
    ''' </summary>
    Private last_ut As Integer
    ''' <summary>
    ''' Copy of get_program_doing as last drawn; the status label and tray icon are rewritten only
    ''' when the two differ. Because it starts at 0, the idle state is first drawn only after
    ''' get_program_doing has changed once.
    ''' </summary>
    Private get_program_doing_dummy As Integer = 0
    ''' <summary>
    ''' Set to 1 when a close must really end the program (second copy found in Load, or the tray
    ''' quit item). FormClosing then skips the minimize-to-tray path and Shown skips loading data.
    ''' </summary>
    Private Context_quit As Integer = 0

    ''' <summary>
    ''' Writes every program of one station into the log, looked up by the text in TextBoxSidStr.
    ''' Blank input does nothing. A missing TV_station_search logs an error, while a missing
    ''' TV_station logs nothing.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim stext As String
        Dim i As String, j As Integer
        Dim ii As Integer

        stext = ""
        i = TextBoxSidStr.Text.ToString
        If Trim(i).Length > 0 Then
            ii = -1
            If M_放送局.TV_station_search IsNot Nothing Then
                If M_番組表.TV_station IsNot Nothing Then
                    ' Array.IndexOf compares each station element with the trimmed string through
                    ' that element type's Equals, so whether a typed key matches depends on how
                    ' that structure compares itself with a string; -1 takes the error branch.
                    ii = Array.IndexOf(M_番組表.TV_station, Trim(i))
                    If ii >= 0 Then
                        stext = stext & vbCrLf
                        stext = stext & "==================" & vbCrLf
                        stext = stext & "    name=" & M_番組表.TV_station(ii).name & vbCrLf
                        stext = stext & "    dbscs=" & M_番組表.TV_station(ii).DbscsType & vbCrLf
                        stext = stext & "    nidsid=" & M_番組表.TV_station(ii).nidsid & vbCrLf
                        stext = stext & "    sid=" & M_番組表.TV_station(ii).ServiceId & vbCrLf
                        stext = stext & "--------------------" & vbCrLf
                        If M_番組表.TV_station(ii).program IsNot Nothing Then
                            For j = 0 To M_番組表.TV_station(ii).program.Length - 1
                                stext = stext & M_番組表.TV_station(ii).program(j).title & vbCrLf
                                stext = stext & M_番組表.TV_station(ii).program(j).content & vbCrLf
                                stext = stext & M_番組表.TV_station(ii).program(j).dtime & vbCrLf
                                ' duration is held in minutes; count_station_data multiplies it by
                                ' 60 to get seconds.
                                stext = stext & M_番組表.TV_station(ii).program(j).duration & "分" & vbCrLf
                                stext = stext & M_番組表.TV_station(ii).program(j).genre1 & vbCrLf
                                stext = stext & M_番組表.TV_station(ii).program(j).genre2 & vbCrLf
                                stext = stext & "--------------------" & vbCrLf
                            Next
                        End If
                        ' Extra blank lines keep consecutive dumps apart in the log.
                        stext = stext & vbCrLf & vbCrLf & vbCrLf
                        log1write(stext)
                    Else
                        log1write("【エラー】放送局の番組データがありません")
                    End If
                End If
            Else
                log1write("【エラー】番組データがありません")
            End If
        End If

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Or, not OrElse, so count_mono_instance is always evaluated; when no mono-sgen process
        ' exists it returns 0 and only the process-name check decides.
        If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 Or count_mono_instance() > 0 Then
            'すでに起動していると判断する
            Context_quit = 1
            System.Threading.Thread.Sleep(5)
            Me.Close()
            Exit Sub
        End If

        'TLS 1.2を有効にする
        System.Net.ServicePointManager.SecurityProtocol =
        System.Net.ServicePointManager.SecurityProtocol Or
        SecurityProtocolType.Tls12


        Text = AppName
        NotifyIcon1.Text = AppName
        log1write(AppName & " " & version)

        ' read_ini must come before StartHttpServer because it fills WebRootPath and WebPort, and
        ' before the log of fast_get_count below.
        read_ini()

        ' Setting the controls fires their TextChanged/CheckedChanged handlers, which copy the
        ' values into BonDrivers_path, TVRVLauncher_path, firstWEBtimer and the broadcast flags.
        ' That is why this runs before firstWEBtimer is copied into firstWEBtimer_count.
        F_window_location_set()
        set_ch_list()
        ' Startup delay in seconds, counted down by Timer1_Tick; it becomes -1 once it has
        ' expired.
        firstWEBtimer_count = firstWEBtimer
        start_date = Now
        ' Without TV_station_search.txt the window is shown normally instead of staying as
        ' designed. With it and a channel list, the full next_interval is loaded, although the
        ' startup countdown later zeroes it anyway.
        If file_exist("TV_station_search.txt") <= 0 Then
            Me.WindowState = FormWindowState.Normal
        Else
            If ch_list IsNot Nothing Then
                next_interval_count = next_interval
            End If
        End If
        ' The server runs on a separate thread so its accept loop does not block the UI thread.
        StartHttpServer()
        log1write("HTTPサーバーを起動しました。port:" & WebPort.ToString)
        log1write("----------------------")
        log1write("早く取得したい放送局は上部へ移動してください")
        log1write("■初回起動時" & fast_get_count.ToString & "ページまでは待機時間を短縮して取得します")
        log1write("----------------------")
        ' Marks a completed load. FormClosing, FormClosed, Resize, F_window_location_write and the
        ' move buttons act only when it is 1.
        start_ok = 1
    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim ii As Integer

        If Context_quit = 0 Then
            ' data_load returns how many of its three files it read, so 3 means station settings,
            ' program data and update timestamps were all restored.
            ii = data_load()
            If ii = 3 Then
                log1write("前回データをロードしました")
                ' The station list came from file, so the collector is told not to fetch it again.
                skip_get_stations_list = 1
                '取得開始が前後するので取得間隔調整を行う
                next_interval_count = next_interval - (time2unix(Now) - last_update_utime)
                If next_interval_count < 0 Then
                    next_interval_count = 0
                End If
                log1write("タイマー調整を行いました")
            End If

            refresh_TV_station_search_grid()
            ' A zero startup delay is marked as already expired (-1) and collection is made due at
            ' once, instead of waiting one tick for the countdown to go negative.
            If firstWEBtimer_count = 0 Then
                firstWEBtimer_count = -1
                next_interval_count = 0
            End If
            ' Timer1 starts only here, after the saved data and the grid are in place.
            Timer1.Enabled = True

        End If
    End Sub
    ''' <summary>
    ''' Starts the HTTP server. Thread defaults to a foreground thread, so FormClosed has to stop it
    ''' explicitly through requestStop and Abort.
    ''' </summary>
    Private Sub StartHttpServer()
        _worker = New WebRemocon(WebRootPath, WebPort)
        _webThread = New System.Threading.Thread(AddressOf _worker.Web_Start)
        _webThread.Start()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim ii, jj, kk As Integer
        Dim last_check As Integer

        ' Current time in seconds, used both to gate the once-per-second block and to detect a
        ' long gap after sleep.
        ii = time2unix(Now)

        ' get_program_doing states as drawn here: 1 is collecting, 0 or below -1 ... more exactly,
        ' any value of -1 or less means abort requested, and anything else shows as waiting.
        If Not get_program_doing_dummy = get_program_doing Then
            If get_program_doing = 1 Then
                LabelGetProgramStatus.Text = "取得中"
                LabelGetProgramStatus.ForeColor = Color.Red
                NotifyIcon1.Icon = My.Resources.FakeTvmaid2
                NotifyIcon1.Text = "番組データ取得中"
            ElseIf get_program_doing <= -1 Then
                LabelGetProgramStatus.Text = "中止指令中"
                LabelGetProgramStatus.ForeColor = Color.Red
                NotifyIcon1.Icon = My.Resources.FakeTvmaid2
                NotifyIcon1.Text = "中止指令中"
            Else
                LabelGetProgramStatus.Text = "待機中"
                LabelGetProgramStatus.ForeColor = Color.Black
                NotifyIcon1.Icon = My.Resources.FakeTvmaid
                NotifyIcon1.Text = AppName
                ' The last-update time is refreshed only when the state returns to waiting, that
                ' is, after a collection run ends.
                LabelLastUpdate.Text = unix2time(last_update_utime).ToString("yyyy/MM/dd H:mm:ss")
            End If
            get_program_doing_dummy = get_program_doing
        End If

        ' Fires once each time TVRVLauncherFirsttime reaches 2 and channel list, program data and
        ' a launcher path all exist. It is reset to 0 first so later ticks do not start the
        ' launcher again.
        If TVRVLauncherFirsttime = 2 AndAlso (Not ch_list Is Nothing And Not TV_station Is Nothing And TVRVLauncher_path.Length > 0) Then
            TVRVLauncherFirsttime = 0
            If file_exist(TVRVLauncher_path) = 1 Then
                System.Threading.Thread.Sleep(50)
                log1write("TVRVLauncherを起動します")
                Dim tvrvl_thread As System.Threading.Thread
                ' launch_TVRVLauncher runs on its own thread so that starting the process or
                ' sending the HTTP refresh request does not hold up the UI thread.
                tvrvl_thread = New System.Threading.Thread(AddressOf launch_TVRVLauncher)
                tvrvl_thread.Start()
            Else
                log1write("【エラー】TVRVLauncherが見つかりません")
            End If
        End If

        'グリッドの更新
        If refresh_TV_station_search = 1 Then
            ' refresh_TV_station_search is set to 1 by the move buttons; the redraw happens here,
            ' on the UI thread.
            refresh_TV_station_search_grid()

            ' update_do_selected_rows holds "urlstr:column" pairs joined by commas, written by
            ' grid_move_one and grid_move_max. It is cleared before use so the selection is
            ' restored only once. Example: "abc:2,def:2" reselects column 2 in the rows whose
            ' g_urlstr is abc and def, so the selection follows the stations to their new rows.
            If Not update_do_selected_rows.Length = 0 Then
                DataGridViewPages.ClearSelection()
                Dim sa() As String = update_do_selected_rows.Split(","c)
                update_do_selected_rows = ""
                If sa IsNot Nothing Then
                    For si As Integer = 0 To sa.Length - 1
                        Dim selectrowurlstr As String() = sa(si).Split(":"c)
                        ' Entries without exactly one colon are ignored.
                        If selectrowurlstr.Length = 2 Then
                            For jw As Integer = 0 To DataGridViewPages.Rows.Count - 1
                                If DataGridViewPages.Rows(jw).Cells("g_urlstr").Value = selectrowurlstr(0) Then
                                    kk = CInt(Val(selectrowurlstr(1)))
                                    DataGridViewPages.Rows(jw).Cells(kk).Selected = True
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            End If

        End If

        If Not ii = last_ut Then
            last_ut = ii

            '起動時を待つタイマー処理
            'firstWEBtimer_count:起動時は設定した秒数、以降は-1
            If firstWEBtimer_count >= 0 Then
                ' Example: firstWEBtimer 30 reaches 0 after 30 counted seconds and -1 on the 31st.
                ' Only then is collection made due, and the value stays -1 because only values of
                ' 0 or more are decremented.
                firstWEBtimer_count -= 1
                If firstWEBtimer_count < 0 Then
                    If Not ch_list Is Nothing And Not TV_station_search Is Nothing Then
                        log1write("起動後設定秒数が経過したのでデータ収集を開始します")
                        next_interval_count = 0
                    Else
                        log1write("【エラー】準備が整っていないので起動時データ収集はスキップされました")
                    End If
                End If
            End If

            'しばらく待って再度取得を行うタイマーの処理
            If last_update_utime > 0 And ii - last_update_utime > 7200 And get_program_doing = 0 Then 'ウィンドウズではスリープから復帰時にイベントが取れないためのリカバー
                get_program_doing = 0
                log1write("スリープから復帰したようです。データ収集を開始します")
                next_interval_count = 0
                TVRVLauncherFirsttime = 1
                fast_get = 1
                skip_get_stations_list = 1
            End If

            '前回取得失敗した場合の処理
            jj = 0
            If Not TV_station_search Is Nothing Then
                For i As Integer = 0 To TV_station_search.Length - 1
                    last_check = TV_station_search(i).last_check
                    If TV_station_search(i).onoff = 1 And
                        last_check < last_update_utime - 1800 And
                        last_update_utime > 0 And
                        last_check > 0 Then
                        log1write(TV_station_search(i).name & "のデータ取得に失敗しているようです")
                        jj += 1
                        Exit For
                    End If
                Next
                If jj > 0 Then
                    ' A pending wait longer than 60 s is cut to 60 s; shorter waits are left
                    ' alone.
                    If next_interval_count > 60 Then
                        log1write("取得失敗しているページがあるので60秒後に再取得を試みます")
                        next_interval_count = 60
                    End If
                End If
            End If

            '通常取得間隔処理はここ
            If next_interval_count >= 0 Then
                ' The normal interval: at -1 a collection is started if none is running, and
                ' set_next_interval is called whether or not one started.
                next_interval_count -= 1
                If next_interval_count <= -1 Then
                    If get_program_doing = 0 Then
                        get_TV_program_multi()
                    Else
                        log1write("現在収集中です。タイマーによる収集をスキップしました")
                    End If
                    set_next_interval()
                End If
            End If

            If firstWEBtimer_count > 0 Then
                LabelNext.Text = "次回　" & firstWEBtimer_count.ToString & "秒後"
            Else
                If next_interval_count >= 0 And Not ch_list Is Nothing Then
                    ' Example: 125 s left gives 2 minutes and 5 seconds; under 60 s only the
                    ' seconds are shown. A negative counter or no channel list shows that the next
                    ' run is not scheduled.
                    jj = Int(next_interval_count / 60)
                    kk = next_interval_count Mod 60
                    If jj > 0 Then
                        LabelNext.Text = "次回　" & jj.ToString & "分 " & kk.ToString & "秒後"
                    Else
                        LabelNext.Text = "次回　" & next_interval_count.ToString & "秒後"
                    End If
                Else
                    LabelNext.Text = "次回未定"
                End If
            End If
        End If

        ' The log box is rewritten only when LogText differs from the copy last shown, or the box
        ' is empty, so the scroll position and selection are not reset on every tick.
        If LogText <> log1_dummy Or TextBoxLog1.Text.ToString.Length = 0 Then
            TextBoxLog1.Text = LogText
            log1_dummy = LogText
        End If
    End Sub

    ''' <summary>
    ''' Under Mono every other mono process is named mono-sgen, so the name check above never sees a
    ''' second copy. This counts the other mono processes whose command line runs this same exe.
    ''' </summary>
    Private Function count_mono_instance() As Integer
        Dim n As Integer = 0
        Dim exe As String = System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        For Each p As Process In System.Diagnostics.Process.GetProcessesByName("mono-sgen")
            Try
                ' /proc/<pid>/cmdline holds the process arguments separated by NUL characters.
                ' Each argument's file name is compared with this exe's file name, so a copy
                ' started from another folder also counts. Processes that exit meanwhile, or a
                ' system without /proc, throw and are skipped by the empty Catch.
                Dim args() As String = System.IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ChrW(0))
                ' The current process is excluded, so a result of 0 means no other copy was found.
                If p.Id <> System.Diagnostics.Process.GetCurrentProcess.Id And Array.Exists(args, Function(a) System.IO.Path.GetFileName(a) = exe) Then n += 1
            Catch ex As Exception
            End Try
        Next
        Return n
    End Function

    Private Sub launch_TVRVLauncher()
        ' Any process named tvrvlauncher counts as the launcher already running.
        Dim p() As Process = System.Diagnostics.Process.GetProcessesByName("tvrvlauncher")
        Dim tvrvlauncher_exist As Integer = 0
        Dim process1 As Process
        For Each process1 In p
            tvrvlauncher_exist = 1
            Exit For
        Next
        ' The exe is started only if it is not running and this program has been up for less than
        ' 1800 s. If it is running, a refresh request is sent instead, and if neither holds
        ' nothing happens.
        If tvrvlauncher_exist = 0 And TVRVLauncher_path.Length > 0 And (time2unix(Now) - time2unix(start_date)) < 1800 Then
            System.Diagnostics.Process.Start(TVRVLauncher_path)
        ElseIf tvrvlauncher_exist = 1 Then
            log1write("起動中のTVRVLacuncherにリフレッシュコマンドを送信します")
            ' Asks the running launcher, over a local HTTP request, to reload its data.
            get_html_by_webclient("http://127.0.0.1:40033/WI_REFRESH_DATA.html", "UTF-8", "")
        End If
    End Sub


    ''' <summary>
    ''' Shows how many stations have at least one program that is on air now or starts later.
    ''' Example: utime 1000 with duration 30 ends at 2800, so at time 2000 that station counts. Exit
    ''' For makes each station count at most once.
    ''' </summary>
    Private Sub count_station_data()
        Dim ii, jj, kk, ll As Integer
        Dim n_utime, p_utime, p_duration As Integer

        ii = time2unix(Now)
        kk = 0
        If Not TV_station Is Nothing Then
            For jj = 0 To TV_station.Length - 1
                If Not TV_station(jj).program Is Nothing Then
                    For ll = 0 To TV_station(jj).program.Length - 1
                        p_utime = TV_station(jj).program(ll).utime
                        p_duration = TV_station(jj).program(ll).duration * 60
                        n_utime = p_utime + p_duration
                        If (p_utime < ii And n_utime > ii) Or
                            p_utime >= ii Then
                            kk += 1
                            Exit For
                        End If
                    Next
                End If
            Next
        End If

        LabelStationCount.Text = "現在の番組データ　" & kk.ToString & "局"

    End Sub

    Private Sub refresh_TV_station_search_grid()
        Dim ii, jj As Integer

        ' 2 while the grid is being redrawn and 0 afterwards; Timer1_Tick redraws only on 1.
        refresh_TV_station_search = 2
        If Not TV_station_search Is Nothing Then
            DataGridViewPages.SuspendLayout()
            ' Rows are added or removed at the end until the grid has exactly one row per station,
            ' before write_station2grid fills them.
            ii = DataGridViewPages.Rows.Count
            If ii < TV_station_search.Length Then
                DataGridViewPages.Rows.Add(TV_station_search.Length - ii)
            ElseIf ii > TV_station_search.Length Then
                While ii > TV_station_search.Length
                    DataGridViewPages.Rows.RemoveAt(ii - 1)
                    ii = DataGridViewPages.Rows.Count
                End While
            End If

            Dim n = Now
            Dim n_utime = time2unix(n)
            Dim h5 As Date = CDate(Now.ToString("yyyy/MM/dd 5:00"))
            Dim h5_utime = time2unix(h5)
            If Hour(n) >= 5 Then
                h5 = DateAdd(DateInterval.Day, 1, h5)
                h5_utime = time2unix(h5)
            End If

            ' write_station2grid also reorders TV_station_search by station_sort.txt, so the loop
            ' below sees the new order.
            write_station2grid()

            DataGridViewPages.ResumeLayout(False)
            Dim stations_str As String
            stations_str = ""
            ' station_sort.txt is rewritten only when the urlstr list differs from the last saved
            ' text, so stations appended at the end by the sort are saved too.
            For jj = 0 To TV_station_search.Length - 1
                stations_str = stations_str & TV_station_search(jj).urlstr & vbCrLf
            Next
            If Not stations_str = stations_sorted_str Then
                stations_sorted_str = stations_str
                str2file("station_sort.txt", stations_str, "UTF-8", 1)
                log1write("番組順序を保存しました。")
            End If
        End If

        refresh_TV_station_search = 0

        '番組データ個数をカウント
        count_station_data()

    End Sub

    ''' <summary>
    ''' Fills one grid row per station in the sorted order; write_cell skips cells whose text and
    ''' colors are unchanged.
    ''' </summary>
    Private Sub write_station2grid()
        Dim ccount As Integer = 0
        Dim cc As Integer = 0
        Dim s As String
        Dim ii As Integer
        Dim fc As Color
        Dim bc As Color
        Dim bcc As Color

        ccount = fast_get_count - 1
        TV_station_search = array_sort_TV_station_search_by_station_sort_txt(TV_station_search)

        ' The fourth argument of write_cell_by_name is the fore color and the fifth the back
        ' color. Most cells get #DDDDDD text on Black, and the check cell of an enabled station
        ' gets DarkGray behind it, the same colors DataGridViewPages_CellMouseClick uses.
        fc = Color.Black
        bc = CType(New System.Drawing.ColorConverter().ConvertFromString("#DDDDDD"), Color)
        bcc = Color.DarkGray
        'C:\Windows\Resources\Themes\aero.theme
        'headerのforecolor →000000 backcolor→B8C7E1 右線色→94A5C3、backcolor→DEE6F0　下→94A5C3、→B8C7E1
        'columnheader:backcolor→FFFCF2 rightline→D3C6A8、→8BA0CF
        '選択時 FFFAC6  

        For ii = 0 To TV_station_search.Length - 1
            s = "False"
            ' onoff 0 and 1 both show as checked; only -1, set by unchecking, shows False.
            If TV_station_search(ii).onoff >= 0 Then
                s = "True"
            End If
            If s = "True" Then
                write_cell_by_name("g_check", cc, s, bc, bcc)
            Else
                write_cell_by_name("g_check", cc, s, bc, fc)
            End If


            s = ""
            ' BroadcastType codes map to the labels shown; any other code leaves the cell blank.
            Select Case TV_station_search(ii).BroadcastType
                Case 1
                    s = "地デジ"
                Case 2
                    s = "BS"
                Case 4
                    s = "Premium"
                Case 5
                    s = "CS110"
            End Select
            write_cell_by_name("g_dbscs", cc, s, bc, fc)

            ' & "" turns a Nothing field into an empty string before it is compared and written.
            write_cell_by_name("g_name", cc, TV_station_search(ii).name & "", bc, fc)
            write_cell_by_name("g_urlstr", cc, TV_station_search(ii).urlstr & "", bc, fc)
            write_cell_by_name("g_nidsid", cc, TV_station_search(ii).nidsid & "", bc, fc)
            ' last_read 0 means never read, so the date cell is cleared.
            If TV_station_search(ii).last_read > 0 Then
                write_cell_by_name("g_date", cc, unix2time(TV_station_search(ii).last_read).ToString("MM/dd H:mm") & "", bc, fc)
            Else
                write_cell_by_name("g_date", cc, "", bc, fc)
            End If

            cc += 1
        Next

    End Sub
    ''' <summary>
    ''' Returns a new array with the stations named in station_sort.txt first, in file order and
    ''' each at most once (tracked by urlstr in ssortname), followed by the remaining stations in
    ''' their original order. Example: if the file lines "b","a" match stations b and a, then
    ''' [a,b,c] becomes [b,a,c]. Matching uses Array.IndexOf, so it relies on the station type's
    ''' Equals against a string.
    ''' </summary>
    Private Function array_sort_TV_station_search_by_station_sort_txt(tvs1() As TV_station_searchStructure) As TV_station_searchStructure()
        Dim tvs2() As TV_station_searchStructure = Nothing
        Dim tvscount As Integer = 0
        If Not tvs1 Is Nothing Then
            Dim ssort() As String = file2line("station_sort.txt", "UTF-8")
            Dim ssortname As String()
            If Not ssort Is Nothing Then
                For ii As Integer = 0 To ssort.Length - 1
                    Dim jj As Integer = Array.IndexOf(tvs1, ssort(ii))
                    If jj >= 0 Then
                        If Not ssortname Is Nothing Then
                            If Array.IndexOf(ssortname, tvs1(jj).urlstr) < 0 Then
                                ReDim Preserve tvs2(tvscount)
                                tvs2(tvscount) = tvs1(jj)
                                ReDim Preserve ssortname(tvscount)
                                ssortname(tvscount) = tvs1(jj).urlstr
                                tvscount += 1
                            End If
                        Else
                            ReDim Preserve tvs2(tvscount)
                            tvs2(tvscount) = tvs1(jj)
                            ReDim Preserve ssortname(tvscount)
                            ssortname(tvscount) = tvs1(jj).urlstr
                            tvscount += 1
                        End If
                    Else
                        ' A file line that matches no station is only logged and produces no
                        ' entry.
                        log1write(ssort(ii) & "の並び替え情報がありませんでした。末尾に追加します")
                    End If
                Next
            End If
            If Not ssortname Is Nothing Then
                For ii As Integer = 0 To tvs1.Length - 1
                    If Array.IndexOf(ssortname, tvs1(ii).urlstr) < 0 Then
                        ReDim Preserve tvs2(tvscount)
                        tvs2(tvscount) = tvs1(ii)
                        tvscount += 1
                    End If
                Next
            Else
                For ii As Integer = 0 To tvs1.Length - 1
                    ReDim Preserve tvs2(tvscount)
                    tvs2(tvscount) = tvs1(ii)
                    tvscount += 1
                Next
            End If
        End If

        Return tvs2
    End Function

    ''' <summary>
    ''' x is a column index or a column name. grid_dummy caches the text and colors last written to
    ''' each cell, and the grid is touched only when one of them differs. A name is resolved by
    ''' write_cell_by_name, which calls back with the index.
    ''' </summary>
    Public Sub write_cell(x As Object, y As Integer,
                          text As String,
                          Optional fc As Object = Nothing, Optional bc As Object = Nothing)
        Try
            Dim changeTF As Boolean = False
            If Not text = grid_dummy(x, y).text Then changeTF = True
            ' CType(Nothing, Color) yields an empty Color, so an omitted color compares against
            ' the cached color as empty.
            If changeTF Or CType(fc, Color) <> grid_dummy(x, y).ForeColor Then changeTF = True
            If changeTF Or CType(bc, Color) <> grid_dummy(x, y).BackColor Then changeTF = True

            If changeTF Then
                If IsNumeric(x) Then
                    ' Only the colors actually supplied are applied; an omitted one leaves the
                    ' cell's current style.
                    If fc Is Nothing And bc Is Nothing Then
                        DataGridViewPages.Rows(y).Cells(x).Value = text
                    ElseIf bc Is Nothing Then
                        DataGridViewPages.Rows(y).Cells(x).Value = text
                        DataGridViewPages(x, y).Style.ForeColor = fc
                    Else
                        If fc Is Nothing Then
                            DataGridViewPages.Rows(y).Cells(x).Value = text
                            DataGridViewPages(x, y).Style.BackColor = bc
                        Else
                            DataGridViewPages.Rows(y).Cells(x).Value = text
                            DataGridViewPages(x, y).Style.ForeColor = fc
                            DataGridViewPages(x, y).Style.BackColor = bc
                        End If
                    End If
                Else
                    write_cell_by_name(x, y, text, fc, bc)
                End If
                ' The cache is updated only after a successful write, so a failed write is retried
                ' on the next refresh.
                grid_dummy(x, y).text = text
                grid_dummy(x, y).ForeColor = fc
                grid_dummy(x, y).BackColor = bc
                If x = 0 Then
                    DataGridViewPages.Rows(y).Cells(x).Value = grid_dummy(x, y).text
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so one bad cell does not stop the rest of the
            ' row.
            log1write("セル書き込み時にエラーが発生しました。" & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Finds the first column whose header text or Name equals name and writes through write_cell;
    ''' when no column matches, nothing is written and nothing is logged.
    ''' </summary>
    Public Sub write_cell_by_name(name As String,
                          y As Integer,
                          text As String,
                          Optional fc As Object = Nothing,
                          Optional bc As Object = Nothing
                          )
        Dim ii As Integer
        If DataGridViewPages.ColumnCount > 0 Then
            For ii = 0 To DataGridViewPages.ColumnCount - 1
                If name = DataGridViewPages.Columns(ii).HeaderText Or
                name = DataGridViewPages.Columns(ii).Name Then
                    write_cell(ii, y, text, fc, bc)
                    Exit Sub
                End If
            Next
        End If

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        '番組情報収集開始
        If get_program_doing = 0 Then
            If MessageBox.Show("番組情報収集を開始してよろしいですか？" & vbCrLf &
                               "CSにつきましては個別の収集指定を行ってください", "確認", MessageBoxButtons.YesNo,
                               MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                get_TV_program_multi()
            End If
        Else
            log1write("番組情報収集中です")
        End If
    End Sub

    Private Sub CheckBoxBS_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxBS.CheckedChanged
        ' The three broadcast checkboxes and CheckBoxD keep 1/0 flags in step with their state for
        ' the collector.
        If CheckBoxBS.Checked Then
            BsEnabled = 1
        Else
            BsEnabled = 0
        End If
    End Sub

    Private Sub CheckBoxCS110_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxCS110.CheckedChanged
        If CheckBoxCS110.Checked Then
            Cs110Enabled = 1
        Else
            Cs110Enabled = 0
        End If
    End Sub

    Private Sub CheckBoxCSP_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxCSP.CheckedChanged
        If CheckBoxCSP.Checked Then
            CsPremiumEnabled = 1
        Else
            CsPremiumEnabled = 0
        End If
    End Sub

    Private Sub TextBoxChiiki_TextChanged(sender As Object, e As EventArgs) Handles TextBoxChiiki.TextChanged
        ' chiiki_code_str is the comma list that data_backup uses to decide which numeric urlstr
        ' stations are saved.
        chiiki_code_str = TextBoxChiiki.Text.ToString
    End Sub

    Private Sub ButtonBondriverPath_Click(sender As Object, e As EventArgs) Handles ButtonBondriverPath.Click
        Dim ss As Object
        Dim s2 As String

        ' F_get_folder returns Nothing on cancel. CType then gives Nothing and .Length throws, and
        ' the Catch leaves the text box unchanged.
        ss = F_get_folder(path_s2z(TextBoxBondriverPath.Text.ToString))
        Try
            s2 = CType(ss, String)
            If s2.Length > 0 Then
                TextBoxBondriverPath.Text = s2
            End If
        Catch ex As Exception
            'ignore
        End Try

    End Sub

    ''' <summary>
    ''' Returns the chosen folder as a String, or Nothing if the dialog is not confirmed; an empty
    ''' start path opens at C:\.
    ''' </summary>
    Private Function F_get_folder(s As String) As Object
        Const def_folder As String = "C:\"

        F_get_folder = Nothing
        FolderBrowserDialog1.Description = "フォルダを指定してください。"
        FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.Desktop
        If s.Length = 0 Then s = def_folder

        FolderBrowserDialog1.SelectedPath = s
        FolderBrowserDialog1.ShowNewFolderButton = True

        If FolderBrowserDialog1.ShowDialog(Me) = DialogResult.OK Then
            F_get_folder = FolderBrowserDialog1.SelectedPath
        End If
    End Function
    ''' <summary>
    ''' Saves control values as key=value lines in shift_jis. It runs only after a completed load,
    ''' so a copy closed early does not overwrite the file with default values.
    ''' </summary>
    Private Sub F_window_location_write()
        Dim work_s As String = ""
        If start_ok = 1 Then
            work_s &= "TextBoxBondriverPath=" & TextBoxBondriverPath.Text.ToString & vbCrLf
            work_s &= "TextBoxChiiki=" & TextBoxChiiki.Text.ToString & vbCrLf
            work_s &= "CheckBoxD=" & CheckBoxD.Checked.ToString & vbCrLf
            work_s &= "CheckBoxBS=" & CheckBoxBS.Checked.ToString & vbCrLf
            work_s &= "CheckBoxCS110=" & CheckBoxCS110.Checked.ToString & vbCrLf
            work_s &= "CheckBoxCSP=" & CheckBoxCSP.Checked.ToString & vbCrLf
            work_s &= "TextBoxNGStation=" & TextBoxNGStation.Text.ToString & vbCrLf
            work_s &= "ComboBoxExeTVRVLaucnher=" & ComboBoxExeTVRVLaucnher.SelectedIndex.ToString & vbCrLf
            work_s &= "TextBoxTVRVLauncherPath=" & TextBoxTVRVLauncherPath.Text.ToString & vbCrLf
            work_s &= "TextBoxfirstWEBtimer=" & TextBoxfirstWEBtimer.Text.ToString & vbCrLf

            str2file("window_status.txt", work_s, "shift_jis", 1)

        End If
    End Sub


    ''' <summary>
    ''' Restores the values written by F_window_location_write. Lines must split on "=" into exactly
    ''' two parts, so a value containing "=" is skipped. CheckBoxCSP is only ever set to True here,
    ''' never cleared. Each assignment fires the control's change handler.
    ''' </summary>
    Private Sub F_window_location_set()
        Dim ss() As String
        Dim sss() As String
        Dim i As Integer

        If file_exist("window_status.txt") = 1 Then
            ss = file2line("window_status.txt", "shift_jis")
            If Not ss Is Nothing Then
                For i = 0 To ss.Length - 1
                    sss = ss(i).Split("="c)
                    If sss.Length = 2 Then
                        Select Case trim8(sss(0))
                            Case "TextBoxBondriverPath"
                                TextBoxBondriverPath.Text = Trim(sss(1))
                            Case "TextBoxChiiki"
                                TextBoxChiiki.Text = Trim(sss(1))
                            Case "CheckBoxD"
                                CheckBoxD.Checked = (sss(1) = "True")
                            Case "CheckBoxBS"
                                CheckBoxBS.Checked = (sss(1) = "True")
                            Case "CheckBoxCS110"
                                CheckBoxCS110.Checked = (sss(1) = "True")
                            Case "CheckBoxCSP"
                                If sss(1) = "True" Then
                                    CheckBoxCSP.Checked = True
                                End If
                            Case "TextBoxNGStation"
                                TextBoxNGStation.Text = Trim(sss(1))
                            Case "ComboBoxExeTVRVLaucnher"
                                ComboBoxExeTVRVLaucnher.SelectedIndex = CInt(Val(sss(1)))
                            Case "TextBoxTVRVLauncherPath"
                                TextBoxTVRVLauncherPath.Text = Trim(sss(1))
                            Case "TextBoxfirstWEBtimer"
                                TextBoxfirstWEBtimer.Text = Trim(sss(1))
                        End Select
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub TextBoxBondriverPath_TextChanged(sender As Object, e As EventArgs) Handles TextBoxBondriverPath.TextChanged
        Dim s As String
        s = TextBoxBondriverPath.Text.ToString
        If folder_exist(s) = 1 Then
            ' Runs on every text change. When the folder exists, every .dll below it, subfolders
            ' included, becomes a BonDrivers_path entry and the channel list is rebuilt. Typing a
            ' path letter by letter logs an error for each partial path that does not exist.
            BonDrivers_path = System.IO.Directory.GetFiles(s, "*.dll", System.IO.SearchOption.AllDirectories)
            set_ch_list()
        Else
            log1write("【エラー】フォルダ「" & s & "」が見つかりません")
        End If
    End Sub

    Private Sub ButtonAbort_Click(sender As Object, e As EventArgs) Handles ButtonAbort.Click
        ' Only a running collection (1) is switched to -1, which Timer1_Tick shows as abort
        ' requested; an idle state is left alone.
        If get_program_doing = 1 Then
            get_program_doing = -1
        End If
    End Sub

    Private Sub CheckBoxD_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxD.CheckedChanged
        If CheckBoxD.Checked Then
            DigitalOnAir = 1
        Else
            DigitalOnAir = 0
        End If
    End Sub

    '表を左クリックでオンオフモード

    Private Sub DataGridViewPages_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewPages.CellMouseClick
        Dim ii As Integer
        Dim g_name As String
        Dim s1 As String
        Dim s2 As String
        Dim s3 As String
        Dim fc As Color

        ii = e.RowIndex
        ' Only a click on column 0 of a data row toggles a station; header clicks have RowIndex
        ' -1.
        If e.ColumnIndex = 0 And ii >= 0 Then
            g_name = "" & DataGridViewPages.Rows(ii).Cells("g_name").Value & ""
            s1 = "" & DataGridViewPages.Rows(ii).Cells("g_nidsid").Value & ""
            s2 = "" & DataGridViewPages.Rows(ii).Cells("g_urlstr").Value & ""
            s3 = "" & DataGridViewPages.Rows(ii).Cells("g_check").Value & ""
            fc = Color.Black
            ' Enabled becomes False with a Black background, and disabled becomes True with a
            ' DarkGray background. grid_dummy is updated too, so the next write_cell sees no
            ' change and does not repaint over it.
            If s3 = "True" Then
                s3 = "False"
                fc = Color.Black
            Else
                s3 = "True"
                fc = Color.DarkGray
            End If
            DataGridViewPages.Rows(ii).Cells("g_check").Value = s3
            DataGridViewPages(0, ii).Style.BackColor = fc
            grid_dummy(0, ii).text = s3
            grid_dummy(0, ii).BackColor = fc
            DataGridViewPages.EndEdit()

            ' The station is looked up by nidsid first and by urlstr as a fallback. Checked stores
            ' onoff 1 and unchecked stores -1, and the next backup saves that value.
            ii = Array.IndexOf(TV_station_search, s1)
            If ii < 0 Then
                ii = Array.IndexOf(TV_station_search, s2)
            End If
            If ii >= 0 Then
                If s3 = "True" Then
                    TV_station_search(ii).onoff = 1
                    log1write(TV_station_search(ii).name & "の番組情報を収集するよう設定しました")
                Else
                    TV_station_search(ii).onoff = -1
                    log1write(TV_station_search(ii).name & "の番組情報収集を解除しました")
                End If
            Else
                log1write("【エラー】" & g_name & "は見つかりませんでした")
            End If
        End If
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Context_quit = 0 Then
            ' With close2min > 0, a user close (title bar X) only minimizes, and Form1_Resize then
            ' hides the window to the tray. The tray quit item sets Context_quit to get past this.
            If close2min > 0 And e.CloseReason.ToString = "UserClosing" Then
                e.Cancel = True
                Me.WindowState = FormWindowState.Minimized
                Exit Sub
            End If
        End If
        ' A second instance closed in Load (start_ok 0) leaves the running copy's files alone.
        If start_ok = 0 Then Exit Sub
        ' Asks a running collection to stop and disables the timer so no new run starts while the
        ' data is written.
        get_program_doing = -1
        Timer1.Enabled = False
        log1write("データをバックアップしています")
        NotifyIcon1.Text = "データバックアップ中"
        data_backup()
        log1write("データをバックアップが完了しました")
        If start_ok = 1 Then
            F_window_location_write()
        End If
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' When Load closed a second copy before StartHttpServer ran, _worker is Nothing; the
            ' empty Catch absorbs that and any failure of Abort.
            _worker.requestStop()
            _webThread.Abort()
        Catch ex As Exception
            'ignore 
        End Try
        ' Mono does not put NotifyIcon1 into components, so the form's Dispose leaves the tray
        ' icon; its finalizer then runs as the process ends, and hangs or throws there.
        NotifyIcon1.Dispose()

        ' Only a fully started copy writes its log, so a duplicate does not overwrite the running
        ' copy's log file.
        If start_ok = 1 Then str2file("FakeTVRecorder.log", LogText, "shift_jis", 1)
    End Sub

    ''' <summary>
    ''' Loads up to three files and returns how many were read (0 to 3); Form1_Shown adjusts the
    ''' timer only when all three load.
    ''' </summary>
    Private Function data_load() As Integer
        'last_update_utime
        'BS,CS110,CSP
        'TV_station
        'TV_station_search
        Dim ii As Integer = 0
        Dim sa() As String = Nothing
        Dim tvs_count As Integer = 0
        Dim sa2() As String

        '放送局設定(TV_station_search)
        If file_exist("file_TV_station_search.txt") = 1 Then
            sa = file2line("file_TV_station_search.txt", "UTF-8")
        ElseIf file_exist("TV_station_search_default.txt") = 1 Then
            sa = file2line("TV_station_search_default.txt", "UTF-8")
            log1write("放送局標準セットを読み込みました")
        End If
        If Not sa Is Nothing Then
            If sa IsNot Nothing Then
                tvs_count = 0
                For i As Integer = 0 To sa.Length - 1
                    Dim sb() As String = Split(sa(i), vbTab)
                    If sb.Length >= 6 Then
                        ReDim Preserve TV_station_search(tvs_count)
                        TV_station_search(tvs_count).BroadcastType = CInt(Val(sb(0)))
                        TV_station_search(tvs_count).last_read = CInt(Val(sb(1)))
                        TV_station_search(tvs_count).name = sb(2) & ""
                        TV_station_search(tvs_count).nidsid = sb(3) & ""
                        TV_station_search(tvs_count).onoff = CInt(Val(sb(4)))
                        TV_station_search(tvs_count).urlstr = sb(5) & ""
                        ' Each station gets 24 read_date slots set to one fixed date; they are
                        ' replaced only when exactly 24 saved values are present.
                        ReDim Preserve TV_station_search(tvs_count).read_date(23)
                        For j As Integer = 0 To 23
                            TV_station_search(tvs_count).read_date(j) = CDate("1970/01/01 09:00")
                        Next
                        If sb.Length >= 7 Then
                            Dim sc() As String = sb(6).Split(","c)
                            If sc.Length = 24 Then
                                For j As Integer = 0 To 23
                                    TV_station_search(tvs_count).read_date(j) = CDate(sc(j))
                                Next
                            End If
                        End If
                        tvs_count += 1
                    End If
                Next
                ' The file counts as loaded even if none of its lines were valid.
                ii += 1
            End If
        End If

        '番組データ(TV_station)は統合番組データファイルより作成
        If file_exist("file_TV_station.txt") = 1 Then
            sa = file2line("file_TV_station.txt", "UTF-8")
            If Not sa Is Nothing Then
                Dim si As Integer = -1
                ' Without the "stations:" prefix, si stays -1 and no program data is built, though
                ' the file still adds to the count.
                If sa(0).IndexOf("stations:") = 0 Then
                    si = CInt(Val(sa(0).Replace("stations:", "")))
                    ReDim TV_station(si - 1)
                End If
                If si >= 0 Then
                    Dim ti As Integer = 0
                    Dim p_count As Integer = 0
                    For i As Integer = 1 To sa.Length - 1
                        If sa(i).IndexOf("programs:") = 0 Then
                            si = CInt(Val(sa(i).Replace("programs:", "")))
                            ReDim TV_station(ti - 1).program(si - 1)
                            p_count = 0
                        End If
                        sa2 = Split(sa(i), vbTab)
                        If sa2.Length >= 7 Then
                            ' enn2cr turns the \n escapes written by cr2enn back into CRLF.
                            TV_station(ti - 1).program(p_count).content = enn2cr(sa2(0)) & ""
                            TV_station(ti - 1).program(p_count).dtime = CDate(sa2(1))

                            TV_station(ti - 1).program(p_count).duration = CInt(Val(sa2(2)))

                            TV_station(ti - 1).program(p_count).genre1 = sa2(3) & ""
                            TV_station(ti - 1).program(p_count).genre2 = sa2(4) & ""
                            TV_station(ti - 1).program(p_count).title = enn2cr(sa2(5)) & ""

                            TV_station(ti - 1).program(p_count).utime = CInt(Val(sa2(6)))
                            p_count += 1
                        ElseIf sa2.Length >= 4 Then 'タイトル行
                            TV_station(ti).DbscsType = CInt(Val(sa2(0)))
                            TV_station(ti).name = sa2(1) & ""
                            TV_station(ti).nidsid = sa2(2) & ""
                            TV_station(ti).ServiceId = sa2(3)
                            ti += 1

                        End If

                    Next
                End If
                ii += 1
            End If
        End If

        If file_exist("file_data.txt") = 1 Then
            sa = file2line("file_data.txt", "UTF-8")
            If Not sa Is Nothing Then
                For i As Integer = 0 To sa.Length - 1
                    ' Unknown keys are ignored, and keys missing from the file keep their current
                    ' values.
                    Dim sb() As String = Split(sa(i), "=")
                    If sb.Length >= 2 Then
                        Select Case sb(0)
                            Case "last_update_utime"
                                last_update_utime = CInt(Val(sb(1)))
                            Case "last_get_BS"
                                last_get_BS = CInt(Val(sb(1)))
                            Case "last_get_CS110"
                                last_get_CS110 = CInt(Val(sb(1)))
                            Case "last_get_CSP"
                                last_get_CSP = CInt(Val(sb(1)))
                        End Select
                    End If
                Next
                ii += 1
            End If
        End If
        data_load = ii
    End Function
    Private Sub data_backup()
        'last_update_utime
        'BS,CS110,CSP
        'TV_station_search
        Dim s As String
        Dim i, j As Integer

        If Not TV_station_search Is Nothing Then
            s = ""
            For i = 0 To TV_station_search.Length - 1
                Dim fTF As Integer = 1
                ' A urlstr with a positive numeric value is treated as an area code and saved only
                ' if it appears in chiiki_code_str. Example: chiiki "13,14" keeps urlstr "13" but
                ' drops "27", because ",13,14," does not contain ",27,". A non-numeric urlstr has
                ' Val 0 and is always kept.
                Dim iii As Integer = CInt(Val(TV_station_search(i).urlstr))
                If iii > 0 Then
                    If ("," & chiiki_code_str & ",").IndexOf("," & iii.ToString & ",") < 0 Then
                        fTF = 0
                    End If
                End If
                If fTF = 1 Then
                    ' Fields are written in the order data_load reads them back.
                    s += TV_station_search(i).BroadcastType & vbTab
                    s += TV_station_search(i).last_read & vbTab
                    s += TV_station_search(i).name & vbTab
                    s += TV_station_search(i).nidsid & vbTab
                    s += TV_station_search(i).onoff & vbTab
                    s += TV_station_search(i).urlstr & vbTab
                    Dim st As String = ""
                    If Not TV_station_search(i).read_date Is Nothing Then
                        ' String.Join writes each read date in its default string form, which
                        ' data_load parses back with CDate.
                        st = String.Join(",", TV_station_search(i).read_date)
                    End If
                    s += st
                    s += vbCrLf
                End If
            Next
            Call str2file("file_TV_station_search.txt", s, "UTF-8", 1)
        End If

        If Not TV_station Is Nothing Then
            'TV_station構造体同等作成
            s = ""
            ' Station headers end with a trailing tab. A station without programs gets
            ' "programs:0", which data_load turns into an empty program array.
            s += "stations:" & TV_station.Length & vbCrLf
            For i = 0 To TV_station.Length - 1
                s += TV_station(i).DbscsType & vbTab
                s += TV_station(i).name & vbTab
                s += TV_station(i).nidsid & vbTab
                s += TV_station(i).ServiceId & vbTab
                s += vbCrLf
                If Not TV_station(i).program Is Nothing Then
                    s += "programs:" & TV_station(i).program.Length & vbCrLf
                    For j = 0 To TV_station(i).program.Length - 1
                        ' cr2enn keeps multi-line text on one line so the line-based reader does
                        ' not split a program.
                        s += cr2enn(TV_station(i).program(j).content) & vbTab
                        s += TV_station(i).program(j).dtime & vbTab
                        s += TV_station(i).program(j).duration & vbTab
                        s += TV_station(i).program(j).genre1 & vbTab
                        s += TV_station(i).program(j).genre2 & vbTab
                        s += cr2enn(TV_station(i).program(j).title) & vbTab
                        s += TV_station(i).program(j).utime & vbTab
                        s += vbCrLf
                    Next
                Else
                    s += "programs:0" & vbCrLf
                End If
            Next
            Call str2file("file_TV_station.txt", s, "UTF-8", 1)
        End If

        'last_update_utime
        'BS,CS110,CSP
        s = ""
        ' The same keys that data_load reads from file_data.txt.
        s += "last_update_utime=" & last_update_utime & vbCrLf
        s += "last_get_BS=" & last_get_BS & vbCrLf
        s += "last_get_CS110=" & last_get_CS110 & vbCrLf
        s += "last_get_CSP=" & last_get_CSP & vbCrLf
        Call str2file("file_data.txt", s, "UTF-8", 1)

    End Sub

    Private Function cr2enn(s As String) As String
        ' CRLF is replaced first so the pair becomes one \n instead of two. Example: "a" CR LF "b"
        ' becomes "a\nb".
        cr2enn = s.Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n")
    End Function
    Private Function enn2cr(s As String) As String
        ' Every \n becomes CRLF, whatever line break the text had before cr2enn.
        enn2cr = s.Replace("\n", vbCrLf)
    End Function
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If start_ok = 1 Then
            ' Minimizing hides the window, leaving only the tray icon, and a double-click on the
            ' tray icon shows it again. Otherwise the grid and log box are stretched to the client
            ' area and the copy button is kept in the log box's lower right corner.
            If Me.WindowState = FormWindowState.Minimized Then
                Me.Visible = False
                Exit Sub
            End If
            Dim s As System.Drawing.Size = Me.ClientSize
            DataGridViewPages.Height = s.Height
            TextBoxLog1.Width = s.Width - TextBoxLog1.Left
            TextBoxLog1.Height = s.Height
            ButtonClipCopy.Top = TextBoxLog1.Bottom - ButtonClipCopy.Height - 1
            ButtonClipCopy.Left = TextBoxLog1.Right - ButtonClipCopy.Width - SystemInformation.VerticalScrollBarWidth
        End If
    End Sub


    Private Sub TextBoxNGStation_TextChanged(sender As Object, e As EventArgs) Handles TextBoxNGStation.TextChanged
        NGStation_str = TextBoxNGStation.Text.ToString
    End Sub


    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
    End Sub

    '終了メニュー
    Private Sub ContextMenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked
        Dim stripname As String = e.ClickedItem.Name
        If stripname = "quit" Then
            ' Makes FormClosing skip the minimize-to-tray path so the program really exits.
            Context_quit = 1
            System.Threading.Thread.Sleep(5)
            Me.Close()
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' last_data_program is the last program JSON the server produced. The file is deleted
        ' before writing, so the existence check reflects this write and not an older file.
        If last_data_program.Length > 0 Then
            deletefile("TVPrograms.json")
            str2file("TVPrograms.json", last_data_program, "UTF-8", 1)
            If file_exist("TVPrograms.json") = 1 Then
                log1write("プログラムフォルダにTVPrograms.jsonを書き出しました")
                If MessageBox.Show("プログラムフォルダにTVPrograms.jsonを書き出しました" & vbCrLf &
                       ".jsonに関連付けされたアプリで開きますか？", "確認",
                       MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                    System.Diagnostics.Process.Start("TVPrograms.json")
                End If
            Else
                MsgBox("TVPrograms.json書き出しに失敗しました")
            End If
        Else
            MsgBox("データがありません" & vbCrLf & "TVRemoteViewer_VBからリクエストがあった時に作成されます")
        End If
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ' Same export as Button2_Click for the station JSON in last_data_station.
        If last_data_station.Length > 0 Then
            deletefile("TVPrograms_Staion.json")
            str2file("TVPrograms_Staion.json", last_data_station, "UTF-8", 1)
            If file_exist("TVPrograms_Staion.json") = 1 Then
                log1write("プログラムフォルダにTVPrograms_Staion.jsonを書き出しました")
                If MessageBox.Show("プログラムフォルダにTVPrograms_Staion.jsonを書き出しました" & vbCrLf &
                       ".jsonに関連付けされたアプリで開きますか？", "確認",
                       MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                    System.Diagnostics.Process.Start("TVPrograms_Staion.json")
                End If
            Else
                MsgBox("TVPrograms_Staion.json書き出しに失敗しました")
            End If
        Else
            MsgBox("データがありません" & vbCrLf & "TVRemoteViewer_VBからリクエストがあった時に作成されます")
        End If
    End Sub
    ''' <summary>
    ''' Reads AppName.ini in shift_jis and returns how many known keys it applied. Each line is
    ''' trimmed and cut at the first ";" or "#", then split on "=", and only the part before a
    ''' second "=" is used. Example: "wwwport=8080 ;web" gives "8080 ", and Val makes that 8080.
    ''' Keys must match exactly, so "wwwport =8080" is ignored, and a value containing ";" or "#" is
    ''' cut there.
    ''' </summary>
    Public Function read_ini() As Integer
        Dim i As Integer

        read_ini = 0
        If file_exist(AppName & ".ini") = 1 Then
            Dim sa() As String = file2line(AppName & ".ini", "shift_jis")
            If Not sa Is Nothing AndAlso sa.Length > 0 Then
                For i = 0 To sa.Length - 1
                    sa(i) = Trim(sa(i))
                    If sa(i).IndexOf(";") >= 0 Then
                        sa(i) = sa(i).Substring(0, sa(i).IndexOf(";"))
                    End If
                    If sa(i).IndexOf("#") >= 0 Then
                        sa(i) = sa(i).Substring(0, sa(i).IndexOf("#"))
                    End If
                    Dim sb() As String = sa(i).Split("="c)
                    If Not sb Is Nothing AndAlso sb.Length > 1 Then
                        Select Case sb(0)
                            Case "page_count_limit"
                                page_count_limit = CInt(Val(sb(1)))
                                log1write("page_count_limit=" & CStr(page_count_limit))
                                read_ini += 1
                            Case "wwwroot"
                                WebRootPath = path_s2z(sb(1))
                                log1write("wwwroot=" & WebRootPath)
                                read_ini += 1
                            Case "wwwport"
                                WebPort = CInt(Val(sb(1)))
                                log1write("wwwport=" & WebPort)
                                read_ini += 1
                            Case "close2min"
                                close2min = CInt(Val(sb(1)))
                                log1write("close2min=" & close2min)
                                read_ini += 1
                            Case "fast_get_count"
                                fast_get_count = CInt(Val(sb(1)))
                                log1write("fast_get_count=" & fast_get_count)
                                read_ini += 1
                            Case "ping_ip"
                                ping_ip = Trim(sb(1))
                                log1write("ping_ip=" & ping_ip)
                                read_ini += 1
                            Case "chart_url"
                                chart_url = Trim(sb(1))
                                log1write("chart_url=" & chart_url)
                                read_ini += 1
                        End Select
                    End If
                Next
            End If
        End If
    End Function

    Private Sub TextBoxTVRVLauncherPath_TextChanged(sender As Object, e As EventArgs) Handles TextBoxTVRVLauncherPath.TextChanged
        TVRVLauncher_path = TextBoxTVRVLauncherPath.Text.ToString
    End Sub
    Private Sub ButtonTVRVLauncherPath_Click(sender As Object, e As EventArgs) Handles ButtonTVRVLauncherPath.Click
        Dim ss As Object
        Dim s2 As String

        ss = F_get_filename(path_s2z(TextBoxTVRVLauncherPath.Text.ToString))
        Try
            s2 = CType(ss, String)
            If s2.Length > 0 Then
                TextBoxTVRVLauncherPath.Text = s2
            End If
        Catch ex As Exception
            'ignore
        End Try

    End Sub

    ''' <summary>
    ''' Opens the dialog in the folder part of the current path (text before the last backslash),
    ''' offering only .exe files, and returns the chosen file or Nothing on cancel.
    ''' </summary>
    Private Function F_get_filename(s As String) As Object
        Dim str_path As Object = Nothing

        If s.LastIndexOf("\") > 0 Then
            s = s.Substring(0, s.LastIndexOf("\"))
        End If

        OpenFileDialog1.Title = "コメントファイルを開く"
        OpenFileDialog1.InitialDirectory = s
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter =
            "実行ファイル (*.exe)|*.exe"
        OpenFileDialog1.FilterIndex = 1
        OpenFileDialog1.AddExtension = True
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.CheckPathExists = True
        OpenFileDialog1.ShowReadOnly = False
        OpenFileDialog1.ReadOnlyChecked = False
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.ShowHelp = False

        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            str_path = OpenFileDialog1.FileName
        Else

        End If
        F_get_filename = str_path

    End Function

    Private Sub TextBoxfirstWEBtimer_TextChanged(sender As Object, e As EventArgs) Handles TextBoxfirstWEBtimer.TextChanged
        ' Val turns non-numeric text into 0, which Form1_Shown treats as starting collection
        ' without delay.
        firstWEBtimer = CInt(Val(TextBoxfirstWEBtimer.Text.ToString))
    End Sub
    Private Sub ButtonUpMax_Click(sender As Object, e As EventArgs) Handles ButtonUpMax.Click
        If start_ok = 1 Then
            ' -1 moves up and 1 moves down; the buttons do nothing before Load has finished.
            grid_move_max(-1)
        End If
    End Sub

    Private Sub ButtonUp_Click(sender As Object, e As EventArgs) Handles ButtonUp.Click
        If start_ok = 1 Then
            grid_move_one(-1)
        End If
    End Sub

    Private Sub ButtonDown_Click(sender As Object, e As EventArgs) Handles ButtonDown.Click
        If start_ok = 1 Then
            grid_move_one(1)
        End If
    End Sub
    Private Sub ButtonDownMax_Click(sender As Object, e As EventArgs) Handles ButtonDownMax.Click
        If start_ok = 1 Then
            grid_move_max(1)
        End If
    End Sub
    ''' <summary>
    ''' Pairs a selected station's urlstr with its line index in station_sort.txt; CompareTo orders
    ''' by that index so Array.Sort lists the selection from top to bottom.
    ''' </summary>
    Private Structure cellsortstructure
        Implements IComparable

        Public row_index As Integer
        Public urlstr As String

        'IComparable.CompareToの実装を行う
        'objには比較対象のcellsortstructureが入る
        Public Function CompareTo(ByVal obj As Object) As Integer _
            Implements IComparable.CompareTo

            'row_indexを比較して、返す
            Return Me.row_index.CompareTo(CType(obj, cellsortstructure).row_index)
        End Function
    End Structure


    ''' <summary>
    ''' Moves the selected stations one line up or down in station_sort.txt by swapping lines, then
    ''' asks Timer1_Tick to redraw and reselect. Swaps run from the end moving first, so a
    ''' contiguous block moves together. Example: lines a,b,c,d with b and c selected, moving up,
    ''' swap b with a and then c with a, giving b,c,a,d. A block already at the edge stops at the
    ''' first station that cannot move.
    ''' </summary>
    Private Sub grid_move_one(plusminus As Integer)
        Dim cs() As cellsortstructure
        Dim ii, csindex, selected_col_index As Integer

        Try
            cs = Nothing
            ii = 0
            selected_col_index = 0
            For Each c As DataGridViewCell In DataGridViewPages.SelectedCells
                ReDim Preserve cs(ii)
                cs(ii).urlstr = DataGridViewPages.Rows(c.RowIndex).Cells("g_urlstr").Value
                selected_col_index = c.ColumnIndex
                ii += 1
            Next
            If ii > 0 And ii < DataGridViewPages.Rows.Count - 1 Then
                Dim hosatutv() As String = file2line("station_sort.txt", "UTF-8")
                For csindex = 0 To hosatutv.Length - 1
                    For ii = 0 To cs.Length - 1
                        If hosatutv(csindex) = cs(ii).urlstr Then
                            cs(ii).row_index = csindex
                            Exit For
                        End If
                    Next
                Next
                ' Sorting by file index decides the swap order: top-first for up, bottom-first for
                ' down.
                Array.Sort(cs)
                If plusminus < 0 Then
                    For ii = 0 To cs.Length - 1
                        If cs(ii).row_index <= 0 Then
                            Exit For
                        End If
                        Dim st As String
                        st = hosatutv(cs(ii).row_index - 1)
                        hosatutv(cs(ii).row_index - 1) = hosatutv(cs(ii).row_index)
                        hosatutv(cs(ii).row_index) = st
                    Next
                Else
                    For ii = cs.Length - 1 To 0 Step -1
                        If cs(ii).row_index >= hosatutv.Length - 1 Then
                            Exit For
                        Else

                            Dim st As String
                            st = hosatutv(cs(ii).row_index + 1)
                            hosatutv(cs(ii).row_index + 1) = hosatutv(cs(ii).row_index)
                            hosatutv(cs(ii).row_index) = st
                        End If
                    Next
                End If

                If Not hosatutv Is Nothing Then
                    hosatutv = grid_move_check_line_double(hosatutv)
                End If
                ' The new order is saved first; the redraw then reads it back through
                ' array_sort_TV_station_search_by_station_sort_txt.
                line2file("station_sort.txt", hosatutv, "UTF-8")


                refresh_TV_station_search = 1
                update_do_selected_rows = ""
                Dim comma As String = ""
                For ii = 0 To cs.Length - 1
                    update_do_selected_rows &= comma & cs(ii).urlstr & ":" & selected_col_index.ToString
                    comma = ","
                Next
            End If
        Catch ex As Exception
            log1write("並び替え中にエラーが発生しました。" & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Moves the selected stations to the top (-1) or bottom (1) of station_sort.txt, keeping their
    ''' relative file order. Example: a,b,c,d with c selected gives c,a,b,d for top and a,b,d,c for
    ''' bottom. It then scrolls the grid to that end and records the selection for Timer1_Tick to
    ''' restore.
    ''' </summary>
    Private Sub grid_move_max(plusminus As Integer)
        Dim cs() As cellsortstructure
        Dim ii, csindex, selected_col_index As Integer
        Dim jj As Integer

        Try
            cs = Nothing
            ii = 0
            csindex = 0
            selected_col_index = 0
            For Each c As DataGridViewCell In DataGridViewPages.SelectedCells
                ReDim Preserve cs(ii)
                cs(ii).urlstr = DataGridViewPages.Rows(c.RowIndex).Cells("g_urlstr").Value
                selected_col_index = c.ColumnIndex
                ii += 1
            Next
            If ii > 0 Then
                Array.Sort(cs)
                Dim hosatutv() As String = Split(file2str("station_sort.txt", "UTF-8"), vbCrLf)
                Dim line_txt As String = ""
                Dim sort_txt As String = ""
                For jj = 0 To hosatutv.Length - 1
                    For ii = 0 To cs.Length - 1
                        If hosatutv(jj) = cs(ii).urlstr Then
                            line_txt &= cs(ii).urlstr & vbCrLf
                            ' Blanking the taken line keeps it out of the remaining list built
                            ' next.
                            hosatutv(jj) = ""
                            Exit For
                        End If
                    Next

                Next
                For jj = 0 To hosatutv.Length - 1
                    If Not Trim(hosatutv(jj)).Length = 0 Then
                        sort_txt &= Trim(hosatutv(jj)) & vbCrLf
                    End If
                Next
                If plusminus > 0 Then
                    line_txt = sort_txt & line_txt
                Else
                    line_txt = line_txt & sort_txt
                End If
                hosatutv = Split(line_txt, vbCrLf)
                hosatutv = grid_move_check_line_double(hosatutv)
                line_txt = String.Join(vbCrLf, hosatutv)
                Call str2file("station_sort.txt", line_txt, "UTF-8", 1)

                refresh_TV_station_search = 1

                If plusminus < 0 Then
                    DataGridViewPages.FirstDisplayedScrollingRowIndex = 0
                Else
                    DataGridViewPages.FirstDisplayedScrollingRowIndex = DataGridViewPages.Rows.Count - 1
                End If

                update_do_selected_rows = ""
                Dim comma As String = ""
                For ii = 0 To cs.Length - 1
                    update_do_selected_rows &= comma & cs(ii).urlstr & ":" & selected_col_index.ToString
                    comma = ","
                Next
            End If
        Catch ex As Exception
            log1write("並び替えMAX中にエラーが発生しました。" & ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Copies every non-empty line in order, dropping blanks such as the one left by a trailing
    ''' CRLF; returns Nothing when the input is Nothing or has no non-empty line.
    ''' </summary>
    Private Function grid_move_check_line_double(line() As String) As String()
        Dim line2() As String = Nothing
        Dim double_hosatu As String = ":"
        Dim double_hosatu_count As Integer = 0

        If Not line Is Nothing Then
            For ii As Integer = 0 To line.Length - 1
                If line(ii).Length > 0 Then
                    If Not double_hosatu.IndexOf(":" & line(ii) & ":") >= 0 Then
                        ReDim Preserve line2(double_hosatu_count)
                        line2(double_hosatu_count) = line(ii)
                        double_hosatu_count += 1
                    End If
                End If
            Next
        End If

        Return line2

    End Function

    Private Sub ComboBoxExeTVRVLaucnher_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxExeTVRVLaucnher.SelectedIndexChanged
        ' Stores the combo index as exeTVRVLauncher for the launcher-related code to read.
        exeTVRVLauncher = ComboBoxExeTVRVLaucnher.SelectedIndex
    End Sub

    Private Sub ButtonClipCopy_Click(sender As Object, e As EventArgs) Handles ButtonClipCopy.Click
        Try
            ' SetText can throw when the clipboard is busy or LogText is empty; the failure is
            ' only logged.
            Clipboard.SetText(LogText)
            log1write("ログをクリップボードへコピーしました。")
        Catch ex As Exception
            log1write("ログのクリップボードへのコピーに失敗しました。" & ex.Message)
        End Try
    End Sub
End Class
