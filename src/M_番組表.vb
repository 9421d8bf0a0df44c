''' <summary>
''' Collects TV programme listings by scraping chart pages under chart_url, either for every station
''' in TV_station_search or from a short-lived page cache, and stores the parsed programmes per
''' station in TV_station. get_TV_program_multi starts get_TV_program on a new thread.
''' get_TV_program optionally waits for a ping reply, then adds search stations from the area codes
''' and from the BS, CS110 and premium list pages, which are refetched at most once a day. It then
''' walks the stations, reusing recent data or fetching each page and handing it to
''' get_DBSCS_program. get_DBSCS_program merges newly parsed programmes with the still-relevant old
''' ones and derives each duration from the next start time. The state flags get_program_doing and
''' fast_get, the page cache and the station arrays are module-level and shared by these routines,
''' and set_next_interval schedules the next run.
''' </summary>
Module M_番組表
    Public TV_station() As TV_stationStructure
    Public html_cache() As html_cache_structure
    ''' <summary>
    ''' Comma-separated area codes. Only parts that are numeric after trimming become search
    ''' stations, each as "&lt;code&gt;.action?group=10".
    ''' </summary>
    Public chiiki_code_str As String = ""
    ''' <summary>
    ''' These enable flags are compared with 1, so any other value disables that source.
    ''' </summary>
    Public DigitalOnAir As Integer = 1
    Public BsEnabled As Integer = 1
    Public Cs110Enabled As Integer = 1
    Public CsPremiumEnabled As Integer = 0
    ''' <summary>
    ''' Run state: 0 idle, 1 collecting, -1 stop requested (set when a run exceeds 2400 s), -2
    ''' stopped. Runs that end at -1 or -2 do not update last_update_utime.
    ''' </summary>
    Public get_program_doing As Integer = 0
    ''' <summary>
    ''' Counts every station visited, including those with onoff below 0. 0 or a negative value
    ''' disables the limit.
    ''' </summary>
    Public page_count_limit As Integer = 400
    ''' <summary>
    ''' Unix seconds of the last successful list fetch. A list is fetched again only once more than
    ''' 86400 s have passed.
    ''' </summary>
    Public last_get_BS As Integer = 0
    Public last_get_CS110 As Integer = 0
    Public last_get_CSP As Integer = 0

    ''' <summary>
    ''' Requires ch_list. The collection then runs on its own thread, so this call returns at once.
    ''' </summary>
    Sub get_TV_program_multi()
        If ch_list IsNot Nothing Then
            Dim t1 As New System.Threading.Thread(
                New System.Threading.ThreadStart(
                    AddressOf get_TV_program
                )
            )
            t1.Start()
        Else
            log1write("【エラー】Bondriverが存在するフォルダを指定してください")
        End If
    End Sub

    ''' <summary>
    ''' Runs one full collection pass guarded by get_program_doing. When a pass is already active,
    ''' it only logs and still reschedules through set_next_interval.
    ''' </summary>
    Sub get_TV_program()
        Dim d1 As Date = Now
        Dim utime_now As Integer = time2unix(Now)
        Dim start_utime As Integer = utime_now
        ' Local countdown of stations for fast mode. It is also read at the end to decide the
        ' launcher flag.
        Dim fast_get_cnt As Integer = fast_get_count
        Dim error_count = 0

        If get_program_doing = 0 Then
            get_program_doing = 1

            ' Up to 500 attempts, each followed by a 50 ms sleep, gives at least 25 s of waiting.
            ' When ping_ip is empty, the value stays at 500 and the timeout branch below is
            ' skipped.
            Dim ping_wait As Integer = 500
            If ping_ip.Length > 0 Then
                log1write("ping送信します")
                Do Until F_Send_Ping1(ping_ip) = 1 Or ping_wait <= 0
                    System.Threading.Thread.Sleep(50)
                    ping_wait -= 1
                Loop
            End If
            If ping_wait <= 0 Then
                log1write("【エラー】ping送信がタイムアウトしました。60秒後に再トライします")
                ' Leaves before set_next_interval runs, so the next attempt comes from the fixed
                ' 60 count.
                next_interval_count = 60
                get_program_doing = 0
                Exit Sub
            End If

            log1write("番組データ収集を開始しました")

            ' A search list that starts out empty is sorted once after the list pages have filled
            ' it.
            Dim newstation_only = 0
            If TV_station_search Is Nothing Then
                newstation_only = 1
            End If

            If DigitalOnAir = 1 And Trim(chiiki_code_str).Length > 0 Then
                Dim s1() As String = chiiki_code_str.Split(",")
                For j As Integer = 0 To s1.Length - 1
                    If IsNumeric(Trim(s1(j))) Then
                        ' The area page URL is relative to chart_url. Its leading number makes
                        ' Val(urlstr) positive, which later routes it through the cache and the
                        ' multi-station parser.
                        add_search_station(Trim(s1(j)) & ".action?group=10", "")
                    End If
                Next
            End If

            If skip_get_stations_list = 0 Then

                'ローカルBS局一覧を取得
                If BsEnabled = 1 And get_program_doing = 1 Then
                    ' Example: a list fetched at T is skipped until utime_now exceeds T + 86400,
                    ' so exactly one day later it is still skipped.
                    If utime_now - last_get_BS > 86400 Then
                        log1write("BS放送局一覧を読み込んでいます")

                        Dim h1 As String = get_html_by_webclient(chart_url & "23.action", "UTF-8", "")

                        ' BS links are probed as bs1, bs2 and so on in sequence. The first number
                        ' with no matching href ends the loop, so numbering gaps stop the scan.
                        Dim cnt As Integer = 1
                        Dim i1 As Integer = h1.IndexOf("href=""/chart/bs" & cnt.ToString & ".action")
                        Do Until i1 <= 0
                            ' Appends whatever follows ".action" up to the closing quote, such as
                            ' a query string, so the stored URL matches the link on the page.
                            Dim url1 As String = "bs" & cnt.ToString & ".action" & Instr_pickup(h1, "href=""/chart/bs" & cnt.ToString & ".action", """", 0, Integer.MaxValue)
                            add_search_station(url1, "")

                            cnt += 1
                            i1 = h1.IndexOf("href=""/chart/bs" & cnt.ToString & ".action")

                        Loop
                        ' Recorded even when no links were found, so an empty list page still
                        ' suppresses refetching for a day.
                        last_get_BS = utime_now
                        If fast_get = 1 Then
                            System.Threading.Thread.Sleep(50)
                        Else
                            System.Threading.Thread.Sleep(WEB_wait_msec)
                        End If
                    Else
                        log1write("BS一覧：前回取得時より１日経過していないので取得を見送りました")
                    End If
                End If

                'CS110一覧を取得
                If Cs110Enabled = 1 And get_program_doing = 1 Then
                    If utime_now - last_get_CS110 > 86400 Then  '前回取得時より１日経過している場合のみ
                        log1write("CS110放送局一覧を読み込んでいます")

                        Dim h1 As String = get_html_by_webclient(chart_url & "cs110/e2list.action", "UTF-8", "")

                        ' Each occurrence of the path is examined. Links whose segment before
                        ' ".action" is not numeric are skipped at the IsNumeric check.
                        Dim cnt As Integer = h1.IndexOf("/chart/cs110/")
                        Do Until cnt <= 0
                            Dim url1 As String = Instr_pickup(h1, "/chart/cs110/", ".action", cnt, Integer.MaxValue)
                            ' The display name is the text between the next ">" and "</" after the
                            ' link. It is cut at the first full-width opening parenthesis, but
                            ' only when that parenthesis is not the first character.
                            Dim s_name As String = Instr_pickup(h1, ">", "</", cnt, Integer.MaxValue).trim()
                            If s_name.IndexOf("（") > 0 Then
                                s_name = s_name.Substring(0, s_name.IndexOf("（", 1))
                            End If
                            If IsNumeric(url1) Then
                                add_search_station("cs110/" & url1 & ".action", s_name)
                            End If
                            ' Searching from cnt + 1 moves on to the next occurrence. The loop
                            ' ends when IndexOf returns -1.
                            cnt = h1.IndexOf("/chart/cs110/", cnt + 1)
                        Loop

                        last_get_CS110 = utime_now
                        If fast_get = 1 Then
                            System.Threading.Thread.Sleep(50)
                        Else
                            System.Threading.Thread.Sleep(WEB_wait_msec)
                        End If
                    Else
                        log1write("CS110一覧：前回取得時より１日経過していないので取得を見送りました")
                    End If
                End If

                'CSプレミアム(スカパー)を取得
                If CsPremiumEnabled = 1 And get_program_doing = 1 Then
                    If utime_now - last_get_CSP > 86400 Then  '前回取得時より１日経過している場合のみ
                        log1write("プレミアム放送局一覧を読み込んでいます")

                        Dim h1 As String = get_html_by_webclient(chart_url & "cs/skylist.action", "UTF-8", "")

                        Dim cnt As Integer = h1.IndexOf("/chart/cs/")
                        Do Until cnt <= 0
                            Dim url1 As String = Instr_pickup(h1, "/chart/cs/", ".action", cnt, Integer.MaxValue)
                            Dim s_name As String = Instr_pickup(h1, ">", "</", cnt, Integer.MaxValue).trim()
                            If s_name.IndexOf("（") > 0 Then
                                s_name = s_name.Substring(0, s_name.IndexOf("（", 1))
                            End If
                            If IsNumeric(url1) Then
                                add_search_station("cs/" & url1 & ".action", s_name)
                            End If
                            cnt = h1.IndexOf("/chart/cs/", cnt + 1)
                        Loop

                        last_get_CSP = utime_now
                        If fast_get = 1 Then
                            System.Threading.Thread.Sleep(50)
                        Else
                            System.Threading.Thread.Sleep(WEB_wait_msec)
                        End If
                    Else
                        log1write("CSプレミアム一覧：前回取得時より１日経過していないので取得を見送りました")
                    End If
                End If
            Else
                log1write("BS/CS放送局一覧取得をスキップしました")
            End If
            ' Set whenever a search list exists, so that other code sees the list as changed after
            ' new stations were added.
            If TV_station_search IsNot Nothing Then

                If newstation_only = 1 Then
                    TV_station_search = array_sort_TV_station_search(TV_station_search)
                    log1write("放送局並び替えを行いました")
                End If

                refresh_TV_station_search = 1
            End If

            If get_program_doing = 1 Then
                If TV_station_search IsNot Nothing Then
                    log1write("各放送局の番組情報取得を開始します")

                    Dim cnt1 As Integer = 0
                    ' Each station either reuses data it already has or fetches its page.
                    ' Afterwards it sleeps, checks the run time and checks the page limit.
                    For j As Integer = 0 To TV_station_search.Length - 1
                        Dim program_cnt As Integer = 0
                        If TV_station_search(j).onoff >= 0 Then

                            Dim get_ok_flag = 0
                            If 1 = 1 Or utime_now - TV_station_search(j).last_read > 1800 Then

                                ' For stations with BroadcastType 4 or more and a known nidsid,
                                ' read_date is an hourly slot array. The current hour and the two
                                ' before it (hour 0 wraps to 23, 22) are checked, and a slot read
                                ' within 3 days (259200 s) counts as already fetched.
                                If get_ok_flag = 0 And TV_station_search(j).BroadcastType >= 4 And TV_station_search(j).nidsid <> "" Then
                                    Dim jj As Integer = Date.Now.Hour
                                    Dim nn As Integer
                                    For nn = 0 To 2
                                        Dim rday As Date = TV_station_search(j).read_date(jj)
                                        If time2unix(Now) - time2unix(rday) < 86400 * 3 Then
                                            get_ok_flag = 1
                                            log1write(TV_station_search(j).name & " " & rday.ToString("yyyy/MM/dd H:mm") & "に取得済のデータを使用します")
                                            Exit For
                                        Else
                                            jj -= 1
                                            If jj < 0 Then jj = 23
                                        End If
                                    Next
                                End If
                                ' In skip mode the stored programmes are scanned in start order.
                                ' If the programme airing now is followed by one starting exactly
                                ' at its end, the data is treated as covering now. error_count
                                ' then rises, which forces the 60 s retry at the end.
                                If get_ok_flag = 0 And skip_get_stations_list = 1 AndAlso (TV_station_search(j).BroadcastType >= 4 And TV_station_search(j).nidsid <> "") Then
                                    Dim nn As Integer = Array.IndexOf(TV_station, TV_station_search(j).nidsid)
                                    If nn >= 0 AndAlso TV_station(nn).program IsNot Nothing Then
                                        Dim utime_end As Integer = 0
                                        For i As Integer = 0 To TV_station(nn).program.Length - 1
                                            '同じ時間の番組リストがあれば取得済と判定
                                            Dim ptime As Integer = TV_station(nn).program(i).utime
                                            Dim utime_dt As Integer = ptime + TV_station(nn).program(i).duration * 60

                                            If ptime <= utime_now And utime_now < utime_dt Then
                                                utime_end = utime_dt
                                            End If
                                            ' Example: a programme from 1000 to 2800 airs at
                                            ' utime_now 1500, so utime_end is 2800. A programme
                                            ' starting at 2800 sets the flag, while a first start
                                            ' above 2800 ends the scan without it.
                                            If utime_end > 0 And ptime = utime_end Then
                                                get_ok_flag = 1
                                                error_count += 1
                                                Exit For
                                            ElseIf utime_end > 0 And ptime > utime_end Or utime_end = 0 And ptime > utime_now Then
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If

                                If get_ok_flag = 0 Then
                                    If fast_get = 1 Then
                                        log1write("高速取得：" & TV_station_search(j).name)
                                    End If

                                    log1write(TV_station_search(j).name & "のページを読み込んでいます")
                                    Dim h1 As String = "", url2 As String = chart_url & TV_station_search(j).urlstr, cache_hit As Integer = 0

                                    ' Only area pages (numeric start) and BS pages use the cache.
                                    ' CS pages are always downloaded.
                                    If Val(TV_station_search(j).urlstr) > 0 Or TV_station_search(j).urlstr.IndexOf("bs") = 0 Then
                                        h1 = get_cache(url2, TV_station_search(j).name)
                                    End If

                                    If h1.Length = 0 Then
                                        h1 = get_html_by_webclient(url2, "UTF-8", "").Replace("<wbr>", "")
                                    Else
                                        cache_hit = 1
                                        ' A cached page that lacks the unavailable notice needs no
                                        ' request, so the politeness sleep below is skipped for
                                        ' it.
                                        If h1.IndexOf("現在このページをご利用いただけません") < 0 Then get_ok_flag = 1
                                    End If

                                    ' The page is parsed when it lacks the unavailable notice, or
                                    ' when it is shorter than 5000 characters. Otherwise the
                                    ' failure is logged and last_read is set to -1.
                                    If h1.IndexOf("現在このページをご利用いただけません") < 0 Or h1.Length < 5000 Then

                                        If Val(TV_station_search(j).urlstr) > 0 Or TV_station_search(j).urlstr.IndexOf("bs") = 0 Then
                                            ' Only a download is stored, so a cached page keeps
                                            ' its first timestamp and expires after 3000 s. Cached
                                            ' copies already have <wbr> removed.
                                            If cache_hit = 0 Then set_cache(url2, h1)
                                            program_cnt = get_DBSCS_program(h1)
                                        ElseIf TV_station_search(j).urlstr.IndexOf("cs110/") = 0 Then
                                            ' CS pages carry one station each, so its id is taken
                                            ' from the URL and passed to the parser, which then
                                            ' splits the page by day columns.
                                            Dim url3 As String = Instr_pickup(TV_station_search(j).urlstr, "cs110/", ".action", 0, Integer.MaxValue)
                                            program_cnt = get_DBSCS_program(h1, url3)
                                        ElseIf TV_station_search(j).urlstr.IndexOf("cs/") = 0 Then
                                            Dim url3 As String = Instr_pickup(TV_station_search(j).urlstr, "cs/", ".action", 0, Integer.MaxValue)
                                            program_cnt = get_DBSCS_program(h1, url3)
                                        End If
                                        TV_station_search(j).last_check = utime_now

                                    Else
                                        log1write("【エラー】" & TV_station_search(j).name & "のページ読み込みに失敗しました")
                                        TV_station_search(j).last_read = -1
                                    End If

                                Else
                                    log1write("既存データ：" & TV_station_search(j).name)
                                    TV_station_search(j).last_check = utime_now
                                End If
                            Else
                                log1write(TV_station_search(j).name & "は30分以内に取得済です")
                                TV_station_search(j).last_check = utime_now
                                get_ok_flag = 1
                            End If
                            ' Fast mode sleeps only 50 ms after a real download and counts
                            ' stations down. At zero, fast_get becomes -1, which ends the 50 ms
                            ' sleeps for the rest of the pass.
                            If fast_get = 1 Then
                                If get_ok_flag = 0 Then System.Threading.Thread.Sleep(50)
                                fast_get_cnt -= 1
                                If fast_get_cnt <= 0 Then
                                    fast_get = -1
                                    log1write("通常取得に戻しました")
                                    If TVRVLauncherFirsttime = 1 And exeTVRVLauncher = 2 Then TVRVLauncherFirsttime = 2
                                End If
                            Else
                                If get_ok_flag = 0 Then System.Threading.Thread.Sleep(WEB_wait_msec)
                            End If

                        End If

                        ' Only a page that yielded programmes stamps last_read and the current
                        ' hour's read_date slot, which the 3-day reuse check above relies on.
                        If program_cnt > 0 Then
                            TV_station_search(j).last_read = time2unix(Now)
                            TV_station_search(j).read_date(Date.Now.Hour) = Date.Now
                            refresh_TV_station_search = 1
                        End If

                        ' Caps a pass at 2400 s (40 minutes) from its start. The request goes
                        ' through get_program_doing, so an outside change to a negative value
                        ' stops the loop the same way.
                        If time2unix(Now) - start_utime > 2400 Then
                            get_program_doing = -1
                        End If
                        If get_program_doing < 0 Then
                            log1write("番組情報取得を中止しました")
                            get_program_doing = -2
                            Exit For
                        End If

                        cnt1 += 1
                        ' Example: with a limit of 400, the loop stops after the 400th station,
                        ' whether or not that station was fetched.
                        If cnt1 >= page_count_limit And page_count_limit > 0 Then
                            log1write("番組情報取得上限に達したので収集を中断します")
                            Exit For
                        End If

                    Next
                Else
                    log1write("【エラー】収集すべき放送局がありません")
                End If
            Else
                log1write("番組収集を中断しました")
            End If
            ' d1 is the start time of the pass, so last_update_utime marks when collection began,
            ' not when it ended.
            If get_program_doing >= 0 Then last_update_utime = time2unix(d1)
            log1write("番組データ収集が終了しました")
            get_program_doing = 0
            ' Fast mode is one-shot: every pass, finished or aborted, returns fast_get to 0.
            fast_get = 0
            refresh_TV_station_search = 1
        Else
            log1write("【エラー】番組取得中のため実行できませんでした")
        End If

        ' A skip-mode pass that relied on existing programme lists schedules a full pass in 60
        ' counts. skip_get_stations_list is cleared next, so that pass also fetches the station
        ' lists.
        If skip_get_stations_list = 1 And error_count > 0 Then
            next_interval_count = 60
            log1write("再度60秒にきちんとデータ収集を行います")
        Else
            set_next_interval()
        End If

        skip_get_stations_list = 0

        ' Moves the launcher flag from 1 to 2 when exeTVRVLauncher is 1, or when it is 2 and the
        ' fast countdown had not run out.
        If TVRVLauncherFirsttime = 1 And (exeTVRVLauncher = 1 Or (exeTVRVLauncher = 2 And fast_get_cnt > 0)) Then TVRVLauncherFirsttime = 2
    End Sub

    ''' <summary>
    ''' Inserts or overwrites the entry whose url matches. The lookup passes the url string to
    ''' Array.IndexOf, which matches through html_cache_structure.Equals. The utime set here is the
    ''' start of the 3000 s lifetime.
    ''' </summary>
    Private Sub set_cache(url As String, html As String)
        Dim i1 As Integer = 0
        If html_cache IsNot Nothing Then
            i1 = Array.IndexOf(html_cache, url)
            If i1 < 0 Then
                i1 = html_cache.Length
                ReDim Preserve html_cache(i1)
            End If
        Else
            ' ReDim on a Nothing array creates a one-element array, so index 0 exists.
            ReDim Preserve html_cache(i1)
        End If
        html_cache(i1).url = url
        html_cache(i1).Html = html
        html_cache(i1).utime = time2unix(Now)
    End Sub

    ''' <summary>
    ''' Returns an empty string on a miss or on an entry older than 3000 s. The caller treats an
    ''' empty string as "download needed". Expired entries stay in the array until set_cache
    ''' overwrites them.
    ''' </summary>
    Private Function get_cache(url As String, name As String) As String
        Dim ret As String = ""
        Dim i1 As Integer = -1
        If html_cache IsNot Nothing Then
            i1 = Array.IndexOf(html_cache, url)
        End If
        If i1 >= 0 Then
            If time2unix(Now) - html_cache(i1).utime < 3000 Then
                ret = html_cache(i1).Html
                log1write(name & "のページはキャッシュから取得しました")
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Shifts the next interval away from the first and last seconds of a minute. Example: with the
    ''' second at 3 and start_date's second at 30, the interval is next_interval + 10 + 10. With the
    ''' second at 55, it is next_interval - 20.
    ''' </summary>
    Sub set_next_interval()
        Dim d1 As Date = Now
        If Second(d1) <= 5 Then
            next_interval_count = next_interval + Int(Second(start_date) / 3) + 10
        ElseIf Second(d1) >= 50 Then
            next_interval_count = next_interval - Int(Second(start_date) / 3) - 10
        Else
            next_interval_count = next_interval
        End If
    End Sub

    ''' <summary>
    ''' Sorts by the structure's own comparison and then stable-partitions: entries with
    ''' BroadcastType other than 4 first, type 4 after, each group in sorted order. Nothing in gives
    ''' Nothing out.
    ''' </summary>
    Private Function array_sort_TV_station_search(tvs1 As TV_station_searchStructure()) As TV_station_searchStructure()
        Dim tvs2 As TV_station_searchStructure() = Nothing
        Dim i1 As Integer = 0
        If tvs1 IsNot Nothing Then
            Array.Sort(Of TV_station_searchStructure)(tvs1)
            For j As Integer = 0 To tvs1.Length - 1
                If tvs1(j).BroadcastType <> 4 Then
                    ReDim Preserve tvs2(i1)
                    tvs2(i1) = tvs1(j)
                    i1 += 1
                End If
            Next
            For j As Integer = 0 To tvs1.Length - 1
                If tvs1(j).BroadcastType = 4 Then
                    ReDim Preserve tvs2(i1)
                    tvs2(i1) = tvs1(j)
                    i1 += 1
                End If
            Next
        End If
        Return tvs2
    End Function

    ''' <summary>
    ''' Parses one chart page into TV_station and returns the number of programmes stored. Without
    ''' CS_sid_top, the page is split into per-station blocks at "cell-station-top-" markers, and
    ''' each marker carries the nidsid. With CS_sid_top, the blocks are day columns of a single
    ''' station whose id is that argument.
    ''' </summary>
    Private Function get_DBSCS_program(ByRef html As String, Optional CS_sid_top As String = "") As Integer
        Dim get_program_cnt As Integer = 0
        Dim tv_station_name As String = "", nidsid As String = ""
        Dim dbscs_top As String = """cell-station-top-"

        If CS_sid_top.Length > 0 Then
            dbscs_top = """cell-date "
        End If

        ' A marker at index 0 is treated like "not found" by the loop condition.
        Dim i0 As Integer = html.IndexOf(dbscs_top)
        Do Until i0 <= 0
            Dim get_day_cnt As Integer = 0

            Dim i1 As Integer = html.IndexOf(dbscs_top, i0 + 1)
            ' The last block runs to one character before the end of the page.
            If i1 < 0 Then i1 = html.Length - 1
            Dim html1 As String = html.Substring(i0, i1 - i0)

            If CS_sid_top.Length > 0 Then
                nidsid = CS_sid_top
                ' In CS mode the station name comes from the page title up to "(Ch.", read from
                ' the whole page rather than the block.
                tv_station_name = Instr_pickup(html, """chartTitle"">", "(Ch.", 0, Integer.MaxValue).trim
            Else
                nidsid = Instr_pickup(html1, dbscs_top, """", 0, Integer.MaxValue)
                tv_station_name = Instr_pickup(html1, "title=""", """", 0, Integer.MaxValue)
            End If

            Dim program1() As TV_program4stationStructure = Nothing
            If nidsid.Length > 0 Then
                Dim i2 As Integer = -1
                If TV_station IsNot Nothing Then
                    i2 = Array.IndexOf(TV_station, nidsid)
                    If i2 < 0 Then
                        i2 = TV_station.Length
                        ' Station entries are found by nidsid through TV_stationStructure.Equals,
                        ' which also matches name or ServiceId. An unknown id appends a new
                        ' default entry.
                        ReDim Preserve TV_station(i2)
                    End If
                Else
                    i2 = 0
                    ReDim Preserve TV_station(0)
                End If
                TV_station(i2).name = tv_station_name
                TV_station(i2).nidsid = nidsid
                ' Example: nidsid 1234567 gives DbscsType Int(12.34567) = 12 and ServiceId
                ' "34567".
                Dim dbscs As Integer = Int(Val(nidsid) / 100000)
                Dim sid As Integer = Val(nidsid) Mod 100000
                TV_station(i2).ServiceId = sid.ToString
                TV_station(i2).DbscsType = dbscs


                If TV_station_search IsNot Nothing Then
                    Dim nn As Integer = Array.IndexOf(TV_station_search, nidsid)
                    If nn >= 0 Then


                        ' While the search entry still has a placeholder name from the list pages,
                        ' the scraped name replaces it. Otherwise the search entry's name wins and
                        ' is copied into TV_station and the log text.
                        If TV_station_search(nn).name.IndexOf("地域=") >= 0 Or
                            TV_station_search(nn).name.IndexOf("CS110") >= 0 Or
                            TV_station_search(nn).name.IndexOf("CSプレミアム") >= 0 Or
                            TV_station_search(nn).name.IndexOf("BSページ") >= 0 Or
                            TV_station_search(nn).name.IndexOf(".action") >= 0 Then
                            TV_station_search(nn).name = tv_station_name
                        Else
                            'ここでTV_stationの放送局名を入れないとわからないはず
                            TV_station(i2).name = TV_station_search(nn).name
                            tv_station_name = TV_station_search(nn).name
                        End If

                    End If
                End If

                ' Old programmes are kept only if they are airing now or start later. Newly parsed
                ' programmes are merged into this list by start time.
                If TV_station(i2).program IsNot Nothing Then
                    Dim utime_now As Integer = time2unix(Now)
                    Dim cnt1 As Integer = 0
                    For j As Integer = 0 To TV_station(i2).program.Length - 1
                        Dim ptime As Integer = TV_station(i2).program(j).utime
                        Dim utime_dt As Integer = ptime + TV_station(i2).program(j).duration * 60
                        If (ptime < utime_now And utime_now < utime_dt) Or ptime >= utime_now Then
                            ReDim Preserve program1(cnt1)
                            program1(cnt1) = TV_station(i2).program(j)
                            cnt1 += 1
                        End If
                    Next
                End If

                Dim i3 As Integer = html1.IndexOf("""cell-schedule", 0)
                Do Until i3 <= 0 Or i3 >= i1

                    Dim nst As Integer = html1.IndexOf("""cell-schedule", i3 + 1)
                    If nst < 0 Or nst > i1 Then nst = i1
                    ' The start time is the text after the next occurrence of nidsid, from the
                    ' cell start up to the next double quote, cut at the first "-" below. It must
                    ' then be 12 digits in yyyyMMddHHmm form.
                    Dim datestr1 As String = Instr_pickup(html1, nidsid, Chr(34), i3, Integer.MaxValue)

                    If datestr1.IndexOf("-") > 0 Then
                        datestr1 = datestr1.Substring(0, datestr1.IndexOf("-"))
                    End If

                    If datestr1.Length = 12 Then
                        Dim dtime As Date = CDate(datestr1.Substring(0, 4) & "/" & datestr1.Substring(4, 2) & "/" & datestr1.Substring(6, 2) & " " & datestr1.Substring(8, 2) & ":" & datestr1.Substring(10, 2))
                        Dim utime As Integer = time2unix(dtime)
                        Dim duration1 As Integer = -1
                        ' Provisional duration from the cell height. Example: 177 px gives Int(180
                        ' / 3) = 60 minutes. It is later replaced by the gap to the next start,
                        ' except for the last programme.
                        Dim duration1str As String = Instr_pickup(html1, "height: ", "px", i3, nst)
                        If IsNumeric(duration1str) Then
                            duration1 = Int((Val(duration1str) + 3) / 3)
                        End If
                        Dim program_title As String = Instr_pickup(html1, "schedule-title", "</", i3, nst)
                        If program_title.IndexOf(">") >= 0 Then
                            Try
                                program_title = program_title.Substring(program_title.IndexOf(">") + 1)
                            Catch ex As Exception
                            End Try
                        End If
                        program_title = System.Web.HttpUtility.HtmlDecode(program_title)
                        ' Entities are decoded before tags are stripped, so encoded markup such as
                        ' &lt;b&gt; is removed as well.
                        program_title = System.Text.RegularExpressions.Regex.Replace(program_title, "<(""[^""]*""|'[^']*'|[^'"">])*>", String.Empty)
                        Dim program_content As String = Instr_pickup(html1, "schedule-summary", "</", i3, nst)
                        If program_content.IndexOf(">") >= 0 Then
                            Try
                                program_content = program_content.Substring(program_content.IndexOf(">") + 1)
                            Catch ex As Exception
                            End Try
                        End If
                        program_content = System.Web.HttpUtility.HtmlDecode(program_content)
                        ' Line breaks become CRLF before other tags are stripped, so the summary
                        ' keeps its paragraph breaks.
                        program_content = System.Text.RegularExpressions.Regex.Replace(program_content, "<br.*?>", vbCrLf)
                        program_content = System.Text.RegularExpressions.Regex.Replace(program_content, "<(""[^""]*""|'[^']*'|[^'"">])*>", String.Empty)

                        Dim genre1 As String = "", genre2 As String = ""
                        ' Genres come from "cell-genre-" class names inside the cell. The second
                        ' is the next such class after the first. A non-numeric value is logged
                        ' and cleared.
                        Dim genre1_top As Integer = html1.IndexOf("cell-genre-", i3)
                        If genre1_top > 0 And genre1_top < nst Then
                            genre1 = Instr_pickup(html1, "cell-genre-", " ", genre1_top, nst)
                            If genre1.Length > 0 And IsNumeric(genre1) Then
                                genre2 = Instr_pickup(html1, "cell-genre-", " ", genre1_top + 1, nst)
                                If Not IsNumeric(genre2) Then
                                    log1write("【エラー】" & program_title & " genre2が不正です。genre2=" & genre2)
                                    genre2 = ""
                                End If
                            Else
                                log1write("【エラー】" & program_title & " genre1が不正です。genre1=" & genre1)
                                genre1 = ""
                            End If
                        End If
                        Dim utime_now As Integer = time2unix(Now)

                        ' Untitled cells are dropped, as are programmes that started more than
                        ' 36000 s (10 hours) ago.
                        If program_title.Length > 0 And utime >= utime_now - 36000 Then

                            Dim j1 As Integer = -1
                            If program1 IsNot Nothing Then
                                ' Matching on utime uses TV_program4stationStructure.Equals, so a
                                ' programme with the same start time overwrites the older entry
                                ' instead of being duplicated.
                                j1 = Array.IndexOf(program1, utime)
                            End If
                            If j1 < 0 Then
                                If program1 IsNot Nothing Then
                                    j1 = program1.Length
                                Else
                                    j1 = 0
                                End If

                                ReDim Preserve program1(j1)
                            End If


                            program1(j1).title = program_title
                            program1(j1).content = program_content
                            program1(j1).dtime = dtime
                            program1(j1).utime = utime
                            program1(j1).duration = duration1
                            program1(j1).genre1 = genre1
                            program1(j1).genre2 = genre2

                            get_day_cnt += 1
                            get_program_cnt += 1
                        End If
                    Else
                        log1write("【エラー】日付が不正です。datestr=" & datestr1)
                    End If

                    i3 = html1.IndexOf("""cell-schedule", i3 + 1)
                Loop
                If tv_station_name.Length = 0 Then
                    If CS_sid_top.Length > 0 Then
                        tv_station_name = "(" & CS_sid_top & ")"
                    Else
                        tv_station_name = "放送局不明"
                    End If
                End If
                ' get_day_cnt is reset per block, so this reports each station or day column. In
                ' CS mode, empty day columns are not logged.
                If get_day_cnt = 0 Then
                    If CS_sid_top.Length = 0 Then
                        log1write(tv_station_name & "の番組は見つかりませんでした")
                    End If
                Else
                    log1write(tv_station_name & " " & get_day_cnt.ToString & "件")
                End If
                ' Sorting by utime through CompareTo is required before the gap-based durations
                ' below.
                If program1 IsNot Nothing Then Array.Sort(Of TV_program4stationStructure)(program1)

                If program1 IsNot Nothing AndAlso program1.Length > 1 Then
                    For j As Integer = 1 To program1.Length - 1
                        ' Example: starts 1800 s apart give 30 minutes for the earlier programme.
                        ' A zero or negative gap keeps the earlier duration and is logged.
                        Dim duration1 As Integer = Int((program1(j).utime - program1(j - 1).utime) / 60)
                        If duration1 > 0 Then
                            program1(j - 1).duration = duration1
                        Else
                            log1write("【エラー】" & TV_station(i2).name & " " & program1(j - 1).title & " duration1=" & duration1)
                        End If
                    Next
                End If
                ' Replaces the station's whole list, so programmes that ended and were not carried
                ' over are dropped.
                TV_station(i2).program = program1

            Else
                log1write("【エラー】「" & nidsid & "」が見つかりませんでした")
            End If

            ' The next block starts at the next marker after i0. Each station found on the page is
            ' processed once per marker.
            i0 = html.IndexOf(dbscs_top, i0 + 1)
        Loop

        Return get_program_cnt
    End Function

#Region "PING関連"
    ''' <summary>
    ''' Returns 1 only for a successful reply. Exceptions are logged and yield 0. Dotted-quad input
    ''' and non-empty host names are both pinged, while an empty string returns 0 without sending.
    ''' </summary>
    Public Function F_Send_Ping1(ip As String) As Integer
        Dim ret As Integer = 0

        If check_ip(ip) = 1 Then
            Try
                Using ping As System.Net.NetworkInformation.Ping = New System.Net.NetworkInformation.Ping()
                    If ping.Send(ip).Status = System.Net.NetworkInformation.IPStatus.Success Then
                        ret = 1
                    End If
                End Using
            Catch ex As Exception
                log1write(ip & "へのPing送信中にエラーが発生しました。" & ex.Message)
            End Try
        Else
            If ip.Length > 0 Then
                Try
                    Using ping As System.Net.NetworkInformation.Ping = New System.Net.NetworkInformation.Ping()
                        If ping.Send(ip).Status = System.Net.NetworkInformation.IPStatus.Success Then
                            ret = 1
                        End If
                    End Using
                Catch ex As Exception
                    log1write(ip & "へのPing送信中にエラーが発生しました。" & ex.Message)
                End Try
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Only checks the form: four dot-separated parts that IsNumeric accepts, so values above 255
    ''' still pass. Returns 1 or 0.
    ''' </summary>
    Public Function check_ip(s As String) As Integer
        Dim ret As Integer = 0
        Dim err As Integer = 0

        Dim s1() As String = s.Split(".")
        If s1.Length = 4 Then
            For i = 0 To s1.Length - 1
                If Not IsNumeric(s1(i)) Then
                    err = 1
                    Exit For
                End If
            Next
        Else
            err = 1
        End If
        If err = 0 Then ret = 1
        Return ret
    End Function
#End Region

    Public Structure TV_stationStructure
        Public name As String
        Public DbscsType As Integer
        Public nidsid As String
        Public ServiceId As String
        Public program() As TV_program4stationStructure
        ''' <summary>
        ''' Lets Array.IndexOf look up a station by a string key, matching name, nidsid or
        ''' ServiceId. Any key that converts to an empty string never matches.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ret As Boolean
            Dim s As String = CStr(obj)
            If s = "" Then
                ret = False
            ElseIf name = s Or nidsid = s Or ServiceId = s Then
                ret = True
            Else
                ret = False
            End If
            Return ret
        End Function
    End Structure

    Public Structure html_cache_structure
        Public url As String
        Public Html As String
        Public utime As Integer
        ''' <summary>
        ''' Matches a cache entry by its url when Array.IndexOf is given a url string.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ret As Boolean
            Dim s As String = CStr(obj)
            If s = "" Then
                ret = False
            ElseIf url = s Then
                ret = True
            Else
                ret = False
            End If
            Return ret
        End Function
    End Structure

    Public Structure TV_program4stationStructure
        Implements IComparable
        Public dtime As DateTime
        Public utime As Integer
        Public duration As Integer
        Public title As String
        Public content As String
        Public genre1 As String
        Public genre2 As String
        ''' <summary>
        ''' The lookup key is a start time. CStr turns the Integer into text and CDbl turns it back
        ''' for comparison with utime.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim ret As Boolean
            Dim s As String = CStr(obj)
            If s = "" Then
                ret = False
            ElseIf utime = CDbl(s) Then
                ret = True
            Else
                ret = False
            End If
            Return ret
        End Function
        ''' <summary>
        ''' Orders programmes by start time, which Array.Sort in get_DBSCS_program uses.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Return utime.CompareTo(DirectCast(obj, TV_program4stationStructure).utime)
        End Function
    End Structure

End Module
