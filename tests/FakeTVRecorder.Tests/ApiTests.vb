Imports System.Web.Script.Serialization
Imports FakeTVRecorder

Public Class ApiTests
    ''' <summary>
    ''' Fixed once per test instance, so every programme start in Prepare and every bound in the
    ''' queries is an offset from the same second.
    ''' </summary>
    Private ReadOnly now_u As Integer = time2unix(Now)
    Private port As Integer
    Private server As WebRemocon

    ' 地デジ1局（終わった番組・放送中・1時間後・5時間後）、BSとCS110のサービスID 161 が1局ずつ
    Private Sub Prepare()
        ' Ask stops the server after a single request, so every query is preceded by its own
        ' Prepare, which resets state and starts a new server on a new port.
        ResetState()
        TV_station = {
            New TV_stationStructure With {.name = "総合", .nidsid = "101024", .ServiceId = "1024", .DbscsType = 1, .program = {
                P("終了", now_u - 7200, 60, "100001"), P("放送中", now_u - 1800, 60, "102005"), P("1時間後", now_u + 3600, 30, "108001"), P("5時間後", now_u + 18000, 30, "102001")}},
            New TV_stationStructure With {.name = "BS局", .nidsid = "200161", .ServiceId = "161", .DbscsType = 2, .program = {P("BS番組", now_u - 600, 60, "109001")}},
            New TV_stationStructure With {.name = "CS局", .nidsid = "500161", .ServiceId = "161", .DbscsType = 5, .program = {P("CS番組", now_u - 600, 60, "105001")}}}
        ch_list = {New ch_liststructure With {.ServiceId = 1024, .tsid = 32736, .NetworkId = 32736}}
        port = FreePort()
        server = New WebRemocon("", port)
        server.Web_Start()
    End Sub

    Private Function Bin(u As Integer) As String
        ' The queries compare start and end against Date.ToBinary values; rows return them in the
        ' same form as Longs.
        Return unix2time(u).ToBinary().ToString()
    End Function

    Private Function Ask(path As String) As String
        Try
            Return GetText("http://127.0.0.1:" & port & path)
        Finally
            server.requestStop()
        End Try
    End Function

    ' data1 の行
    Private Function Rows(sql As String) As Object()
        Dim json As String = Ask("/webapi/gettable?sql=" & Uri.EscapeDataString(sql))
        Dim d As Dictionary(Of String, Object) = New JavaScriptSerializer().DeserializeObject(json)
        ' An answer counts only with code 0 and an empty message; data1 holds one array per row.
        Assert.Equal(0, d("code"))
        Assert.Equal("", d("message"))
        Return d("data1")
    End Function

    Private Function Titles(rows As Object(), column As Integer) As String()
        Return Array.ConvertAll(rows, Function(r) CStr(r(column)))
    End Function

    <Fact>
    Sub Fsid_query_lists_one_channel_within_the_two_spans()
        Prepare()
        ' Packed as network × 2^32 + TSID × 2^16 + service: 32736×4294967296 + 32736×65536 + 1024
        ' = 140602194789376, matching ch_list in Prepare.
        Dim fsid As Long = 32736L * 65536 * 65536 + 32736L * 65536 + 1024
        ' On air now, or starting within three hours: 終了 ended an hour ago and 5時間後 starts past
        ' the bound, so two rows remain.
        Dim spans As String = " AND ((start < " & Bin(now_u) & " AND end >= " & Bin(now_u) & ") OR (start < " & Bin(now_u + 10800) & " AND start >= " & Bin(now_u) & "))"
        Dim r As Object() = Rows("SELECT * FROM event WHERE fsid = " & fsid & spans & " ORDER BY start")
        Assert.Equal({"放送中", "1時間後"}, Titles(r, 4))
        ' Eight columns: fsid, start, end (now−1800+3600 = now+1800), duration in seconds (60 min
        ' → 3600), title, content and two more values.
        Assert.Equal(New Object() {fsid, CLng(Bin(now_u - 1800)), CLng(Bin(now_u + 1800)), 3600, "放送中", "放送中の内容", 2, 1234567890}, r(0))
        Assert.Contains("1時間後", last_data_station)

        Prepare()
        Assert.Equal({"終了", "放送中", "1時間後", "5時間後"}, Titles(Rows("SELECT * FROM event WHERE fsid = " & fsid & " ORDER BY start"), 4))
        ' サービスID 161 は TSID で BS と CS110 を見分ける
        Prepare()
        ' 4×2^32 + 16401×2^16 + 161 = 18254725281; ch_list has no entry for service 161, so BS and
        ' CS are told apart by the packed network ID and TSID.
        Assert.Equal({"BS番組"}, Titles(Rows("SELECT * FROM event WHERE fsid = " & (4L * 65536 * 65536 + 16401L * 65536 + 161) & " ORDER BY start"), 4))
        Prepare()
        Assert.Equal({"CS番組"}, Titles(Rows("SELECT * FROM event WHERE fsid = " & (7L * 65536 * 65536 + 29024L * 65536 + 161) & " ORDER BY start"), 4))
    End Sub

    <Fact>
    Sub Genre_query_lists_what_is_on_or_starts_before_the_bound()
        Prepare()
        Dim r As Object() = Rows("SELECT * FROM event WHERE start < " & Bin(now_u + 10800) & " AND genre = 2 ORDER BY start")
        Assert.Equal({"放送中"}, Titles(r, 3))
        ' 地デジは TSID をネットワークの位置にも入れる
        Assert.Equal(32736L * 65536 * 65536 + 32736L * 65536 + 1024, r(0)(0))
        ' Genre rows have five columns with the title at index 3, not eight as in fsid rows.
        Assert.Equal(5, r(0).Length)

        Prepare()
        r = Rows("SELECT * FROM event WHERE start < " & Bin(now_u + 10800) & " AND genre = 2 OR genre >= 8 ORDER BY start")
        ' AND binds first, so the OR adds 1時間後 (108001) and BS番組 (109001) regardless of start;
        ' CS番組 (105001) stays out.
        Assert.Equal({"放送中", "1時間後", "BS番組"}, Titles(r, 3))
        Assert.Equal(4L * 65536 * 65536 + 16401L * 65536 + 161, r(2)(0))

        ' 出力しない放送局は6桁コードでもサービスIDでも指定できる
        Prepare()
        NGStation_str = "200161,1024"
        ' BS excluded by six-digit code and the terrestrial station by service ID leave no rows,
        ' so the error page is expected instead of JSON.
        Assert.Contains("リクエストに失敗しました", Ask("/webapi/gettable?sql=" & Uri.EscapeDataString("SELECT * FROM event WHERE start < " & Bin(now_u + 10800) & " AND genre = 2 OR genre >= 8 ORDER BY start")))
    End Sub

    <Fact>
    Sub Time_window_query_lists_the_two_spans_without_NG_stations()
        Prepare()
        NGStation_str = "500161"
        Dim r As Object() = Rows("SELECT * FROM event WHERE (start <= " & Bin(now_u) & " AND end > " & Bin(now_u) & ") OR (start <= " & Bin(now_u + 10800) & " AND start > " & Bin(now_u) & ") ORDER BY start")
        Assert.Equal({"放送中", "1時間後", "BS番組"}, Titles(r, 4))
        ' Seven columns: fsid 18254725281, start now−600, end now−600+3600 = now+3000, duration
        ' 3600, title, content, one more value.
        Assert.Equal(New Object() {18254725281L, CLng(Bin(now_u - 600)), CLng(Bin(now_u + 3000)), 3600, "BS番組", "BS番組の内容", 9}, r(2))
        Assert.Contains("BS番組", last_data_program)
    End Sub

    <Fact>
    Sub Other_requests_get_error_pages_and_titles_stay_valid_json()
        Prepare()
        Assert.Contains("不正なリクエストです", Ask("/webapi/other?sql=" & Uri.EscapeDataString("SELECT * FROM event WHERE fsid = 1 ORDER BY start")))
        Prepare()
        Assert.Contains("不正なリクエストです", Ask("/webapi/gettable?sql=" & Uri.EscapeDataString("SELECT * FROM channel")))

        ' 何も当たらない問い合わせはエラーページで、前回の答えは残る
        Prepare()
        last_data_station = "前回"
        Assert.Contains("リクエストに失敗しました", Ask("/webapi/gettable?sql=" & Uri.EscapeDataString("SELECT * FROM event WHERE fsid = 999 ORDER BY start")))
        ' An empty result must leave the previous stored answer untouched.
        Assert.Equal("前回", last_data_station)

        Prepare()
        ' Quote, slash, backslash and CRLF must survive JSON escaping; decoded, the CRLF is
        ' expected back as a lone LF.
        Dim title As String = "引用""符/スラッシュ\円" & vbCrLf & "改行"
        TV_station(0).program(1).title = title
        Dim r As Object() = Rows("SELECT * FROM event WHERE fsid = 1024 ORDER BY start")
        Assert.Equal(title.Replace(vbCrLf, vbLf), r(1)(4))
        ' The stored answer must begin with code before data1, so key order is fixed.
        Assert.StartsWith("{""code"":0,""data1"":[[", last_data_station)
    End Sub
End Class
