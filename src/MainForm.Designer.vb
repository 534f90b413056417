Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnStopBackTest = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.btnRemoveStrategy = New System.Windows.Forms.Button()
        Me.dtStart = New System.Windows.Forms.DateTimePicker()
        Me.btnQuoteCDF = New System.Windows.Forms.Button()
        Me.cbFollow = New System.Windows.Forms.CheckBox()
        Me.grbQuoter = New System.Windows.Forms.GroupBox()
        Me.rbTestQuoter = New System.Windows.Forms.RadioButton()
        Me.rbKgiQuoter = New System.Windows.Forms.RadioButton()
        Me.btnQuoteTMF = New System.Windows.Forms.Button()
        Me.grbTarget = New System.Windows.Forms.GroupBox()
        Me.rbETF = New System.Windows.Forms.RadioButton()
        Me.rbindex = New System.Windows.Forms.RadioButton()
        Me.rbStock = New System.Windows.Forms.RadioButton()
        Me.dtEnd = New System.Windows.Forms.DateTimePicker()
        Me.grbMarket = New System.Windows.Forms.GroupBox()
        Me.rbOpt = New System.Windows.Forms.RadioButton()
        Me.rbFut = New System.Windows.Forms.RadioButton()
        Me.cbResetFirstRef = New System.Windows.Forms.CheckBox()
        Me.btnBackTest = New System.Windows.Forms.Button()
        Me.btnDailyTest = New System.Windows.Forms.Button()
        Me.lblEquityWarning = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cbOneByOne = New System.Windows.Forms.CheckBox()
        Me.btnNextOne = New System.Windows.Forms.Button()
        Me.tbxModifyStrategy = New System.Windows.Forms.TextBox()
        Me.btnModifyStrategy = New System.Windows.Forms.Button()
        Me.tbxCDF = New System.Windows.Forms.TextBox()
        Me.tbxTMF = New System.Windows.Forms.TextBox()
        Me.dgvStrategy = New System.Windows.Forms.DataGridView()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.dgvOrder = New System.Windows.Forms.DataGridView()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.dgvInfo = New System.Windows.Forms.DataGridView()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.btnNewStrategy = New System.Windows.Forms.Button()
        Me.lstR = New System.Windows.Forms.ListBox()
        Me.cbStartWork = New System.Windows.Forms.CheckBox()
        Me.tbxID = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbxPW = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnLogin = New System.Windows.Forms.Button()
        Me.cbAccount = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbComm = New System.Windows.Forms.ComboBox()
        Me.cbInstId = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.tbxEquity = New System.Windows.Forms.TextBox()
        Me.btnNewQuote = New System.Windows.Forms.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.tbxComm = New System.Windows.Forms.TextBox()
        Me.nudTMF = New System.Windows.Forms.NumericUpDown()
        Me.nudCDF = New System.Windows.Forms.NumericUpDown()
        Me.btnClearOrder = New System.Windows.Forms.Button()
        Me.btnClearMessage = New System.Windows.Forms.Button()
        Me.btnSaveStrategy = New System.Windows.Forms.Button()
        Me.btnReadStrategy = New System.Windows.Forms.Button()
        Me.grbBroker = New System.Windows.Forms.GroupBox()
        Me.rbTestBroker = New System.Windows.Forms.RadioButton()
        Me.rbKgiBroker = New System.Windows.Forms.RadioButton()
        Me.btnHandOrder = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.lblTimer = New System.Windows.Forms.Label()
        Me.btnSaveIdPw = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnClearCancel = New System.Windows.Forms.Button()
        Me.btnChangeInv = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cbxTestMode = New System.Windows.Forms.CheckBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.pnlControl = New System.Windows.Forms.Panel()
        Me.btnAggregate = New System.Windows.Forms.Button()
        Me.pnlIDPW = New System.Windows.Forms.Panel()
        Me.cbAutoClose = New System.Windows.Forms.CheckBox()
        Me.btnAlert = New System.Windows.Forms.Button()
        Me.nudInv = New System.Windows.Forms.NumericUpDown()
        Me.TabControl1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.grbQuoter.SuspendLayout()
        Me.grbTarget.SuspendLayout()
        Me.grbMarket.SuspendLayout()
        CType(Me.dgvStrategy, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        CType(Me.dgvOrder, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage1.SuspendLayout()
        CType(Me.dgvInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.nudTMF, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudCDF, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbBroker.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlControl.SuspendLayout()
        Me.pnlIDPW.SuspendLayout()
        CType(Me.nudInv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(1270, 570)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Panel1)
        Me.TabPage2.Controls.Add(Me.dgvStrategy)
        Me.TabPage2.Location = New System.Drawing.Point(4, 24)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(1262, 542)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "策略"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnStopBackTest)
        Me.Panel1.Controls.Add(Me.Label11)
        Me.Panel1.Controls.Add(Me.btnRemoveStrategy)
        Me.Panel1.Controls.Add(Me.dtStart)
        Me.Panel1.Controls.Add(Me.btnQuoteCDF)
        Me.Panel1.Controls.Add(Me.cbFollow)
        Me.Panel1.Controls.Add(Me.grbQuoter)
        Me.Panel1.Controls.Add(Me.btnQuoteTMF)
        Me.Panel1.Controls.Add(Me.grbTarget)
        Me.Panel1.Controls.Add(Me.dtEnd)
        Me.Panel1.Controls.Add(Me.grbMarket)
        Me.Panel1.Controls.Add(Me.cbResetFirstRef)
        Me.Panel1.Controls.Add(Me.btnBackTest)
        Me.Panel1.Controls.Add(Me.btnDailyTest)
        Me.Panel1.Controls.Add(Me.lblEquityWarning)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.cbOneByOne)
        Me.Panel1.Controls.Add(Me.btnNextOne)
        Me.Panel1.Controls.Add(Me.tbxModifyStrategy)
        Me.Panel1.Controls.Add(Me.btnModifyStrategy)
        Me.Panel1.Controls.Add(Me.tbxCDF)
        Me.Panel1.Controls.Add(Me.tbxTMF)
        Me.Panel1.Location = New System.Drawing.Point(110, 111)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(427, 281)
        Me.Panel1.TabIndex = 49
        Me.Panel1.Visible = False
        '
        'btnStopBackTest
        '
        Me.btnStopBackTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnStopBackTest.Enabled = False
        Me.btnStopBackTest.Location = New System.Drawing.Point(96, 22)
        Me.btnStopBackTest.Name = "btnStopBackTest"
        Me.btnStopBackTest.Size = New System.Drawing.Size(69, 23)
        Me.btnStopBackTest.TabIndex = 37
        Me.btnStopBackTest.Text = "停止回測"
        Me.ToolTip1.SetToolTip(Me.btnStopBackTest, "中止回測過程")
        Me.btnStopBackTest.UseVisualStyleBackColor = True
        Me.btnStopBackTest.Visible = False
        '
        'Label11
        '
        Me.Label11.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(148, 84)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(19, 15)
        Me.Label11.TabIndex = 8
        Me.Label11.Text = "to"
        Me.Label11.Visible = False
        '
        'btnRemoveStrategy
        '
        Me.btnRemoveStrategy.Location = New System.Drawing.Point(225, 190)
        Me.btnRemoveStrategy.Name = "btnRemoveStrategy"
        Me.btnRemoveStrategy.Size = New System.Drawing.Size(75, 23)
        Me.btnRemoveStrategy.TabIndex = 47
        Me.btnRemoveStrategy.Text = "移除策略"
        Me.btnRemoveStrategy.UseVisualStyleBackColor = True
        Me.btnRemoveStrategy.Visible = False
        '
        'dtStart
        '
        Me.dtStart.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.dtStart.Enabled = False
        Me.dtStart.Location = New System.Drawing.Point(6, 78)
        Me.dtStart.Margin = New System.Windows.Forms.Padding(2)
        Me.dtStart.Name = "dtStart"
        Me.dtStart.Size = New System.Drawing.Size(137, 23)
        Me.dtStart.TabIndex = 19
        Me.ToolTip1.SetToolTip(Me.dtStart, "開始日期")
        Me.dtStart.Visible = False
        '
        'btnQuoteCDF
        '
        Me.btnQuoteCDF.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnQuoteCDF.Location = New System.Drawing.Point(322, 217)
        Me.btnQuoteCDF.Name = "btnQuoteCDF"
        Me.btnQuoteCDF.Size = New System.Drawing.Size(75, 23)
        Me.btnQuoteCDF.TabIndex = 41
        Me.btnQuoteCDF.Text = "報價"
        Me.btnQuoteCDF.UseVisualStyleBackColor = True
        '
        'cbFollow
        '
        Me.cbFollow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbFollow.AutoSize = True
        Me.cbFollow.Checked = True
        Me.cbFollow.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbFollow.Location = New System.Drawing.Point(42, 194)
        Me.cbFollow.Name = "cbFollow"
        Me.cbFollow.Size = New System.Drawing.Size(50, 19)
        Me.cbFollow.TabIndex = 46
        Me.cbFollow.Text = "貼緊"
        Me.cbFollow.UseVisualStyleBackColor = True
        Me.cbFollow.Visible = False
        '
        'grbQuoter
        '
        Me.grbQuoter.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grbQuoter.Controls.Add(Me.rbTestQuoter)
        Me.grbQuoter.Controls.Add(Me.rbKgiQuoter)
        Me.grbQuoter.Location = New System.Drawing.Point(242, 113)
        Me.grbQuoter.Name = "grbQuoter"
        Me.grbQuoter.Size = New System.Drawing.Size(70, 71)
        Me.grbQuoter.TabIndex = 26
        Me.grbQuoter.TabStop = False
        Me.grbQuoter.Text = "報價"
        Me.ToolTip1.SetToolTip(Me.grbQuoter, "報價選歷史就是回測模式，會自動跳選" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "虛擬下單報價勾凱基，下單勾虛擬是即" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "時模擬，下單勾凱基就是實單。切換虛" &
        Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "擬再回凱基會更新庫存與權益。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'rbTestQuoter
        '
        Me.rbTestQuoter.AutoSize = True
        Me.rbTestQuoter.Location = New System.Drawing.Point(6, 46)
        Me.rbTestQuoter.Name = "rbTestQuoter"
        Me.rbTestQuoter.Size = New System.Drawing.Size(49, 19)
        Me.rbTestQuoter.TabIndex = 0
        Me.rbTestQuoter.Text = "歷史"
        Me.rbTestQuoter.UseVisualStyleBackColor = True
        '
        'rbKgiQuoter
        '
        Me.rbKgiQuoter.AutoSize = True
        Me.rbKgiQuoter.Checked = True
        Me.rbKgiQuoter.Location = New System.Drawing.Point(7, 23)
        Me.rbKgiQuoter.Name = "rbKgiQuoter"
        Me.rbKgiQuoter.Size = New System.Drawing.Size(49, 19)
        Me.rbKgiQuoter.TabIndex = 0
        Me.rbKgiQuoter.TabStop = True
        Me.rbKgiQuoter.Text = "凱基"
        Me.rbKgiQuoter.UseVisualStyleBackColor = True
        '
        'btnQuoteTMF
        '
        Me.btnQuoteTMF.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnQuoteTMF.Location = New System.Drawing.Point(322, 249)
        Me.btnQuoteTMF.Name = "btnQuoteTMF"
        Me.btnQuoteTMF.Size = New System.Drawing.Size(75, 23)
        Me.btnQuoteTMF.TabIndex = 41
        Me.btnQuoteTMF.Text = "報價"
        Me.ToolTip1.SetToolTip(Me.btnQuoteTMF, "商品名、買價、賣價、現價、漲停、跌停")
        Me.btnQuoteTMF.UseVisualStyleBackColor = True
        '
        'grbTarget
        '
        Me.grbTarget.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grbTarget.Controls.Add(Me.rbETF)
        Me.grbTarget.Controls.Add(Me.rbindex)
        Me.grbTarget.Controls.Add(Me.rbStock)
        Me.grbTarget.Enabled = False
        Me.grbTarget.Location = New System.Drawing.Point(322, 92)
        Me.grbTarget.Name = "grbTarget"
        Me.grbTarget.Size = New System.Drawing.Size(84, 78)
        Me.grbTarget.TabIndex = 33
        Me.grbTarget.TabStop = False
        Me.grbTarget.Text = "標的物類"
        Me.ToolTip1.SetToolTip(Me.grbTarget, "切換選項更新商品下拉選單")
        Me.grbTarget.Visible = False
        '
        'rbETF
        '
        Me.rbETF.AutoSize = True
        Me.rbETF.Location = New System.Drawing.Point(6, 57)
        Me.rbETF.Name = "rbETF"
        Me.rbETF.Size = New System.Drawing.Size(45, 19)
        Me.rbETF.TabIndex = 0
        Me.rbETF.Text = "ETF"
        Me.rbETF.UseVisualStyleBackColor = True
        '
        'rbindex
        '
        Me.rbindex.AutoSize = True
        Me.rbindex.Location = New System.Drawing.Point(6, 19)
        Me.rbindex.Name = "rbindex"
        Me.rbindex.Size = New System.Drawing.Size(49, 19)
        Me.rbindex.TabIndex = 0
        Me.rbindex.Text = "指數"
        Me.rbindex.UseVisualStyleBackColor = True
        '
        'rbStock
        '
        Me.rbStock.AutoSize = True
        Me.rbStock.Location = New System.Drawing.Point(6, 38)
        Me.rbStock.Name = "rbStock"
        Me.rbStock.Size = New System.Drawing.Size(49, 19)
        Me.rbStock.TabIndex = 0
        Me.rbStock.Text = "個股"
        Me.rbStock.UseVisualStyleBackColor = True
        '
        'dtEnd
        '
        Me.dtEnd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.dtEnd.Enabled = False
        Me.dtEnd.Location = New System.Drawing.Point(172, 78)
        Me.dtEnd.Margin = New System.Windows.Forms.Padding(2)
        Me.dtEnd.Name = "dtEnd"
        Me.dtEnd.Size = New System.Drawing.Size(129, 23)
        Me.dtEnd.TabIndex = 19
        Me.ToolTip1.SetToolTip(Me.dtEnd, "結束日期")
        Me.dtEnd.Visible = False
        '
        'grbMarket
        '
        Me.grbMarket.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grbMarket.Controls.Add(Me.rbOpt)
        Me.grbMarket.Controls.Add(Me.rbFut)
        Me.grbMarket.Enabled = False
        Me.grbMarket.Location = New System.Drawing.Point(316, 20)
        Me.grbMarket.Name = "grbMarket"
        Me.grbMarket.Size = New System.Drawing.Size(72, 66)
        Me.grbMarket.TabIndex = 32
        Me.grbMarket.TabStop = False
        Me.grbMarket.Text = "市場別"
        Me.ToolTip1.SetToolTip(Me.grbMarket, "切換選項更新商品下拉選單")
        Me.grbMarket.Visible = False
        '
        'rbOpt
        '
        Me.rbOpt.AutoSize = True
        Me.rbOpt.Location = New System.Drawing.Point(6, 41)
        Me.rbOpt.Name = "rbOpt"
        Me.rbOpt.Size = New System.Drawing.Size(61, 19)
        Me.rbOpt.TabIndex = 0
        Me.rbOpt.Text = "選擇權"
        Me.rbOpt.UseVisualStyleBackColor = True
        '
        'rbFut
        '
        Me.rbFut.AutoSize = True
        Me.rbFut.Location = New System.Drawing.Point(6, 22)
        Me.rbFut.Name = "rbFut"
        Me.rbFut.Size = New System.Drawing.Size(49, 19)
        Me.rbFut.TabIndex = 0
        Me.rbFut.Text = "期貨"
        Me.rbFut.UseVisualStyleBackColor = True
        '
        'cbResetFirstRef
        '
        Me.cbResetFirstRef.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbResetFirstRef.AutoSize = True
        Me.cbResetFirstRef.Location = New System.Drawing.Point(18, 169)
        Me.cbResetFirstRef.Name = "cbResetFirstRef"
        Me.cbResetFirstRef.Size = New System.Drawing.Size(74, 19)
        Me.cbResetFirstRef.TabIndex = 45
        Me.cbResetFirstRef.Text = "首單重設"
        Me.cbResetFirstRef.UseVisualStyleBackColor = True
        Me.cbResetFirstRef.Visible = False
        '
        'btnBackTest
        '
        Me.btnBackTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnBackTest.Enabled = False
        Me.btnBackTest.Location = New System.Drawing.Point(171, 20)
        Me.btnBackTest.Name = "btnBackTest"
        Me.btnBackTest.Size = New System.Drawing.Size(74, 23)
        Me.btnBackTest.TabIndex = 20
        Me.btnBackTest.Text = "區間回測"
        Me.ToolTip1.SetToolTip(Me.btnBackTest, "連續期間的回測，開始前會先清除回報")
        Me.btnBackTest.UseVisualStyleBackColor = True
        Me.btnBackTest.Visible = False
        '
        'btnDailyTest
        '
        Me.btnDailyTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDailyTest.Enabled = False
        Me.btnDailyTest.Location = New System.Drawing.Point(171, 46)
        Me.btnDailyTest.Name = "btnDailyTest"
        Me.btnDailyTest.Size = New System.Drawing.Size(75, 23)
        Me.btnDailyTest.TabIndex = 27
        Me.btnDailyTest.Text = "逐日回測"
        Me.ToolTip1.SetToolTip(Me.btnDailyTest, "可逐日觀察策略回測，不清除累積回報")
        Me.btnDailyTest.UseVisualStyleBackColor = True
        Me.btnDailyTest.Visible = False
        '
        'lblEquityWarning
        '
        Me.lblEquityWarning.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblEquityWarning.AutoSize = True
        Me.lblEquityWarning.ForeColor = System.Drawing.Color.DarkRed
        Me.lblEquityWarning.Location = New System.Drawing.Point(96, 169)
        Me.lblEquityWarning.Name = "lblEquityWarning"
        Me.lblEquityWarning.Size = New System.Drawing.Size(139, 15)
        Me.lblEquityWarning.TabIndex = 17
        Me.lblEquityWarning.Text = "小於所有策略的權益總和"
        Me.lblEquityWarning.Visible = False
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label4.Location = New System.Drawing.Point(251, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(24, 17)
        Me.Label4.TabIndex = 34
        Me.Label4.Text = "tip"
        Me.ToolTip1.SetToolTip(Me.Label4, "把畫面最小化可加快回測速度")
        Me.Label4.Visible = False
        '
        'Label5
        '
        Me.Label5.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label5.AutoSize = True
        Me.Label5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label5.Location = New System.Drawing.Point(251, 50)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(35, 17)
        Me.Label5.TabIndex = 34
        Me.Label5.Text = "note"
        Me.ToolTip1.SetToolTip(Me.Label5, "期交所僅提供前卅日的資料，取得後會儲存在" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "「文件/kgiSpider/Downloads」以供後日使用")
        Me.Label5.Visible = False
        '
        'cbOneByOne
        '
        Me.cbOneByOne.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbOneByOne.AutoSize = True
        Me.cbOneByOne.Enabled = False
        Me.cbOneByOne.Location = New System.Drawing.Point(6, 52)
        Me.cbOneByOne.Name = "cbOneByOne"
        Me.cbOneByOne.Size = New System.Drawing.Size(98, 19)
        Me.cbOneByOne.TabIndex = 35
        Me.cbOneByOne.Text = "逐筆成交檢視"
        Me.cbOneByOne.UseVisualStyleBackColor = True
        Me.cbOneByOne.Visible = False
        '
        'btnNextOne
        '
        Me.btnNextOne.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnNextOne.Enabled = False
        Me.btnNextOne.Location = New System.Drawing.Point(110, 49)
        Me.btnNextOne.Name = "btnNextOne"
        Me.btnNextOne.Size = New System.Drawing.Size(55, 23)
        Me.btnNextOne.TabIndex = 36
        Me.btnNextOne.Text = "下一筆"
        Me.btnNextOne.UseVisualStyleBackColor = True
        Me.btnNextOne.Visible = False
        '
        'tbxModifyStrategy
        '
        Me.tbxModifyStrategy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tbxModifyStrategy.Location = New System.Drawing.Point(6, 106)
        Me.tbxModifyStrategy.Name = "tbxModifyStrategy"
        Me.tbxModifyStrategy.Size = New System.Drawing.Size(100, 23)
        Me.tbxModifyStrategy.TabIndex = 38
        Me.tbxModifyStrategy.Visible = False
        '
        'btnModifyStrategy
        '
        Me.btnModifyStrategy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnModifyStrategy.Location = New System.Drawing.Point(6, 134)
        Me.btnModifyStrategy.Name = "btnModifyStrategy"
        Me.btnModifyStrategy.Size = New System.Drawing.Size(75, 23)
        Me.btnModifyStrategy.TabIndex = 39
        Me.btnModifyStrategy.Text = "改策略"
        Me.btnModifyStrategy.UseVisualStyleBackColor = True
        Me.btnModifyStrategy.Visible = False
        '
        'tbxCDF
        '
        Me.tbxCDF.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tbxCDF.Location = New System.Drawing.Point(119, 219)
        Me.tbxCDF.Name = "tbxCDF"
        Me.tbxCDF.Size = New System.Drawing.Size(196, 23)
        Me.tbxCDF.TabIndex = 40
        Me.tbxCDF.Text = "CDFE5,920,922,921,1100,800"
        '
        'tbxTMF
        '
        Me.tbxTMF.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tbxTMF.Location = New System.Drawing.Point(119, 251)
        Me.tbxTMF.Name = "tbxTMF"
        Me.tbxTMF.Size = New System.Drawing.Size(196, 23)
        Me.tbxTMF.TabIndex = 40
        Me.tbxTMF.Text = "TMFE5,21000,21001,21001,23000,19000"
        '
        'dgvStrategy
        '
        Me.dgvStrategy.AllowUserToAddRows = False
        Me.dgvStrategy.AllowUserToDeleteRows = False
        Me.dgvStrategy.AllowUserToOrderColumns = True
        Me.dgvStrategy.ColumnHeadersHeight = 34
        Me.dgvStrategy.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvStrategy.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvStrategy.Location = New System.Drawing.Point(3, 3)
        Me.dgvStrategy.Name = "dgvStrategy"
        Me.dgvStrategy.ReadOnly = True
        Me.dgvStrategy.RowHeadersWidth = 20
        Me.dgvStrategy.RowTemplate.Height = 25
        Me.dgvStrategy.Size = New System.Drawing.Size(1256, 536)
        Me.dgvStrategy.TabIndex = 0
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.dgvOrder)
        Me.TabPage3.Location = New System.Drawing.Point(4, 24)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(1262, 542)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "回報"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'dgvOrder
        '
        Me.dgvOrder.AllowUserToAddRows = False
        Me.dgvOrder.AllowUserToDeleteRows = False
        Me.dgvOrder.AllowUserToOrderColumns = True
        Me.dgvOrder.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvOrder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvOrder.Location = New System.Drawing.Point(0, 0)
        Me.dgvOrder.Name = "dgvOrder"
        Me.dgvOrder.ReadOnly = True
        Me.dgvOrder.RowHeadersVisible = False
        Me.dgvOrder.RowHeadersWidth = 62
        Me.dgvOrder.RowTemplate.Height = 25
        Me.dgvOrder.Size = New System.Drawing.Size(1262, 542)
        Me.dgvOrder.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.dgvInfo)
        Me.TabPage1.Location = New System.Drawing.Point(4, 24)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(1262, 542)
        Me.TabPage1.TabIndex = 3
        Me.TabPage1.Text = "報價"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'dgvInfo
        '
        Me.dgvInfo.AllowUserToAddRows = False
        Me.dgvInfo.AllowUserToDeleteRows = False
        Me.dgvInfo.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvInfo.Location = New System.Drawing.Point(0, 0)
        Me.dgvInfo.Margin = New System.Windows.Forms.Padding(2)
        Me.dgvInfo.Name = "dgvInfo"
        Me.dgvInfo.ReadOnly = True
        Me.dgvInfo.RowHeadersVisible = False
        Me.dgvInfo.RowHeadersWidth = 62
        Me.dgvInfo.RowTemplate.Height = 32
        Me.dgvInfo.Size = New System.Drawing.Size(1262, 542)
        Me.dgvInfo.TabIndex = 14
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.Location = New System.Drawing.Point(1369, 680)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'btnNewStrategy
        '
        Me.btnNewStrategy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnNewStrategy.Location = New System.Drawing.Point(2, 81)
        Me.btnNewStrategy.Name = "btnNewStrategy"
        Me.btnNewStrategy.Size = New System.Drawing.Size(59, 23)
        Me.btnNewStrategy.TabIndex = 4
        Me.btnNewStrategy.Text = "新策略"
        Me.ToolTip1.SetToolTip(Me.btnNewStrategy, "新增策略並轉到「策略」頁籤，新增策略後按表中設定來修改")
        Me.btnNewStrategy.UseVisualStyleBackColor = True
        '
        'lstR
        '
        Me.lstR.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstR.FormattingEnabled = True
        Me.lstR.HorizontalScrollbar = True
        Me.lstR.ItemHeight = 15
        Me.lstR.Location = New System.Drawing.Point(0, 0)
        Me.lstR.Margin = New System.Windows.Forms.Padding(2)
        Me.lstR.Name = "lstR"
        Me.lstR.Size = New System.Drawing.Size(313, 570)
        Me.lstR.TabIndex = 5
        '
        'cbStartWork
        '
        Me.cbStartWork.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbStartWork.AutoSize = True
        Me.cbStartWork.BackColor = System.Drawing.Color.LightCoral
        Me.cbStartWork.Location = New System.Drawing.Point(147, 667)
        Me.cbStartWork.Name = "cbStartWork"
        Me.cbStartWork.Size = New System.Drawing.Size(74, 19)
        Me.cbStartWork.TabIndex = 6
        Me.cbStartWork.Text = "開始運作"
        Me.ToolTip1.SetToolTip(Me.cbStartWork, "全部控制項沒有紅色才能真正下實單")
        Me.cbStartWork.UseVisualStyleBackColor = False
        '
        'tbxID
        '
        Me.tbxID.Location = New System.Drawing.Point(39, 6)
        Me.tbxID.Name = "tbxID"
        Me.tbxID.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbxID.Size = New System.Drawing.Size(82, 23)
        Me.tbxID.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(31, 15)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "帳號"
        '
        'tbxPW
        '
        Me.tbxPW.Location = New System.Drawing.Point(39, 35)
        Me.tbxPW.Name = "tbxPW"
        Me.tbxPW.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbxPW.Size = New System.Drawing.Size(82, 23)
        Me.tbxPW.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 38)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(31, 15)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "密碼"
        '
        'btnLogin
        '
        Me.btnLogin.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLogin.BackColor = System.Drawing.Color.LightCoral
        Me.btnLogin.Location = New System.Drawing.Point(147, 588)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(75, 23)
        Me.btnLogin.TabIndex = 2
        Me.btnLogin.Text = "登入"
        Me.btnLogin.UseVisualStyleBackColor = False
        '
        'cbAccount
        '
        Me.cbAccount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbAccount.BackColor = System.Drawing.Color.LightCoral
        Me.cbAccount.FormattingEnabled = True
        Me.cbAccount.Location = New System.Drawing.Point(68, 641)
        Me.cbAccount.Name = "cbAccount"
        Me.cbAccount.Size = New System.Drawing.Size(153, 23)
        Me.cbAccount.TabIndex = 10
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 646)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 15)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "期貨帳號"
        '
        'cbComm
        '
        Me.cbComm.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbComm.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbComm.FormattingEnabled = True
        Me.cbComm.Location = New System.Drawing.Point(394, 589)
        Me.cbComm.Name = "cbComm"
        Me.cbComm.Size = New System.Drawing.Size(128, 23)
        Me.cbComm.TabIndex = 12
        '
        'cbInstId
        '
        Me.cbInstId.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbInstId.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbInstId.FormattingEnabled = True
        Me.cbInstId.Location = New System.Drawing.Point(394, 614)
        Me.cbInstId.Name = "cbInstId"
        Me.cbInstId.Size = New System.Drawing.Size(128, 23)
        Me.cbInstId.TabIndex = 13
        Me.ToolTip1.SetToolTip(Me.cbInstId, "回測模式輸入商品新增策略")
        '
        'Label10
        '
        Me.Label10.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 668)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(55, 15)
        Me.Label10.TabIndex = 15
        Me.Label10.Text = "權益總值"
        '
        'tbxEquity
        '
        Me.tbxEquity.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tbxEquity.Enabled = False
        Me.tbxEquity.Location = New System.Drawing.Point(67, 665)
        Me.tbxEquity.Name = "tbxEquity"
        Me.tbxEquity.Size = New System.Drawing.Size(72, 23)
        Me.tbxEquity.TabIndex = 16
        Me.tbxEquity.Text = "0"
        Me.tbxEquity.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'btnNewQuote
        '
        Me.btnNewQuote.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnNewQuote.Location = New System.Drawing.Point(2, 56)
        Me.btnNewQuote.Name = "btnNewQuote"
        Me.btnNewQuote.Size = New System.Drawing.Size(59, 23)
        Me.btnNewQuote.TabIndex = 21
        Me.btnNewQuote.Text = "重報價"
        Me.ToolTip1.SetToolTip(Me.btnNewQuote, "重新呼叫並取得報價表中商品的報價")
        Me.btnNewQuote.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(8, 12)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.lstR)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.TabControl1)
        Me.SplitContainer1.Size = New System.Drawing.Size(1587, 570)
        Me.SplitContainer1.SplitterDistance = 313
        Me.SplitContainer1.TabIndex = 22
        '
        'tbxComm
        '
        Me.tbxComm.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tbxComm.Enabled = False
        Me.tbxComm.Location = New System.Drawing.Point(63, 48)
        Me.tbxComm.Name = "tbxComm"
        Me.tbxComm.Size = New System.Drawing.Size(60, 23)
        Me.tbxComm.TabIndex = 43
        '
        'nudTMF
        '
        Me.nudTMF.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.nudTMF.Enabled = False
        Me.nudTMF.Location = New System.Drawing.Point(129, 80)
        Me.nudTMF.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudTMF.Name = "nudTMF"
        Me.nudTMF.Size = New System.Drawing.Size(68, 23)
        Me.nudTMF.TabIndex = 42
        Me.nudTMF.Value = New Decimal(New Integer() {21001, 0, 0, 0})
        '
        'nudCDF
        '
        Me.nudCDF.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.nudCDF.Enabled = False
        Me.nudCDF.Location = New System.Drawing.Point(129, 48)
        Me.nudCDF.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudCDF.Name = "nudCDF"
        Me.nudCDF.Size = New System.Drawing.Size(68, 23)
        Me.nudCDF.TabIndex = 42
        Me.nudCDF.Value = New Decimal(New Integer() {921, 0, 0, 0})
        '
        'btnClearOrder
        '
        Me.btnClearOrder.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnClearOrder.Location = New System.Drawing.Point(66, 5)
        Me.btnClearOrder.Name = "btnClearOrder"
        Me.btnClearOrder.Size = New System.Drawing.Size(60, 23)
        Me.btnClearOrder.TabIndex = 23
        Me.btnClearOrder.Text = "全刪單"
        Me.ToolTip1.SetToolTip(Me.btnClearOrder, "把回報表中的有效委託全部取消")
        Me.btnClearOrder.UseVisualStyleBackColor = True
        '
        'btnClearMessage
        '
        Me.btnClearMessage.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnClearMessage.Location = New System.Drawing.Point(246, 588)
        Me.btnClearMessage.Name = "btnClearMessage"
        Me.btnClearMessage.Size = New System.Drawing.Size(75, 23)
        Me.btnClearMessage.TabIndex = 24
        Me.btnClearMessage.Text = "清訊息"
        Me.ToolTip1.SetToolTip(Me.btnClearMessage, "清除訊息視窗並儲存到「程式目錄/Msg」之下")
        Me.btnClearMessage.UseVisualStyleBackColor = True
        '
        'btnSaveStrategy
        '
        Me.btnSaveStrategy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSaveStrategy.Location = New System.Drawing.Point(3, 6)
        Me.btnSaveStrategy.Margin = New System.Windows.Forms.Padding(2)
        Me.btnSaveStrategy.Name = "btnSaveStrategy"
        Me.btnSaveStrategy.Size = New System.Drawing.Size(58, 23)
        Me.btnSaveStrategy.TabIndex = 25
        Me.btnSaveStrategy.Text = "存策略"
        Me.ToolTip1.SetToolTip(Me.btnSaveStrategy, "策略儲存在「我的文件/kgiSpider/strategy.json」")
        Me.btnSaveStrategy.UseVisualStyleBackColor = True
        '
        'btnReadStrategy
        '
        Me.btnReadStrategy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnReadStrategy.Location = New System.Drawing.Point(2, 31)
        Me.btnReadStrategy.Margin = New System.Windows.Forms.Padding(2)
        Me.btnReadStrategy.Name = "btnReadStrategy"
        Me.btnReadStrategy.Size = New System.Drawing.Size(59, 23)
        Me.btnReadStrategy.TabIndex = 25
        Me.btnReadStrategy.Text = "讀策略"
        Me.ToolTip1.SetToolTip(Me.btnReadStrategy, "讀取strategy.json加到策略與報價")
        Me.btnReadStrategy.UseVisualStyleBackColor = True
        '
        'grbBroker
        '
        Me.grbBroker.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grbBroker.Controls.Add(Me.rbTestBroker)
        Me.grbBroker.Controls.Add(Me.rbKgiBroker)
        Me.grbBroker.Location = New System.Drawing.Point(250, 617)
        Me.grbBroker.Name = "grbBroker"
        Me.grbBroker.Size = New System.Drawing.Size(70, 71)
        Me.grbBroker.TabIndex = 26
        Me.grbBroker.TabStop = False
        Me.grbBroker.Text = "下單"
        Me.ToolTip1.SetToolTip(Me.grbBroker, "報價選歷史就是回測模式，會自動跳選" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "虛擬下單報價勾凱基，下單勾虛擬是即" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "時模擬，下單勾凱基就是實單。切換虛" &
        Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "擬再回凱基會更新庫存與權益。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'rbTestBroker
        '
        Me.rbTestBroker.AutoSize = True
        Me.rbTestBroker.Location = New System.Drawing.Point(6, 46)
        Me.rbTestBroker.Name = "rbTestBroker"
        Me.rbTestBroker.Size = New System.Drawing.Size(49, 19)
        Me.rbTestBroker.TabIndex = 0
        Me.rbTestBroker.Text = "虛擬"
        Me.rbTestBroker.UseVisualStyleBackColor = True
        '
        'rbKgiBroker
        '
        Me.rbKgiBroker.AutoSize = True
        Me.rbKgiBroker.Enabled = False
        Me.rbKgiBroker.Location = New System.Drawing.Point(7, 23)
        Me.rbKgiBroker.Name = "rbKgiBroker"
        Me.rbKgiBroker.Size = New System.Drawing.Size(49, 19)
        Me.rbKgiBroker.TabIndex = 0
        Me.rbKgiBroker.Text = "凱基"
        Me.rbKgiBroker.UseVisualStyleBackColor = True
        '
        'btnHandOrder
        '
        Me.btnHandOrder.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnHandOrder.Enabled = False
        Me.btnHandOrder.Location = New System.Drawing.Point(325, 669)
        Me.btnHandOrder.Margin = New System.Windows.Forms.Padding(2)
        Me.btnHandOrder.Name = "btnHandOrder"
        Me.btnHandOrder.Size = New System.Drawing.Size(85, 23)
        Me.btnHandOrder.TabIndex = 29
        Me.btnHandOrder.Text = "手動單介面"
        Me.ToolTip1.SetToolTip(Me.btnHandOrder, "顯示手動下單介面，頁籤會轉到「回報」")
        Me.btnHandOrder.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'lblTimer
        '
        Me.lblTimer.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTimer.AutoSize = True
        Me.lblTimer.Location = New System.Drawing.Point(1531, 684)
        Me.lblTimer.Name = "lblTimer"
        Me.lblTimer.Size = New System.Drawing.Size(55, 15)
        Me.lblTimer.TabIndex = 30
        Me.lblTimer.Text = "00:00:00"
        '
        'btnSaveIdPw
        '
        Me.btnSaveIdPw.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSaveIdPw.Location = New System.Drawing.Point(147, 617)
        Me.btnSaveIdPw.Name = "btnSaveIdPw"
        Me.btnSaveIdPw.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveIdPw.TabIndex = 31
        Me.btnSaveIdPw.Text = "存帳密"
        Me.ToolTip1.SetToolTip(Me.btnSaveIdPw, "帳密將儲存在「我的文件/kgiSpider/idpw.txt」")
        Me.btnSaveIdPw.UseVisualStyleBackColor = True
        '
        'btnClearCancel
        '
        Me.btnClearCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnClearCancel.Location = New System.Drawing.Point(66, 31)
        Me.btnClearCancel.Name = "btnClearCancel"
        Me.btnClearCancel.Size = New System.Drawing.Size(59, 23)
        Me.btnClearCancel.TabIndex = 44
        Me.btnClearCancel.Text = "清刪單"
        Me.ToolTip1.SetToolTip(Me.btnClearCancel, "將回報表中己刪的單子移除")
        Me.btnClearCancel.UseVisualStyleBackColor = True
        '
        'btnChangeInv
        '
        Me.btnChangeInv.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnChangeInv.Enabled = False
        Me.btnChangeInv.Location = New System.Drawing.Point(449, 668)
        Me.btnChangeInv.Name = "btnChangeInv"
        Me.btnChangeInv.Size = New System.Drawing.Size(75, 23)
        Me.btnChangeInv.TabIndex = 60
        Me.btnChangeInv.Text = "修改庫存量"
        Me.ToolTip1.SetToolTip(Me.btnChangeInv, "在虛擬單狀態。點選策略表中" & Global.Microsoft.VisualBasic.ChrW(8220) & "全部庫存" & Global.Microsoft.VisualBasic.ChrW(8221) & "欄位（可複選），" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "調整上面數字（正為多，負為空），再按下按鍵，可修改庫存量。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        Me.btnChangeInv.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(333, 592)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(55, 15)
        Me.Label6.TabIndex = 48
        Me.Label6.Text = "股期類別"
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(333, 620)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(55, 15)
        Me.Label7.TabIndex = 48
        Me.Label7.Text = "股期商品"
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label9.AutoSize = True
        Me.Label9.Enabled = False
        Me.Label9.Location = New System.Drawing.Point(35, 83)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(91, 15)
        Me.Label9.TabIndex = 49
        Me.Label9.Text = "TXF, MXF, TMF"
        '
        'cbxTestMode
        '
        Me.cbxTestMode.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbxTestMode.AutoSize = True
        Me.cbxTestMode.Enabled = False
        Me.cbxTestMode.Location = New System.Drawing.Point(16, 24)
        Me.cbxTestMode.Name = "cbxTestMode"
        Me.cbxTestMode.Size = New System.Drawing.Size(74, 19)
        Me.cbxTestMode.TabIndex = 50
        Me.cbxTestMode.Text = "測試模式"
        Me.cbxTestMode.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Enabled = False
        Me.Label12.Location = New System.Drawing.Point(14, 51)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(43, 15)
        Me.Label12.TabIndex = 51
        Me.Label12.Text = "商品名"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Enabled = False
        Me.Label13.Location = New System.Drawing.Point(129, 25)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(55, 15)
        Me.Label13.TabIndex = 51
        Me.Label13.Text = "輸入報價"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.cbxTestMode)
        Me.Panel2.Controls.Add(Me.Label13)
        Me.Panel2.Controls.Add(Me.nudCDF)
        Me.Panel2.Controls.Add(Me.Label12)
        Me.Panel2.Controls.Add(Me.nudTMF)
        Me.Panel2.Controls.Add(Me.tbxComm)
        Me.Panel2.Controls.Add(Me.Label9)
        Me.Panel2.Location = New System.Drawing.Point(1097, 584)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(212, 112)
        Me.Panel2.TabIndex = 52
        Me.Panel2.Visible = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(1326, 581)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(262, 89)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox2.TabIndex = 53
        Me.PictureBox2.TabStop = False
        '
        'pnlControl
        '
        Me.pnlControl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pnlControl.Controls.Add(Me.btnSaveStrategy)
        Me.pnlControl.Controls.Add(Me.btnNewStrategy)
        Me.pnlControl.Controls.Add(Me.btnNewQuote)
        Me.pnlControl.Controls.Add(Me.btnClearOrder)
        Me.pnlControl.Controls.Add(Me.btnReadStrategy)
        Me.pnlControl.Controls.Add(Me.btnAggregate)
        Me.pnlControl.Controls.Add(Me.btnClearCancel)
        Me.pnlControl.Enabled = False
        Me.pnlControl.Location = New System.Drawing.Point(528, 584)
        Me.pnlControl.Name = "pnlControl"
        Me.pnlControl.Size = New System.Drawing.Size(133, 118)
        Me.pnlControl.TabIndex = 54
        '
        'btnAggregate
        '
        Me.btnAggregate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAggregate.Location = New System.Drawing.Point(66, 81)
        Me.btnAggregate.Name = "btnAggregate"
        Me.btnAggregate.Size = New System.Drawing.Size(59, 23)
        Me.btnAggregate.TabIndex = 44
        Me.btnAggregate.Text = "總成交"
        Me.btnAggregate.UseVisualStyleBackColor = True
        '
        'pnlIDPW
        '
        Me.pnlIDPW.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pnlIDPW.Controls.Add(Me.tbxID)
        Me.pnlIDPW.Controls.Add(Me.tbxPW)
        Me.pnlIDPW.Controls.Add(Me.Label1)
        Me.pnlIDPW.Controls.Add(Me.Label2)
        Me.pnlIDPW.Location = New System.Drawing.Point(6, 581)
        Me.pnlIDPW.Name = "pnlIDPW"
        Me.pnlIDPW.Size = New System.Drawing.Size(133, 62)
        Me.pnlIDPW.TabIndex = 56
        '
        'cbAutoClose
        '
        Me.cbAutoClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbAutoClose.AutoSize = True
        Me.cbAutoClose.Location = New System.Drawing.Point(326, 643)
        Me.cbAutoClose.Name = "cbAutoClose"
        Me.cbAutoClose.Size = New System.Drawing.Size(122, 19)
        Me.cbAutoClose.TabIndex = 57
        Me.cbAutoClose.Text = "清晨收盤自動關閉"
        Me.cbAutoClose.UseVisualStyleBackColor = True
        '
        'btnAlert
        '
        Me.btnAlert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAlert.Location = New System.Drawing.Point(1450, 680)
        Me.btnAlert.Name = "btnAlert"
        Me.btnAlert.Size = New System.Drawing.Size(75, 23)
        Me.btnAlert.TabIndex = 59
        Me.btnAlert.Text = "警語"
        Me.btnAlert.UseVisualStyleBackColor = True
        '
        'nudInv
        '
        Me.nudInv.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.nudInv.Enabled = False
        Me.nudInv.Location = New System.Drawing.Point(458, 641)
        Me.nudInv.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudInv.Minimum = New Decimal(New Integer() {10000, 0, 0, -2147483648})
        Me.nudInv.Name = "nudInv"
        Me.nudInv.Size = New System.Drawing.Size(66, 23)
        Me.nudInv.TabIndex = 61
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1598, 708)
        Me.Controls.Add(Me.nudInv)
        Me.Controls.Add(Me.btnChangeInv)
        Me.Controls.Add(Me.btnAlert)
        Me.Controls.Add(Me.cbAutoClose)
        Me.Controls.Add(Me.pnlIDPW)
        Me.Controls.Add(Me.pnlControl)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.btnSaveIdPw)
        Me.Controls.Add(Me.grbBroker)
        Me.Controls.Add(Me.lblTimer)
        Me.Controls.Add(Me.btnHandOrder)
        Me.Controls.Add(Me.btnClearMessage)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.tbxEquity)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.cbInstId)
        Me.Controls.Add(Me.cbComm)
        Me.Controls.Add(Me.cbAccount)
        Me.Controls.Add(Me.btnLogin)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cbStartWork)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainForm"
        Me.Text = "凱基蛛網"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.grbQuoter.ResumeLayout(False)
        Me.grbQuoter.PerformLayout()
        Me.grbTarget.ResumeLayout(False)
        Me.grbTarget.PerformLayout()
        Me.grbMarket.ResumeLayout(False)
        Me.grbMarket.PerformLayout()
        CType(Me.dgvStrategy, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        CType(Me.dgvOrder, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage1.ResumeLayout(False)
        CType(Me.dgvInfo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.nudTMF, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudCDF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbBroker.ResumeLayout(False)
        Me.grbBroker.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlControl.ResumeLayout(False)
        Me.pnlIDPW.ResumeLayout(False)
        Me.pnlIDPW.PerformLayout()
        CType(Me.nudInv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
