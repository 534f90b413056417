Public Class KgiTests
    <Fact>
    Sub LoginBringsIndexStrategiesAccountsAndControls()
        Using app As New App
            app.Login()
            Dim ids = app.UI(Function() app.Form.dicStrategy.Keys.ToList())
            Assert.Contains("TXFL6", ids)
            Assert.Contains("MXFL6", ids)
            Assert.Contains("TMFL6", ids)
            Assert.True(app.Until(Function() app.Form.cbComm.Items.Count > 0))
            Assert.Equal("登出", app.UI(Function() app.Form.btnLogin.Text))
            Assert.True(app.HasMessage("沒有可用的交易帳號"))
            Assert.False(app.UI(Function() app.Form.rbKgiBroker.Enabled))
        End Using
    End Sub
End Class
