Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection

''' <summary>
''' 虛擬下單（rbTestBroker）下的 CDF 策略：ref 9.13、step 1%，TMF 23000/23001 時買價目標 1035、賣價目標 1065；
''' CDF 五檔每價 5 口，委託線依排隊位置各掛 3 口。
''' </summary>
Public Class VirtualBrokerTests
    ''' <summary>
    ''' Five levels a side, 5 lots each, five points apart: bids from 1035 down to 1015 and asks
    ''' from 1065 up to 1085.
    ''' </summary>
    Private Shared ReadOnly strBook As String = $"quote {CDF} bid=1035:5,1030:5,1025:5,1020:5,1015:5 ask=1065:5,1070:5,1075:5,1080:5,1085:5"

    Private Shared Function orders(app As App) As ConcurrentDictionary(Of String, Order)
        Return app.Member(Of ConcurrentDictionary(Of String, Order))("dicOrder")
    End Function

    ''' <summary>
    ''' 作用中委託的價格（由高到低）
    ''' </summary>
    Friend Shared Function working(app As App, strSide As String) As Decimal()
        ' Only orders with boolActive set are counted, so canceled and filled orders drop out of
        ' the ladder.
        Return app.UI(Function() orders(app).Values.Where(Function(o) o.instId = CDF AndAlso o.side = strSide AndAlso o.boolActive).
                          Select(Function(o) o.price).OrderByDescending(Function(p) p).ToArray())
    End Function

    ''' <summary>
    ''' 委託列畫出來的背景色（格式化時所給）
    ''' </summary>
    Private Shared Function shownBackColor(app As App, od As Order) As Color
        ' Reading FormattedValue of the order's first cell raises CellFormatting; the temporary
        ' handler records the BackColor given there and is removed at once, so it does not stay
        ' attached to the grid.
        Return app.UI(Function()
                          Dim c = Color.Empty
                          Dim h As DataGridViewCellFormattingEventHandler = Sub(s, e) c = e.CellStyle.BackColor
                          AddHandler app.Form.dgvOrder.CellFormatting, h
                          Dim v = app.Form.dgvOrder.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.DataBoundItem Is od).Cells(0).FormattedValue
                          RemoveHandler app.Form.dgvOrder.CellFormatting, h
                          Return c
                      End Function)
    End Function

    Private Shared Sub useTestBroker(app As App)
        app.Login()
        ' Clicking rbTestBroker must log the message that runSpider.vbs was changed to switch to
        ' virtual trading at start.
        app.UI(Sub() app.Form.rbTestBroker.PerformClick())
        Assert.True(app.HasMessage("修改runSpider.vbs啟動後切換到虛擬下單"))
    End Sub

    ''' <summary>
    ''' 登入、虛擬下單、由 cbComm / cbInstId 新增 CDF 策略，開始運作後開盤，等委託線掛好
    ''' </summary>
    Private Shared Sub startLadder(app As App)
        useTestBroker(app)
        ' 先有五檔再選商品：選商品時查詢的報價就帶著五檔，不必等訂閱
        app.Feed(strBook)
        Assert.True(app.Until(Function() app.Form.cbComm.Items.Count > 0))
        app.UI(Sub() app.Form.cbComm.SelectedItem = app.Form.cbComm.Items.Cast(Of String).First(Function(s) s.StartsWith("CDF")))
        app.UI(Sub()
                   app.Form.cbInstId.SelectedItem = CDF
                   app.Form.btnNewStrategy.PerformClick()
               End Sub)
        Assert.True(app.Until(Function() app.Form.dicStrategy.ContainsKey(CDF) AndAlso app.Member(Of Dictionary(Of String, Quote))("dicQuote")(CDF).bid5.Count = 5))
        app.UI(Sub()
                   Dim drS = app.Form.dicStrategy(CDF)
                   ' orderN 3 asks for three working orders per side, which is what the final wait
                   ' counts; vol 1 makes each order one lot.
                   drS.ref = 9.13D : drS.stepR = 0.01 : drS.vol = 1 : drS.orderN = 3 : drS.minGap = 1 : drS.active = True
               End Sub)
        ' The ladder prices are derived from the TMF quote, so TMF must be quoted before work
        ' starts.
        app.Feed($"quote {TMF} bid=23000:5 ask=23001:4 last=23001")
        Assert.True(app.Until(Function() app.Member(Of Dictionary(Of String, Quote))("dicQuote")(TMF).ask = 23001D))
        app.UI(Sub() app.Form.cbStartWork.Checked = True)
        ' Work is started first, then session state 2 is sent to every id; the ladder is expected
        ' only after both.
        app.Feed("session * 2 0")
        ' On timeout, all logged messages become the failure text.
        Assert.True(app.Until(Function() working(app, "buy").Length = 3 AndAlso working(app, "sell").Length = 3), String.Join(" | ", app.Messages()))
    End Sub

    <WeekdayFact>
    Sub StartWorkPlacesLadderFromTmfAndRenewsItWhenTmfMoves()
        Using app As New App
            startLadder(app)
            ' The buy ladder starts at the 1035 target and steps down one book level at a time;
            ' the sell ladder starts at 1065 and steps up.
            Assert.Equal({1035D, 1030D, 1025D}, working(app, "buy"))
            Assert.Equal({1075D, 1070D, 1065D}, working(app, "sell"))
            ' TMF 下移：買價目標 1025，1035、1030 刪單，往下補 1020、1015
            app.Feed($"quote {TMF} bid=22700:5 ask=22701:4")
            ' On failure, the failure text lists the buy prices actually working.
            Assert.True(app.Until(Function() working(app, "buy").SequenceEqual({1025D, 1020D, 1015D})), String.Join(",", working(app, "buy")))
            ' TMF 回到原價：委託線回到 1035、1030、1025
            app.Feed($"quote {TMF} bid=23000:5 ask=23001:4")
            Assert.True(app.Until(Function() working(app, "buy").SequenceEqual({1035D, 1030D, 1025D})), String.Join(",", working(app, "buy")))
            ' The strategy's own lstBuyOrders must follow the same cancels and replacements as the
            ' working orders.
            Assert.Equal({1035D, 1030D, 1025D}, app.UI(Function() app.Form.dicStrategy(CDF).lstBuyOrders.Select(Function(o) o.Price).OrderByDescending(Function(p) p).ToArray()))
            Assert.Equal({1075D, 1070D, 1065D}, working(app, "sell"))
            ' 盤中取消再勾開始運作：不等 TMF 變動就重掛委託線
            app.UI(Sub() app.Form.cbStartWork.Checked = False)
            Assert.True(app.Until(Function() working(app, "buy").Length = 0 AndAlso working(app, "sell").Length = 0))
            app.UI(Sub() app.Form.cbStartWork.Checked = True)
            Assert.True(app.Until(Function() working(app, "buy").Length = 3 AndAlso working(app, "sell").Length = 3), String.Join(" | ", app.Messages()))
            ' App.Errors must stay empty across the whole sequence of moves, cancels and restarts.
            Assert.Empty(App.Errors)
        End Using
    End Sub

    <WeekdayFact>
    Sub LowerStopLevelCancelsTheLadderAndStopsTheStrategy()
        Using app As New App
            startLadder(app)
            ' A stopDown of 1000000 is far above any price, so the next TMF quote is enough to
            ' trip the lower limit.
            app.UI(Sub() app.Form.dicStrategy(CDF).stopDown = 1000000)
            app.Feed($"quote {TMF} bid=23001:5 ask=23002:4")
            Assert.True(app.HasMessage("低於自設下限"))
            Assert.True(app.Until(Function() working(app, "buy").Length = 0 AndAlso working(app, "sell").Length = 0))
            ' Besides cancelling, the stop turns the strategy inactive and empties its buy list.
            Assert.False(app.UI(Function() app.Form.dicStrategy(CDF).active))
            Assert.Empty(app.UI(Function() app.Form.dicStrategy(CDF).lstBuyOrders))
        End Using
    End Sub

    <WeekdayFact>
    Sub VirtualFillMovesBalanceColoursRowAndAppendsToVirtueCsv()
        Using app As New App
            startLadder(app)
            Dim strCsv = Path.Combine(MainForm.strPath, "virtue", "virtue.csv")
            ' The baseline line count lets the check below look only at lines added by this test.
            Dim nLines = If(File.Exists(strCsv), File.ReadAllLines(strCsv).Length, 0)
            Dim od = app.UI(Function() orders(app).Values.Single(Function(o) o.instId = CDF AndAlso o.side = "buy" AndAlso o.price = 1035D))
            ' An ask at 1035 for 1 lot meets the resting 1035 buy, which fills and moves the
            ' balance to +1.
            app.Feed($"quote {CDF} ask=1035:1")
            Assert.True(app.Until(Function() od.status = "filled"))
            Assert.Equal(1, app.UI(Function() app.Form.dicStrategy(CDF).balance))
            ' 之後的新單插在最上面，顏色仍跟著各自的委託
            Assert.True(CBool(app.Call("SendOrder", CDF, "sell", 1100.0, 1.0, "limit", "")))
            Dim odNew = app.UI(Function() orders(app).Values.Single(Function(o) o.price = 1100D))
            ' 委託價照商品的 tick 取整：黃金期貨 tick 0.1，2000.1 不因浮點誤差少一檔
            Dim strGdf = "GDF" & CDF.Substring(3)
            ' The GDF id reuses the month part of the CDF id by dropping its first three
            ' characters.
            Assert.True(CBool(app.Call("SendOrder", strGdf, "buy", 2000.1, 1.0, "limit", "")))
            Assert.Equal(2000.1D, app.UI(Function() orders(app).Values.Single(Function(o) o.instId = strGdf).price))
            ' The filled order must be shown LightBlue and the newer unfilled one must not, so
            ' colour follows each order even after new rows are inserted at the top.
            Assert.Equal(Color.LightBlue, shownBackColor(app, od))
            Assert.NotEqual(Color.LightBlue, shownBackColor(app, odNew))
            ' Exactly one appended line must carry this order's filled status and id, and CDF buy
            ' 1 at 1035.
            Assert.Single(File.ReadAllLines(strCsv).Skip(nLines), Function(l) l.Contains($",filled,{od.orderId},") AndAlso l.Contains($",{CDF},buy,1035,1,"))
            ' The filled 1035 leaves the ladder, and no order has replaced it yet, so 1030 and
            ' 1025 remain.
            Assert.Equal({1030D, 1025D}, working(app, "buy"))
        End Using
    End Sub

    <WeekdayFact>
    Sub ClearOrderClearCancelAndClearMessageDoWhatTheirNamesSay()
        Using app As New App
            startLadder(app)
            app.UI(Sub() app.Form.btnClearOrder.PerformClick())
            ' btnClearOrder cancels all six ladder orders but keeps them in dicOrder, hence the
            ' count of 6.
            Assert.True(app.Until(Function() orders(app).Values.All(Function(o) o.status = "canceled")))
            Assert.Equal(6, app.UI(Function() orders(app).Count))

            ' btnClearCancel removes the canceled orders from both dicOrder and the grid.
            app.UI(Sub() app.Form.btnClearCancel.PerformClick())
            Assert.Equal(0, app.UI(Function() orders(app).Count))
            Assert.Equal(0, app.UI(Function() app.Form.dgvOrder.Rows.Count))
            ' 刪掉、清掉的委託離開委託線，TMF 一動就補掛
            app.Feed($"quote {TMF} bid=23001:5 ask=23002:4")
            Assert.True(app.Until(Function() working(app, "buy").Length = 3 AndAlso working(app, "sell").Length = 3), String.Join(" | ", app.Messages()))
            ' 委託超過 9000 筆時只刪已結束的委託，作用中的委託線照樣追蹤
            app.UI(Sub()
                       ' Together with the six re-placed ladder orders, 9000 filled orders bring
                       ' the count to 9006, which is over 9000 when SendOrder runs. The purge
                       ' keeps 3 buys and 4 sells, the 1100 sell included.
                       For i = 1 To 9000
                           orders(app).TryAdd($"old{i}", New Order With {.orderId = $"old{i}", .status = "filled"})
                       Next
                   End Sub)
            Assert.True(CBool(app.Call("SendOrder", CDF, "sell", 1100.0, 1.0, "limit", "")))
            Assert.True(app.HasMessage("委託單資料大於9000筆"))
            Assert.Equal(3, working(app, "buy").Length)
            Assert.Equal(4, working(app, "sell").Length)

            Dim strMsg = Path.Combine(MainForm.strPath, "Msg")
            ' Message files already present are recorded, so Except finds exactly one new file
            ' written by btnClearMessage.
            Dim lstOld = Directory.GetFiles(strMsg, "msg*.txt")
            ' The list is taken before the click; the new file must match it line for line, and
            ' the list box must be empty after the click.
            Dim lstMsg = app.UI(Function()
                                    Dim lst = app.Form.lstR.Items.Cast(Of String).ToList()
                                    app.Form.btnClearMessage.PerformClick()
                                    Assert.Empty(app.Form.lstR.Items)
                                    Return lst
                                End Function)
            Dim strFile = Directory.GetFiles(strMsg, "msg*.txt").Except(lstOld).Single()
            Assert.Equal(lstMsg, File.ReadAllLines(strFile))
            Assert.Contains(lstMsg, Function(m) m.Contains("修改runSpider.vbs啟動後切換到虛擬下單"))
        End Using
    End Sub

    <WeekdayFact>
    Sub RemoveStrategyCancelsItsWorkingOrdersAndRemovesIt()
        Using app As New App
            startLadder(app)
            app.UI(Sub() app.Form.removeStrategy(CDF))
            Assert.True(app.HasMessage($"已移除{CDF}的策略"))
            Assert.True(app.UI(Function() orders(app).Values.All(Function(o) o.status = "canceled")))
            Assert.False(app.UI(Function() app.Form.dicStrategy.ContainsKey(CDF)))
            Assert.DoesNotContain(CDF, app.UI(Function() app.Form.dgvStrategy.Rows.Cast(Of DataGridViewRow).Select(Function(r) CType(r.DataBoundItem, Strategy).instId).ToList()))
            ' Removing the strategy also drops its entry from dicTradeMonitor.
            Assert.False(app.Member(Of Dictionary(Of String, TradeMonitor))("dicTradeMonitor").ContainsKey(CDF))
        End Using
    End Sub

    <Fact>
    Sub ChangeInvAndModifyStrategyWriteTheSelectedCells()
        Using app As New App
            useTestBroker(app)
            Dim cell = Function(strId As String, strCol As String) app.Form.dgvStrategy.Rows.Cast(Of DataGridViewRow).
                First(Function(r) CType(r.DataBoundItem, Strategy).instId = strId).Cells(strCol)
            app.UI(Sub()
                       app.Form.dgvStrategy.ClearSelection()
                       ' Only the selected balance cells take the nudInv value. The selected TXF
                       ' ref cell stays 0, and TMF, which is not selected, keeps a balance of 0.
                       cell(TXF, "balance").Selected = True
                       cell(MXF, "balance").Selected = True
                       cell(TXF, "ref").Selected = True
                       app.Form.nudInv.Value = 5
                       app.Form.btnChangeInv.PerformClick()
                   End Sub)
            Assert.Equal(5, app.UI(Function() app.Form.dicStrategy(TXF).balance))
            Assert.Equal(5, app.UI(Function() app.Form.dicStrategy(MXF).balance))
            Assert.Equal(0D, app.UI(Function() app.Form.dicStrategy(TXF).ref))
            Assert.Equal(0, app.UI(Function() app.Form.dicStrategy(TMF).balance))

            ' 修改鈕在隱藏的 Panel1 上：呼叫它的處理常式
            app.UI(Sub()
                       app.Form.dgvStrategy.ClearSelection()
                       cell(TXF, "ref").Selected = True
                       cell(TMF, "ref").Selected = True
                       app.Form.tbxModifyStrategy.Text = "9.5"
                   End Sub)
            ' The handler is invoked by name with a null sender; only the two selected ref cells
            ' get 9.5, and MXF ref stays 0.
            app.Call("btnModifyStrategy_Click", Nothing, EventArgs.Empty)
            Assert.Equal(9.5D, app.UI(Function() app.Form.dicStrategy(TXF).ref))
            Assert.Equal(9.5D, app.UI(Function() app.Form.dicStrategy(TMF).ref))
            Assert.Equal(0D, app.UI(Function() app.Form.dicStrategy(MXF).ref))
        End Using
    End Sub

    Private Shared Sub setSecond(app As App, nAhead As Integer)
        ' The private bytSecond field is set by reflection to (Now.Second + nAhead) Mod 60. For
        ' example, at second 45 with nAhead 30 it becomes 15.
        app.UI(Sub() GetType(MainForm).GetField("bytSecond", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(app.Form, CByte((Now.Second + nAhead) Mod 60)))
    End Sub

    <WeekdayFact>
    Sub MinuteTimerStepQueriesEquityAndRunsTheInventoryCheck()
        Using app As New App
            app.Login()
            ' 每分鐘一步在秒數 = bytSecond 時執行：先移到 30 秒後，準備期間不執行
            setSecond(app, 30)
            app.Feed("session * 2 0")
            For Each strId In {TXF, MXF, TMF}
                app.Feed($"quote {strId} bid=23000:5 ask=23001:4 last=23001")
            Next
            ' 授權已通過的狀態由測試設定
            Dim kgi = app.Member(Of KGI)("kgiBroker")
            app.UI(Sub()
                       app.Form.cbAccount.SelectedIndex = app.Form.cbAccount.Items.Add("F020000_9123456")
                       ' strAcc is set directly on the broker along with the account box, so the
                       ' equity query has an account to use.
                       kgi.strAcc = "F020000_9123456"
                       app.Form.rbKgiBroker.Enabled = True
                       app.Form.rbKgiBroker.Checked = True
                   End Sub)
            ' Selecting the KGI broker with an account must fill tbxEquity.
            Assert.True(app.Until(Function() app.Form.tbxEquity.Text <> ""))
            Dim dicSession = app.Member(Of Dictionary(Of String, String))("dicSession")
            Assert.True(app.Until(Function() {TXF, MXF, TMF}.All(Function(s) dicSession.ContainsKey(s) AndAlso dicSession(s) = "2" AndAlso app.Form.dicStrategy(s).price > 0)))

            ' 總部位 = 30 口微台：應以 1 口大台、2 口小台賣出沖銷
            app.UI(Sub()
                       app.Form.cbStartWork.Checked = True
                       ' tbxEquity is emptied so that a new value proves the minute step ran.
                       app.Form.tbxEquity.Text = ""
                       app.Form.dicStrategy(TMF).balance = 30
                   End Sub)
            ' 設成兩秒後（計時器偶爾跳過一秒，最多再試兩次）
            For i = 1 To 3
                setSecond(app, 2)
                ' Each try moves the trigger second two seconds ahead and waits up to 4000.
                If app.Until(Function() app.Form.tbxEquity.Text <> "", 4000) Then Exit For
            Next
            ' The equity must read 1000000.
            Assert.Equal(1000000D, app.UI(Function() CDec(app.Form.tbxEquity.Text)))
            ' The inventory check must sell 1 TXF and 2 MXF at 20700.
            Assert.True(app.Until(Function() orders(app).Values.Any(Function(o) o.instId = TXF AndAlso o.side = "sell" AndAlso o.vol = 1 AndAlso o.price = 20700D) AndAlso
                                      orders(app).Values.Any(Function(o) o.instId = MXF AndAlso o.side = "sell" AndAlso o.vol = 2 AndAlso o.price = 20700D)),
                        String.Join(" | ", app.Messages()))
            ' No TMF order is sent, so the 30 lots are offset only through the larger contracts.
            Assert.False(app.UI(Function() orders(app).Values.Any(Function(o) o.instId = TMF)))
        End Using
    End Sub
End Class
