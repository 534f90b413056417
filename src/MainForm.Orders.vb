' Validates, prices and routes orders for the form, and wires broker events to the UI. SendOrder
' rounds the price to the tick that getTick derives from the instrument prefix and checks it
' against price limits. It then records the order in dicOrder and bindingOrder and hands it to
' either the backtest broker or the live KGI broker. getTick's stock and ETF branches depend on
' the prefix lists that rb_changed fills from the broker's product list, or that makeTestBroker
' loads from market.json when they are still empty. Account, balance and equity handlers move onto
' the UI thread before touching controls.
Imports System.IO
Imports System.Text.Json

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form


    Private WithEvents broker As IOrder
    Private WithEvents kgiBroker As KGI
    Private WithEvents testBroker As BrokerTest

    ''' <summary>
    ''' An empty orderId is replaced by one from the current broker. Every rejection returns an
    ''' already-completed False task, so callers can always await the result.
    ''' </summary>
    Friend Function SendOrder(instId As String, side As String, price As Double, vol As Double, orderType As String, orderId As String) As Task
        If orderId = "" Then
            orderId = broker.GetOrderId()
        End If
        ' Wraps from 9999 back to 0, giving the four-digit prefix of clientId. The counter
        ' advances even when the order is rejected below.
        intSeq = (intSeq + 1) Mod 10000
        Dim tick = getTick(instId, price)
        ' Buys round down to the tick and any other side rounds up, so the price never moves
        ' against the order. Example with tick 0.5 and price 52.3: buy gives Int(104.6)=104, so
        ' 52.0; sell gives -Int(-104.6)=105, so 52.5.
        Dim orderPrice As Decimal = If(side = "buy", Int(CDec(price) / tick) * tick, -Int(-CDec(price) / tick) * tick)
        ' Int truncates toward negative infinity, so 0.9 becomes 0 and -0.5 becomes -1; both are
        ' rejected below.
        Dim intVol As Integer = Int(vol)
        If cbStartWork.Checked = False Then
            addText("未開始運作")
            Return Task.FromResult(False)
        ElseIf intVol <= 0 Then
            addText("委託量須大於0")
            Return Task.FromResult(False)
        End If
        ' The limit check needs a quote and skips ids that contain a slash. It uses the rounded
        ' price even for non-limit orders, whose stored price is 0.
        If dicQuote.ContainsKey(instId) AndAlso Not instId.Contains("/"c) Then
            If orderPrice > dicQuote(instId).up Or orderPrice < dicQuote(instId).down Then
                addText("委託價超出漲跌停")
                Return Task.FromResult(False)
            End If
        End If
        Dim clientId = $"{intSeq.ToString("D4")}_{instId}_{side}"
        Dim order = New Order With {
            .orderId = orderId,
            .instId = instId,
            .side = side,
            .price = If(orderType = "limit", orderPrice, 0),
            .vol = intVol,
            .orderType = orderType,
            .status = "new",
            .clientId = clientId,
            .changeTime = Format(Now, "HH:mm:ss")
        }
        ' Over 9000 entries, up to 5000 finished orders are dropped in the dictionary's enumeration
        ' order; working orders stay, so their fills and cancels are still tracked.
        If Not dicOrder.ContainsKey(order.orderId) Then
            If dicOrder.Count > 9000 Then
                Dim od As Order = Nothing
                For Each strID In dicOrder.Where(Function(kv) Not kv.Value.boolActive).Select(Function(kv) kv.Key).Take(5000).ToArray
                    dicOrder.TryRemove(strID, od)
                    ' TryRemove hands back the removed order in od, which is then taken out of the
                    ' bound grid list.
                    bindingOrder.Remove(od)
                Next
                addText("委託單資料大於9000筆，已刪除前5000筆")
            End If
            ' The grid entry is added only when this call actually inserted the order, so a reused
            ' orderId adds no duplicate row.
            If dicOrder.TryAdd(order.orderId, order) Then
                addBindingOrder(order)
            End If
        End If

        orderTimes += 1
        ' Backtest path: the order reaches the simulator only when a quote exists for the
        ' instrument. The result is True either way.
        If broker Is testBroker And testBroker IsNot Nothing And rbTestBroker.Checked Then
            '' 回測
            Dim q As Quote = Nothing
            If dicQuote.TryGetValue(order.instId, q) Then
                testBroker.placeOrderWithQuote(order.orderId, order, q)
            End If
            If dicOrder.TryAdd(order.orderId, order) Then
                addBindingOrder(order)
            End If
            Return Task.FromResult(True)
        ElseIf broker Is kgiBroker And rbKgiBroker.Checked Then
            '' 實單測試
            Dim completion As New TaskCompletionSource(Of Boolean)
            SyncLock dicOrderCompletion
                dicOrderCompletion.Add(order.orderId, completion)
            End SyncLock
            kgiBroker.PlaceOrder(order.orderId, order)
            Return completion.Task
        End If
        ' Reached when no broker/radio pair matches. Nothing is sent, yet the order stays recorded
        ' and orderTimes has already been incremented.
        Return Task.FromResult(False)
    End Function
    ''' <summary>
    ''' The first three characters of instId pick the tick.
    ''' </summary>
    Public Function getTick(instId As String, price As Double) As Decimal
        Dim s = Mid(instId, 1, 3)
        Dim tick As Decimal
        Select Case s
            Case "TXF", "MXF", "MX1", "MX2", "MX3", "MX4", "MX5", "TMF"
                tick = 1
            Case "XIF", "SOF", "BTF", "G2F", "UDF", "UNF", "F1F", "E4F"
                tick = 1
            Case "EXF", "ZEF", "SHF", "GTF"
                tick = 0.05
            Case "FXF", "ZFF"
                tick = 0.2
            Case "TJF", "SPF"
                tick = 0.25
            Case "SXF", "TGF", "BRF"
                tick = 0.5
            Case "GDF"
                tick = 0.1
            Case "TXO", "TX1", "TX2", "TX3", "TX4", "TX5"
                ' Counting the thresholds at or below the price indexes the tick array. Example:
                ' price 75 passes 10 and 50, so the count is 2 and the tick is 1. Price 9.9 gives
                ' 0.1, and 1000 or more gives 10.
                tick = {0.1, 0.5, 1, 5, 10}(Enumerable.Count({10, 50, 500, 1000}, Function(x) x <= price))
            Case "TEO"
                tick = {0.005, 0.025, 0.05, 0.25, 0.5}(Enumerable.Count({0.5, 2.5, 25, 50}, Function(x) x <= price))
            Case "TFO"
                tick = {0.02, 0.1, 0.2, 1, 2}(Enumerable.Count({2, 10, 100, 200}, Function(x) x <= price))
            Case Else
                ' The first prefix list that contains s wins. These lists are empty until
                ' rb_changed or makeTestBroker fills them.
                Select Case True
                    Case strStockFut.Contains(s)
                        ' Example: price 120 passes 10, 50 and 100, so the index is 3 and the tick
                        ' is 0.5.
                        tick = {0.01, 0.05, 0.1, 0.5, 1, 5}(Enumerable.Count({10, 50, 100, 500, 1000}, Function(x) x <= price))
                    Case strEtfFut.Contains(s)
                        tick = If(price < 50, 0.01, 0.05)
                    Case strStockOpt.Contains(s)
                        tick = {0.01, 0.05, 0.1, 0.5, 1, 5}(Enumerable.Count({5, 15, 50, 150, 1000}, Function(x) x <= price))
                    Case strEtfOpt.Contains(s)
                        tick = {0.01, 0.05, 0.1, 0.5, 1, 5}(Enumerable.Count({5, 15, 50, 150, 1000}, Function(x) x <= price))
                    Case Else
                        tick = 900000
                End Select
        End Select
        Return tick
    End Function
    ''' <summary>
    ''' With "All", each strategy key is passed back in as the instrument filter, so only active
    ''' orders whose instId equals a strategy key are cancelled.
    ''' </summary>
    Private Function CancelAll(Optional strInstId As String = "All") As Task
        Dim lstTask As New Generic.List(Of Task)
        If strInstId = "All" Then
            '' A做出A台委託，B做出B台委託，需要有所區別避免誤刪
            For Each strAlgo In dicStrategy.Keys
                lstTask.Add(CancelAll(strAlgo))
            Next
        Else
            ' Only orders still marked active for exactly this instrument are cancelled, one
            ' CancelOrder task each.
            For Each str As String In (From od In dicOrder.Values
                             Where od.boolActive AndAlso od.instId = strInstId
                             ).Select(Function(od) od.orderId)

                lstTask.Add(CancelOrder(str))
            Next
        End If
        Dim taskAll = Task.WhenAll(lstTask)
        Dim taskDelay = Task.Delay(1000)
        ' The result completes after at most about one second. Cancels still pending keep running,
        ' and the caller cannot tell which task finished first.
        '' 如果taskDelay先完成，則表示取消時間已使用完畢，立即釋放調用await的函數
        Return Task.WhenAny(taskAll, taskDelay)
    End Function
    Private Sub clearAllOrder()
        ' Keys are copied first so that removing entries does not disturb the loop. The handler is
        ' detached so removed orders stop notifying the form.
        For Each strOrderId As String In dicOrder.Keys.ToList
            Dim od = dicOrder(strOrderId)
            RemoveHandler od.PropertyChanged, AddressOf od_PropertyChanged
            dicOrder.TryRemove(strOrderId, od)
            bindingOrder.Remove(od)
        Next
    End Sub
    Private Sub kgiBroker_OnAccount(lstAcc As List(Of String)) Handles kgiBroker.OnAccount
        ' Invoke blocks the broker thread until the UI thread has handled the list.
        If InvokeRequired Then
            Invoke(Sub() kgiBroker_OnAccount(lstAcc))
        Else
            For Each item In lstAcc
                ' Each entry is split on commas; only entries whose third field is "F" are used.
                ' The account id is the first two fields joined with an underscore.
                Dim ary = Split(item, ",")
                If ary(2) = "F" Then
                    Dim strAcc = $"{ary(0)}_{ary(1)}"
                    If Authenticate(strAcc) = strAcc Then
                        ' Each accepted account is selected as it is added, so the last accepted
                        ' one ends up selected. Its strAcc is set and equity is queried.
                        cbAccount.SelectedIndex = cbAccount.Items.Add(strAcc)
                        kgiBroker.strAcc = strAcc
                        kgiBroker.QueryEquity()
                    End If
                End If
            Next
            ' The live-broker radio is enabled only when at least one account was accepted.
            If cbAccount.Items.Count > 0 Then
                cbAccount.BackColor = Color.LightBlue
                rbKgiBroker.Enabled = True
            Else
                addText("沒有可用的交易帳號")
                cbAccount.BackColor = Color.LightCoral
            End If
        End If
    End Sub
    ''' <summary>
    ''' Bound only to the test broker's OnError; its messages go to the log.
    ''' </summary>
    Private Sub broker_OnError(strMsg As String) Handles testBroker.OnError
        addText(strMsg)
    End Sub
    Private Sub cbStartWork_CheckedChanged(sender As Object, e As EventArgs) Handles cbStartWork.CheckedChanged
        cbStartWork.BackColor = If(cbStartWork.Checked, Color.LightBlue, Color.LightCoral)
        ' startAllStrategy runs on both check and uncheck. While unchecked, SendOrder refuses
        ' every order.
        startAllStrategy()
    End Sub
    Private Sub cbAccount_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbAccount.SelectedIndexChanged
        If kgiBroker IsNot Nothing Then
            ' Keeps the broker's account in step with the combo. This also fires when OnAccount
            ' sets SelectedIndex.
            kgiBroker.strAcc = cbAccount.Text
        End If
    End Sub
    Private Sub rb_changed(sender As Object, e As EventArgs)
        Try
            If grbMarket.Enabled And grbTarget.Enabled Then
                ' A radio button's uncheck event is ignored, so switching within a group rebuilds
                ' the lists once. A Panel sender always rebuilds.
                If TypeOf sender Is Panel OrElse (TypeOf sender Is RadioButton AndAlso CType(sender, RadioButton).Checked = True) Then
                    cbComm.Items.Clear()
                    cbInstId.Items.Clear()
                    Dim strProdType As String = If(rbFut.Checked, "fut", "opt")
                    Dim strProdSubType As String
                    If rbindex.Checked Then
                        strProdSubType = "index"
                    ElseIf rbStock.Checked Then
                        strProdSubType = "stock"
                    Else
                        strProdSubType = "etf"
                    End If
                    For Each strComm In kgiBroker.getProductList(strProdType, strProdSubType)
                        cbComm.Items.Add(strComm)
                    Next
                    If rbFut.Checked And rbStock.Checked Then
                        ' Each refresh replaces the matching prefix list with the first three
                        ' characters of each product, and getTick reads these lists.
                        strStockFut = cbComm.Items.Cast(Of String).ToList.Select(Function(str) str.Substring(0, 3)).ToList
                    End If
                    If rbFut.Checked And rbETF.Checked Then
                        strEtfFut = cbComm.Items.Cast(Of String).ToList.Select(Function(str) str.Substring(0, 3)).ToList
                    End If
                    If rbFut.Checked And rbindex.Checked Then
                        strIndexFut = cbComm.Items.Cast(Of String).ToList.Select(Function(str) str.Substring(0, 3)).ToList
                    End If
                    If rbOpt.Checked And rbindex.Checked Then
                        strIndexOpt = cbComm.Items.Cast(Of String).ToList.Select(Function(str) str.Substring(0, 3)).ToList
                    End If
                    If rbOpt.Checked And rbStock.Checked Then
                        strStockOpt = cbComm.Items.Cast(Of String).ToList.Select(Function(str) str.Substring(0, 3)).ToList
                    End If
                    If rbOpt.Checked And rbETF.Checked Then
                        strEtfOpt = cbComm.Items.Cast(Of String).ToList.Select(Function(str) str.Substring(0, 3)).ToList
                    End If
                End If
            End If

        Catch
            ' Any exception here is swallowed after a log line, leaving the combos possibly
            ' half-filled.
            addText("rb_changed wrong")
        End Try
    End Sub
    Private Sub cbComm_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbComm.SelectedIndexChanged
        cbInstId.Items.Clear()
        If cbComm.Text <> "" Then
            ' The product text before the first "(" is the code sent to the broker. Ids containing
            ' a slash are left out of the list.
            Dim lstInstId = kgiBroker.getProductDetailList(Split(cbComm.Text, "(")(0))
            For Each instId In lstInstId
                If Not instId.Contains("/"c) Then
                    cbInstId.Items.Add(instId)
                End If
            Next
        End If
    End Sub
    Private Sub kgiBroker_OnBalance(accountId As String, balance As Dictionary(Of String, Integer)) Handles kgiBroker.OnBalance
        If InvokeRequired Then
            ' Uses BeginInvoke, so the broker thread does not wait.
            BeginInvoke(Sub() kgiBroker_OnBalance(accountId, balance))
        Else
            If accountId = cbAccount.Text Then
                ' Updates arrive only for the selected account. Strategies missing from the map
                ' are reset to 0.
                For Each strAlgoName In dicStrategy.Keys
                    Dim algo = dicStrategy.Item(strAlgoName)
                    If balance.Keys.Contains(strAlgoName) Then
                        algo.balance = balance(strAlgoName)
                    Else
                        algo.balance = 0
                    End If
                Next
            End If
        End If
    End Sub
    Private Sub kgiBroker_OnEquity(accountId As String, equity As Decimal) Handles kgiBroker.OnEquity
        If InvokeRequired Then
            Invoke(Sub() kgiBroker_OnEquity(accountId, equity))
        Else
            If accountId = cbAccount.Text Then
                tbxEquity.Text = equity
            End If
        End If
    End Sub
    Private Sub btnSaveStrategy_Click(sender As Object, e As EventArgs) Handles btnSaveStrategy.Click
        saveStrategy()
    End Sub
    Private Sub saveStrategy()
        Try
            Dim strJson = JsonSerializer.Serialize(dicStrategy.Values.ToList)
            ' The backtest and live modes keep separate strategy files under strPath.
            Dim strFilename = If(rbTestBroker.Checked, "strategy_test.json", "strategy.json")
            File.WriteAllText(Path.Combine(strPath, strFilename), strJson)
        Catch ex As Exception
            addText($"儲存策略失敗{ex.Message}")
        End Try
    End Sub
    Private Sub makeTestBroker()
        ' market.json is opened relative to the working directory. A missing file or key throws
        ' out of this method.
        Using sr As StreamReader = New StreamReader("market.json")
            Dim json As String = sr.ReadToEnd()
            Dim _market As Generic.Dictionary(Of String, Generic.List(Of String)) = JsonSerializer.Deserialize(Of Generic.Dictionary(Of String, Generic.List(Of String)))(json)
            ' Lists already filled from the live product list are kept; only empty ones are loaded
            ' from the file.
            If strIndexFut.Count = 0 Then
                strIndexFut = _market("IndexFut")
            End If
            If strIndexOpt.Count = 0 Then
                strIndexOpt = _market("IndexOpt")
            End If
            If strStockFut.Count = 0 Then
                strStockFut = _market("StockFut")
            End If
            If strStockOpt.Count = 0 Then
                strStockOpt = _market("StockOpt")
            End If
            If strEtfFut.Count = 0 Then
                strEtfFut = _market("EtfFut")
            End If
            If strEtfOpt.Count = 0 Then
                strEtfOpt = _market("EtfOpt")
            End If
        End Using
        ' The test broker is created only once and reused afterwards.
        If testBroker Is Nothing Then
            testBroker = New BrokerTest("test", "test", Me)
        End If
    End Sub
    Private Sub clearBindingOrder()
        ' Handlers are detached before clearing so the dropped rows stop calling
        ' od_PropertyChanged. dicOrder itself is left untouched.
        For Each od In bindingOrder
            RemoveHandler od.PropertyChanged, AddressOf od_PropertyChanged
        Next
        bindingOrder.Clear()
    End Sub
    Private Sub btnStopBackTest_Click(sender As Object, e As EventArgs) Handles btnStopBackTest.Click
        ' Only raises the flag; the backtest loop must read it to stop.
        boolStopBackTest = True
    End Sub
End Class
