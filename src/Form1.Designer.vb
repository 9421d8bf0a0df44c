<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TextBoxLog1 = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Button3 = New System.Windows.Forms.Button()
        Me.CheckBoxBS = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TextBoxChiiki = New System.Windows.Forms.TextBox()
        Me.CheckBoxCS110 = New System.Windows.Forms.CheckBox()
        Me.CheckBoxCSP = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxSidStr = New System.Windows.Forms.TextBox()
        Me.LabelGetProgramStatus = New System.Windows.Forms.Label()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.TextBoxBondriverPath = New System.Windows.Forms.TextBox()
        Me.ButtonBondriverPath = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.ButtonAbort = New System.Windows.Forms.Button()
        Me.CheckBoxD = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.DataGridViewPages = New System.Windows.Forms.DataGridView()
        Me.g_check = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.g_dbscs = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.g_nidsid = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.g_name = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.g_date = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.g_urlstr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.LabelStationCount = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TextBoxNGStation = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.quit = New System.Windows.Forms.ToolStripMenuItem()
        Me.LabelNext = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.LabelLastUpdate = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.ButtonTVRVLauncherPath = New System.Windows.Forms.Button()
        Me.TextBoxTVRVLauncherPath = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.TextBoxfirstWEBtimer = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.ButtonUp = New System.Windows.Forms.Button()
        Me.ButtonDown = New System.Windows.Forms.Button()
        Me.ButtonDownMax = New System.Windows.Forms.Button()
        Me.ButtonUpMax = New System.Windows.Forms.Button()
        Me.ComboBoxExeTVRVLaucnher = New System.Windows.Forms.ComboBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.ButtonClipCopy = New System.Windows.Forms.Button()
        CType(Me.DataGridViewPages, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(708, 665)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(56, 23)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "表示"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'TextBoxLog1
        '
        Me.TextBoxLog1.Location = New System.Drawing.Point(789, 0)
        Me.TextBoxLog1.Multiline = True
        Me.TextBoxLog1.Name = "TextBoxLog1"
        Me.TextBoxLog1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxLog1.Size = New System.Drawing.Size(386, 742)
        Me.TextBoxLog1.TabIndex = 2
        '
        'Timer1
        '
        Me.Timer1.Interval = 500
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(588, 148)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(104, 23)
        Me.Button3.TabIndex = 3
        Me.Button3.Text = "番組情報取得"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'CheckBoxBS
        '
        Me.CheckBoxBS.AutoSize = True
        Me.CheckBoxBS.Checked = True
        Me.CheckBoxBS.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxBS.Location = New System.Drawing.Point(78, 21)
        Me.CheckBoxBS.Name = "CheckBoxBS"
        Me.CheckBoxBS.Size = New System.Drawing.Size(39, 16)
        Me.CheckBoxBS.TabIndex = 6
        Me.CheckBoxBS.Text = "BS"
        Me.CheckBoxBS.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(455, 342)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 12)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "地デジ地域番号"
        '
        'TextBoxChiiki
        '
        Me.TextBoxChiiki.Location = New System.Drawing.Point(543, 339)
        Me.TextBoxChiiki.Name = "TextBoxChiiki"
        Me.TextBoxChiiki.Size = New System.Drawing.Size(59, 19)
        Me.TextBoxChiiki.TabIndex = 7
        '
        'CheckBoxCS110
        '
        Me.CheckBoxCS110.AutoSize = True
        Me.CheckBoxCS110.Checked = True
        Me.CheckBoxCS110.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxCS110.Location = New System.Drawing.Point(131, 21)
        Me.CheckBoxCS110.Name = "CheckBoxCS110"
        Me.CheckBoxCS110.Size = New System.Drawing.Size(57, 16)
        Me.CheckBoxCS110.TabIndex = 9
        Me.CheckBoxCS110.Text = "CS110"
        Me.CheckBoxCS110.UseVisualStyleBackColor = True
        '
        'CheckBoxCSP
        '
        Me.CheckBoxCSP.AutoSize = True
        Me.CheckBoxCSP.Location = New System.Drawing.Point(198, 21)
        Me.CheckBoxCSP.Name = "CheckBoxCSP"
        Me.CheckBoxCSP.Size = New System.Drawing.Size(68, 16)
        Me.CheckBoxCSP.TabIndex = 10
        Me.CheckBoxCSP.Text = "プレミアム"
        Me.CheckBoxCSP.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(454, 670)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(176, 12)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "番組表示（6桁コード or サービスID）"
        '
        'TextBoxSidStr
        '
        Me.TextBoxSidStr.Location = New System.Drawing.Point(636, 667)
        Me.TextBoxSidStr.Name = "TextBoxSidStr"
        Me.TextBoxSidStr.Size = New System.Drawing.Size(70, 19)
        Me.TextBoxSidStr.TabIndex = 11
        '
        'LabelGetProgramStatus
        '
        Me.LabelGetProgramStatus.AutoSize = True
        Me.LabelGetProgramStatus.Font = New System.Drawing.Font("MS UI Gothic", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LabelGetProgramStatus.Location = New System.Drawing.Point(461, 18)
        Me.LabelGetProgramStatus.Name = "LabelGetProgramStatus"
        Me.LabelGetProgramStatus.Size = New System.Drawing.Size(85, 24)
        Me.LabelGetProgramStatus.TabIndex = 13
        Me.LabelGetProgramStatus.Text = "待機中"
        '
        'TextBoxBondriverPath
        '
        Me.TextBoxBondriverPath.Location = New System.Drawing.Point(552, 225)
        Me.TextBoxBondriverPath.Name = "TextBoxBondriverPath"
        Me.TextBoxBondriverPath.Size = New System.Drawing.Size(192, 19)
        Me.TextBoxBondriverPath.TabIndex = 14
        '
        'ButtonBondriverPath
        '
        Me.ButtonBondriverPath.Location = New System.Drawing.Point(746, 223)
        Me.ButtonBondriverPath.Name = "ButtonBondriverPath"
        Me.ButtonBondriverPath.Size = New System.Drawing.Size(18, 23)
        Me.ButtonBondriverPath.TabIndex = 15
        Me.ButtonBondriverPath.Text = ".."
        Me.ButtonBondriverPath.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(455, 228)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(97, 12)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "*BonDirverフォルダ"
        '
        'ButtonAbort
        '
        Me.ButtonAbort.Location = New System.Drawing.Point(698, 148)
        Me.ButtonAbort.Name = "ButtonAbort"
        Me.ButtonAbort.Size = New System.Drawing.Size(67, 23)
        Me.ButtonAbort.TabIndex = 17
        Me.ButtonAbort.Text = "中止"
        Me.ButtonAbort.UseVisualStyleBackColor = True
        '
        'CheckBoxD
        '
        Me.CheckBoxD.AutoSize = True
        Me.CheckBoxD.Checked = True
        Me.CheckBoxD.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxD.Location = New System.Drawing.Point(15, 21)
        Me.CheckBoxD.Name = "CheckBoxD"
        Me.CheckBoxD.Size = New System.Drawing.Size(56, 16)
        Me.CheckBoxD.TabIndex = 18
        Me.CheckBoxD.Text = "地デジ"
        Me.CheckBoxD.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(608, 342)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(112, 12)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = ",カンマ区切りで複数可"
        '
        'DataGridViewPages
        '
        Me.DataGridViewPages.AllowUserToAddRows = False
        Me.DataGridViewPages.AllowUserToDeleteRows = False
        Me.DataGridViewPages.AllowUserToResizeColumns = False
        Me.DataGridViewPages.AllowUserToResizeRows = False
        Me.DataGridViewPages.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.DataGridViewPages.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.g_check, Me.g_dbscs, Me.g_nidsid, Me.g_name, Me.g_date, Me.g_urlstr})
        Me.DataGridViewPages.Location = New System.Drawing.Point(0, 0)
        Me.DataGridViewPages.Name = "DataGridViewPages"
        Me.DataGridViewPages.RowHeadersVisible = False
        Me.DataGridViewPages.RowTemplate.Height = 21
        Me.DataGridViewPages.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DataGridViewPages.Size = New System.Drawing.Size(436, 742)
        Me.DataGridViewPages.TabIndex = 20
        '
        'g_check
        '
        Me.g_check.Frozen = True
        Me.g_check.HeaderText = ""
        Me.g_check.Name = "g_check"
        Me.g_check.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.g_check.Width = 40
        '
        'g_dbscs
        '
        Me.g_dbscs.Frozen = True
        Me.g_dbscs.HeaderText = ""
        Me.g_dbscs.Name = "g_dbscs"
        Me.g_dbscs.ReadOnly = True
        Me.g_dbscs.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.g_dbscs.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.g_dbscs.Width = 60
        '
        'g_nidsid
        '
        Me.g_nidsid.Frozen = True
        Me.g_nidsid.HeaderText = "コード"
        Me.g_nidsid.Name = "g_nidsid"
        Me.g_nidsid.ReadOnly = True
        Me.g_nidsid.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.g_nidsid.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.g_nidsid.Width = 50
        '
        'g_name
        '
        Me.g_name.Frozen = True
        Me.g_name.HeaderText = "ページ"
        Me.g_name.Name = "g_name"
        Me.g_name.ReadOnly = True
        Me.g_name.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.g_name.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.g_name.Width = 180
        '
        'g_date
        '
        Me.g_date.Frozen = True
        Me.g_date.HeaderText = "最終取得日時"
        Me.g_date.Name = "g_date"
        Me.g_date.ReadOnly = True
        Me.g_date.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.g_date.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.g_date.Width = 90
        '
        'g_urlstr
        '
        Me.g_urlstr.Frozen = True
        Me.g_urlstr.HeaderText = "g_urlstr"
        Me.g_urlstr.Name = "g_urlstr"
        Me.g_urlstr.ReadOnly = True
        Me.g_urlstr.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.g_urlstr.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.g_urlstr.Visible = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CheckBoxD)
        Me.GroupBox1.Controls.Add(Me.CheckBoxBS)
        Me.GroupBox1.Controls.Add(Me.CheckBoxCS110)
        Me.GroupBox1.Controls.Add(Me.CheckBoxCSP)
        Me.GroupBox1.Location = New System.Drawing.Point(457, 284)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(307, 48)
        Me.GroupBox1.TabIndex = 21
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "放送局一覧取得"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label6.Location = New System.Drawing.Point(455, 646)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(34, 12)
        Me.Label6.TabIndex = 22
        Me.Label6.Text = "テスト"
        '
        'LabelStationCount
        '
        Me.LabelStationCount.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LabelStationCount.Location = New System.Drawing.Point(559, 114)
        Me.LabelStationCount.Name = "LabelStationCount"
        Me.LabelStationCount.Size = New System.Drawing.Size(206, 18)
        Me.LabelStationCount.TabIndex = 23
        Me.LabelStationCount.Text = "現在の番組データ　0局"
        Me.LabelStationCount.TextAlign = System.Drawing.ContentAlignment.BottomRight
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(455, 367)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(325, 108)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = resources.GetString("Label1.Text")
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label7.Location = New System.Drawing.Point(455, 202)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(31, 12)
        Me.Label7.TabIndex = 25
        Me.Label7.Text = "設定"
        '
        'TextBoxNGStation
        '
        Me.TextBoxNGStation.Location = New System.Drawing.Point(457, 517)
        Me.TextBoxNGStation.Multiline = True
        Me.TextBoxNGStation.Name = "TextBoxNGStation"
        Me.TextBoxNGStation.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxNGStation.Size = New System.Drawing.Size(307, 58)
        Me.TextBoxNGStation.TabIndex = 27
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(455, 491)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(290, 24)
        Me.Label8.TabIndex = 28
        Me.Label8.Text = "出力しない放送局　　6桁コード or サービスID　,カンマ区切り" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "　　　　　　　　　　　　　地デジ、ＢＳも個別指定可能"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "FakeTVRecorder"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.quit})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(101, 26)
        '
        'quit
        '
        Me.quit.Name = "quit"
        Me.quit.Size = New System.Drawing.Size(100, 22)
        Me.quit.Text = "終了"
        '
        'LabelNext
        '
        Me.LabelNext.AutoSize = True
        Me.LabelNext.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LabelNext.Location = New System.Drawing.Point(462, 55)
        Me.LabelNext.Name = "LabelNext"
        Me.LabelNext.Size = New System.Drawing.Size(103, 15)
        Me.LabelNext.TabIndex = 29
        Me.LabelNext.Text = "次回取得日時"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(608, 711)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 30
        Me.Button2.Text = "番組一覧"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(689, 711)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(75, 23)
        Me.Button4.TabIndex = 31
        Me.Button4.Text = "放送局別"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(455, 695)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(264, 12)
        Me.Label9.TabIndex = 32
        Me.Label9.Text = "JSONデータ　TvRemoteViewer_VBリクエスト時に作成"
        '
        'LabelLastUpdate
        '
        Me.LabelLastUpdate.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LabelLastUpdate.Location = New System.Drawing.Point(559, 87)
        Me.LabelLastUpdate.Name = "LabelLastUpdate"
        Me.LabelLastUpdate.Size = New System.Drawing.Size(206, 18)
        Me.LabelLastUpdate.TabIndex = 26
        Me.LabelLastUpdate.Text = "最終取得日時"
        Me.LabelLastUpdate.TextAlign = System.Drawing.ContentAlignment.BottomRight
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(491, 202)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(81, 12)
        Me.Label10.TabIndex = 33
        Me.Label10.Text = "（*は必須項目）"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(474, 610)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(101, 12)
        Me.Label11.TabIndex = 36
        Me.Label11.Text = "TVRVLauncherパス"
        '
        'ButtonTVRVLauncherPath
        '
        Me.ButtonTVRVLauncherPath.Location = New System.Drawing.Point(746, 605)
        Me.ButtonTVRVLauncherPath.Name = "ButtonTVRVLauncherPath"
        Me.ButtonTVRVLauncherPath.Size = New System.Drawing.Size(18, 23)
        Me.ButtonTVRVLauncherPath.TabIndex = 35
        Me.ButtonTVRVLauncherPath.Text = ".."
        Me.ButtonTVRVLauncherPath.UseVisualStyleBackColor = True
        '
        'TextBoxTVRVLauncherPath
        '
        Me.TextBoxTVRVLauncherPath.Location = New System.Drawing.Point(581, 607)
        Me.TextBoxTVRVLauncherPath.Name = "TextBoxTVRVLauncherPath"
        Me.TextBoxTVRVLauncherPath.Size = New System.Drawing.Size(163, 19)
        Me.TextBoxTVRVLauncherPath.TabIndex = 34
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(455, 257)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(29, 12)
        Me.Label14.TabIndex = 39
        Me.Label14.Text = "起動"
        '
        'TextBoxfirstWEBtimer
        '
        Me.TextBoxfirstWEBtimer.Location = New System.Drawing.Point(484, 253)
        Me.TextBoxfirstWEBtimer.Name = "TextBoxfirstWEBtimer"
        Me.TextBoxfirstWEBtimer.Size = New System.Drawing.Size(26, 19)
        Me.TextBoxfirstWEBtimer.TabIndex = 38
        Me.TextBoxfirstWEBtimer.Text = "0"
        Me.TextBoxfirstWEBtimer.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(514, 257)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(195, 12)
        Me.Label12.TabIndex = 40
        Me.Label12.Text = "秒後にデータ収集開始（-1 収集しない）"
        '
        'Label13
        '
        Me.Label13.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label13.Location = New System.Drawing.Point(574, 207)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(190, 2)
        Me.Label13.TabIndex = 41
        Me.Label13.Text = "Label13"
        '
        'Label15
        '
        Me.Label15.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label15.Location = New System.Drawing.Point(496, 651)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(269, 2)
        Me.Label15.TabIndex = 42
        Me.Label15.Text = "Label15"
        '
        'ButtonUp
        '
        Me.ButtonUp.Location = New System.Drawing.Point(442, 108)
        Me.ButtonUp.Name = "ButtonUp"
        Me.ButtonUp.Size = New System.Drawing.Size(23, 23)
        Me.ButtonUp.TabIndex = 43
        Me.ButtonUp.Text = "↑"
        Me.ButtonUp.UseVisualStyleBackColor = True
        '
        'ButtonDown
        '
        Me.ButtonDown.Location = New System.Drawing.Point(442, 133)
        Me.ButtonDown.Name = "ButtonDown"
        Me.ButtonDown.Size = New System.Drawing.Size(23, 23)
        Me.ButtonDown.TabIndex = 44
        Me.ButtonDown.Text = "↓"
        Me.ButtonDown.UseVisualStyleBackColor = True
        '
        'ButtonDownMax
        '
        Me.ButtonDownMax.Location = New System.Drawing.Point(442, 157)
        Me.ButtonDownMax.Name = "ButtonDownMax"
        Me.ButtonDownMax.Size = New System.Drawing.Size(23, 14)
        Me.ButtonDownMax.TabIndex = 45
        Me.ButtonDownMax.Text = "-"
        Me.ButtonDownMax.UseVisualStyleBackColor = True
        '
        'ButtonUpMax
        '
        Me.ButtonUpMax.Location = New System.Drawing.Point(442, 93)
        Me.ButtonUpMax.Name = "ButtonUpMax"
        Me.ButtonUpMax.Size = New System.Drawing.Size(23, 14)
        Me.ButtonUpMax.TabIndex = 46
        Me.ButtonUpMax.Text = "-"
        Me.ButtonUpMax.UseVisualStyleBackColor = True
        '
        'ComboBoxExeTVRVLaucnher
        '
        Me.ComboBoxExeTVRVLaucnher.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxExeTVRVLaucnher.FormattingEnabled = True
        Me.ComboBoxExeTVRVLaucnher.Items.AddRange(New Object() {"起動しない", "番組情報取得終了時に起動", "高速取得終了時に起動"})
        Me.ComboBoxExeTVRVLaucnher.Location = New System.Drawing.Point(581, 586)
        Me.ComboBoxExeTVRVLaucnher.Name = "ComboBoxExeTVRVLaucnher"
        Me.ComboBoxExeTVRVLaucnher.Size = New System.Drawing.Size(183, 20)
        Me.ComboBoxExeTVRVLaucnher.TabIndex = 47
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(455, 589)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(126, 12)
        Me.Label16.TabIndex = 48
        Me.Label16.Text = "起動時　TVRVLauncher"
        '
        'ButtonClipCopy
        '
        Me.ButtonClipCopy.Location = New System.Drawing.Point(1095, 722)
        Me.ButtonClipCopy.Name = "ButtonClipCopy"
        Me.ButtonClipCopy.Size = New System.Drawing.Size(56, 20)
        Me.ButtonClipCopy.TabIndex = 49
        Me.ButtonClipCopy.Text = "コピー"
        Me.ButtonClipCopy.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1175, 741)
        Me.Controls.Add(Me.ButtonClipCopy)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.ComboBoxExeTVRVLaucnher)
        Me.Controls.Add(Me.ButtonUpMax)
        Me.Controls.Add(Me.ButtonDownMax)
        Me.Controls.Add(Me.ButtonDown)
        Me.Controls.Add(Me.ButtonUp)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.TextBoxfirstWEBtimer)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.TextBoxTVRVLauncherPath)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.ButtonTVRVLauncherPath)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.LabelNext)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.TextBoxNGStation)
        Me.Controls.Add(Me.LabelLastUpdate)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.LabelStationCount)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.DataGridViewPages)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.ButtonAbort)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.ButtonBondriverPath)
        Me.Controls.Add(Me.TextBoxBondriverPath)
        Me.Controls.Add(Me.LabelGetProgramStatus)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBoxSidStr)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TextBoxChiiki)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.TextBoxLog1)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.ShowInTaskbar = False
        Me.Text = "FakeTVRecorder"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.DataGridViewPages, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Button1 As Button
    Friend WithEvents TextBoxLog1 As TextBox
    Friend WithEvents Timer1 As Timer
    Friend WithEvents Button3 As Button
    Friend WithEvents CheckBoxBS As CheckBox
    Friend WithEvents Label2 As Label
    Friend WithEvents TextBoxChiiki As TextBox
    Friend WithEvents CheckBoxCS110 As CheckBox
    Friend WithEvents CheckBoxCSP As CheckBox
    Friend WithEvents Label3 As Label
    Friend WithEvents TextBoxSidStr As TextBox
    Friend WithEvents LabelGetProgramStatus As Label
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents TextBoxBondriverPath As TextBox
    Friend WithEvents ButtonBondriverPath As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents ButtonAbort As Button
    Friend WithEvents CheckBoxD As CheckBox
    Friend WithEvents Label5 As Label
    Friend WithEvents DataGridViewPages As DataGridView
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label6 As Label
    Friend WithEvents LabelStationCount As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents TextBoxNGStation As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents g_check As DataGridViewCheckBoxColumn
    Friend WithEvents g_dbscs As DataGridViewTextBoxColumn
    Friend WithEvents g_nidsid As DataGridViewTextBoxColumn
    Friend WithEvents g_name As DataGridViewTextBoxColumn
    Friend WithEvents g_date As DataGridViewTextBoxColumn
    Friend WithEvents g_urlstr As DataGridViewTextBoxColumn
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents quit As ToolStripMenuItem
    Friend WithEvents LabelNext As Label
    Friend WithEvents Button2 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Label9 As Label
    Friend WithEvents LabelLastUpdate As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents ButtonTVRVLauncherPath As Button
    Friend WithEvents TextBoxTVRVLauncherPath As TextBox
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents Label14 As Label
    Friend WithEvents TextBoxfirstWEBtimer As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents ButtonUp As Button
    Friend WithEvents ButtonDown As Button
    Friend WithEvents ButtonDownMax As Button
    Friend WithEvents ButtonUpMax As Button
    Friend WithEvents ComboBoxExeTVRVLaucnher As ComboBox
    Friend WithEvents Label16 As Label
    Friend WithEvents ButtonClipCopy As Button
End Class
