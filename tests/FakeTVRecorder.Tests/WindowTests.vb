Imports System.IO
Imports System.Reflection
Imports FakeTVRecorder

Public Class WindowTests
    ' 放送局を一覧に加え、タイマーがグリッドを作り直すまで待つ
    Private Sub FillGrid(f As Form1, ParamArray urlstrs As String())
        For Each u As String In urlstrs
            add_search_station(u)
        Next
        refresh_TV_station_search = 1
        Assert.True(Pump(Function() refresh_TV_station_search = 0 And f.DataGridViewPages.Rows.Count = TV_station_search.Length))
    End Sub

    Private Function GridOrder(f As Form1) As String()
        ' Row order read from the g_urlstr column, compared with station_sort.txt.
        Return f.DataGridViewPages.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("g_urlstr").Value)).ToArray()
    End Function

    Private Function RowOf(f As Form1, urlstr As String) As Integer
        Return Array.IndexOf(GridOrder(f), urlstr)
    End Function

    <Fact>
    Sub Settings_file_values_take_effect()
        NewWorkDir()
        Dim port As Integer = FreePort()
        ' Covers a ; comment line, trailing ; and # comments after values, and a key the program
        ' does not know.
        Dim f As Form1 = StartForm("; 設定" & vbCrLf & "page_count_limit=7" & vbCrLf & "wwwport=" & port & " ; ポート" & vbCrLf &
                                   "close2min=0" & vbCrLf & "fast_get_count=3 # 高速" & vbCrLf & "unknown_key=5" & vbCrLf)
        Assert.Equal(7, page_count_limit)
        Assert.Equal(3, fast_get_count)
        Assert.Contains("■初回起動時3ページまでは", LogText)
        Assert.Contains("不正なリクエストです", GetText("http://127.0.0.1:" & port & "/"))
        ' Four equals the known keys set above; the comment line and unknown_key are expected not
        ' to count.
        Assert.Equal(4, f.read_ini())
        ' close2min=0 なので閉じるとトレイに隠れずに終わる
        f.Close()
        Assert.True(Pump(Function() f.IsDisposed, 5000))
    End Sub

    <Fact>
    Sub Window_settings_come_back_after_a_restart()
        NewWorkDir()
        Dim ini As String = "wwwport=" & FreePort()
        Dim bon As String = MakeBonDriver()
        Dim f As Form1 = StartForm(ini)
        ' Setting the path is expected to rebuild ch_list from the folder, so it must exist.
        f.TextBoxBondriverPath.Text = bon
        f.TextBoxChiiki.Text = "23,27"
        f.CheckBoxD.Checked = False
        f.CheckBoxBS.Checked = False
        f.CheckBoxCS110.Checked = True
        f.CheckBoxCSP.Checked = True
        f.TextBoxNGStation.Text = "200161,1024"
        f.ComboBoxExeTVRVLaucnher.SelectedIndex = 2
        f.TextBoxTVRVLauncherPath.Text = "/opt/launcher/TVRVLauncher.exe"
        f.TextBoxfirstWEBtimer.Text = "-1"
        Quit(f)

        ' StartForm resets module state, so what this form shows can only come from settings saved
        ' when the first one quit.
        f = StartForm(ini)
        Try
            Assert.Equal(bon, f.TextBoxBondriverPath.Text)
            Assert.Equal("23,27", f.TextBoxChiiki.Text)
            Assert.False(f.CheckBoxD.Checked)
            Assert.False(f.CheckBoxBS.Checked)
            Assert.True(f.CheckBoxCS110.Checked)
            Assert.True(f.CheckBoxCSP.Checked)
            ' The BS checkbox must drive BsEnabled as well as be restored.
            Assert.Equal(0, BsEnabled)
            Assert.Equal("200161,1024", f.TextBoxNGStation.Text)
            Assert.Equal(2, f.ComboBoxExeTVRVLaucnher.SelectedIndex)
            Assert.Equal("/opt/launcher/TVRVLauncher.exe", f.TextBoxTVRVLauncherPath.Text)
            Assert.Equal("-1", f.TextBoxfirstWEBtimer.Text)
        Finally
            Quit(f)
        End Try
    End Sub

    <Fact>
    Sub BonDriver_folder_builds_the_channel_list()
        NewWorkDir()
        Dim bon As String = MakeBonDriver()
        Dim f As Form1 = StartForm("wwwport=" & FreePort())
        Try
            f.TextBoxBondriverPath.Text = bon
            ' Sorted by service ID: 161 from BonDriver_S, 1024 and 1032 from BonDriver_T; the
            ' header, the service ID 0 row and the short row are dropped.
            Dim rows As ch_liststructure() = ch_list.OrderBy(Function(c) c.ServiceId).ToArray()
            Assert.Equal({161, 1024, 1032}, rows.Select(Function(c) c.ServiceId).ToArray())
            Assert.Equal({"BS局", "総合", "教育"}, rows.Select(Function(c) c.jigyousha).ToArray())
            Assert.Equal(4, rows(0).NetworkId)
            Assert.Equal(16401, rows(0).tsid)
            ' network × 2^32 + TSID × 2^16 + service: 4×4294967296 + 16401×65536 + 161 =
            ' 17179869184 + 1074855936 + 161 = 18254725281, kept as a string.
            Assert.Equal("18254725281", rows(0).fsid)
            Assert.Equal(32737, rows(2).NetworkId)
            ' Each entry records the .dll whose .ch2 it came from.
            Assert.Equal("BonDriver_T.dll", rows(1).bondriver)

            f.TextBoxBondriverPath.Text = Path.Combine(bon, "ない")
            Assert.Contains("【エラー】フォルダ「" & Path.Combine(bon, "ない") & "」が見つかりません", LogText)
        Finally
            Quit(f)
        End Try
    End Sub

    <Fact>
    Sub Clicking_the_check_cell_switches_a_station_on_and_off()
        NewWorkDir()
        Dim f As Form1 = StartForm("wwwport=" & FreePort())
        Try
            ' Added before FillGrid so the grid is built with the CS station among the others.
            add_search_station("cs110/500161.action", "CS局")
            FillGrid(f, "23.action?group=10", "bs1.action")
            Dim row As Integer = RowOf(f, "cs110/500161.action")
            Dim click As MethodInfo = GetType(DataGridView).GetMethod("OnCellMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' Column 0 of the station's row, left button, one click; OnCellMouseClick is
            ' protected, so reflection fires CellMouseClick without a real mouse.
            Dim args As New DataGridViewCellMouseEventArgs(0, row, 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
            click.Invoke(f.DataGridViewPages, {args})
            ' Looking up by the six-digit code relies on the structure's Equals matching nidsid.
            Assert.Equal(1, TV_station_search(Array.IndexOf(TV_station_search, "500161")).onoff)
            Assert.Contains("CS局の番組情報を収集するよう設定しました", LogText)
            click.Invoke(f.DataGridViewPages, {args})
            Assert.Equal(-1, TV_station_search(Array.IndexOf(TV_station_search, "500161")).onoff)
            Assert.Contains("CS局の番組情報収集を解除しました", LogText)
        Finally
            Quit(f)
        End Try
    End Sub

    <Fact>
    Sub Reorder_buttons_move_the_selected_station()
        NewWorkDir()
        Dim f As Form1 = StartForm("wwwport=" & FreePort())
        Try
            FillGrid(f, "bs1.action", "bs2.action", "bs3.action", "bs4.action")
            ' Selects only column 2 of the row, presses the button, waits for the refresh to end,
            ' then checks the saved order, the grid order and that the selection followed the
            ' moved row.
            Dim press As Action(Of Button, String, String()) =
                Sub(b, urlstr, expected)
                    f.DataGridViewPages.ClearSelection()
                    f.DataGridViewPages.Rows(RowOf(f, urlstr)).Cells(2).Selected = True
                    b.PerformClick()
                    Assert.True(Pump(Function() refresh_TV_station_search = 0 And update_do_selected_rows = ""))
                    Assert.Equal(expected, File.ReadAllLines("station_sort.txt"))
                    Assert.Equal(expected, GridOrder(f))
                    Assert.Equal(Array.IndexOf(expected, urlstr), f.DataGridViewPages.SelectedCells(0).RowIndex)
                End Sub
            ' Up on bs3: 1,2,3,4 → 1,3,2,4; Down on bs1 then puts it below bs3: 3,1,2,4.
            press(f.ButtonUp, "bs3.action", {"bs1.action", "bs3.action", "bs2.action", "bs4.action"})
            press(f.ButtonDown, "bs1.action", {"bs3.action", "bs1.action", "bs2.action", "bs4.action"})
            ' bs3 is already first, so Up changes nothing.
            press(f.ButtonUp, "bs3.action", {"bs3.action", "bs1.action", "bs2.action", "bs4.action"})
            ' DownMax sends bs1 to the end: 3,2,4,1; UpMax then brings bs4 to the top: 4,3,2,1.
            press(f.ButtonDownMax, "bs1.action", {"bs3.action", "bs2.action", "bs4.action", "bs1.action"})
            press(f.ButtonUpMax, "bs4.action", {"bs4.action", "bs3.action", "bs2.action", "bs1.action"})
        Finally
            Quit(f)
        End Try
    End Sub

    <Fact>
    Sub Show_logs_one_stations_programmes()
        NewWorkDir()
        Dim f As Form1 = StartForm("wwwport=" & FreePort())
        Try
            FillGrid(f, "23.action?group=10")
            TV_station = {New TV_stationStructure With {.name = "総合", .nidsid = "101024", .ServiceId = "1024", .DbscsType = 1,
                          .program = {P("朝の番組", time2unix(Now), 30)}}}
            ' Service ID 1024 picks the station; 999999 matches none and logs an error; a blank
            ' box must log nothing at all.
            f.TextBoxSidStr.Text = "1024"
            f.Button1.PerformClick()
            Assert.Contains("name=総合", LogText)
            Assert.Contains("朝の番組", LogText)
            Assert.Contains("30分", LogText)
            f.TextBoxSidStr.Text = "999999"
            f.Button1.PerformClick()
            Assert.Contains("【エラー】放送局の番組データがありません", LogText)
            Dim before As String = LogText
            f.TextBoxSidStr.Text = " "
            f.Button1.PerformClick()
            Assert.Equal(before, LogText)
        Finally
            Quit(f)
        End Try
    End Sub

    <Fact>
    Sub Export_buttons_write_the_last_answers()
        NewWorkDir()
        Dim port As Integer = FreePort()
        Dim f As Form1 = StartForm("wwwport=" & port)
        Try
            ' TV_station is still Nothing, so Button2 must show a no-data dialog and write no
            ' file.
            Dim texts As List(Of String) = AnswerDialogs(Sub() f.Button2.PerformClick())
            Assert.Contains("データがありません", texts.Single())
            Assert.False(File.Exists("TVPrograms.json"))

            TV_station = {New TV_stationStructure With {.name = "総合", .nidsid = "101024", .ServiceId = "1024", .DbscsType = 1,
                          .program = {P("番組", time2unix(Now) - 60, 30)}}}
            ' The two GETs leave one program answer and one station answer stored, which Button2
            ' and Button4 then write out.
            Dim b As String = unix2time(time2unix(Now) + 3600).ToBinary().ToString()
            Dim url As String = "http://127.0.0.1:" & port & "/webapi/gettable?sql="
            Dim program As String = GetText(url & Uri.EscapeDataString("SELECT * FROM event WHERE start < " & b & " AND genre = 2 ORDER BY start")).Trim()
            Dim station As String = GetText(url & Uri.EscapeDataString("SELECT * FROM event WHERE fsid = 1024 ORDER BY start")).Trim()
            AnswerDialogs(Sub() f.Button2.PerformClick())
            AnswerDialogs(Sub() f.Button4.PerformClick())
            ' The exported files start with a U+FEFF byte order mark, stripped before comparing.
            Assert.Equal(program, File.ReadAllText("TVPrograms.json").TrimStart(ChrW(&HFEFF)))
            Assert.Equal(station, File.ReadAllText("TVPrograms_Staion.json").TrimStart(ChrW(&HFEFF)))
            Assert.Contains("プログラムフォルダにTVPrograms_Staion.jsonを書き出しました", LogText)
        Finally
            Quit(f)
        End Try
    End Sub

    <Fact>
    Sub Quit_saves_the_data_and_the_next_start_loads_it()
        NewWorkDir()
        Dim ini As String = "wwwport=" & FreePort()
        Dim f As Form1 = StartForm(ini)
        chiiki_code_str = "23"
        add_search_station("23.action?group=10")
        add_search_station("cs110/500161.action", "CS局")
        TV_station = {New TV_stationStructure With {.name = "総合", .nidsid = "101024", .ServiceId = "1024", .DbscsType = 1,
                      .program = {P("一行目" & vbCrLf & "二行目", time2unix(Now), 30)}}}
        ' A minute in the past, so the restored value can be compared exactly.
        last_update_utime = time2unix(Now) - 60
        Dim saved As Integer = last_update_utime
        Quit(f)
        ' Quit must write the three data files and a backup message to the log file, read back as
        ' shift_jis.
        Assert.True(File.Exists("file_TV_station_search.txt") And File.Exists("file_TV_station.txt") And File.Exists("file_data.txt"))
        Assert.Contains("データをバックアップが完了しました", File.ReadAllText("FakeTVRecorder.log", SJIS))

        f = StartForm(ini)  'ResetState で番組データは消えている
        Try
            Assert.Contains("前回データをロードしました", LogText)
            Assert.Equal(saved, last_update_utime)
            Assert.Equal("一行目" & vbCrLf & "二行目", TV_station(0).program(0).title)
            Assert.Equal("総合", TV_station(0).name)
            Assert.Equal(30, TV_station(0).program(0).duration)
            ' Both pages come back in order, and the CS station keeps its off state (-1).
            Assert.Equal({"23.action?group=10", "cs110/500161.action"}, TV_station_search.Select(Function(t) t.urlstr).ToArray())
            Assert.Equal(-1, TV_station_search(1).onoff)
        Finally
            Quit(f)
        End Try
    End Sub

    ' 画面に出ているか（X の表示で見る）
    Private Function OnScreen() As Boolean
        ' xdotool prints the IDs of visible windows named FakeTVRecorder; empty output means none
        ' is shown.
        Dim p As Process = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name FakeTVRecorder") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim found As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return found.Trim().Length > 0
    End Function

    <Fact>
    Sub Close_hides_to_the_tray_and_quit_closes()
        NewWorkDir()
        ' 最小化はウィンドウマネージャーが行うので、このテストの間だけ openbox を動かす
        Dim wm As Process = Process.Start(New ProcessStartInfo("openbox") With {.UseShellExecute = False})
        ' Three seconds for openbox to come up before the form is shown.
        Threading.Thread.Sleep(3000)
        Dim f As Form1 = StartForm("wwwport=" & FreePort() & vbCrLf & "close2min=1")
        Dim icon_disposed As Boolean = False
        ' Set when the tray icon is disposed; checked after the form has gone.
        AddHandler f.NotifyIcon1.Disposed, Sub() icon_disposed = True
        Try
            Assert.True(Pump(Function() OnScreen(), 5000), "表示されていません")
            f.Close()
            Assert.True(Pump(Function() Not OnScreen(), 5000), "隠れません")
            ' Hidden, not closed: the form still exists so the tray can show it again.
            Assert.False(f.IsDisposed)
            ' 隠した直後の表示はウィンドウマネージャーの最小化と競うので、終わるまで待ってからトレイアイコンのダブルクリック
            Pump(Function() False, 1500)
            ' The handler is private, so it is invoked by reflection with a two-click left-button
            ' event.
            GetType(Form1).GetMethod("NotifyIcon1_MouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).
                Invoke(f, {f.NotifyIcon1, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
            Assert.True(Pump(Function() OnScreen(), 5000), "トレイから表示されません")
        Finally
            Quit(f)  'トレイメニューの「終了」
            wm.Kill()
        End Try
        ' 残ったトレイアイコンは Mono ではプロセスの終わりに後始末され、そこで止まる
        Assert.True(icon_disposed, "トレイアイコンが残っています")
    End Sub

    <Fact>
    Sub Launcher_starts_after_a_collection()
        NewWorkDir()
        Dim bon As String = MakeBonDriver()
        Dim script As String = Path.Combine(Environment.CurrentDirectory, "launcher.sh")
        ' The script only creates the file launched, so its presence proves the program ran it.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch """ & Path.Combine(Environment.CurrentDirectory, "launched") & """" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        ' First a launcher path that does not exist, then the real script; each pass starts a
        ' fresh form and ChartSite.
        For Each launcher As String In {Path.Combine(Environment.CurrentDirectory, "ない.sh"), script}
            ' Window settings written by hand before start as key=value lines in shift_jis:
            ' BonDriver folder, region 23, BS and CS110 off, launcher option 1 and the launcher
            ' path.
            File.WriteAllLines("window_status.txt", {"TextBoxBondriverPath=" & bon, "TextBoxChiiki=23", "CheckBoxBS=False", "CheckBoxCS110=False",
                                                      "ComboBoxExeTVRVLaucnher=1", "TextBoxTVRVLauncherPath=" & launcher}, SJIS)
            Dim site As Net.HttpListener = StartSite("23" & vbTab & "101024" & vbTab & "総合" & vbTab & "0" & vbTab & "30" & vbTab & "1000" & vbTab & "番組" & vbTab & "概要")
            ' The ini repeats chart_url and ping_ip so the values read at startup point at this
            ' ChartSite; collection then has to start without any button.
            Dim f As Form1 = StartForm("wwwport=" & FreePort() & vbCrLf & "chart_url=" & chart_url & vbCrLf & "ping_ip=127.0.0.1")
            Try
                ' Waits up to 30 s for collection to end and TVRVLauncherFirsttime to drop from 1
                ' to 0.
                Assert.True(Pump(Function() LogText.Contains("番組データ収集が終了しました") And TVRVLauncherFirsttime = 0, 30000))
                If launcher = script Then
                    Assert.True(Pump(Function() File.Exists("launched"), 10000), "TVRVLauncher が起動されませんでした")
                Else
                    Assert.Contains("【エラー】TVRVLauncherが見つかりません", LogText)
                End If
            Finally
                Quit(f)
                site.Stop()
            End Try
        Next
    End Sub

    <Fact>
    Sub Copy_puts_the_log_on_the_clipboard()
        NewWorkDir()
        Dim f As Form1 = StartForm("wwwport=" & FreePort())
        Try
            Dim shown As String = LogText
            f.ButtonClipCopy.PerformClick()
            ' The clipboard must hold exactly the log text shown.
            Assert.Equal(shown, Clipboard.GetText())
        Finally
            Quit(f)
        End Try
    End Sub

    <Fact>
    Sub A_second_instance_in_the_same_folder_quits_at_once()
        Dim dir As String = NewWorkDir()
        Dim port As Integer = FreePort()
        ' Both processes use this folder and this ini, so both would take the same port.
        File.WriteAllText("FakeTVRecorder.ini", "wwwport=" & port & vbCrLf & "close2min=0")
        ' src の出力フォルダの FakeTVRecorder.exe（.exe.config のバインドリダイレクトが要る）
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory.Replace(Path.Combine("tests", "FakeTVRecorder.Tests"), "src"), "FakeTVRecorder.exe")
        Dim start As Func(Of Process) = Function() Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.WorkingDirectory = dir, .UseShellExecute = False})
        Dim first As Process = start()
        Dim second As Process = Nothing
        Try
            ' Waits up to 30 s until the first instance answers HTTP; a WebException means it is
            ' not listening yet.
            Assert.True(Pump(Function()
                                 Try
                                     Return GetText("http://127.0.0.1:" & port & "/").Contains("不正なリクエストです")
                                 Catch ex As Net.WebException
                                     Return False
                                 End Try
                             End Function, 30000))
            second = start()
            ' The second instance must exit on its own within 15 s while the first keeps running
            ' and serving.
            Assert.True(second.WaitForExit(15000), "二つ目が終了しません")
            Assert.False(first.HasExited)
            Assert.Contains("不正なリクエストです", GetText("http://127.0.0.1:" & port & "/"))
        Finally
            first.Kill()
            If second IsNot Nothing AndAlso Not second.HasExited Then second.Kill()
        End Try
    End Sub
End Class
