Imports System.IO
Imports System.Text
Module M_ファイル
    'ファイルがあれば1、なければ0
    Public Function file_exist(path As String) As Integer
        ' Returns an Integer flag (1 or 0), not a Boolean, so callers compare with 1; a path that
        ' names a folder gives 0 here because File.Exists is false for directories.
        Dim r As Integer = 0
        If File.Exists(path) Then r = 1
        Return r
    End Function

    'フォルダがあれば1、なければ0
    Public Function folder_exist(path As String) As Integer
        Dim r As Integer = 0
        If Directory.Exists(path) Then r = 1
        Return r
    End Function

    'ファイルを行ごとに読み込む（改行は含まない）。ファイルがなければNothing
    Public Function file2line(path As String, enc_str As String) As String()
        Dim r As String() = Nothing
        Try
            ' The encoding is looked up by name on every call; an unknown name throws inside the
            ' Try, so it is logged and Nothing is returned, just as for a missing file.
            If File.Exists(path) Then r = File.ReadAllLines(path, Encoding.GetEncoding(enc_str))
        Catch ex As Exception
            log1write("【エラー】" & path & "の読み込みに失敗しました。" & ex.Message)
        End Try
        Return r
    End Function

    'ファイル全体を文字列で読み込む。ファイルがなければ空文字
    Public Function file2str(path As String, enc_str As String) As String
        Dim r As String = ""
        Try
            If File.Exists(path) Then r = File.ReadAllText(path, Encoding.GetEncoding(enc_str))
        Catch ex As Exception
            log1write("【エラー】" & path & "の読み込みに失敗しました。" & ex.Message)
        End Try
        Return r
    End Function

    '文字列をファイルに書き込む。overwrite=1なら上書き、それ以外は追記
    Public Sub str2file(path As String, s As String, enc_str As String, overwrite As Integer)
        Try
            ' The second argument is the append flag: overwrite=1 gives False and replaces the
            ' file, any other value such as 0 appends, and a missing file is created either way.
            Dim sw As New StreamWriter(path, overwrite <> 1, Encoding.GetEncoding(enc_str))
            sw.Write(s)
            sw.Close()
        Catch ex As Exception
            log1write("【エラー】" & path & "の書き込みに失敗しました。" & ex.Message)
        End Try
    End Sub

    '行ごとにCRLFを付けてファイルに書き込む
    Public Sub line2file(path As String, lines() As String, enc_str As String)
        Dim s As String = ""
        ' Nothing becomes an empty file; otherwise a CRLF follows every line including the last,
        ' so {"a","b"} writes "a" CRLF "b" CRLF, and the file is always overwritten.
        If lines IsNot Nothing Then s = String.Join(vbCrLf, lines) & vbCrLf
        str2file(path, s, enc_str, 1)
    End Sub

    Public Sub deletefile(path As String)
        Try
            If File.Exists(path) Then File.Delete(path)
        Catch ex As Exception
            log1write("【エラー】" & path & "の削除に失敗しました。" & ex.Message)
        End Try
    End Sub
End Module
