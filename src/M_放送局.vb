' Maintains two tables: TV_station_search, the station search entries saved as tab-separated text,
' and ch_list, the channels read from the .ch2 file beside each BonDriver path. add_search_station
' names an entry from ch_list by service id and skips that step while ch_list is Nothing, so
' set_ch_list has to run first. load_TV_station_search replaces the whole table, and
' save_TV_station_search writes back only five fields per entry.
Imports System.IO
Module M_放送局
    Public TV_station_search() As TV_station_searchStructure = Nothing
    ''' <summary>
    ''' Entries sort by urlstr, then by nidsid. Equals takes a String key that matches either urlstr
    ''' or nidsid, and an empty key never matches.
    ''' </summary>
    Public Structure TV_station_searchStructure : Implements IComparable
        Public urlstr As String '放送局を探す検索条件。
        Public nidsid As String 'location.hrefのサブストリングでch.jsonと組み合わせるためのキー
        Public BroadcastType As Integer '放送局を分類する。 1地デジ。2BS 3BS-Premium 4CS Premium 5CS110 0不明
        Public onoff As Integer '1用 -1不要 0不明
        Public name As String '表示用の名称。地方名（地デジ）、外局名（BS）、契約名（CS-Premium）。

        Public last_read As Integer '最後の更新時刻。番組情報に反映。
        Public last_check As Integer 'テレビ局情報で放送中・変更なしを確認した時刻

        ''' <summary>
        ''' Only add_search_station allocates this, with 24 slots set to 1970/01/01 09:00, which
        ''' time2unix turns into 0. Loaded entries leave it Nothing.
        ''' </summary>
        Public read_date() As Date

        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Dim n As Integer
            Dim m As Integer
            m = Me.urlstr.CompareTo(DirectCast(obj, TV_station_searchStructure).urlstr)
            If m = 0 Then
                n = Me.nidsid.CompareTo(DirectCast(obj, TV_station_searchStructure).nidsid)
            Else
                n = m
            End If
            Return n
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            With Me
                Dim s As String = obj
                If s = "" Then Return False
                If .urlstr = s Or .nidsid = s Then Return True
            End With
            Return False
        End Function
    End Structure

    'チャンネルスキャンが終わった段階で作成し、その後は更新しない
    'BonDriverごとの.ch2ファイルから作成したチャンネル一覧
    Public ch_list() As ch_liststructure
    ''' <summary>
    ''' One row per usable .ch2 line; Equals compares a String key with ServiceId.
    ''' </summary>
    Public Structure ch_liststructure
        Dim ServiceId As Integer
        Dim jigyousha As String
        Dim bondriver As String '表示用
        Dim bondriver_fullpath As String '検索用
        Dim chspace As Integer
        Dim tsid As Integer
        Dim NetworkId As Integer
        Dim fsid As String 'Full service id
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim s As String = obj
            If s = "" Then Return False
            If Me.ServiceId = s Then Return True
            Return False
        End Function

    End Structure
    ''' <summary>
    ''' Rebuilds ch_list from the .ch2 file sharing each BonDriver's name, read as Shift_JIS. A row
    ''' is kept only if it has at least 9 comma-separated fields, a first field without 名称 and a
    ''' positive service id in field 5. Fields 0, 1, 6 and 7 give the name, channel space, network
    ''' id and tsid.
    ''' </summary>
    Public Sub set_ch_list()
        Dim cl As ch_liststructure()
        cl = Nothing

        Try
            If M_共通変数.BonDrivers_path IsNot Nothing Then
                For i = 0 To M_共通変数.BonDrivers_path.Length - 1
                    Dim s As String = M_共通変数.BonDrivers_path(i)
                    Dim t As String = System.IO.Path.ChangeExtension(s, ".ch2")
                    If file_exist(t) = 1 Then
                        Dim ss As String() = file2line(t, "shift_jis")
                        If ss IsNot Nothing Then
                            For ii = 0 To ss.Length - 1
                                Dim sss As String() = ss(ii).Split(","c)
                                If sss.Length >= 9 AndAlso sss(0).IndexOf("名称") < 0 Then

                                    Dim c As Integer = 0
                                    If cl IsNot Nothing Then c = cl.Length
                                    If Val(sss(5)) > 0 Then
                                        ReDim Preserve cl(c)
                                        cl(c).jigyousha = sss(0) '地域名称
                                        cl(c).ServiceId = Val(sss(5))
                                        cl(c).chspace = Val(sss(1))
                                        cl(c).NetworkId = Val(sss(6))
                                        cl(c).tsid = Val(sss(7))
                                        cl(c).bondriver = M_共通変数.BonDrivers_path(i)
                                        ' A path with neither a drive prefix nor a double
                                        ' backslash is shown by file name alone, while
                                        ' bondriver_fullpath keeps the configured path.
                                        If cl(c).bondriver.IndexOf(":\") < 0 And cl(c).bondriver.IndexOf("\\") < 0 Then
                                            cl(c).bondriver = System.IO.Path.GetFileName(s)
                                        End If
                                        cl(c).bondriver_fullpath = s
                                        ' Long arithmetic packs NetworkId * 2^32 + tsid * 2^16 +
                                        ' ServiceId without Integer overflow: ids 1, 2 and 3 give
                                        ' 4295098371.
                                        cl(c).fsid = (CLng(cl(c).NetworkId) * 65536 * 65536 + CLng(cl(c).tsid) * 65536 + cl(c).ServiceId).ToString
                                    End If

                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            log1write("【エラー】set_ch_list内でエラーが発生しました。" & ex.Message)
        End Try
        ' This assignment also runs after an error, so ch_list keeps the rows read before it, and
        ' it is Nothing when no row qualified.
        ch_list = cl
    End Sub


    '放送局を保存する。
    Public Sub save_TV_station_search()
        ' Each line holds BroadcastType, name, nidsid, onoff and urlstr, in the order
        ' load_TV_station_search reads them back. When the table is Nothing, nothing is written.
        If TV_station_search IsNot Nothing Then
            Dim s As String = ""
            For i = 0 To TV_station_search.Length - 1
                s &= TV_station_search(i).BroadcastType.ToString & vbTab
                s &= TV_station_search(i).name & vbTab
                s &= TV_station_search(i).nidsid & vbTab
                s &= TV_station_search(i).onoff.ToString & vbTab
                s &= TV_station_search(i).urlstr & vbCrLf
            Next
            str2file("TV_station_search.txt", s, "UTF-8", 1)
        End If
    End Sub
    Public Sub load_TV_station_search()
        Dim s As String() = Nothing
        Dim tv As TV_station_searchStructure() = Nothing
        ' The saved file wins over the default file. With neither file present, or no line with 5
        ' tab-separated fields, the table becomes Nothing.
        If file_exist("TV_station_search.txt") = 1 Then
            s = file2line("TV_station_search.txt", "UTF-8")
        ElseIf file_exist("TV_station_search_default.txt") = 1 Then
            s = file2line("TV_station_search_default.txt", "UTF-8")
            log1write("放送局標準セットを読み込みました")
        End If

        If s IsNot Nothing Then
            Dim m As Integer = 0
            For i = 0 To s.Length - 1
                Dim ss() As String = Split(s(i), vbTab)
                If ss.Length >= 5 Then
                    ReDim Preserve tv(m)
                    tv(m).BroadcastType = Val(ss(0))
                    tv(m).name = ss(1)
                    tv(m).nidsid = ss(2)
                    tv(m).onoff = Val(ss(3))
                    tv(m).urlstr = ss(4)
                    m += 1
                End If
            Next
        End If

        TV_station_search = tv
    End Sub

    '放送局を追加する。すでにあれば検索条件と名称を更新する。
    Sub add_search_station(s As String, Optional name As String = "")
        '.actionから?までの間を取り除く。ただし、見つからない場合は除去しない。
        Dim s1 As String = Instr_pickup(s, ".action", "?", 0)
        ' "cs/12.actionXYZ?a=1" becomes "cs/12.action?a=1". The length check keeps Replace from
        ' receiving an empty search string.
        If s1.Length > 0 Then s = s.Replace(s1, "")

        Dim p As Integer = -1

        If TV_station_search IsNot Nothing Then
            ' Every entry whose urlstr starts with the part before ".action" is overwritten, and p
            ' ends on the last one. A string without ".action" after position 0, such as a bare
            ' area number, is always appended.
            Dim os As Integer = s.IndexOf(".action")
            If os > 0 Then
                Dim s2 As String = s.Substring(0, os)
                For i As Integer = 0 To TV_station_search.Length - 1
                    If TV_station_search(i).urlstr.IndexOf(s2) = 0 Then
                        TV_station_search(i).urlstr = s
                        TV_station_search(i).name = name
                        p = i
                    End If
                Next
            End If
        End If

        If p < 0 Then
            If TV_station_search IsNot Nothing Then
                p = TV_station_search.Length
            Else
                p = 0
            End If
            ReDim Preserve TV_station_search(p)
            TV_station_search(p).urlstr = s
            TV_station_search(p).name = name
            ReDim Preserve TV_station_search(p).read_date(23)
            For i1 = 0 To 23
                TV_station_search(p).read_date(i1) = "1970/01/01 09:00"
            Next
        End If

        'なにはともあれ
        Dim t As String = ""
        If Val(TV_station_search(p).urlstr) <> 0 Then '地デジ
            t = "地デジ　地域=" & Val(TV_station_search(p).urlstr)
            TV_station_search(p).name = t
            If TV_station_search(p).onoff = 0 Then TV_station_search(p).onoff = 1
            TV_station_search(p).BroadcastType = 1
        Else
            ' For cs110/ and cs/ strings, the text up to .action becomes nidsid, so
            ' "cs110/12345.action" gives 12345, and the name keeps its earlier value.
            t = Instr_pickup(TV_station_search(p).urlstr, "cs110/", ".action", 0) 'CS110
            If t.Length > 0 Then
                TV_station_search(p).nidsid = t
                t = "CS110 " & t
                If TV_station_search(p).onoff = 0 Then TV_station_search(p).onoff = -1
                TV_station_search(p).BroadcastType = 5
            Else
                t = Instr_pickup(TV_station_search(p).urlstr, "cs/", ".action", 0) 'CSプレミアム
                If t.Length > 0 Then
                    TV_station_search(p).nidsid = t
                    t = "CSプレミアム " & t
                    If TV_station_search(p).onoff = 0 Then TV_station_search(p).onoff = -1
                    TV_station_search(p).BroadcastType = 4
                Else
                    ' An entry starting with "bs" is named after its third character, or keeps its
                    ' name when that character is missing. Anything else is logged, named by its
                    ' urlstr and given type 0.
                    If TV_station_search(p).urlstr.IndexOf("bs") = 0 Then 'スカパーBS
                        Try
                            t = "BSページ " & TV_station_search(p).urlstr.Substring(2, 1)
                            TV_station_search(p).name = t
                        Catch ex As Exception
                            t = TV_station_search(p).urlstr
                        End Try
                        If TV_station_search(p).onoff = 0 Then TV_station_search(p).onoff = 1
                        TV_station_search(p).BroadcastType = 2
                    Else 'その他
                        t = TV_station_search(p).urlstr
                        log1write("【警告】不明な放送局があります。urlstr=" & t)
                        TV_station_search(p).name = t
                        If TV_station_search(p).onoff = 0 Then TV_station_search(p).onoff = -1
                        TV_station_search(p).BroadcastType = 0
                    End If
                End If
            End If
        End If

        '見つかった検索条件で、放送中なら．．．sidと名称は対になっているので、検索条件でjigyousya_nameが見つかる。
        If ch_list IsNot Nothing Then
            If IsNumeric(TV_station_search(p).nidsid) Then
                ' Only a numeric nidsid is looked up, by its last five decimal digits: "1234567"
                ' gives 34567. The first matching channel supplies the name and ends the method.
                Dim sid As Integer = Val(TV_station_search(p).nidsid) Mod 100000
                For i1 = 0 To ch_list.Length - 1
                    If ch_list(i1).ServiceId = sid Then
                        ' For service id 161, the row must also have tsid 16401 with type 2 or
                        ' tsid 29024 with type 5; any other 161 row is skipped and the search
                        ' continues.
                        If sid = 161 Then
                            If TV_station_search(p).BroadcastType = 2 And ch_list(i1).tsid = 16401 Then
                                TV_station_search(p).name = ch_list(i1).jigyousha
                                Exit Sub
                            ElseIf TV_station_search(p).BroadcastType = 5 And ch_list(i1).tsid = 29024 Then
                                TV_station_search(p).name = ch_list(i1).jigyousha
                                Exit Sub
                            End If
                        Else
                            TV_station_search(p).name = ch_list(i1).jigyousha
                            Exit Sub
                        End If
                    End If
                Next
            End If
        End If
    End Sub

End Module
