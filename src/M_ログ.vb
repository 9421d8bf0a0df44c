''' <summary>
''' Keeps an in-memory log string, newest entry first with a timestamp, cut to log_size characters.
''' </summary>
Module M_ログ
    Public LogText As String = ""
    Public log1_dummy As String = LogText
    Public log_size As Integer = 100000

    Sub log1write(s As String)
        LogText = Now() & "  " & s & vbCrLf & LogText
        If LogText.Length > log_size And log_size > 1 Then LogText = LogText.Substring(0, log_size - 1)
    End Sub

End Module
