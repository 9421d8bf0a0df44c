Imports System.Net
Imports FakeTVRecorder

Public Class CollectTests
    ' 地域23に2局（1局は3番組）、BSページ1に1局、CS110に2局
    Private ReadOnly schedule As String() = {
        "23" & vbTab & "101024" & vbTab & "総合" & vbTab & "-30" & vbTab & "60" & vbTab & "1000,1008" & vbTab & "ニュース&天気" & vbTab & "今日の\n出来事",
        "23" & vbTab & "101024" & vbTab & "総合" & vbTab & "30" & vbTab & "45" & vbTab & "1003" & vbTab & "ドラマ" & vbTab & "第１回",
        "23" & vbTab & "101024" & vbTab & "総合" & vbTab & "75" & vbTab & "30" & vbTab & "1000" & vbTab & "ニュース" & vbTab & "最新",
        "23" & vbTab & "101032" & vbTab & "教育" & vbTab & "0" & vbTab & "30" & vbTab & "1005" & vbTab & "料理" & vbTab & "献立",
        "bs1" & vbTab & "200161" & vbTab & "BS局" & vbTab & "0" & vbTab & "60" & vbTab & "1002" & vbTab & "旅" & vbTab & "温泉",
        "cs110" & vbTab & "500161" & vbTab & "CS局A" & vbTab & "-15" & vbTab & "60" & vbTab & "1002" & vbTab & "買い物" & vbTab & "生",
        "cs110" & vbTab & "500055" & vbTab & "CS局B" & vbTab & "0" & vbTab & "120" & vbTab & "1002" & vbTab & "通販" & vbTab & "特集"}

    ' 前回の一覧取得でCS局Aを見つけ、グリッドでオンにした状態
    Private Sub PrepareRun()
        NewWorkDir()
        ResetState()
        chiiki_code_str = "23"
        ' Giving a list name registers the CS110 station as an earlier list read would; such pages
        ' start off (-1), so onoff is set to 1 here.
        add_search_station("cs110/500161.action", "CS局A")
        TV_station_search(0).onoff = 1
    End Sub

    Private Function Station(code As String) As TV_stationStructure
        ' Array.IndexOf is given a String while the array holds structures, so the lookup depends
        ' on the structure's Equals matching the six-digit code; the later absence checks rely on
        ' the same.
        Dim i As Integer = Array.IndexOf(TV_station, code)
        Assert.True(i >= 0, code & " がありません")
        Return TV_station(i)
    End Function

    Private Function Search(urlstr As String) As TV_station_searchStructure
        Dim i As Integer = Array.IndexOf(TV_station_search, urlstr)
        Assert.True(i >= 0, urlstr & " がありません")
        Return TV_station_search(i)
    End Function

    <Fact>
    Sub Collecting_reads_the_region_BS_and_the_enabled_CS110_station()
        PrepareRun()
        Dim site As HttpListener = StartSite(schedule)
        ' Taken before the run to match ChartSite's base of today plus the current hour.
        Dim hour As Date = Today.AddHours(Now.Hour)
        Try
            get_TV_program()
        Finally
            site.Stop()
        End Try

        ' The region page from chiiki_code_str and BS page 1 are expected on, types 1 and 2; CS局B,
        ' found by the CS110 list read, gets type 5 and its list name but stays off.
        Assert.Equal(1, Search("23.action?group=10").BroadcastType)
        Assert.Equal(1, Search("23.action?group=10").onoff)
        Assert.Equal(2, Search("bs1.action").BroadcastType)
        Assert.Equal(1, Search("bs1.action").onoff)
        Assert.Equal(5, Search("cs110/500055.action").BroadcastType)
        Assert.Equal(-1, Search("cs110/500055.action").onoff)
        Assert.Equal("CS局B", Search("cs110/500055.action").name)
        Assert.Equal(1, Search("cs110/500161.action").onoff)

        Dim t As TV_stationStructure = Station("101024")
        Assert.Equal("総合", t.name)
        Assert.Equal(1, t.DbscsType)
        Assert.Equal("1024", t.ServiceId)
        Assert.Equal(3, t.program.Length)
        ' The & reaches the title unescaped, and the \n in the summary comes back as CRLF.
        Assert.Equal("ニュース&天気", t.program(0).title)
        Assert.Equal("今日の" & vbCrLf & "出来事", t.program(0).content)
        Assert.Equal(hour.AddMinutes(-30), t.program(0).dtime)
        Assert.Equal(time2unix(hour.AddMinutes(-30)), t.program(0).utime)
        Assert.Equal(60, t.program(0).duration)
        Assert.Equal(45, t.program(1).duration)
        ' The genre field 1000,1008 splits into genre1 and genre2.
        Assert.Equal("1000", t.program(0).genre1)
        Assert.Equal("1008", t.program(0).genre2)
        Assert.Equal("料理", Station("101032").program(0).title)
        Assert.Equal(2, Station("200161").DbscsType)
        Assert.Equal("買い物", Station("500161").program(0).title)
        Assert.True(Array.IndexOf(TV_station, "500055") < 0, "オフの局を読みました")
        Assert.True(last_update_utime > 0)
    End Sub

    <Fact>
    Sub Abort_during_a_run_stops_before_the_remaining_stations()
        PrepareRun()
        fast_get = 0
        Dim site As HttpListener = StartSite(schedule)
        ' Collection runs on a worker thread while Pump keeps this thread's message loop going and
        ' watches the log.
        Dim t As New Threading.Thread(AddressOf get_TV_program)
        Try
            t.Start()
            Assert.True(Pump(Function() LogText.Contains("のページを読み込んでいます")))
            ' After the abort the flag must be back at 0, no BS station read, and
            ' last_update_utime still 0, so an aborted run records no update time.
            get_program_doing = -1  '中止ボタンと同じ
            Assert.True(t.Join(15000))
        Finally
            site.Stop()
        End Try
        Assert.Contains("番組情報取得を中止しました", LogText)
        Assert.True(Array.IndexOf(TV_station, "200161") < 0, "中止後の局を読みました")
        Assert.Equal(0, last_update_utime)
        Assert.Equal(0, get_program_doing)
    End Sub

    <Fact>
    Sub Add_search_station_classifies_each_kind_of_page()
        ResetState()
        ' Both entries share service 161; only the TSID separates them, and the CS110 page is
        ' expected to take its name from the 29024 entry, not the list name passed in.
        ch_list = {New ch_liststructure With {.ServiceId = 161, .tsid = 16401, .jigyousha = "BSの161"},
                   New ch_liststructure With {.ServiceId = 161, .tsid = 29024, .jigyousha = "CS110の161"}}
        add_search_station("13.action?group=10")
        add_search_station("bs2.action")
        add_search_station("cs110/500161.action", "一覧の名前")
        add_search_station("cs/400101.action", "P")
        add_search_station("zzz")
        ' Columns are urlstr, BroadcastType, onoff, name, nidsid: region and BS pages start on, CS
        ' pages start off with their six-digit code, and an unknown page gets type 0, its own text
        ' as name and a warning.
        Dim expect As Object(,) = {{"13.action?group=10", 1, 1, "地デジ　地域=13", Nothing},
                                   {"bs2.action", 2, 1, "BSページ 2", Nothing},
                                   {"cs110/500161.action", 5, -1, "CS110の161", "500161"},
                                   {"cs/400101.action", 4, -1, "P", "400101"},
                                   {"zzz", 0, -1, "zzz", Nothing}}
        For i As Integer = 0 To 4
            Assert.Equal(expect(i, 0), TV_station_search(i).urlstr)
            Assert.Equal(expect(i, 1), TV_station_search(i).BroadcastType)
            Assert.Equal(expect(i, 2), TV_station_search(i).onoff)
            Assert.Equal(expect(i, 3), TV_station_search(i).name)
            Assert.Equal(expect(i, 4), TV_station_search(i).nidsid)
        Next
        Assert.Contains("【警告】不明な放送局があります。urlstr=zzz", LogText)
        ' 同じページをもう一度追加しても増えず、オンオフは変わらない
        TV_station_search(2).onoff = 1
        add_search_station("cs110/500161.action", "別名")
        Assert.Equal(5, TV_station_search.Length)
        Assert.Equal(1, TV_station_search(2).onoff)
    End Sub

    <Fact>
    Sub An_unavailable_page_and_an_empty_page_read_no_programmes()
        NewWorkDir()
        ResetState()
        ' With both lists off, only the region page and the station added by hand are read.
        chiiki_code_str = "23" : BsEnabled = 0 : Cs110Enabled = 0
        Dim site As HttpListener = StartSite(schedule)
        add_search_station("cs110/500999.action", "ない局")  'スタンドインは 404 を返す
        TV_station_search(0).onoff = 1
        ' 地域ページは「ご利用いただけません」の長いページがキャッシュにある
        html_cache = {New html_cache_structure With {.url = chart_url & "23.action?group=10", .utime = time2unix(Now),
                      .Html = "現在このページをご利用いただけません" & New String("x"c, 5000)}}
        Try
            get_TV_program()
        Finally
            site.Stop()
        End Try
        Assert.Contains("【エラー】地デジ　地域=23のページ読み込みに失敗しました", LogText)
        Assert.Equal(-1, Search("23.action?group=10").last_read)
        ' ChartSite answers 404 for an unknown code, giving error [2] and last_read 0; with
        ' nothing read, TV_station stays Nothing.
        Assert.Contains("【エラー】HTML取得に失敗しました[2]", LogText)
        Assert.Equal(0, Search("cs110/500999.action").last_read)
        Assert.Null(TV_station)
    End Sub

    <Fact>
    Sub A_second_run_within_a_day_skips_the_lists_and_reuses_cached_pages()
        PrepareRun()
        Dim site As HttpListener = StartSite(schedule)
        Try
            get_TV_program()
            ' ChartSite rereads chart_site.tsv on every request, so any page fetched again would
            ' show the changed titles.
            Dim changed As String() = CType(schedule.Clone(), String())
            For i As Integer = 0 To changed.Length - 1
                changed(i) = changed(i).Replace("ドラマ", "変更後").Replace("買い物", "変更後").Replace("旅", "変更後")
            Next
            IO.File.WriteAllLines("chart_site.tsv", changed, Text.Encoding.UTF8)
            ' 2000 s keeps the region entry inside its lifetime, so the second run still takes it
            ' from the cache.
            html_cache(0).utime -= 2000  '地域ページは2000秒前に取得した
            LogText = ""
            get_TV_program()
        Finally
            site.Stop()
        End Try
        Assert.Contains("BS一覧：前回取得時より１日経過していないので取得を見送りました", LogText)
        Assert.Contains("CS110一覧：前回取得時より１日経過していないので取得を見送りました", LogText)
        Assert.Contains("地デジ　地域=23のページはキャッシュから取得しました", LogText)
        Assert.Contains("に取得済のデータを使用します", LogText)
        ' キャッシュから使ったページは取得時刻のまま（3000秒で期限切れ）
        Assert.True(time2unix(Now) - html_cache(0).utime >= 2000, "キャッシュの取得時刻が更新されました")
        ' Unchanged titles show nothing was fetched again: the region from the cache, BS and CS
        ' from data already held.
        Assert.Equal("ドラマ", Station("101024").program(1).title)
        Assert.Equal("旅", Station("200161").program(0).title)
        Assert.Equal("買い物", Station("500161").program(0).title)
    End Sub
End Class
