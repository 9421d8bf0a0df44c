Imports FakeTVRecorder

Public Class StartTests
    <Fact>
    Sub Start_opens_the_window_logs_the_start_and_serves_http()
        NewWorkDir()
        Dim port As Integer = FreePort()
        ' With only wwwport set, the form must appear in normal state, log the version and the ini
        ' line, and answer the bare root path with the invalid-request page.
        Dim f As Form1 = StartForm("wwwport=" & port)
        Try
            Assert.True(f.Visible)
            Assert.Equal(FormWindowState.Normal, f.WindowState)
            Assert.Contains("FakeTVRecorder " & version, LogText)
            Assert.Contains("wwwport=" & port, LogText)
            Assert.Contains("HTTPサーバーを起動しました。port:" & port, LogText)
            Assert.Contains("不正なリクエストです", GetText("http://127.0.0.1:" & port & "/"))
        Finally
            Quit(f)
        End Try
    End Sub
End Class
