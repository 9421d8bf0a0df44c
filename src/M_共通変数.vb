''' <summary>
''' Module-level fields hold the program's settings and shared state, and any module can read or
''' change them by bare name, as set_ch_list in M_放送局 does with BonDrivers_path. The values written
''' here are only starting defaults: code sees them until something assigns a new value.
''' </summary>
Module M_共通変数
    Public AppName As String = "FakeTVRecorder"
    Public version As String = "1.07c"
    Public WebRootPath As String = "\html"
    Public WebPort As Integer = 20001
    Public skip_get_stations_list As Integer = 0
    Public fast_get As Integer = 1
    Public fast_get_count As Integer = 15
    Public WEB_wait_msec As Integer = 500 '番組表の取得は、間隔を開けないと正常に動かない。（かも。試験中）
    Public ping_ip As String = "www.yahoo.co.jp"
    Public chart_url As String = "https://tv.so-net.ne.jp/chart/"
    ''' <summary>
    ''' Nothing means no BonDriver entries, and set_ch_list then leaves ch_list as Nothing.
    ''' </summary>
    Public BonDrivers_path() As String = Nothing
    Public firstWEBtimer As Integer = 0
    Public firstWEBtimer_count As Integer = 0
    Public close2min As Integer = 1
    Public TVRVLauncherFirsttime As Integer = 1
    Public exeTVRVLauncher As Integer = 1
    Public TVRVLauncher_path As String = ""
    Public start_ok As Integer = 0

    Public start_date As Date = "2000/01/01" 'プログラム起動時刻
    Public refresh_TV_station_search As Integer = 0 'リストに追加・削除したら1になる。
    Public NGStation_str As String = ""

    Public stations_sorted_str As String = ""
    Public update_do_selected_rows As String = ""

    Public next_interval As Integer = 3600
    Public next_interval_count As Integer = -1

    Public last_update_utime As Integer = 0 'テレビ局ごとの番組表を作った更新時刻
    Public last_data_program As String = "" 'テレビが見終った後のアンサー用
    Public last_data_station As String = ""
    ''' <summary>
    ''' VB upper bounds are inclusive, so this holds 8 by 500 cells.
    ''' </summary>
    Public grid_dummy(7, 499) As cellstructure
    ''' <summary>
    ''' Each cell of grid_dummy starts from this structure's defaults, text Nothing and both colors
    ''' Color.Empty, until code assigns them.
    ''' </summary>
    Public Structure cellstructure
        Public text As String
        Public ForeColor As Color
        Public BackColor As Color
    End Structure


End Module
