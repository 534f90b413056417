Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Runs once per process, before the first use of MainForm. It caches Reply's public properties
    ''' and makes sure the four data folders exist beside the executable; CreateDirectory leaves a
    ''' folder that already exists as it is.
    ''' </summary>
    Shared Sub New()
        ReplyProps = GetType(Reply).GetProperties()
        strPath = AppDomain.CurrentDomain.BaseDirectory
        For Each strFolder In {"filled", "virtue", "Msg", "Downloads"}
            Directory.CreateDirectory(Path.Combine(strPath, strFolder))
        Next
    End Sub

    Sub New()
        ' 版面以 9pt 字型設計（AutoScaleDimensions 7x15），net48 預設字型較小會把按鈕縮到放不下文字
        Font = New Font(Font.FontFamily, 9.0!)
        InitializeComponent()

        ' Skip(1) drops the executable path, so args(0) is the first real argument, such as
        ' "/restart".
        args = Environment.GetCommandLineArgs().Skip(1).ToArray()
        ' Every collection is created here, before any handler or timer can touch it, so later
        ' code can assume none of them is Nothing.
        dicStrategy = New ConcurrentDictionary(Of String, Strategy)
        dicOrder = New ConcurrentDictionary(Of String, Order)
        dicQuote = New Dictionary(Of String, Quote)
        bindingStrategy = New BindingList(Of Strategy)
        bindingOrder = New BindingList(Of Order)
        bindingQuote = New BindingList(Of Quote)
        strStockFut = New List(Of String)
        strEtfFut = New List(Of String)
        strStockOpt = New List(Of String)
        strEtfOpt = New List(Of String)
        strIndexFut = New List(Of String)
        strIndexOpt = New List(Of String)
        dicSession = New Dictionary(Of String, String)
        dicTradeMonitor = New Dictionary(Of String, TradeMonitor)
        dicClearInv = New Dictionary(Of String, Date)
        dicInstIdSemaphores = New Dictionary(Of String, Threading.SemaphoreSlim)
        dicOrderCompletion = New Dictionary(Of String, TaskCompletionSource(Of Boolean))
        dicCancelCompletion = New ConcurrentDictionary(Of String, TaskCompletionSource(Of Boolean))
        dicCommRatio = New Dictionary(Of String, Integer)
        ' The contract codes start empty, so updateDataGridView's q.instId = strTMF test matches
        ' nothing until strTMF is set.
        strTXF = "" : strMXF = "" : strTMF = ""
        ' updateDataGridView compares the first three characters of an instId against these
        ' prefixes, so index contracts skip updateInLine.
        strIndices = {"TXF", "MXF", "TMF"}
        strAlert = "期貨交易具高度財務槓桿，行情劇烈變動時可能損失超過原始保證金。本程式依使用者設定自動委託，" &
            "不保證獲利，亦不保證委託、成交與回報即時正確；斷線、主機或程式異常皆可能造成損失。請自行評估風險並隨時監看部位。"

        dgvStrategy.DataSource = bindingStrategy
        ' The two button columns are added after DataSource is set, so they come after the columns
        ' generated from Strategy's properties.
        dgvStrategy.Columns.Add(New DataGridViewButtonColumn With {.Name = "Details", .HeaderText = "修改"})
        dgvStrategy.Columns.Add(New DataGridViewButtonColumn With {.Name = "Orders", .HeaderText = "檢視"})
        dgvOrder.DataSource = bindingOrder
        dgvInfo.DataSource = bindingQuote

        ' The five radio buttons and Panel1's visibility all share one handler, so any change to
        ' the filter re-runs rb_changed.
        For Each rb In {rbFut, rbOpt, rbindex, rbStock, rbETF}
            AddHandler rb.CheckedChanged, AddressOf rb_changed
        Next
        AddHandler Panel1.VisibleChanged, AddressOf rb_changed

        ' Line one of idpw.txt is the ID and line two is the password, protected with DPAPI for
        ' the current Windows user and stored as Base64. A file with fewer than two lines leaves
        ' both boxes empty.
        Dim strIdPw = Path.Combine(strPath, "idpw.txt")
        If File.Exists(strIdPw) Then
            Dim lines = File.ReadAllLines(strIdPw)
            If lines.Length >= 2 Then
                tbxID.Text = lines(0)
                Try
                    ' Invalid Base64 or a failed Unprotect throws, which falls through to the
                    ' plain-text branch below.
                    tbxPW.Text = System.Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(lines(1)), Nothing, DataProtectionScope.CurrentUser))
                Catch
                    ' 舊版存的明碼照讀，下次存帳密時改存加密
                    tbxPW.Text = lines(1)
                End Try
            End If
        End If

        ' For example, "/restart crash" logs 重新啟動：crash. A lone "/restart" logs nothing here, but
        ' MainForm_Shown still clicks login.
        If args.Length > 1 AndAlso args(0) = "/restart" Then addText($"重新啟動：{args(1)}")
    End Sub

    ''' <summary>
    ''' /restart 重啟後以存檔帳密重新登入；runSpider.vbs 帶 rbTestBroker 時切換到虛擬下單
    ''' </summary>
    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If args.Length > 0 AndAlso args(0) = "/restart" Then btnLogin.PerformClick()
        ' The test broker is chosen when the argument appears anywhere in the list, not only at a
        ' fixed position.
        If args.Contains(NameOf(rbTestBroker)) Then rbTestBroker.Checked = True
    End Sub

    ''' <summary>
    ''' runSpider.vbs 帶 rbKgiBroker 重啟：授權帳號通過、凱基下單可選時才切換
    ''' </summary>
    Private Sub rbKgiBroker_EnabledChanged(sender As Object, e As EventArgs) Handles rbKgiBroker.EnabledChanged
        ' This handler runs each time Enabled toggles, but it switches only when the button has
        ' just become enabled.
        If rbKgiBroker.Enabled AndAlso args.Contains(NameOf(rbKgiBroker)) Then rbKgiBroker.Checked = True
    End Sub

    ''' <summary>
    ''' testBroker 與 kgiBroker 的委託回報：成交寫入成交檔，委託狀態由 newOrder 更新（SendOrder 已存的委託沿用原單）
    ''' </summary>
    Private Sub broker_OnReply(re As Reply) Handles testBroker.OnReply, kgiBroker.OnReply
        ' Replies can arrive off the UI thread. The synchronous Invoke re-enters this method on
        ' the UI thread, so writeFilled and newOrder always run there, with a fill written before
        ' its order is updated.
        If InvokeRequired Then
            Invoke(Sub() broker_OnReply(re))
            Return
        End If
        If re.replyType = "filled" Then writeFilled(re)
        newOrder(re)
    End Sub

    ''' <summary>
    ''' The row is found through the cached Quote for this instId, not through q itself. When the
    ''' instId is not cached or not bound, nothing is redrawn.
    ''' </summary>
    Private Sub refreshQuoteList(q As Quote)
        Dim q0 As Quote = Nothing
        If dicQuote.TryGetValue(q.instId, q0) Then
            ' ResetItem refreshes only this row of dgvInfo, not the whole grid.
            Dim i = bindingQuote.IndexOf(q0)
            If i >= 0 Then bindingQuote.ResetItem(i)
        End If
    End Sub

    ''' <summary>
    ''' 凱基報價併入 q0 與策略；策略商品五檔變動先重排委託線（q0 尚為舊五檔），TMF 報價更新所有策略
    ''' </summary>
    Private Function updateDataGridView(q As Quote, q0 As Quote, drS As Strategy) As Quote
        ' An instId shorter than three characters makes Substring throw.
        If q.isBidAsk AndAlso drS IsNot Nothing AndAlso Not strIndices.Contains(q.instId.Substring(0, 3)) Then
            updateInLine(q, q0, drS)
        End If
        updateQuote(q, q0, drS)
        If q.instId = strTMF Then tmfQuote(q)
        Return q0
    End Function

    ''' <summary>
    ''' As an Async Sub it cannot be awaited, so callers return before the removal happens. Orders
    ''' are cancelled first, and only then are the strategy and its monitor dropped.
    ''' </summary>
    Friend Async Sub removeStrategy(strInstId As String)
        Dim drS As Strategy = Nothing
        If Not dicStrategy.TryGetValue(strInstId, drS) Then
            addText($"不存在{strInstId}的策略")
            Return
        End If
        Await CancelAll(strInstId)
        dicStrategy.TryRemove(strInstId, drS)
        bindingStrategy.Remove(drS)
        dicTradeMonitor.Remove(strInstId)
        addText($"已移除{strInstId}的策略")
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The new state is the opposite of Panel1's, so the two panels and all their children
        ' always end up with the same visibility.
        Dim boolShow = Not Panel1.Visible
        For Each ctl In Panel1.Controls.Cast(Of Control).Concat(Panel2.Controls.Cast(Of Control)).Concat({Panel1, Panel2})
            ctl.Visible = boolShow
        Next
    End Sub
End Class
