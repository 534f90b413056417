''' <summary>
''' Covers what login, logout and a settlement-day start set up. KgiTests logs in and expects
''' strategies for the three near index contracts from App.Near, a filled commodity list and the 登出
''' caption; with no trading account, the KGI broker option stays disabled. Clicking the button
''' again must disconnect the broker and take the quoter off login_ready. SettlementTests adds a DHF
''' strategy and expects the next-month contract from getProductDetailList to be added along with a
''' settlement-day banner. A quote for the near/next spread id must then appear and follow the
''' server's quote line.
''' </summary>
Public Class KgiTests
    <Fact>
    Sub LoginBringsIndexStrategiesAccountsAndControls()
        Using app As New App
            app.Login()
            Dim ids = app.UI(Function() app.Form.dicStrategy.Keys.ToList())
            Assert.Contains(App.Near("TXF"), ids)
            Assert.Contains(App.Near("MXF"), ids)
            Assert.Contains(App.Near("TMF"), ids)
            Assert.True(app.Until(Function() app.Form.cbComm.Items.Count > 0))
            Assert.Equal("登出", app.UI(Function() app.Form.btnLogin.Text))
            Assert.True(app.HasMessage("沒有可用的交易帳號"))
            Assert.False(app.UI(Function() app.Form.rbKgiBroker.Enabled))

            app.UI(Sub() app.Form.btnLogin.PerformClick())
            Assert.True(app.Until(Function() app.Member(Of KGI)("kgiBroker").brokerStatus() = "disconnected" AndAlso
                                      app.Member(Of kgiQuote)("kgiQuoter").quoterStatus() <> "login_ready"))
            Assert.Equal("登入", app.UI(Function() app.Form.btnLogin.Text))
        End Using
    End Sub
End Class

Public Class SettlementTests
    <Fact>
    Sub SettlementDayAddsNextMonthStrategyAndShowsBanner()
        Using app As New App
            app.Login()
            app.Call("addNewStrategy", DHF, Nothing)
            Dim strNext = app.Member(Of KGI)("kgiBroker").getProductDetailList("DHF")(1)
            Assert.True(app.Until(Function() app.Form.dicStrategy.ContainsKey(strNext)))
            Assert.True(app.Until(Function() app.Form.Controls.OfType(Of Panel).Any(Function(p) p.Controls.OfType(Of Label).Any(Function(l) l.Text.Contains("請注意今日為結算日")))))
            ' 當次月價差報價，跟著伺服器的報價行
            Dim strSpread = $"{DHF}/{strNext.Substring(3)}"
            Assert.True(app.Until(Function() app.UI(Function() app.Member(Of Dictionary(Of String, Quote))("dicQuote").ContainsKey(strSpread))))
            app.Feed($"quote {strSpread} bid=-2:3 ask=1:2")
            Assert.True(app.Until(Function() app.UI(Function() app.Member(Of Dictionary(Of String, Quote))("dicQuote")(strSpread).bid) = -2))
        End Using
    End Sub
End Class
