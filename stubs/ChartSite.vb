' 【スタンドイン】番組表サイト（chart ページ）の代わりの小さな HTTP サーバー。
' 127.0.0.1 の指定ポートで /chart/ 以下のページを、リクエストごとに番組表ファイル（chart_site.tsv）から作って返す。
' 番組表ファイルは 1 行 1 番組、タブ区切りで
'   ページ(23, bs1, cs110, cs)  6桁コード  放送局名  開始(現在の正時からの分)  長さ(分)  ジャンル(カンマ区切り)  番組名  概要(\n で改行)
' 開始時刻は時計に合わせて決まるので、いつ読んでも現在の番組表になる。# で始まる行は読み飛ばす。
' 使い方: mono ChartSite.exe ポート [番組表ファイル]
Imports System.Net
Imports System.Text

''' <summary>
''' Unlike the real listings site, this server builds every /chart/ page from a local tab-separated
''' file, which it rereads on each request, rather than from actual broadcast data. It answers only
''' the station-list, single-station and multi-station page forms that render recognises. Any other
''' path gets a 404 with plain text.
''' </summary>
Public Module ChartSite
    Public Structure program_line
        Dim page As String
        Dim code As String
        Dim name As String
        Dim start As Date
        Dim length As Integer
        Dim genres As String()
        Dim title As String
        Dim summary As String
    End Structure

    Sub Main(args As String())
        Dim schedule As String = "chart_site.tsv"
        If args.Length > 1 Then schedule = args(1)
        start_site(CInt(args(0)), schedule)
        Console.WriteLine("番組表サイト http://127.0.0.1:" & args(0) & "/chart/  番組表ファイル " & schedule)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    'サーバーを別スレッドで開始する。止めるときは返したリスナーを Stop する
    Public Function start_site(port As Integer, schedule As String) As HttpListener
        Dim listener As New HttpListener()
        Dim path As String = IO.Path.GetFullPath(schedule)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim t As New Threading.Thread(Sub() serve(listener, path))
        t.IsBackground = True
        t.Start()
        Return listener
    End Function

    Private Sub serve(listener As HttpListener, schedule As String)
        Do While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Dim html As String = render(context.Request.Url.AbsolutePath, read_schedule(schedule))
            If html Is Nothing Then
                context.Response.StatusCode = 404
                html = "404 Not Found"
            End If
            Dim buf As Byte() = Encoding.UTF8.GetBytes(html)
            context.Response.ContentType = "text/html; charset=UTF-8"
            context.Response.OutputStream.Write(buf, 0, buf.Length)
            context.Response.Close()
        Loop
    End Sub

    Public Function read_schedule(path As String) As List(Of program_line)
        Dim list As New List(Of program_line)
        Dim hour As Date = Today.AddHours(Now.Hour)
        For Each line As String In IO.File.ReadAllLines(path, Encoding.UTF8)
            Dim f As String() = line.Split(vbTab)
            If f.Length >= 8 AndAlso Not line.StartsWith("#") Then
                Dim p As program_line
                p.page = f(0)
                p.code = f(1)
                p.name = f(2)
                p.start = hour.AddMinutes(Val(f(3)))
                p.length = Val(f(4))
                p.genres = f(5).Split(","c)
                p.title = f(6)
                p.summary = f(7)
                list.Add(p)
            End If
        Next
        Return list
    End Function

    'ページの HTML。ないページは Nothing
    Public Function render(path As String, list As List(Of program_line)) As String
        If Not path.StartsWith("/chart/") Or Not path.EndsWith(".action") Then Return Nothing
        Dim p As String = path.Substring(7, path.Length - 14)
        Dim body As New StringBuilder()
        If p = "cs110/e2list" Or p = "cs/skylist" Then
            '放送局一覧
            Dim page As String = p.Substring(0, p.IndexOf("/"))
            For Each x As program_line In stations(list, page)
                body.Append("<li><a href=""/chart/" & page & "/" & x.code & ".action"">" & enc(x.name) & "（" & page & "）</a></li>" & vbCrLf)
            Next
        ElseIf p.StartsWith("cs110/") Or p.StartsWith("cs/") Then
            '一局の番組表。日付ごとに cell-date で区切る
            Dim page As String = p.Substring(0, p.IndexOf("/"))
            Dim code As String = p.Substring(page.Length + 1)
            Dim ps As List(Of program_line) = list.FindAll(Function(x) x.page = page And x.code = code)
            If ps.Count = 0 Then Return Nothing
            body.Append("<h1 class=""chartTitle"">" & enc(ps(0).name) & "(Ch." & code.Substring(3) & ")</h1>" & vbCrLf)
            Dim day As String = ""
            For Each x As program_line In ps
                If x.start.ToString("yyyyMMdd") <> day Then
                    If day <> "" Then body.Append("</div>" & vbCrLf)
                    day = x.start.ToString("yyyyMMdd")
                    body.Append("<div class=""cell-date d" & day & """>" & vbCrLf)
                End If
                body.Append(cell(x))
            Next
            body.Append("</div>" & vbCrLf)
        ElseIf IsNumeric(p) Or (p.StartsWith("bs") And IsNumeric(p.Substring(2))) Then
            '複数局の番組表。地域ページには BS の各ページへのリンクを置く
            If IsNumeric(p) Then
                For Each page As String In list.ConvertAll(Function(x) x.page).Distinct()
                    If page.StartsWith("bs") Then body.Append("<a href=""/chart/" & page & ".action"">" & page & "</a>" & vbCrLf)
                Next
            End If
            For Each s As program_line In stations(list, p)
                body.Append("<div class=""cell-station-top-" & s.code & """ title=""" & enc(s.name) & """>" & enc(s.name) & "</div>" & vbCrLf)
                For Each x As program_line In list.FindAll(Function(y) y.page = p And y.code = s.code)
                    body.Append(cell(x))
                Next
            Next
        Else
            Return Nothing
        End If
        Return "<!doctype html>" & vbCrLf & "<html><head><meta charset=""UTF-8""><title>番組表</title></head><body>" & vbCrLf & body.ToString() & "</body></html>" & vbCrLf
    End Function

    'ページにある放送局（コードごとに最初の行）
    Private Function stations(list As List(Of program_line), page As String) As List(Of program_line)
        Dim r As New List(Of program_line)
        For Each x As program_line In list
            If x.page = page And r.FindIndex(Function(y) y.code = x.code) < 0 Then r.Add(x)
        Next
        Return r
    End Function

    '番組一つ。高さは1分3px
    Private Function cell(x As program_line) As String
        Dim genre As String = ""
        For Each g As String In x.genres
            genre &= "cell-genre-" & g & " "
        Next
        Return "<div class=""cell-schedule " & genre & """ id=""" & x.code & x.start.ToString("yyyyMMddHHmm") & """ style=""height: " & (x.length * 3) & "px;"">" &
            "<span class=""schedule-title"">" & enc(x.title) & "</span>" &
            "<span class=""schedule-summary"">" & enc(x.summary).Replace("\n", "<br>") & "</span></div>" & vbCrLf
    End Function

    Private Function enc(s As String) As String
        Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
    End Function
End Module
