' Fetches the HTML of a URL as a string, in one of four ways: a Selenium-driven PhantomJS browser,
' a phantomjs.exe child process running gethtml.js, WebClient, or HttpWebRequest.
' get_html_with_javascript picks one of the two script-running routes from an integer code. Each
' method logs failures through log1write and returns a string rather than throwing. The string is
' empty on failure, except that the HttpWebRequest route can return an "[ERROR:n]" marker.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Diagnostics
Module M_WEB
    ''' <summary>
    ''' 引数に指定したメソッドとURLからHTMLを取得
    ''' </summary>
    ''' <param name="method"></param>
    ''' <param name="url"></param>
    ''' <returns></returns>
    Public Function get_html_with_javascript(method As Integer, url As String) As String
        Dim html As String = ""
        ' Code 0 uses SeleniumBASIC and 1 runs the PhantomJS command with its default UTF-8
        ' decoding. Any other code leaves html as "".
        Select Case method
            Case 0 : html = get_html_by_SeleniumBASIC(url)
            Case 1 : html = get_html_by_PhantomJS(url)
        End Select
        Return html
    End Function

    ''' <summary>
    ''' PhantomJSのSeleniumBASICの呼び出しによる取得
    ''' </summary>
    ''' <param name="url">URL</param>
    ''' <returns></returns>
    Public Function get_html_by_SeleniumBASIC(url As String) As String
        Dim html As String = ""
        ' The driver is created outside the Try block. Quit in Finally then ends the browser
        ' session whether or not Start, Get or PageSource failed.
        Dim Driver As New Selenium.PhantomJSDriver()
        Try
            Driver.Start()
            Driver.Get(url)
            html = Driver.PageSource()

        Catch ex As Exception
            log1write("【エラー】get_html_by_SeleniumBASIC内でエラーが発生しました。" + ex.Message)
        Finally
            Driver.Quit()
        End Try
        Return html
    End Function

    ''' <summary>
    ''' PhantomJSコマンド呼び出し版
    ''' </summary>
    ''' <param name="url">URL</param>
    ''' <param name="encodestr">文字コード</param>
    ''' <returns></returns>
    Public Function get_html_by_PhantomJS(url As String, Optional encodestr As String = "UTF-8") As String
        Dim html As String = ""
        Dim encode As Encoding = Nothing
        ' The match ignores case. Only "shift_jis" selects Shift_JIS, and every other name,
        ' including unknown ones, falls back to UTF-8.
        Select Case encodestr.ToLower
            Case "shift_jis" : encode = Encoding.GetEncoding("shift_jis")
            Case "utf-8" : encode = Encoding.UTF8
            Case Else : encode = Encoding.UTF8
        End Select

        Dim psi As New ProcessStartInfo
        psi.FileName = "phantomjs.exe"
        psi.RedirectStandardInput = False
        psi.RedirectStandardOutput = True
        psi.UseShellExecute = False
        'プロセスのウィンドウを表示しない
        psi.CreateNoWindow = True
        ' The child's standard output is decoded with the chosen encoding, so a page in another
        ' charset comes back garbled rather than failing.
        psi.StandardOutputEncoding = encode
        ' Double quotes in the URL become %22 so they cannot end the quoted argument. For example,
        ' a"b is passed as gethtml.js "a%22b".
        psi.Arguments = "gethtml.js """ + url.Replace("""", "%22") + """"
        Try
            Dim p As Process = Process.Start(psi)
            ' Standard output is read to the end before waiting, so the child cannot stall on a
            ' full output pipe. WaitForExit then waits at most 10 seconds.
            html = p.StandardOutput.ReadToEnd()
            p.WaitForExit(10000)
            p.Close()
        Catch ex As Exception
            log1write("【エラー】get_html_by_PhantomJS内でエラーが発生しました。" + ex.Message)
        End Try
        Return html
    End Function

    ''' <summary>
    ''' WebClientによるHTML取得
    ''' </summary>
    ''' <param name="url"></param>
    ''' <param name="enc_str"></param>
    ''' <returns></returns>
    Public Function get_html_by_webclient(url As String, enc_str As String, Optional UserAgent As String = "") As String
        Dim html As String = ""
        Try
            Using client As New System.Net.WebClient()
                '必要に応じてリクエストを変更
                If UserAgent.Length > 0 Then
                    client.Headers.Add("User-Agent", UserAgent)
                End If
                'データをダウンロードする
                Using st As System.IO.Stream = client.OpenRead(url)
                    '文字コードを指定する
                    Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(enc_str)
                    '読み込む
                    Dim sr As New System.IO.StreamReader(st, enc)
                    html = sr.ReadToEnd()
                    '閉じる
                    sr.Close()
                End Using
            End Using
        Catch ex As Exception
            log1write("【エラー】HTML取得に失敗しました[2]。" + ex.Message)
        End Try
        Return html
    End Function

    ''' <summary>
    ''' HttpWebRequestによるHTML取得
    ''' </summary>
    ''' <param name="url">URL</param>
    ''' <param name="enc_str">文字コード</param>
    ''' <param name="UserAgent">UA（省略可能）</param>
    ''' <returns>HTML</returns>
    Public Function get_html_by_HttpWebRequest(url As String, enc_str As String, Optional UserAgent As String = "") As String
        Dim html As String = ""
        Try
            Dim HttpReq = CType(WebRequest.Create(url), HttpWebRequest)
            Dim HttpRes As HttpWebResponse = Nothing
            If UserAgent.Length > 0 Then
                HttpReq.UserAgent = UserAgent
            End If
            ' The 15000 ms timeout covers GetResponse. When it expires, a WebException whose
            ' status is not ProtocolError ends up as status code 0.
            HttpReq.Timeout = 15000 'タイムアウトは15秒
            HttpReq.KeepAlive = False

            Dim statusCode As Integer
            Dim euc As Encoding
            Dim eucStr As String = ""
            Dim resStream As Stream

            Try
                ' Any exception here that is not a WebException, such as a bad encoding name,
                ' passes through Finally to the outer Catch and yields "".
                HttpRes = CType(HttpReq.GetResponse(), HttpWebResponse)

                euc = Encoding.GetEncoding(enc_str)
                resStream = HttpRes.GetResponseStream()
                Dim sr As New StreamReader(resStream, euc)
                eucStr = sr.ReadToEnd()
                sr.Close()

                statusCode = HttpRes.StatusCode
            Catch ex As WebException
                ' For HTTP errors such as 404, the status code is taken from the error response.
                ' Any other WebException, such as a timeout or a DNS failure, records 0.
                If ex.Status = WebExceptionStatus.ProtocolError Then
                    Dim webRes As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                    statusCode = webRes.StatusCode
                    webRes.Close()
                Else
                    statusCode = 0
                End If
            Finally
                If HttpRes IsNot Nothing Then HttpRes.Close()
            End Try
            ' Only status 200 returns the body. For example, a 404 returns "[ERROR:404]" and is
            ' logged together with the URL.
            If statusCode = 200 Then
                html = eucStr
            Else
                html = "[ERROR:" & statusCode & "]"
                log1write("【エラー】URL読み込みエラー " & url & " エラーコード：" & statusCode)
            End If
        Catch ex As Exception
            log1write("【エラー】HTML取得に失敗しました[3]。" & ex.Message)
        End Try
        Return html
    End Function
End Module
