' Runs a small HTTP server that answers SQL-like table queries in the URL with JSON built from the
' in-memory program guide in TV_station. Web_Start opens an HttpListener for every host name on
' the configured port and arms OnRequested. Each callback re-arms the listener first, picks a
' Content-Type from the request path, and answers only paths containing /webapi/gettable whose
' decoded query contains "from event"; any other request gets an error page. make_reply_json reads
' the query with Instr_pickup, builds one of three listings and wraps the rows in a
' code/data1/message object. requestStop aborts the listener, which ends the callback chain.
Option Explicit On

Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Web

Public Class WebRemocon
    ''' <summary>
    ''' Set True when Web_Start begins and False by requestStop; nothing in this class reads it.
    ''' </summary>
    Public _isWebStart As Boolean = False
    Private _listener As HttpListener = Nothing
    ''' <summary>
    ''' Root folder joined to the request path to form the file name in OnRequested.
    ''' </summary>
    Private _wwwroot As String = ""
    ''' <summary>
    ''' Port for the listener prefix; 0 makes Web_Start refuse to start.
    ''' </summary>
    Private _wwwport As Integer = 0
    ''' <summary>
    ''' Used for every request whose extension has no entry in _MIME_TYPE; when non-empty it takes
    ''' precedence over the built-in extension table in OnRequested.
    ''' </summary>
    Public _MIME_TYPE_DEFAULT As String = ""
    ''' <summary>
    ''' Entries take the form "ext:mime" with the extension given without its dot, e.g.
    ''' "png:image/png"; get_mimetype skips entries that do not split into exactly two parts at ":".
    ''' </summary>
    Public _MIME_TYPE() As String
            ''' <summary>
            ''' 1 writes the JSON reply through a UTF-8 StreamWriter; any other value writes UTF-8
            ''' bytes directly and retries once after 50 ms if the write fails.
            ''' </summary>
            Public html_publish_method As Integer = 1

            ''' <summary>
            ''' Only stores the root and port; nothing listens until Web_Start is called.
            ''' </summary>
            Sub New(wwwroot As String, wwwport As Integer)
                _wwwroot = wwwroot
                _wwwport = wwwport

            End Sub
            ''' <summary>
            ''' Returns "" when the path has no dot, ends with a dot, or matches no entry, which
            ''' lets OnRequested fall back to the default and then to the built-in table.
            ''' </summary>
            Private Function get_mimetype(url As String) As String
                '拡張子に応じたMIMEを返す
                Dim mimetype As String = ""
                Dim lastpos As Integer = url.LastIndexOf(".")
                If lastpos >= 0 Then
                    ' The extension is everything after the last dot, even across slashes:
                    ' "/v1.2/list" yields "2/list", which normally matches nothing.
                    Dim ext As String = url.Substring(lastpos)
                    ' The first test always holds because ext is the rest of the string; the
                    ' length check rejects a path ending in a bare dot.
                    If url.Length - lastpos = ext.Length And ext.Length > 1 Then
                        ext = ext.Substring(1)
                        If Not _MIME_TYPE Is Nothing Then
                            For i As Integer = 0 To _MIME_TYPE.Length - 1
                                ' Split at every colon, so a MIME text containing a colon gives
                                ' more than two parts and the entry is ignored.
                                Dim t() As String = _MIME_TYPE(i).Split(":")
                                If Not t Is Nothing AndAlso t.Length = 2 Then
                                    ' Case-sensitive comparison: "PNG" does not match a "png"
                                    ' entry. The first matching entry wins.
                                    If ext = t(0) Then
                                        mimetype = t(1)
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                Return mimetype
            End Function
            ''' <summary>
            ''' Wraps title and body in a minimal UTF-8 HTML document. Both are inserted as given,
            ''' so body may carry markup. OnRequested uses it for the bad-request page and for an
            ''' empty JSON reply.
            ''' </summary>
            Public Function ERROR_PAGE(title As String, body As String, Optional ByVal a As Integer = 0) As String
                Dim html As String = ""
                html &= "<!doctype html>" & vbCrLf
                html &= "<html>" & vbCrLf
                html &= "<head>" & vbCrLf
                html &= "<title>" & title & "</title>" & vbCrLf
                html &= "<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"" />" & vbCrLf
                html &= "</head>" & vbCrLf
                html &= "<body>" & vbCrLf
                html &= body & vbCrLf
                html &= "<br><br>" & vbCrLf
                html &= "</body>" & vbCrLf
                html &= "</html>" & vbCrLf
                Return html
            End Function
            ''' <summary>
            ''' Clearing the flag and aborting the listener makes the pending BeginGetContext
            ''' complete, so the callback chain stops. If Web_Start never created the listener,
            ''' Abort raises a NullReferenceException that is only logged.
            ''' </summary>
            Public Sub requestStop()
                _isWebStart = False
                Try
                    _listener.Abort()
                Catch ex As Exception
                    log1write(ex.Message)
                End Try

            End Sub

            ''' <summary>
            ''' Call once after construction; a port of 0 shows a message and returns without
            ''' creating a listener.
            ''' </summary>
            Public Sub Web_Start()
                If _wwwport = 0 Then
                    log1write("【エラー】HTTPサーバーの起動に失敗しました。" & vbCrLf & "httpポートを指定してこのアプリを再起動してください")
                    MsgBox("【エラー】HTTPサーバーの起動に失敗しました。" & vbCrLf & "httpポートを指定してこのアプリを再起動してください")
                    Exit Sub
                End If
                Try
                    _isWebStart = True
                    ' The + wildcard accepts any host name on this port; registering it normally
                    ' needs administrator rights or a URL reservation, which is why the failure
                    ' message points to running web.bat as administrator.
                    Dim uri As String = "http://+:" & _wwwport & "/"
                    _listener = New HttpListener()
                    _listener.Prefixes.Add(uri)
                    _listener.Start()
                    ' Passes the listener as the async state, so OnRequested can re-arm itself
                    ' without reading the field.
                    _listener.BeginGetContext(New AsyncCallback(AddressOf OnRequested), _listener)
                Catch ex As Exception
                    log1write("【エラー】HTTPサーバの開始に失敗しました。web.batを管理者権限で実行してから再起動してください" & vbCrLf & ex.Message)
                    MsgBox("【エラー】HTTPサーバの開始に失敗しました。" & vbCrLf & "web.batを管理者権限で実行してから再起動してください" & vbCrLf & ex.Message)
                End Try
            End Sub

            ''' <summary>
            ''' Callback for each accepted connection. Because it re-arms before handling, requests
            ''' can overlap and share TV_station and the last_data fields written by
            ''' make_reply_json.
            ''' </summary>
            Public Sub OnRequested(ByVal result As IAsyncResult)
                Try
                    Dim listener As HttpListener = DirectCast(result.AsyncState, HttpListener)
                    '次のリクエストに備える 
                    listener.BeginGetContext(New AsyncCallback(AddressOf OnRequested), listener)
                    If (listener.IsListening = False) Then
                        log1write("listening finished.")
                        Exit Sub
                    End If
                    Dim cs As String = ""
                    ' Completes this accept; the context owns the request and the response that
                    ' must be closed at the end.
                    Dim context As HttpListenerContext = listener.EndGetContext(result)
                    Dim ext As String = System.IO.Path.GetExtension(context.Request.RawUrl)

                    Dim req As HttpListenerRequest = Nothing
                    Dim res As HttpListenerResponse = Nothing
                    Dim server_stream As StreamReader = Nothing
                    Dim client_stream As StreamWriter = Nothing
                    Dim unix As Integer = time2unix(Now)
                    Try
                        req = context.Request
                        res = context.Response

                        ' Every response allows any origin, so pages from other hosts can read the
                        ' JSON.
                        res.AppendHeader("Access-Control-Allow-Origin", "*")    'CROS回避策
                        ' Content-Type follows the request path, not the reply: /webapi/gettable
                        ' has no extension, so get_mimetype returns "" and the type becomes
                        ' _MIME_TYPE_DEFAULT if set, otherwise "text/html".
                        Dim mimetype As String = get_mimetype(req.Url.LocalPath)
                        Dim ext2 As String = System.IO.Path.GetExtension(req.Url.LocalPath).ToLower
                        If mimetype.Length <= 0 Then
                            If _MIME_TYPE_DEFAULT.Length > 0 Then
                                mimetype = _MIME_TYPE_DEFAULT
                            End If
                        End If
                        ' Built-in table, used only when neither a configured entry nor a default
                        ' applies; an unlisted extension becomes text/plain.
                        If mimetype.Length = 0 Then
                            Select Case ext2
                                Case "", ".html", ".htm"
                                    mimetype = "text/html"
                                Case ".js"
                                    mimetype = "text/javascript"
                                Case ".css"
                                    mimetype = "text/css"
                                Case ".m3u", ".m3u8"
                                    mimetype = "application/x-mpegURL"
                                Case ".json"
                                    mimetype = "application/json"
                                Case ".png"
                                    mimetype = "image/png"
                                Case ".jpg"
                                    mimetype = "image/jpg"
                                Case ".gif"
                                    mimetype = "image/gif"
                                Case ".ico"
                                    mimetype = "image/x-icon"
                                Case ".vtt"
                                    mimetype = "text/vtt"
                                Case Else
                                    mimetype = "text/plain"
                            End Select
                        End If
                        If mimetype.Length > 0 Then
                            res.ContentType = mimetype
                        End If
                        'リクエストUrlのファイル
                        Dim reqfilename As String
                        ' Maps the URL path into the root folder with Windows separators, e.g.
                        ' "/img/a.png" becomes root & "\img\a.png".
                        reqfilename = _wwwroot & req.Url.LocalPath.Replace("/", "\")
                        'ファイル名がスラッシュならindexを補填
                        Dim lastpos As Integer = reqfilename.LastIndexOf("\")
                        ' A path ending in a separator, such as "/", names a folder, so index.html
                        ' is appended.
                        If lastpos >= 0 And lastpos + 1 = reqfilename.Length Then
                            reqfilename &= "index.html"
                        End If
                        Dim extext As String = ""
                        If Not res.ContentType Is Nothing Then
                            If res.ContentType.Length > 0 Then
                                extext = "(" & res.ContentType & ")"
                            End If
                        End If
                        Dim url_path As String = req.Url.LocalPath
                        ' Decoding turns %xx escapes and + into plain text, so the SQL-like checks
                        ' below and in make_reply_json see the query as written.
                        Dim url_pare As String = System.Web.HttpUtility.UrlDecode(req.Url.Query)
                        log1write(url_path & url_pare & " へのリクエストがありました。")
                        Dim ext3 As String = System.IO.Path.GetExtension(reqfilename).ToLower
                        ' Both tests are case-insensitive substring searches. Every other request
                        ' gets the bad-request page, still with the default status 200.
                        If url_path.ToLower.IndexOf("/webapi/gettable") >= 0 And url_pare.ToLower.IndexOf("from event") >= 0 Then
                            Dim reply_str As String = make_reply_json(url_pare)
                            If reply_str.Length = 0 Then
                                ' An empty result means make_reply_json found nothing to list or
                                ' failed, so the client gets an HTML error page instead of JSON.
                                reply_str = ERROR_PAGE("request failed", "リクエストに失敗しました")
                            End If
                            If html_publish_method = 1 Then
                                Try
                                    ' Closing the writer also closes the response output stream,
                                    ' which is why each later close is wrapped in its own Try.
                                    Dim client_stream2 As New StreamWriter(res.OutputStream, Encoding.GetEncoding("UTF-8"))
                                    client_stream2.WriteLine(reply_str)
                                    client_stream2.Flush()
                                    client_stream2.Close()
                                Catch ex1 As Exception
                                    log1write("【エラー】HTML出力に失敗しました(StreamWriter)" & url_path & " " & ex1.Message)
                                End Try
                            Else
                                Dim buf As Byte() = Nothing
                                Select Case cs.ToLower
                                    Case ""
                                    Case "shift_jis", "sjis"
                                        reply_str = reply_str.Replace("charset=Shift_JIS", "charset=UTF-8")
                                    Case Else
                                End Select
                                ' The bytes are always UTF-8, whatever charset text the reply
                                ' contains.
                                buf = Encoding.UTF8.GetBytes(reply_str)
                                Try
                                    res.OutputStream.Write(buf, 0, buf.Length)
                                Catch ex1 As Exception
                                    log1write("【エラー】HTML出力に失敗しました。" & url_path & " " & ex1.Message)
                                    ' One retry after a 50 ms pause; a second failure is only
                                    ' logged and the response is closed as it stands.
                                    Thread.Sleep(50)
                                    Try
                                        res.OutputStream.Write(buf, 0, buf.Length)
                                        log1write("【リトライ】HTML再出力に成功しました")
                                    Catch ex2 As Exception
                                        log1write("【エラー】HTML再出力に失敗しました。" & ex2.Message)
                                    End Try
                                End Try
                            End If
                        Else
                            Dim buf As Byte()
                            buf = Encoding.UTF8.GetBytes(ERROR_PAGE("bad request", "不正なリクエストです"))
                            Try
                                res.OutputStream.Write(buf, 0, buf.Length)
                            Catch ex1 As Exception
                                log1write("【エラー】HTML出力に失敗しました[2]。" & ex1.Message)
                            End Try

                        End If
                        ' Each close is wrapped separately because the response may already be
                        ' closed by the StreamWriter or by a failed write.
                        Try : res.Close() : Catch ex As Exception : End Try
                        Try : context.Response.Close() : Catch ex As Exception : End Try
                    Catch ex As HttpListenerException
                        log1write(ex.Message)
                        log1write(ex.StackTrace)
                    Finally
                        ' Closes whatever is set again, so the connection is released even when
                        ' handling failed part way.
                        Try
                            If Not client_stream Is Nothing Then client_stream.Close()
                            If Not server_stream Is Nothing Then server_stream.Close()
                            If Not res Is Nothing Then res.Close()
                            If Not context Is Nothing Then context.Response.Close()
                        Catch ex As Exception
                        log1write(ex.ToString)
                    End Try
                End Try
            Catch ex As Exception
                    log1write(ex.ToString)
            End Try

            End Sub
    ''' <summary>
    ''' Returns the JSON reply for one SQL-like query, or "" when TV_station is Nothing, the text
    ''' lacks an upper-case SELECT, nothing matches, or a listing failed. The WHERE text decides the
    ''' branch: an fsid test lists one station, a genre test lists one genre from now on, and any
    ''' other condition lists programs in two time spans. Times are read and written as decimal
    ''' DateTime.ToBinary values and converted through time2unix and unix2time. A successful listing
    ''' is also stored in last_data_station or last_data_program.
    ''' </summary>
    Public Function make_reply_json(ByVal para_str As String) As String
        Dim works As String = ""
        If Not TV_station Is Nothing And para_str.IndexOf("SELECT") >= 0 Then
            ' Comma-separated station list. The genre and time listings skip any station whose
            ' nidsid or ServiceId appears in it, while the fsid listing ignores it.
            Dim sjs() As String = NGStation_str.Split(",")
            Dim where As String = Instr_pickup(para_str, "WHERE", "ORDER BY", 0, Integer.MaxValue)
            If where.IndexOf("fsid") >= 0 Then
                ' CLng throws on a non-numeric value; this branch has no Try, so the exception
                ' goes to the caller.
                Dim fsid As Long = CLng(Instr_pickup(para_str, "WHERE fsid = ", " ", 0, Integer.MaxValue))
                ' fsid packs onid·2^32 + tsid·2^16 + sid: 18254725281 gives tsid
                ' Int(18254725281/65536) Mod 65536 = 16401 and sid 18254725281 Mod 65536 = 161.
                Dim tsid As Long = Int(fsid / 65536) Mod 65536
                Dim sid As Long = fsid Mod 65536

                Dim str_start As String = Instr_pickup(para_str, " AND ((start < ", " AND ", 0, Integer.MaxValue)
                Dim str_end As String = Instr_pickup(para_str, " AND end >= ", ")", 0, Integer.MaxValue)
                Dim str_or As String = Instr_pickup(para_str, ") OR (start < ", " AND start", 0, Integer.MaxValue)
                Dim str_start2 As String = Instr_pickup(para_str, " AND start >= ", ")", 0, Integer.MaxValue)
                Dim fromflg As Integer = 0
                Dim t_start As Integer = 0
                Dim t_end As Integer = 0
                Dim t_start2 As Integer = 0
                Dim t_end2 As Integer = 0

                ' With the four bounds in the query, only programs in the two spans are listed;
                ' without them fromflg becomes 1 and every program of the matched station is listed.
                If str_start.Length > 0 And str_end.Length > 0 And str_or.Length > 0 And str_start2.Length > 0 Then
                    ' Each bound is a DateTime.ToBinary value sent as decimal text and converted
                    ' implicitly to Long, the same form the rows below output.
                    Dim real_start = DateTime.FromBinary(str_start)
                    Dim real_end = DateTime.FromBinary(str_end)
                    Dim real_start2 = DateTime.FromBinary(str_or)
                    Dim real_end2 = DateTime.FromBinary(str_start2)

                    t_start = time2unix(real_start)
                    t_end = time2unix(real_end)
                    t_start2 = time2unix(real_start2)
                    t_end2 = time2unix(real_end2)
                Else
                    fromflg = 1
                End If
                ' A bound that converts to 0 or less through time2unix leaves the listing empty.
                If fromflg = 1 Or (t_start > 0 And t_end > 0 And t_start2 > 0 And t_end2 > 0) Then
                    Dim kugiri As String = ""
                    For i As Integer = 0 To TV_station.Length - 1
                        Dim flg As Integer = 0
                        ' Service 161 appears under two transport streams, so its entry is chosen
                        ' by DbscsType: type 2 needs tsid 16401 and any other type needs 29024.
                        ' Every other service matches on sid alone.
                        If TV_station(i).ServiceId = sid Then
                            If TV_station(i).ServiceId = 161 Then
                                If TV_station(i).DbscsType = 2 Then
                                    If tsid = 16401L Then
                                        flg = 1
                                    End If
                                Else
                                    If tsid = 29024L Then
                                        flg = 1
                                    End If
                                End If
                            Else
                                flg = 1
                            End If
                        End If
                        If flg = 1 Then
                            If TV_station(i).program Is Nothing Then
                                ' Jumping past the loop ends the search, so a matched station
                                ' without programs gives an empty listing even if another entry
                                ' would match.
                                GoTo nextp
                            End If
                            For p As Integer = 0 To TV_station(i).program.Length - 1
                                Dim utime As Integer = TV_station(i).program(p).utime
                                Dim utime_ = unix2time(utime).ToBinary.ToString
                                ' Duration is stored in minutes: 30 becomes 1800 seconds, and the
                                ' end time is start + 1800.
                                Dim duration_sec As Integer = TV_station(i).program(p).duration * 60
                                Dim a_utime As Integer = utime + duration_sec
                                Dim a_utime_ = unix2time(a_utime).ToBinary.ToString
                                ' The major genre is the thousands of the genre code's last five
                                ' digits: "2005" and "102005" give 2. The same formula is used
                                ' in every branch, so genre numbers stay comparable.
                                Dim genre1 As Integer = Int((CInt(Val(TV_station(i).program(p).genre1)) Mod 100000) / 1000)
                                ' The first span takes programs that start before t_start and have
                                ' not ended by t_end; the second takes programs starting at or
                                ' after t_end2 and before t_start2.
                                If fromflg = 1 Or (utime < t_start And a_utime >= t_end) Or (utime < t_start2 And utime >= t_end2) Then
                                    ' Each row is [fsid, start, end, seconds, "title", "content",
                                    ' major genre, 1234567890]; kugiri puts commas between rows
                                    ' only.
                                    works &= kugiri & "["
                                    works &= CStr(fsid) & ","
                                    works &= utime_ & ","
                                    works &= a_utime_ & ","
                                    works &= duration_sec.ToString & ","
                                    works &= """" & json_escape(TV_station(i).program(p).title) & ""","
                                    works &= """" & json_escape(TV_station(i).program(p).content) & ""","
                                    works &= genre1.ToString & ","
                                    works &= "1234567890"
                                    works &= "]"
                                    kugiri = ","
                                End If
                            Next
                            ' Only the first matching station is listed.
                            GoTo nextp
                        End If
                    Next
nextp:
                End If
                If works.Length > 0 Then
                        ' Rows are wrapped as {"code":0,"data1":[...],"message":""}. With no rows
                        ' the function returns "", which OnRequested turns into an error page.
                        works = "{""code"":0,""data1"":[" & works
                        works &= "],""message"":""""}"
                        last_data_station = works
                    End If

            ElseIf where.IndexOf("genre") >= 0 Then
                '▲ジャンル指定の番組一覧
                Try
                    Dim unix_now As Integer = time2unix(Now)
                    ' The genre number is the text between "genre = " and " ORDER BY", e.g. "2"
                    ' gives genre 2.
                    Dim tmp As String = Instr_pickup(para_str, "genre = ", " ORDER BY", 0, Integer.MaxValue)       'genre=1001
                    Dim genre As Integer = -1
                    If IsNumeric(tmp) Then
                        genre = Val(tmp)
                    Else
                        ' A non-numeric condition containing ">= 8" after its first character
                        ' selects code 15, which matches major genres 2 and 8 and above; any other
                        ' text leaves -1.
                        If tmp.IndexOf(">= 8") > 0 Then
                            genre = 15
                        End If
                    End If
                    ' Upper bound for the start time; when it converts to 0 or less, nothing is
                    ' listed.
                    Dim str_end As String = Instr_pickup(para_str, "WHERE start < ", " AND ", 0, Integer.MaxValue)
                    Dim unix_end As Integer = time2unix(DateTime.FromBinary(str_end))
                    If unix_end > 0 Then
                        Dim kugiri As String = ""
                        For i As Integer = 0 To TV_station.Length - 1
                            If TV_station(i).program Is Nothing Then GoTo nextc
                            If Array.IndexOf(sjs, TV_station(i).nidsid) >= 0 Then GoTo nextc
                            If Array.IndexOf(sjs, TV_station(i).ServiceId) >= 0 Then GoTo nextc
                            For p As Integer = 0 To TV_station(i).program.Length - 1
                                Dim genre1 As Integer = Int((CInt(Val(TV_station(i).program(p).genre1)) Mod 100000) / 1000)
                                If (genre1 = genre) Or (genre = 15 And (genre1 = 2 Or genre1 >= 8)) Then
                                    Dim utime As Integer = TV_station(i).program(p).utime
                                    Dim utime_ = unix2time(utime).ToBinary.ToString
                                    Dim duration_sec As Integer = TV_station(i).program(p).duration * 60
                                    Dim a_utime As Integer = utime + duration_sec
                                    Dim a_utime_ = unix2time(a_utime).ToBinary.ToString
                                    Dim stationid As String = ""
                                    Dim nidsid As String = TV_station(i).nidsid
                                    ' nidsid holds a type digit above five service digits:
                                    ' "200161" gives dbs Int(2.00161) = 2 and cs 161.
                                    Dim dbs As Integer = Int(Val(nidsid) / 100000)
                                    Dim cs As Long = Val(nidsid) Mod 100000
                                    Dim ts As Long = 0
                                    Dim onid As Long = 1
                                    ' ts and onid default to 0 and 1 unless ch_list has a matching
                                    ' entry; service 161 overrides both.
                                    If Not ch_list Is Nothing Then
                                        Dim chlist_index As Integer = Array.IndexOf(ch_list, cs)
                                        If chlist_index >= 0 Then
                                            ts = ch_list(chlist_index).tsid
                                            onid = ch_list(chlist_index).NetworkId
                                        End If
                                    End If
                                    If cs = 161 Then    'NHK
                                        If dbs = 2 Then
                                            ts = 16401
                                            onid = 4
                                        Else
                                            ts = 29024
                                            onid = 7
                                        End If
                                    End If
                                    ' This uses the same packing that the fsid branch unpacks: dbs
                                    ' 2, ts 16401, onid 4 and ServiceId 161 give 4·2^32 +
                                    ' 16401·2^16 + 161 = 18254725281. For dbs 1, ts also fills the
                                    ' network part.
                                    If dbs = 1 Then
                                        stationid = (ts * 65536 * 65536 + ts * 65536 + CLng(TV_station(i).ServiceId)).ToString
                                    Else
                                        stationid = (onid * 65536 * 65536 + ts * 65536 + CLng(TV_station(i).ServiceId)).ToString
                                    End If
                                    ' Lists programs on air now (start before now, end after it)
                                    ' and those starting from now up to unix_end.
                                    If (utime < unix_now And unix_now < a_utime) Or (utime >= unix_now And utime < unix_end) Then
                                        ' Rows here are [station id, start, end, "title",
                                        ' 1234567890], without duration, content or genre.
                                        works &= kugiri & "["
                                        works &= stationid & ","
                                        works &= utime_ & ","
                                        works &= a_utime_ & ","
                                        works &= """" & json_escape(TV_station(i).program(p).title) & ""","
                                        works &= "1234567890"
                                        works &= "]"
                                        kugiri = ","
                                    End If

                                End If
                            Next
nextc:
                        Next
                    End If
                    If works.Length > 0 Then
                        works = "{""code"":0,""data1"":[" & works
                        works &= "],""message"":""""}"
                        last_data_program = works
                    End If
                Catch ex As Exception
                    ' Any failure discards partial rows, so the caller sends the error page.
                    works = ""
                    log1write("【エラー】ジャンル指定番組一覧データ作成中にエラーが発生しました。" & ex.Message)
                End Try
                ElseIf where.Length > 0 Then
                '放送時間指定の番組一覧
                Try
                    ' These markers use <= and > where the fsid branch uses < and >=. An empty or
                    ' non-numeric bound makes the conversion throw, and the Catch turns that into
                    ' an empty reply.
                    Dim str_start As String = Instr_pickup(para_str, "WHERE (start <= ", " AND end > ", 0, Integer.MaxValue)
                    Dim str_end As String = Instr_pickup(para_str, " AND end > ", ") OR (", 0, Integer.MaxValue)
                    Dim str_or As String = Instr_pickup(para_str, ") OR (start <= ", " AND start > ", 0, Integer.MaxValue)
                    Dim str_start2 As String = Instr_pickup(para_str, " AND start > ", ") ORDER BY", 0, Integer.MaxValue)

                    Dim real_start = DateTime.FromBinary(str_start)
                    Dim real_end = DateTime.FromBinary(str_end)
                    Dim real_start2 = DateTime.FromBinary(str_or)
                    Dim real_end2 = DateTime.FromBinary(str_start2)
                    Dim t_start As Integer = time2unix(real_start)
                    Dim t_end As Integer = time2unix(real_end)
                    Dim t_start2 As Integer = time2unix(real_start2)
                    Dim t_end2 As Integer = time2unix(real_end2)
                    If t_start > 0 And t_end > 0 And t_start2 > 0 And t_end2 > 0 Then
                        Dim kugiri As String = ""
                        For i As Integer = 0 To TV_station.Length - 1
                            If TV_station(i).program Is Nothing Then GoTo nextb
                            If Array.IndexOf(sjs, TV_station(i).nidsid) >= 0 Then GoTo nextb
                            If Array.IndexOf(sjs, TV_station(i).ServiceId) >= 0 Then GoTo nextb
                            For p As Integer = 0 To TV_station(i).program.Length - 1
                                Dim utime As Integer = TV_station(i).program(p).utime
                                Dim utime_ = unix2time(utime).ToBinary.ToString
                                Dim duration_sec As Integer = TV_station(i).program(p).duration * 60
                                Dim a_utime As Integer = utime + duration_sec
                                Dim a_utime_ = unix2time(a_utime).ToBinary.ToString
                                Dim stationid As String = ""
                                Dim nidsid As String = TV_station(i).nidsid
                                ' Same nidsid decoding and station-id packing as the genre
                                ' listing.
                                Dim dbs As Integer = Int(Val(nidsid) / 100000)
                                Dim cs As Long = Val(nidsid) Mod 100000
                                Dim genre1 As Integer = Int((CInt(Val(TV_station(i).program(p).genre1)) Mod 100000) / 1000)
                                Dim ts As Long = 0
                                Dim onid As Long = 1
                                If Not ch_list Is Nothing Then
                                    Dim chlist_index As Integer = Array.IndexOf(ch_list, cs)
                                    If chlist_index >= 0 Then
                                        ts = ch_list(chlist_index).tsid
                                        onid = ch_list(chlist_index).NetworkId
                                    End If
                                End If
                                If cs = 161 Then    'NHK
                                    If dbs = 2 Then
                                        ts = 16401
                                        onid = 4
                                    Else
                                        ts = 29024
                                        onid = 7
                                    End If
                                End If
                                If dbs = 1 Then
                                    stationid = (ts * 65536 * 65536 + ts * 65536 + CLng(TV_station(i).ServiceId)).ToString
                                Else
                                    stationid = (onid * 65536 * 65536 + ts * 65536 + CLng(TV_station(i).ServiceId)).ToString
                                End If
                                ' The first span takes programs starting at or before t_start and
                                ' ending after t_end; the second takes programs starting after
                                ' t_end2 and at or before t_start2.
                                If (utime <= t_start And a_utime > t_end) Or (utime <= t_start2 And utime > t_end2) Then
                                    ' Rows here are [station id, start, end, seconds, "title",
                                    ' "content", major genre], without the trailing constant.
                                    works &= kugiri & "["
                                    works &= stationid & ","
                                    works &= utime_ & ","
                                    works &= a_utime_ & ","
                                    works &= duration_sec.ToString & ","
                                    works &= """" & json_escape(TV_station(i).program(p).title) & ""","
                                    works &= """" & json_escape(TV_station(i).program(p).content) & ""","
                                    works &= genre1.ToString
                                    works &= "]"
                                    kugiri = ","
                                End If
                            Next
nextb:
                        Next
                    End If
                    If works.Length > 0 Then
                        works = "{""code"":0,""data1"":[" & works
                        works &= "],""message"":""""}"
                        last_data_program = works
                    End If
                Catch ex As Exception
                    works = ""
                    log1write("【エラー】番組一覧データ作成中にエラーが発生しました。" & ex.Message)
                End Try
            End If
        End If
        Return works
    End Function
    ''' <summary>
    ''' Escapes a string for placement between JSON quotes.
    ''' </summary>
    Private Function json_escape(ByVal s As String) As String
        s = s.Replace("\", "\\") '必ず始めに行う
        s = s.Replace("""", "\""")
        ' Slashes become \/, which JSON readers decode back to /.
        s = s.Replace("/", "\/")
        ' CRLF is replaced before LF and CR, so each line break becomes one \n: "a" CRLF "b" gives
        ' a\nb, not a\n\nb.
        s = s.Replace(vbCrLf, "\n")
        s = s.Replace(vbLf, "\n")
        s = s.Replace(vbCr, "\n")
        Return s
    End Function

End Class
