' 【スタンドイン】SeleniumBasic の PhantomJSDriver（COM のヘッドレスブラウザ）の代わり。
' ブラウザは作り直さず、M_WEB.get_html_by_SeleniumBASIC が呼ぶ Start / Get / PageSource / Quit だけを持つ。
' Get はページをそのままダウンロードし（JavaScript は実行しない）、PageSource がその HTML を返す。
Namespace Selenium
    Public Class PhantomJSDriver
        Private _html As String = ""

        Public Sub Start()
        End Sub

        Public Sub [Get](url As String)
            Dim client As New System.Net.WebClient()
            client.Encoding = System.Text.Encoding.UTF8
            _html = client.DownloadString(url)
            client.Dispose()
        End Sub

        Public Function PageSource() As String
            Return _html
        End Function

        Public Sub Quit()
            _html = ""
        End Sub
    End Class
End Namespace
