Imports System.Collections.Concurrent
Imports System.IO

Public Class KgiFlowTests
    ''' <summary>
    ''' The two halves of this account id around the underscore are the branch and account pair that
    ''' CheckReciprocateMovesServerPositionsAndBalances later passes to app.Server.positionsOf.
    ''' </summary>
    Private Const strAccount As String = "F020000_9123456"

    ' 授權通過後的狀態由測試自己設定：帳號、凱基下單、開始運作
    Private Shared Sub acceptKgi(app As App)
        ' Items.Add returns the new item's index, so assigning it to SelectedIndex adds and
        ' selects the account in one statement.
        app.UI(Sub()
                   app.Form.cbAccount.SelectedIndex = app.Form.cbAccount.Items.Add(strAccount)
                   app.Form.rbKgiBroker.Enabled = True
                   app.Form.rbKgiBroker.Checked = True
               End Sub)
        ' The test waits until the form's broker member is the same object as kgiBroker before
        ' ticking start-work, so that starting work acts on the KGI broker.
        Assert.True(app.Until(Function() app.Member(Of Object)("broker") Is app.Member(Of Object)("kgiBroker")))
        app.UI(Sub() app.Form.cbStartWork.Checked = True)
    End Sub

    Private Shared Function quoteOf(app As App, strInstId As String) As Quote
        ' The Dictionary indexer throws when no quote exists yet for the id, so callers read it
        ' only after a quote line for that id has been fed.
        Return app.UI(Function() app.Member(Of Dictionary(Of String, Quote))("dicQuote")(strInstId))
    End Function

    Private Shared Function orderOf(app As App, strInstId As String) As Order
        ' Single throws when no order or more than one order matches, so each caller must have
        ' exactly one order for the instrument.
        Return app.UI(Function() app.Member(Of ConcurrentDictionary(Of String, Order))("dicOrder").Values.Single(Function(o) o.instId = strInstId))
    End Function

    <Fact>
    Sub LoginWithEmptyPasswordIsRefused()
        Using app As New App
            app.Login("A123456789", "")
            Assert.True(app.HasMessage("請先輸入帳密"))
            Assert.Equal("登入", app.UI(Function() app.Form.btnLogin.Text))
            Assert.Empty(app.UI(Function() app.Form.dicStrategy.Keys.ToList()))
            Assert.False(app.UI(Function() app.Form.pnlControl.Enabled))
        End Using
    End Sub

    <Fact>
    Sub NewQuoteAsksEveryQuoteAndSessionAgain()
        Dim ids = {TXF, MXF, TMF}
        Using app As New App
            app.Login()
            For Each id In ids
                app.Feed($"quote {id} bid=23000:5 ask=23001:4")
            Next
            ' The "*" line must reach all three ids, because the wait below checks the session of
            ' each one.
            app.Feed("session * 2 0")
            Dim dicSession = app.Member(Of Dictionary(Of String, String))("dicSession")
            Assert.True(app.Until(Function() ids.All(Function(id) dicSession.ContainsKey(id) AndAlso dicSession(id) = "2" AndAlso quoteOf(app, id).bid = 23000)))
            ' Bid and ask are set to zero and each session to an empty string, so that stale
            ' values cannot satisfy the final wait.
            app.UI(Sub()
                       For Each id In ids
                           quoteOf(app, id).bid = 0
                           quoteOf(app, id).ask = 0
                           dicSession(id) = ""
                       Next
                       app.Form.btnNewQuote.PerformClick()
                   End Sub)
            ' This wait is given 5000 because it covers a full re-query round trip.
            Assert.True(app.Until(Function() ids.All(Function(id) dicSession(id) = "2" AndAlso quoteOf(app, id).bid = 23000 AndAlso quoteOf(app, id).ask = 23001), 5000))
        End Using
    End Sub

    <Fact>
    Sub QuoteLineReachesTheQuoteRow()
        Using app As New App
            app.Login()
            ' Only the best level 23000:5 goes to bid and bvol; the second level 22999:3 is
            ' reachable only through bid5, keyed by price.
            app.Feed($"quote {TMF} bid=23000:5,22999:3 ask=23001:4 last=23001 high=23050 low=22950")
            Assert.True(app.Until(Function() quoteOf(app, TMF).low = 22950))
            Dim q = quoteOf(app, TMF)
            ' The two lists are compared in position order: bid 23000, bvol 5, ask 23001, avol 4,
            ' price from last=23001, high 23050, then 3 as the volume at bid5(22999).
            Assert.Equal(New Object() {23000D, 5, 23001D, 4, 23001D, 23050D, 3}, New Object() {q.bid, q.bvol, q.ask, q.avol, q.price, q.high, q.bid5(22999D)})
            Dim row = app.UI(Function() app.Form.dgvInfo.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("instId").Value) = TMF))
            Assert.Equal(23000D, app.UI(Function() row.Cells("bid").Value))
            Assert.Equal(23001D, app.UI(Function() row.Cells("ask").Value))
            ' 只帶一邊的漲跌停不清掉另一邊
            app.Feed($"quote {TMF} up=25000 down=21000")
            app.Feed($"quote {TMF} down=21500")
            ' Waiting on down=21500 proves the second line was applied before up is checked, so
            ' 25000 shows that the earlier up survived.
            Assert.True(app.Until(Function() quoteOf(app, TMF).down = 21500))
            Assert.Equal(25000D, quoteOf(app, TMF).up)
        End Using
    End Sub

    <Fact>
    Sub KgiOrderIsAcknowledgedFilledOnCrossAndWrittenToFilledCsv()
        Dim strFile = Path.Combine(MainForm.strPath, "filled", "filled.csv")
        Using app As New App
            app.Login()
            acceptKgi(app)
            app.Feed($"quote {TMF} bid=23000:5 ask=23002:4")
            Assert.True(app.Until(Function() quoteOf(app, TMF).ask = 23002))
            ' Lines are counted before ordering, so the check works whether or not earlier runs
            ' left filled.csv behind.
            Dim intLines = If(File.Exists(strFile), File.ReadAllLines(strFile).Length, 0)
            ' The buy limit 23001 sits below the ask of 23002, so the order stays live; the next
            ' feed drops the ask to 23001, the order crosses, and it fills at 23001 with a balance
            ' of +1.
            Assert.True(CBool(app.Call("SendOrder", TMF, "buy", 23001.0, 1.0, "limit", "")))
            Dim od = orderOf(app, TMF)
            Assert.Equal("live", od.status)
            app.Feed($"quote {TMF} ask=23001:2")
            Assert.True(app.Until(Function() od.status = "filled"))
            Assert.Equal(23001D, od.avgFilled)
            Assert.Equal(1, app.UI(Function() app.Form.dicStrategy(TMF).balance))
            Dim lines = File.ReadAllLines(strFile)
            Assert.Equal(intLines + 1, lines.Length)
            ' Only the newly appended last line is checked for the filled status and this order's
            ' id.
            Assert.Contains($",filled,{od.orderId},", lines.Last())
        End Using
    End Sub

    <Fact>
    Sub CheckReciprocateMovesServerPositionsAndBalances()
        Using app As New App
            app.Login()
            acceptKgi(app)
            Dim stra = app.UI(Function() app.Form.dicStrategy)
            ' 伺服器沒有部位：改帳失敗，口數不變
            app.UI(Sub()
                       stra(TXF).balance = 1
                       stra(MXF).balance = -4
                   End Sub)
            ' The balances were set only locally and the server holds no positions, so the
            ' rebooking fails and MXF keeps -4.
            app.Call("checkReciprocate")
            Assert.True(app.HasMessage("大、小、微台互抵改帳失敗"))
            Assert.Equal(-4, app.UI(Function() stra(MXF).balance))
            ' Balances are reset so that the values seen later come only from the real fills
            ' below.
            app.UI(Sub()
                       stra(TXF).balance = 0
                       stra(MXF).balance = 0
                   End Sub)
            ' 以真實成交做出 TX +1、MX -4
            app.Feed($"quote {TXF} bid=23000:5 ask=23001:5")
            app.Feed($"quote {MXF} bid=23000:5 ask=23001:5")
            Assert.True(app.Until(Function() quoteOf(app, TXF).ask = 23001 AndAlso quoteOf(app, MXF).bid = 23000))
            ' The TXF buy at 23001 meets the ask of 23001. The MXF sell of 4 at 23000 meets a bid
            ' of 23000 that has 5 lots. Both fill, which gives TXF +1 and MXF -4 on the server as
            ' well.
            Assert.True(CBool(app.Call("SendOrder", TXF, "buy", 23001.0, 1.0, "limit", "")))
            Assert.True(CBool(app.Call("SendOrder", MXF, "sell", 23000.0, 4.0, "limit", "")))
            Assert.True(app.Until(Function() stra(TXF).balance = 1 AndAlso stra(MXF).balance = -4))
            Dim dicPos = app.Server.positionsOf("F020000", "9123456")
            Assert.Equal(1, dicPos(TXF))
            Assert.Equal(-4, dicPos(MXF))
            ' These two positions offset each other. After checkReciprocate the server must hold
            ' nothing, and all three balances must read zero, TMF included.
            app.Call("checkReciprocate")
            Assert.Empty(app.Server.positionsOf("F020000", "9123456"))
            Assert.Equal({0, 0, 0}, app.UI(Function() {stra(TXF).balance, stra(MXF).balance, stra(TMF).balance}))
        End Using
    End Sub

    <Fact>
    Sub QuoteReleasedToPoolComesBackEmpty()
        ' With a pool of size 1, GetNext after Release must return the same instance, and every
        ' field set here must be reset on it.
        Dim pool As New QuotePool(1)
        Dim q = pool.GetNext()
        q.instId = TMF : q.bid = 23000 : q.ask = 23001 : q.price = 23001 : q.tick = 3 : q.tim = "09:00:00"
        q.bid5(23000D) = 5 : q.ask5(23001D) = 4
        q.isTick = True : q.isBidAsk = True : q.isUpDown = True : q.isClose = True
        pool.Release(q)
        Dim q2 = pool.GetNext()
        Assert.Same(q, q2)
        Assert.Equal(New Object() {"", "", 0D, 0D, 0D, 0D}, New Object() {q2.instId, q2.tim, q2.bid, q2.ask, q2.price, q2.tick})
        Assert.Empty(q2.bid5)
        Assert.Empty(q2.ask5)
        Assert.False(q2.isTick OrElse q2.isBidAsk OrElse q2.isUpDown OrElse q2.isClose)
    End Sub

    <Fact>
    Sub TradeMonitorPausesSellsOnceAMinutesBuyingReachesMinGap()
        Using app As New App
            app.Login()
            ' The trade ticks below go straight into the quote handler without the feed, so their
            ' effect on pauseAdvanceSell is asserted without waiting.
            app.Call("addNewStrategy", CDF, Nothing)
            Dim stra = app.UI(Function() app.Form.dicStrategy(CDF))
            app.UI(Sub() stra.minGap = 10)
            app.Feed($"quote {CDF} bid=1045:3 ask=1050:2")
            Assert.True(app.Until(Function() quoteOf(app, CDF).ask = 1050))
            ' 外盤 6 口、內盤 5 口：外盤未達 10，不暫停
            app.Call("kgiQuoter_OnQuote", New Quote With {.instId = CDF, .isTick = True, .price = 1050, .tick = 6})
            app.Call("kgiQuoter_OnQuote", New Quote With {.instId = CDF, .isTick = True, .price = 1045, .tick = 5})
            ' DateTime.MaxValue means sells are not paused.
            Assert.Equal(DateTime.MaxValue, stra.pauseAdvanceSell)
            ' The price 1051 is above the ask, so 4 more lots count as outside trades; 6 + 4 = 10
            ' reaches minGap, and pauseAdvanceSell is set to the current time.
            app.Call("kgiQuoter_OnQuote", New Quote With {.instId = CDF, .isTick = True, .price = 1051, .tick = 4})
            Assert.InRange(stra.pauseAdvanceSell, Now.AddSeconds(-10), Now)
            Assert.True(app.HasMessage($"{CDF} pauseAdvanceSell {CDF}"))
        End Using
    End Sub
End Class
