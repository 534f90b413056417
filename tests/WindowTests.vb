Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection

''' <summary>
''' Drives the trading main window through an App test harness the way a user would. It picks a
''' stock-futures contract, adds a strategy, and then clicks grid cells and buttons to open the
''' settings, order-ladder, five-level-quote, hand-order and aggregate windows. Each step runs on
''' the UI thread through app.UI. Each wait polls app.Until and asserts that the wait succeeded.
''' Most helpers need the CDF strategy that addStock creates, and the two order-sending tests also
''' need kgiReady to have run first. Windows are found through Application.OpenForms and checked by
''' reading their grids as pipe-joined text.
''' </summary>
Public Class WindowTests
    ''' <summary>
    ''' 使用者的方式新增個股期貨策略：cbComm 選 CDF、cbInstId 選近月契約、按 新增策略
    ''' </summary>
    Private Function addStock(app As App) As Strategy
        ' Waits until the product list has loaded, because selecting it earlier would find nothing
        ' and First would throw.
        Assert.True(app.Until(Function() app.Form.cbComm.Items.Cast(Of String).Any(Function(s) s.StartsWith("CDF"))), "cbComm 沒有 CDF")
        app.UI(Sub() app.Form.cbComm.SelectedItem = app.Form.cbComm.Items.Cast(Of String).First(Function(s) s.StartsWith("CDF")))
        app.UI(Sub() app.Form.cbInstId.SelectedItem = CDF)
        ' The quote for the contract must exist before the new strategy is created.
        Assert.True(app.Until(Function() app.Member(Of Dictionary(Of String, Quote))("dicQuote").ContainsKey(CDF)))
        app.UI(Sub() app.Form.btnNewStrategy.PerformClick())
        ' Waits for both the dictionary entry and its bound grid row, so that later clickCell
        ' calls can find the row index.
        Assert.True(app.Until(Function() app.Form.dicStrategy.ContainsKey(CDF) AndAlso rowOf(app.Form.dgvStrategy, app.Form.dicStrategy(CDF)) >= 0))
        Return app.UI(Function() app.Form.dicStrategy(CDF))
    End Function

    ''' <summary>
    ''' Matches rows by reference to the bound object and returns -1 when no row is bound to it, so
    ''' a row whose object was removed reports -1.
    ''' </summary>
    Private Function rowOf(dgv As DataGridView, item As Object) As Integer
        Dim r = dgv.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(x) x.DataBoundItem Is item)
        Return If(r Is Nothing, -1, r.Index)
    End Function

    ''' <summary>
    ''' 以滑鼠點擊的方式引發表格事件（OnCellContentClick / OnCellDoubleClick）；BeginInvoke，強制回應視窗不擋住測試
    ''' </summary>
    Private Sub clickCell(app As App, dgv As DataGridView, strEvent As String, strCol As String, item As Object)
        ' These handlers are protected, so reflection is the only way to raise them without real
        ' mouse input.
        Dim mi = GetType(DataGridView).GetMethod(strEvent, BindingFlags.Instance Or BindingFlags.NonPublic)
        app.UI(Sub()
                   ' The column and row indexes are read on the UI thread. If the item has no row,
                   ' the row index is -1.
                   Dim e As New DataGridViewCellEventArgs(dgv.Columns(strCol).Index, rowOf(dgv, item))
                   app.Form.BeginInvoke(Sub() mi.Invoke(dgv, {e}))
               End Sub)
    End Sub

    Private Function openForm(Of T As Form)(app As App) As T
        ' The failure message appends App.Errors so that an exception that stopped the window from
        ' opening shows in the test output.
        Assert.True(app.Until(Function() Application.OpenForms.OfType(Of T).Any(Function(f) f.Visible)), GetType(T).Name & " 未開啟" & String.Join(" | ", App.Errors))
        Return app.UI(Function() Application.OpenForms.OfType(Of T).First(Function(f) f.Visible))
    End Function

    Private Function cells(dgv As DataGridView) As String()
        ' Each row becomes one string with its cell values joined by "|". A cell with no value
        ' adds nothing, so an empty cell shows as adjacent separators or a leading "|".
        Return dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.Value)))).ToArray()
    End Function

    Private Function grids(ctl As Control) As List(Of DataGridView)
        ' Searches depth-first in Controls order without looking inside a found grid, so index 0
        ' is the first grid in layout order.
        Return ctl.Controls.Cast(Of Control).SelectMany(Function(c) If(TypeOf c Is DataGridView, {CType(c, DataGridView)}.ToList(), grids(c))).ToList()
    End Function

    ''' <summary>
    ''' 授權帳號已通過的狀態（測試自設），選 凱基下單、勾 開始運作
    ''' </summary>
    Private Sub kgiReady(app As App)
        app.UI(Sub()
                   app.Form.rbKgiBroker.Enabled = True
                   ' Items.Add returns the new index, which selects the added account in one step.
                   app.Form.cbAccount.SelectedIndex = app.Form.cbAccount.Items.Add("F020000_9123456")
                   app.Form.rbKgiBroker.Checked = True
               End Sub)
        ' The hand-order button enables only once an account and the broker option are both set,
        ' which is what this wait confirms.
        Assert.True(app.Until(Function() app.Form.btnHandOrder.Enabled))
        app.UI(Sub() app.Form.cbStartWork.Checked = True)
    End Sub

    <Fact>
    Sub DetailsCellOpensSettingsWhoseOkWritesBackAndRemoveDropsTheStrategy()
        Using app As New App
            app.Login()
            Dim drS = addStock(app)
            ' The TXF row must not open a Settings window; only the stock strategy row does.
            clickCell(app, app.Form.dgvStrategy, "OnCellContentClick", "Details", app.UI(Function() app.Form.dicStrategy(TXF)))
            Assert.False(app.UI(Function() Application.OpenForms.OfType(Of Settings).Any()), "TXF 列不開設定")

            clickCell(app, app.Form.dgvStrategy, "OnCellContentClick", "Details", drS)
            Dim fSet = openForm(Of Settings)(app)
            ' 參考價不是數字：提示錯誤，設定視窗留著
            Dim strRef = app.UI(Function() fSet.tbxRef.Text)
            app.UI(Sub()
                       fSet.tbxRef.Text = ""
                       ' OK is queued with BeginInvoke because the error box it raises is modal
                       ' and would block app.UI.
                       fSet.BeginInvoke(Sub() fSet.btnOK.PerformClick())
                   End Sub)
            Dim box As Form = Nothing
            Assert.True(app.Until(Function()
                                      box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = "錯誤")
                                      Return box IsNot Nothing
                                  End Function), String.Join(" | ", App.Errors))
            app.UI(Sub() box.Close())
            ' After a rejected OK, the settings window is still open, so the same instance can be
            ' corrected and submitted again.
            Assert.False(app.UI(Function() fSet.IsDisposed))
            app.UI(Sub()
                       fSet.tbxRef.Text = strRef
                       fSet.nudVol.Value = 3
                       fSet.btnOK.PerformClick()
                   End Sub)
            Assert.True(app.Until(Function() fSet.IsDisposed))
            ' A successful OK closes the window and writes the volume back into the strategy
            ' object itself.
            Assert.Equal(3, drS.vol)

            clickCell(app, app.Form.dgvStrategy, "OnCellContentClick", "Details", drS)
            fSet = openForm(Of Settings)(app)
            ' Reopening the window loads the value that was saved, confirming the round trip.
            Assert.Equal(3D, app.UI(Function() fSet.nudVol.Value))
            app.UI(Sub()
                       fSet.cbRemove.Checked = True
                       fSet.btnOK.PerformClick()
                   End Sub)
            Assert.True(app.HasMessage($"已移除{CDF}的策略"))
            Assert.False(app.UI(Function() app.Form.dicStrategy.ContainsKey(CDF)))
            ' Removal drops both the dictionary entry and the bound grid row.
            Assert.Equal(-1, app.UI(Function() rowOf(app.Form.dgvStrategy, drS)))
            Assert.Empty(App.Errors)
        End Using
    End Sub

    <Fact>
    Sub OrdersCellListsTheLadderAndFollowsSyncPriceId()
        Using app As New App
            app.Login()
            Dim drS = addStock(app)
            app.UI(Sub()
                       ' Prices are added in non-sorted order to check that the window sorts them.
                       drS.lstBuyOrders.Add(New OrderEntry(1048, "B2", 5, 0))
                       drS.lstBuyOrders.Add(New OrderEntry(1049, "B1", 2, 1) With {.Wanted = True})
                       drS.lstSellOrders.Add(New OrderEntry(1052, "S1", 3, 2))
                   End Sub)
            clickCell(app, app.Form.dgvStrategy, "OnCellContentClick", "Orders", drS)
            Dim f = openForm(Of PriceId)(app)
            Dim dgvs = app.UI(Function() grids(f))
            ' The buy grid lists the higher price first (1049 before 1048), and the last column
            ' shows the Wanted flag.
            Assert.Equal({"1049|B1|2|1|True", "1048|B2|5|0|False"}, app.UI(Function() cells(dgvs(0))))
            Assert.Equal({"1052|S1|3|2|False"}, app.UI(Function() cells(dgvs(1))))

            ' 下單流程在背景執行緒改委託線後呼叫 SyncPriceId
            app.UI(Sub() drS.lstSellOrders.Add(New OrderEntry(1053, "S2", 1, 0)))
            ' This call runs on the test thread, not through app.UI, to reproduce a caller off the
            ' UI thread.
            app.Form.SyncPriceId(drS, False)
            ' The new sell line at 1053 appears above 1052 in the grid that is already open, so
            ' the ladder refreshes in place rather than reopening.
            Assert.True(app.Until(Function() cells(dgvs(1)).SequenceEqual({"1053|S2|1|0|False", "1052|S1|3|2|False"})), String.Join(" / ", app.UI(Function() cells(dgvs(1)))))
        End Using
    End Sub

    <Fact>
    Sub QuoteRowDoubleClickShowsTheFiveLevelsFromTheServer()
        Using app As New App
            app.Login()
            addStock(app)
            Dim q = app.Member(Of Dictionary(Of String, Quote))("dicQuote")(CDF)
            Assert.True(app.Until(Function() rowOf(app.Form.dgvInfo, q) >= 0))
            clickCell(app, app.Form.dgvInfo, "OnCellDoubleClick", "bid", q)
            Dim f = openForm(Of FormTick)(app)
            ' The ladder fills from this feed, not from data set up by the test.
            app.Feed($"quote {CDF} bid=1050:5,1045:3,1040:2,1035:1,1030:4 ask=1055:4,1060:2,1065:1,1070:6,1075:7 last=1055")
            Dim dgv = app.UI(Function() grids(f)(0))
            ' Asks come first, from highest to lowest, with their volume in the third column. Bids
            ' follow, from highest to lowest, with their volume in the first column. The two sides
            ' meet at the spread, 1055 over 1050.
            Dim expected = {"|1075|7", "|1070|6", "|1065|1", "|1060|2", "|1055|4", "5|1050|", "3|1045|", "2|1040|", "1|1035|", "4|1030|"}
            Assert.True(app.Until(Function() cells(dgv).SequenceEqual(expected)), String.Join(" / ", app.UI(Function() cells(dgv))))
            ' The label shows the last price from the feed.
            Assert.True(app.Until(Function() f.Controls.OfType(Of Label).First().Text.Contains("1055")))
        End Using
    End Sub

    <Fact>
    Sub HandOrderRefusesZeroVolumeAndSendsAGoodOrder()
        Using app As New App
            app.Login()
            addStock(app)
            kgiReady(app)
            app.UI(Sub() app.Form.btnHandOrder.PerformClick())
            Dim f = openForm(Of HandOrder)(app)
            ' The first three text boxes in Controls order take the contract, price and volume,
            ' and the first button submits.
            Dim tbxs = app.UI(Function() f.Controls.OfType(Of TextBox).ToList())
            Dim send = Sub(strVol As String)
                           app.UI(Sub()
                                      tbxs(0).Text = CDF
                                      tbxs(1).Text = "1050"
                                      tbxs(2).Text = strVol
                                      f.Controls.OfType(Of Button).First().PerformClick()
                                  End Sub)
                       End Sub
            send("0")
            Assert.True(app.HasMessage("委託量須大於0"))
            Dim dicOrder = app.Member(Of ConcurrentDictionary(Of String, Order))("dicOrder")
            ' A volume of zero is refused before any order is created.
            Assert.Empty(dicOrder)

            send("2")
            ' A volume of 2 yields a live buy order at 1050, and the failure message lists the
            ' app's messages.
            Assert.True(app.Until(Function() dicOrder.Values.Any(Function(od) od.instId = CDF AndAlso od.side = "buy" AndAlso od.vol = 2 AndAlso od.price = 1050 AndAlso od.status = "live")),
                        String.Join(" | ", app.Messages()))
            Assert.Equal(1, app.UI(Function() app.Form.dgvOrder.Rows.Count))
        End Using
    End Sub

    <Fact>
    Sub AggregateTotalsTwoFillsOfOneContract()
        Using app As New App
            app.Login()
            addStock(app)
            kgiReady(app)
            Dim dicOrder = app.Member(Of ConcurrentDictionary(Of String, Order))("dicOrder")
            ' Each quote is sent before its order so that the limit price equals the ask and the
            ' order fills.
            app.Feed($"quote {CDF} bid=1045:10 ask=1050:10")
            app.Call("SendOrder", CDF, "buy", 1050.0, 1.0, "limit", "")
            app.Feed($"quote {CDF} bid=1045:10 ask=1055:10")
            app.Call("SendOrder", CDF, "buy", 1055.0, 3.0, "limit", "")
            Assert.True(app.Until(Function() dicOrder.Values.Where(Function(od) od.status = "filled").Count() = 2), String.Join(" | ", dicOrder.Values.Select(Function(od) $"{od.status} {od.notes} {od.price}")))

            app.UI(Sub() app.Form.btnAggregate.PerformClick())
            Dim f = openForm(Of AggregateOptionForm)(app)
            Assert.Contains("實單", app.UI(Function() f.Text))
            ' The first cells show 4 contracts at an average price of (1050×1 + 1055×3) / 4 = 4215
            ' / 4 = 1053.75.
            Assert.Equal({$"{CDF}|4|1053.75|0|0|4"}, app.UI(Function() cells(grids(f)(0))))
        End Using
    End Sub
End Class
