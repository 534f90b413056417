' Edits one Strategy object in a dialog. The constructor copies its fields into the controls, OK
' writes them back and closes with an OK result, and Cancel closes without writing. Two text boxes
' are data-bound directly to the Strategy, while every other field is copied by hand. On load, a
' WebView2 environment is created in a per-user folder and a local help page is shown.
Imports System.IO
Imports Microsoft.Web.WebView2.Core

Public Class Settings
    Sub New(stra As Strategy)

        ' 此為設計工具所需的呼叫。
        Font = New Font(Font.FontFamily, 9.0!)
        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。
        nudInValueUp.Maximum = Integer.MaxValue
        nudInValueUp.Minimum = 0

        nudInValueDown.Maximum = 0
        nudInValueDown.Minimum = Integer.MinValue

        nudStopUp.Maximum = Decimal.MaxValue
        ' The upper stop's minimum and the lower stop's maximum are tied to each other so the
        ' upper stop cannot fall below the lower one. The ValueChanged handlers keep this rule as
        ' the values change.
        nudStopUp.Minimum = nudStopDown.Value

        nudStopDown.Maximum = nudStopUp.Value
        nudStopDown.Minimum = 0

        drS = stra
        tbxPriceInIndex.DataBindings.Add("Text", drS, "priceInIndex")
        tbxInValue.DataBindings.Add("Text", drS, "InValue")
        cbActive.Checked = drS.active
        tbxRef.Text = drS.ref
        ' stepR is stored as a fraction and shown as a percent, so 0.005 displays as 0.5. The
        ' value is clamped to the control's range because assigning an out-of-range Value to a
        ' NumericUpDown throws.
        nudMinStep.Value = Math.Max(nudMinStep.Minimum, Math.Min(nudMinStep.Maximum, drS.stepR * 100))
        nudInValueUp.Value = drS.InValueUp
        nudInValueDown.Value = drS.InValueDown
        cbbAfterUp.SelectedItem = drS.afterUp
        cbbAfterDown.SelectedItem = drS.afterDown
        ' stopUp is assigned first so that its ValueChanged handler raises nudStopDown's maximum
        ' before stopDown is assigned.
        nudStopUp.Value = drS.stopUp
        nudStopDown.Value = drS.stopDown
        nudVol.Value = drS.vol
        nudOrderN.Value = drS.orderN
        nudMinGap.Value = Math.Max(nudMinGap.Minimum, Math.Min(nudMinGap.Maximum, drS.minGap))


    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Only the reference price is validated. On failure the dialog stays open and no field is
        ' written back.
        If Not IsNumeric(tbxRef.Text) Then
            MessageBox.Show("參考價須為數字", "錯誤", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        drS.active = cbActive.Checked
        drS.ref = tbxRef.Text
        ' Converts the percent back to a fraction, so 0.5 becomes 0.005.
        drS.stepR = nudMinStep.Value / 100D
        drS.InValueUp = nudInValueUp.Value
        drS.InValueDown = nudInValueDown.Value
        drS.stopUp = nudStopUp.Value
        drS.stopDown = nudStopDown.Value
        drS.afterUp = cbbAfterUp.SelectedItem
        drS.afterDown = cbbAfterDown.SelectedItem
        drS.vol = nudVol.Value
        drS.orderN = nudOrderN.Value
        drS.minGap = nudMinGap.Value



        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnSet_Click(sender As Object, e As EventArgs) Handles btnSet.Click
        ' Copies the price-in index text into the reference price box. The copied value is checked
        ' only when OK is pressed.
        tbxRef.Text = tbxPriceInIndex.Text
    End Sub

    Private Sub nudStopUp_ValueChanged(sender As Object, e As EventArgs) Handles nudStopUp.ValueChanged
        nudStopDown.Maximum = nudStopUp.Value
    End Sub

    Private Sub nudStopDown_ValueChanged(sender As Object, e As EventArgs) Handles nudStopDown.ValueChanged
        nudStopUp.Minimum = nudStopDown.Value
    End Sub

    ''' <summary>
    ''' This is the Strategy being edited. The two bound fields update through data binding, and all
    ''' other fields change only in btnOK_Click.
    ''' </summary>
    Dim drS As Strategy

    Private Async Sub Settings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim userDataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SpiderWebView2")
        ' webEnv is Shared, so each load replaces the environment for all Settings instances. It
        ' must be assigned before InitSettingsWebViewAsync, which passes it to
        ' EnsureCoreWebView2Async.
        webEnv = Await CoreWebView2Environment.CreateAsync(Nothing, userDataFolder)
        Me.Text = drS.instId
        Await InitSettingsWebViewAsync()
    End Sub

    Private Async Function InitSettingsWebViewAsync() As Task

        Try
            Await WebView21.EnsureCoreWebView2Async(Settings.webEnv)
            Dim url As String = "file:///" & System.Windows.Forms.Application.StartupPath & "/settingGuide.html"
            ' 將反斜線替換為斜線以符合 URL 格式
            url = url.Replace("\", "/")
            ' 設定 WebView 顯示本機檔案
            WebView21.Source = New Uri(url)
        Catch ex As Exception
            ' A failure only shows a message, and the settings controls remain usable.
            MessageBox.Show($"載入設定說明頁失敗：{ex.Message}", "錯誤", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    Shared webEnv As CoreWebView2Environment

End Class
