<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Settings
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.cbActive = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbxPriceInIndex = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tbxRef = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.nudInValueUp = New System.Windows.Forms.NumericUpDown()
        Me.nudInValueDown = New System.Windows.Forms.NumericUpDown()
        Me.nudMinStep = New System.Windows.Forms.NumericUpDown()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.WebView21 = New Microsoft.Web.WebView2.WinForms.WebView2()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbxInValue = New System.Windows.Forms.TextBox()
        Me.cbRemove = New System.Windows.Forms.CheckBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.cbbAfterDown = New System.Windows.Forms.ComboBox()
        Me.cbbAfterUp = New System.Windows.Forms.ComboBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnSet = New System.Windows.Forms.Button()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.nudVol = New System.Windows.Forms.NumericUpDown()
        Me.nudOrderN = New System.Windows.Forms.NumericUpDown()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.nudMinGap = New System.Windows.Forms.NumericUpDown()
        Me.nudStopUp = New System.Windows.Forms.NumericUpDown()
        Me.nudStopDown = New System.Windows.Forms.NumericUpDown()
        CType(Me.nudInValueUp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudInValueDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMinStep, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.WebView21, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudVol, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudOrderN, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMinGap, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudStopUp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudStopDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cbActive
        '
        Me.cbActive.AutoSize = True
        Me.cbActive.Location = New System.Drawing.Point(12, 45)
        Me.cbActive.Name = "cbActive"
        Me.cbActive.Size = New System.Drawing.Size(74, 19)
        Me.cbActive.TabIndex = 1
        Me.cbActive.Text = "啟動策略"
        Me.cbActive.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(20, 173)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(31, 15)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "現價"
        '
        'tbxPriceInIndex
        '
        Me.tbxPriceInIndex.Enabled = False
        Me.tbxPriceInIndex.Location = New System.Drawing.Point(57, 165)
        Me.tbxPriceInIndex.Name = "tbxPriceInIndex"
        Me.tbxPriceInIndex.Size = New System.Drawing.Size(100, 23)
        Me.tbxPriceInIndex.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.IndianRed
        Me.Label5.Location = New System.Drawing.Point(12, 128)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(43, 15)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "參考價"
        '
        'tbxRef
        '
        Me.tbxRef.Location = New System.Drawing.Point(57, 128)
        Me.tbxRef.Name = "tbxRef"
        Me.tbxRef.Size = New System.Drawing.Size(100, 23)
        Me.tbxRef.TabIndex = 1
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.ForeColor = System.Drawing.Color.IndianRed
        Me.Label6.Location = New System.Drawing.Point(8, 297)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(43, 15)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "庫存值"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(14, 377)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(31, 15)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "下限"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(14, 348)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(31, 15)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "上限"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.ForeColor = System.Drawing.Color.IndianRed
        Me.Label11.Location = New System.Drawing.Point(8, 77)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(55, 15)
        Me.Label11.TabIndex = 2
        Me.Label11.Text = "最小價差"
        '
        'nudInValueUp
        '
        Me.nudInValueUp.Increment = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.nudInValueUp.Location = New System.Drawing.Point(57, 345)
        Me.nudInValueUp.Name = "nudInValueUp"
        Me.nudInValueUp.Size = New System.Drawing.Size(100, 23)
        Me.nudInValueUp.TabIndex = 7
        '
        'nudInValueDown
        '
        Me.nudInValueDown.Increment = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.nudInValueDown.Location = New System.Drawing.Point(57, 373)
        Me.nudInValueDown.Maximum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.nudInValueDown.Minimum = New Decimal(New Integer() {100, 0, 0, -2147483648})
        Me.nudInValueDown.Name = "nudInValueDown"
        Me.nudInValueDown.Size = New System.Drawing.Size(100, 23)
        Me.nudInValueDown.TabIndex = 8
        '
        'nudMinStep
        '
        Me.nudMinStep.DecimalPlaces = 2
        Me.nudMinStep.Location = New System.Drawing.Point(69, 75)
        Me.nudMinStep.Name = "nudMinStep"
        Me.nudMinStep.Size = New System.Drawing.Size(51, 23)
        Me.nudMinStep.TabIndex = 5
        Me.nudMinStep.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(12, 12)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(74, 27)
        Me.btnOK.TabIndex = 7
        Me.btnOK.Text = "OK(更新)"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(92, 12)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(69, 27)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'WebView21
        '
        Me.WebView21.AllowExternalDrop = True
        Me.WebView21.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.WebView21.CreationProperties = Nothing
        Me.WebView21.DefaultBackgroundColor = System.Drawing.Color.White
        Me.WebView21.Location = New System.Drawing.Point(177, 11)
        Me.WebView21.Name = "WebView21"
        Me.WebView21.Size = New System.Drawing.Size(490, 563)
        Me.WebView21.TabIndex = 8
        Me.WebView21.ZoomFactor = 1R
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 319)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(31, 15)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "現值"
        '
        'tbxInValue
        '
        Me.tbxInValue.Enabled = False
        Me.tbxInValue.Location = New System.Drawing.Point(57, 316)
        Me.tbxInValue.Name = "tbxInValue"
        Me.tbxInValue.Size = New System.Drawing.Size(100, 23)
        Me.tbxInValue.TabIndex = 3
        '
        'cbRemove
        '
        Me.cbRemove.AutoSize = True
        Me.cbRemove.Location = New System.Drawing.Point(92, 46)
        Me.cbRemove.Margin = New System.Windows.Forms.Padding(2)
        Me.cbRemove.Name = "cbRemove"
        Me.cbRemove.Size = New System.Drawing.Size(74, 19)
        Me.cbRemove.TabIndex = 10
        Me.cbRemove.Text = "移除策略"
        Me.cbRemove.UseVisualStyleBackColor = True
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(16, 244)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(31, 15)
        Me.Label14.TabIndex = 2
        Me.Label14.Text = "下限"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(16, 215)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(31, 15)
        Me.Label18.TabIndex = 2
        Me.Label18.Text = "上限"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.ForeColor = System.Drawing.Color.IndianRed
        Me.Label19.Location = New System.Drawing.Point(8, 194)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(79, 15)
        Me.Label19.TabIndex = 2
        Me.Label19.Text = "操作價格區間"
        '
        'cbbAfterDown
        '
        Me.cbbAfterDown.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbbAfterDown.FormattingEnabled = True
        Me.cbbAfterDown.Items.AddRange(New Object() {"跟隨", "暫停", "平倉"})
        Me.cbbAfterDown.Location = New System.Drawing.Point(51, 447)
        Me.cbbAfterDown.Name = "cbbAfterDown"
        Me.cbbAfterDown.Size = New System.Drawing.Size(78, 23)
        Me.cbbAfterDown.TabIndex = 13
        '
        'cbbAfterUp
        '
        Me.cbbAfterUp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbbAfterUp.FormattingEnabled = True
        Me.cbbAfterUp.Items.AddRange(New Object() {"跟隨", "暫停", "平倉"})
        Me.cbbAfterUp.Location = New System.Drawing.Point(51, 418)
        Me.cbbAfterUp.Name = "cbbAfterUp"
        Me.cbbAfterUp.Size = New System.Drawing.Size(78, 23)
        Me.cbbAfterUp.TabIndex = 13
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.ForeColor = System.Drawing.Color.IndianRed
        Me.Label23.Location = New System.Drawing.Point(14, 400)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(79, 15)
        Me.Label23.TabIndex = 2
        Me.Label23.Text = "上下風控動作"
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.ForeColor = System.Drawing.Color.Red
        Me.Label24.Location = New System.Drawing.Point(8, 267)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(163, 15)
        Me.Label24.TabIndex = 2
        Me.Label24.Text = "在區間外強迫平倉並停止策略"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.IndianRed
        Me.Label3.Location = New System.Drawing.Point(126, 83)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(18, 15)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "%"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.Red
        Me.Label2.Location = New System.Drawing.Point(8, 108)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(151, 15)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "以下價格是指換算微台口數"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(14, 421)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(31, 15)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "上限"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(14, 450)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(31, 15)
        Me.Label10.TabIndex = 2
        Me.Label10.Text = "下限"
        '
        'btnSet
        '
        Me.btnSet.Location = New System.Drawing.Point(8, 146)
        Me.btnSet.Name = "btnSet"
        Me.btnSet.Size = New System.Drawing.Size(43, 23)
        Me.btnSet.TabIndex = 14
        Me.btnSet.Text = "set↑"
        Me.btnSet.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(20, 551)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(43, 15)
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "各單距"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.ForeColor = System.Drawing.Color.IndianRed
        Me.Label13.Location = New System.Drawing.Point(8, 473)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(55, 15)
        Me.Label13.TabIndex = 2
        Me.Label13.Text = "下單委託"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(16, 523)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(0, 15)
        Me.Label15.TabIndex = 2
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(20, 494)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(43, 15)
        Me.Label16.TabIndex = 2
        Me.Label16.Text = "單筆量"
        '
        'nudVol
        '
        Me.nudVol.Location = New System.Drawing.Point(69, 492)
        Me.nudVol.Name = "nudVol"
        Me.nudVol.Size = New System.Drawing.Size(62, 23)
        Me.nudVol.TabIndex = 7
        Me.nudVol.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudOrderN
        '
        Me.nudOrderN.Location = New System.Drawing.Point(69, 520)
        Me.nudOrderN.Name = "nudOrderN"
        Me.nudOrderN.Size = New System.Drawing.Size(62, 23)
        Me.nudOrderN.TabIndex = 8
        Me.nudOrderN.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(20, 520)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(43, 15)
        Me.Label17.TabIndex = 2
        Me.Label17.Text = "下單數"
        '
        'nudMinGap
        '
        Me.nudMinGap.Location = New System.Drawing.Point(69, 549)
        Me.nudMinGap.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudMinGap.Name = "nudMinGap"
        Me.nudMinGap.Size = New System.Drawing.Size(62, 23)
        Me.nudMinGap.TabIndex = 8
        Me.nudMinGap.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudStopUp
        '
        Me.nudStopUp.DecimalPlaces = 3
        Me.nudStopUp.Increment = New Decimal(New Integer() {1, 0, 0, 196608})
        Me.nudStopUp.Location = New System.Drawing.Point(57, 213)
        Me.nudStopUp.Name = "nudStopUp"
        Me.nudStopUp.Size = New System.Drawing.Size(100, 23)
        Me.nudStopUp.TabIndex = 7
        '
        'nudStopDown
        '
        Me.nudStopDown.DecimalPlaces = 3
        Me.nudStopDown.Increment = New Decimal(New Integer() {1, 0, 0, 196608})
        Me.nudStopDown.Location = New System.Drawing.Point(57, 241)
        Me.nudStopDown.Name = "nudStopDown"
        Me.nudStopDown.Size = New System.Drawing.Size(100, 23)
        Me.nudStopDown.TabIndex = 8
        '
        'Settings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(679, 587)
        Me.Controls.Add(Me.btnSet)
        Me.Controls.Add(Me.cbbAfterDown)
        Me.Controls.Add(Me.cbbAfterUp)
        Me.Controls.Add(Me.cbRemove)
        Me.Controls.Add(Me.WebView21)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.Label23)
        Me.Controls.Add(Me.nudMinStep)
        Me.Controls.Add(Me.nudMinGap)
        Me.Controls.Add(Me.nudOrderN)
        Me.Controls.Add(Me.nudStopDown)
        Me.Controls.Add(Me.nudInValueDown)
        Me.Controls.Add(Me.nudVol)
        Me.Controls.Add(Me.nudStopUp)
        Me.Controls.Add(Me.nudInValueUp)
        Me.Controls.Add(Me.Label18)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.tbxRef)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label24)
        Me.Controls.Add(Me.Label19)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.tbxInValue)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.tbxPriceInIndex)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cbActive)
        Me.Name = "Settings"
        Me.Text = "Settings"
        CType(Me.nudInValueUp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudInValueDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMinStep, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.WebView21, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudVol, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudOrderN, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMinGap, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudStopUp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudStopDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cbActive As CheckBox
    Friend WithEvents Label4 As Label
    Friend WithEvents tbxPriceInIndex As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents tbxRef As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents nudInValueUp As NumericUpDown
    Friend WithEvents nudInValueDown As NumericUpDown
    Friend WithEvents nudMinStep As NumericUpDown
    Friend WithEvents Button2 As Button
    Friend WithEvents WebView21 As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents tbxInValue As TextBox
    Friend WithEvents cbRemove As CheckBox
    Friend WithEvents Label14 As Label
    Friend WithEvents Label18 As Label
    Friend WithEvents Label19 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents cbbAfterUp As ComboBox
    Friend WithEvents cbbAfterDown As ComboBox
    Friend WithEvents Label24 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents btnSet As Button
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents nudVol As NumericUpDown
    Friend WithEvents nudOrderN As NumericUpDown
    Friend WithEvents Label17 As Label
    Friend WithEvents nudMinGap As NumericUpDown
    Friend WithEvents nudStopUp As NumericUpDown
    Friend WithEvents nudStopDown As NumericUpDown
End Class
