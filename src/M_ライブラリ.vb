''' <summary>
''' Shared helpers for parsing numbers, cleaning and counting text, converting between Date values
''' and nine-hour-shifted Unix seconds, resolving paths against the executable's folder, and cutting
''' text between markers. The marker helpers return an empty string instead of throwing, so callers
''' must test the result. bangumi_zenkakudake_max chains symbol cleanup, Instr_pickup and
''' CutBeforeMarker to guess a programme title, and failures are reported through log1write.
''' </summary>
Module M_ライブラリ

    '16進または10進の文字列を数値に変換。
    Public Function ParseHexOrDecimal(s As String) As Integer
        Dim a As Integer = 0
        s = trim8(s)
        ' Only a lowercase "0x" prefix selects base 16, which Convert.ToInt32 accepts, so "0x1F"
        ' gives 31; a bad digit or overflow gives -1.
        If s.IndexOf("0x") = 0 Then
            Try
                If s.Length > 0 Then
                    a = Convert.ToInt32(s, 16)
                Else
                    a = -1
                End If
            Catch ex As Exception
                a = -1
            End Try
        Else
            ' Val reads only the leading number, so "12abc" gives 12 and text with no leading
            ' number gives 0.
            a = Val(trim8(s))
        End If
        Return a
    End Function

    ''' <summary>
    ''' The round trip through filename_escape_recall restores the input only if the input did not
    ''' already contain the marker sequences.
    ''' </summary>
    Function filename_escape_set(s As String) As String
        Return s.Replace(",", "_，").Replace("'", "_.’")
    End Function
    Function filename_escape_recall(s As String) As String
        Return s.Replace("_，", ",").Replace("_.’", "'")
    End Function


    Function trim8(s As String) As String
        s = Trim(s)
        ' Tabs, CRLF pairs and double quotes are removed anywhere in the string, then spaces are
        ' trimmed again because the removal can expose new edge spaces.
        s = s.Replace(vbTab, "").Replace(vbCrLf, "").Replace(Chr(34), "") : s = Trim(s)
        Return s
    End Function

    Function count_str(html As String, s As String) As Integer
        Dim n As Integer = 0
        ' Counts non-overlapping matches from the length removed: "abab" with "ab" loses 4
        ' characters, and 4 / 2 = 2. An empty s returns 0, so there is no division by zero.
        If s.Length > 0 Then n = Int((html.Length - html.Replace(s, "").Length) / s.Length)
        Return n
    End Function

    Function time2unix(t As Date) As Integer
        Dim n As Integer
        Try
            ' Local 1970-01-01 09:00 maps to 0, and unix2time adds the same nine hours back; a
            ' result beyond the Integer range returns 0.
            n = CInt(DateDiff("s", New DateTime(1970, 1, 1, 0, 0, 0), t)) - 60 * 60 * 9
        Catch ex As Exception
            n = 0
        End Try
        Return n
    End Function

    Function unix2time(unixTimeStamp As Integer) As DateTime
        Dim r As DateTime
        unixTimeStamp += 60 * 60 * 9
        r = New DateTime(1970, 1, 1, 0, 0, 0).AddSeconds(unixTimeStamp)
        Return r
    End Function



    'パスを直す。与えられた相対パスを絶対パスに直す。
    Function path_s2z(path As String) As String
        path_s2z = ""
        ' A colon after the first character (a drive), a leading double backslash (UNC) or blank
        ' input means the path is returned unchanged.
        If path.IndexOf(":") > 0 Or path.IndexOf("\\") = 0 Or trim8(path).Length = 0 Then
            Return path
        Else
            'エグゼキュータブルファイルのディレクトリを取得。
            Dim d As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
            d = d & "\" 'ディレクトリ記号を追加。

            '「.\」が先頭についていれば取り除く。
            Try
                ' Leading ".\" pairs are stripped; once fewer than two characters remain,
                ' Substring throws and the outer Try ends the loop.
                Do Until path.Substring(0, 2) <> ".\"
                    Try
                        path = path.Substring(2)
                    Catch ex As Exception
                        path = ""
                    End Try
                Loop
            Catch ex As Exception

            End Try

            Try
                Dim s As String = path
                ' % is escaped before building the Uri and restored after LocalPath, so it is
                ' never read as an escape. With the executable in C:\app, "data\x.txt" becomes
                ' C:\app\data\x.txt. A failure is logged and gives an empty string.
                d = d.Replace("%", "%25")
                s = s.Replace("%", "%25")
                Dim uri1 As New Uri(d)
                Dim uri2 As New Uri(uri1, s)
                path_s2z = uri2.LocalPath.Replace("%25", "%")
            Catch ex As Exception
                log1write("【エラー】相対→絶対パス変換エラー。" & ex.Message)
                path_s2z = ""
            End Try
        End If
        Return path_s2z
    End Function

    Function Instr_pickup(ByRef strdat As String, findstr As String,
                          endstr As String, startpos As Integer,
                          Optional endpos As Integer = Integer.MaxValue)
        Dim ans As String = ""
        Try
            Dim sp As Integer, ep As Integer
            sp = strdat.IndexOf(findstr, startpos)
            ep = strdat.IndexOf(endstr, sp + findstr.Length)
            ' For "a[bc]d" with "[" and "]", sp is 1 and ep is 4, giving "bc". A missing marker,
            ' an endstr starting after endpos, a bad startpos or an empty segment such as "[]" all
            ' give an empty string.
            If sp >= 0 And ep > sp And ep <= endpos Then
                ans = strdat.Substring(sp + findstr.Length, ep - sp - findstr.Length)
            End If
        Catch ex As Exception
            'ここでエラーになった場合は、空文字が返される。
            'エラー処理を行うことが必要な場合は、この関数を呼び出し後、戻り値が適当か評価する。
        End Try
        Return ans
    End Function

    'パラメータ付きの文字列から必要なパラメータの値をpickupする。
    'パラメータ名がない（パラメータが並んで書かれている）形式には対応できない。
    Function instr_pickup_para(s As String, s1 As String, s2 As String, sp As Integer) As String
        Dim ans As String = ""
        Try
            Dim po1 As Integer = s.IndexOf(s1, sp)
            Dim po2 As Integer = -1
            Try
                po2 = s.IndexOf(s2, po1 + s1.Length)
            Catch ex As Exception
                po2 = -1
            End Try

            ' Unlike Instr_pickup, a missing s2 returns everything after s1: "a=1&b=2" with "b="
            ' and "&" gives "2". A missing s1 gives an empty string.
            If po1 >= 0 And po2 > po1 Then
                ans = s.Substring(po1 + s1.Length, po2 - po1 - s1.Length)
            ElseIf po1 >= 0 And po2 < 0 Then
                ans = s.Substring(po1 + s1.Length)
            End If
        Catch ex As Exception

        End Try
        Return ans
    End Function

    '全角文字チェック。半角なら1
    Public Function check_hankaku(s As String) As Integer
        Dim x As Integer = 0
        ' Returns 1 only when each character is one Shift_JIS byte; an empty string also gives 1.
        If Text.Encoding.GetEncoding("shift_jis").GetByteCount(s) = s.Length Then x = 1
        Return x
    End Function


    '全角文字の語のうち、最も長いものを番組名として抜き出す。
    '不要な記号を取り除く。
    '抜き出した番組名が適正でなければ空文字が返る
    Public Function bangumi_zenkakudake_max(s As String, Optional ByVal a As Integer = 0) As String
        Dim ans As String = ""
        Try
            Dim i, j, k As Integer
            Dim sa As String()
            Dim na As Integer
            Dim tmp_s As String

            s = Trim(s)
            '記号を取り除く
            s = s.Replace("！", ".").Replace("？", ".").Replace("～", ".")
            ' Symbols become ".", which acts as a single-byte separator for the word split below,
            ' and every kind of bracket is unified to [ and ].
            s = s.Replace("◆", ".").Replace("◇", ".")
            s = s.Replace("■", ".").Replace("□", ".")
            s = s.Replace("▼", ".").Replace("▽", ".")
            s = s.Replace("★", ".").Replace("☆", ".")
            s = s.Replace("。", ".").Replace("、", ".").Replace("：", ".")
            s = s.Replace("×", ".")

            s = s.Replace("「", "[").Replace("」", "]")
            s = s.Replace("『", "[").Replace("』", "]")
            s = s.Replace("【", "[").Replace("】", "]")
            s = s.Replace("（", "[").Replace("）", "]")
            s = s.Replace("(", "[").Replace(")", "]")
            s = s.Replace("　", " ")
            s = s.Replace("＃", "#")

            s = s.Replace("ノーカット", ".").Replace("字幕", ".").Replace("生放送", ".").Replace("生中継", ".").Replace("時代劇", ".").Replace("ドラマ", ".").Replace("劇場版", ".")

            '「」や『』が有意義でないパターンのとき。
            ' [総理官邸中継］を取り除く
            Dim c As Integer = 100
            ' Each pass replaces one [..] segment, brackets included, with "."; the 100-pass cap
            ' stops a "[" with no later "]" from looping forever.
            Do While s.IndexOf("[") >= 0 And s.IndexOf("]") > 0 And c > 0
                Dim t As String = "[" & Instr_pickup(s, "[", "]", 0) & "]"
                s = s.Replace(t, ".")
                c -= 1
            Loop
            If c <= 0 Then log1write("【エラー】番組名抜き出し中にエラーが発生しました。" & s)

            s = CutBeforeMarker(s, "#") '#を見つけてそれより後を取り除く。
            s = CutBeforeMarker(s, "第") '第を見つけてそれより後を取り除く。

            '先ず単語毎に分解する(全角文字単位)
            sa = Nothing
            na = -1
            k = 0 : tmp_s = ""
            If s.Length > 0 Then
                For i = 0 To s.Length - 1
                    tmp_s = s.Substring(i, 1)
                    ' Code page 932 is Shift_JIS. A 2-byte character extends the current word or
                    ' starts a new one, and a 1-byte character such as "." or a space ends it.
                    j = Text.Encoding.GetEncoding(932).GetByteCount(tmp_s)
                    If j = 2 Then
                        If k = 2 Then
                            sa(na) &= tmp_s
                        Else
                            na += 1
                            ReDim Preserve sa(na)
                            sa(na) = tmp_s
                            k = 2
                        End If
                    ElseIf j = 1 Then
                        k = 1
                    End If
                Next
            End If

            'それでは単語の長い物を採用しよう。ただし2番めはとっておく
            Dim ans2 As String = ""
            ' The longest word wins, with ties going to the earlier one, and ans2 keeps the
            ' runner-up. "【字幕】ニュース ABC 天気予報" reduces to ".ニュース ABC 天気予報", so ans is ニュース and ans2
            ' is 天気予報.
            If sa IsNot Nothing Then
                If sa.Length > 0 Then
                    ans = sa(0)
                    If sa.Length > 1 Then
                        For i = 1 To sa.Length - 1
                            If sa(i).Length > ans.Length Then
                                ans2 = ans
                                ans = sa(i)
                            ElseIf sa(i).Length > ans2.Length Then
                                ans2 = sa(i)
                            End If
                        Next
                    End If
                End If
            End If
            ' a=1 returns the runner-up, which is empty when only one word was found. a=2 gives
            ' "ニュース or 天気予報" in the example because the runner-up has at least 3 characters.
            If a = 1 And ans2 <> ans Then
                ans = ans2
            ElseIf a = 2 And ans2 <> ans And ans2.Length >= 3 Then
                ans = ans & " or " & ans2
            End If
        Catch ex As Exception
            log1write("【エラー】番組名抽出中にエラーが発生しました。" & ex.Message)
        End Try
        Return ans
    End Function

    '見つけた文字列から後ろを取り除く。
    Function CutBeforeMarker(html As String, s As String) As String
        Dim p As Integer = html.IndexOf(s)
        ' A marker in the first three characters is ignored, so "ABCD#1" becomes "ABCD" but
        ' "#1ABC" is unchanged.
        If p >= 3 Then
            html = html.Substring(0, p)
        End If
        Return html
    End Function

    '文字を置換表で入れ替える。先頭に「-_!_-」が付いていれば元に戻す。
    Function SubstituteCharset(s As String) As String
        SubstituteCharset = ""
        Dim i As Integer = 0 : Dim j As String = ""
        Dim s1 = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ-_"
        Dim s2 = "PQRdefWXYZ-tuvEFGHIghijSTUVbc_pqrsJKLklmnoMNOawxyzABCD"
        Try
            ' Input of five characters or fewer gives an empty result. Without the "-_!_-" prefix,
            ' each character found in s1 is swapped for the one at the same position in s2 and the
            ' prefix is added. With the prefix, it is dropped and s2 maps back to s1.
            If s.Length > 5 Then
                If s.Substring(0, 5) <> "-_!_-" Then
                    For i = 0 To s.Length - 1
                        j = CStr(s1.IndexOf(s.Substring(i, 1)))
                        If j >= 0 Then
                            SubstituteCharset &= s2.Substring(j, 1)
                        Else
                            SubstituteCharset &= s.Substring(i, 1)
                        End If
                    Next
                    SubstituteCharset = "-_!_-" & SubstituteCharset
                Else
                    s = s.Substring(5)
                    For i = 0 To s.Length - 1
                        j = CStr(s2.IndexOf(s.Substring(i, 1)))
                        If j >= 0 Then
                            SubstituteCharset &= s1.Substring(j, 1)
                        Else
                            SubstituteCharset &= s.Substring(i, 1)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            log1write("【エラー】cd1()でエラーが発生しました。" & ex.Message)
            s = ""
        End Try
    End Function


End Module
