Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Threading

Public Class BacktestTests
    ''' <summary>
    ''' Every zip name, expected message and date check in these tests is formatted from this one
    ''' day, so changing it moves all of them together.
    ''' </summary>
    Private Shared ReadOnly datDay As New Date(2026, 12, 14)

    ''' <summary>
    ''' 期交所每日期貨行情檔（表頭一行，欄：成交日期,商品代號,到期月份,成交時間,成交價格,…）與只有表頭的選擇權檔，放進 Downloads/
    ''' </summary>
    Private Shared Sub putDailyZips(ParamArray rows() As String)
        ' Each row is "time,price", padded into a full futures line with this day's date, the
        ' product field "TX" padded with spaces, the month from txfMonth and volume 1, so
        ' "084600,23010" becomes one trade at 23010.
        writeZip($"Daily_{datDay:yyyy_MM_dd}.zip", {"成交日期,商品代號,到期月份(週別),成交時間,成交價格,成交數量(B+S),近月價格,遠月價格,開盤集合競價"}.
                 Concat(rows.Select(Function(r) $"{datDay:yyyyMMdd},TX     ,{txfMonth()}     ,{r},1,-,-, ")))
        ' The options file holds only its header and an empty line, so the day has an options file
        ' but no option trades.
        writeZip($"OptionsDaily_{datDay:yyyy_MM_dd}.zip", {"成交日期,商品代號,履約價,到期月份(週別),買賣權別,成交時間,成交價格,成交數量(B or S),開盤集合競價", ""})
    End Sub

    ''' <summary>
    ''' 近月台指期契約代碼的到期月份 yyyyMM（例 TXFL6 -> 202612）
    ''' </summary>
    Private Shared Function txfMonth() As String
        ' Index 3 is the month letter after "TXF"; Asc("L") is 76, so "L" gives month 12.
        Dim intMonth = Asc(TXF(3)) - 64
        ' A month number below the current month belongs to next year: letter "A" (1), read in any
        ' later month, gives next year's January.
        Return $"{If(intMonth < Today.Month, Today.Year + 1, Today.Year)}{intMonth:00}"
    End Function

    Private Shared Sub writeZip(strName As String, lines As IEnumerable(Of String))
        ' File.Create needs the Downloads folder under MainForm.strPath to exist already; the
        ' entry inside takes the zip's name with a .csv extension.
        Using fs = File.Create(Path.Combine(MainForm.strPath, "Downloads", strName)),
              zip As New ZipArchive(fs, ZipArchiveMode.Create),
              sw As New StreamWriter(zip.CreateEntry(Path.ChangeExtension(strName, ".csv")).Open())
            ' The Using block disposes the writer, then the archive, then the file stream, so the
            ' entry is flushed before the archive is finished.
            For Each strLine In lines
                sw.WriteLine(strLine)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' 授權帳號才有的 Button1 打開回測面板，選 歷史 報價，回測日設為 datDay
    ''' </summary>
    Private Shared Sub openBacktest(app As App)
        ' All steps run in one Invoke, in order: Button1 is made visible before it is clicked,
        ' then historical quotes are chosen and the day is set.
        app.UI(Sub()
                   app.Form.TabControl1.SelectedTab = app.Form.TabPage2
                   app.Form.Button1.Visible = True
                   app.Form.Button1.PerformClick()
                   app.Form.rbTestQuoter.Checked = True
                   app.Form.dtStart.Value = datDay
               End Sub)
    End Sub

    <Fact>
    Sub DailyTestReplaysFuturesRowsIntoQuotes()
        ' Three ticks whose last price, 23005, is where the quote and strategy must end.
        putDailyZips("084600,23010", "084700,23020", "084800,23005")
        Using app As New App
            app.Login()
            openBacktest(app)
            app.UI(Sub() app.Form.btnDailyTest.PerformClick())
            Assert.True(app.HasMessage($"{datDay:yyyy_MM_dd}期貨檔案完成"))
            Assert.True(app.HasMessage($"{datDay:yyyy_MM_dd}選擇權檔案完成"))
            ' Until polls because the replay runs on its own; the price reaches 23005 only after
            ' the last row.
            Assert.True(app.Until(Function() app.Form.dicStrategy(TXF).price = 23005D))
            ' dicQuote is private and is read by reflection on the UI thread.
            Assert.Equal(23005D, app.UI(Function() app.Member(Of Dictionary(Of String, Quote))("dicQuote")(TXF).price))
            ' After the day finishes, the start date is expected to have moved on by one day.
            Assert.Equal(datDay.AddDays(1), app.UI(Function() app.Form.dtStart.Value.Date))
        End Using
    End Sub

    <Fact>
    Sub OneByOneStepsFillsWithNextOne()
        ' Ticks at 23000, above both buy limits below, then 22970, at or below both.
        putDailyZips("084600,23000", "084700,22970")
        Using app As New App
            app.Login()
            openBacktest(app)
            app.UI(Sub()
                       app.Form.cbStartWork.Checked = True
                       app.Form.cbOneByOne.Checked = True
                   End Sub)
            ' Two buy limits, 22990 and 22980, sent through the private SendOrder; both must be
            ' live before the replay starts.
            For Each dblPrice In {22990.0, 22980.0}
                Assert.True(CBool(app.Call("SendOrder", TXF, "buy", dblPrice, 1.0, "limit", "")))
            Next
            Dim dicOrder = app.Member(Of Concurrent.ConcurrentDictionary(Of String, Order))("dicOrder")
            Dim filled As Func(Of Integer) = Function() dicOrder.Values.Where(Function(o) o.status = "filled").Count()
            Assert.True(app.Until(Function() dicOrder.Values.Where(Function(o) o.status = "live").Count() = 2))

            app.UI(Sub() app.Form.btnDailyTest.PerformClick())
            ' With one-by-one checked, the replay is expected to stop after the first fill; the
            ' 300 ms sleep checks that no second fill arrives before btnNextOne.
            Assert.True(app.Until(Function() filled() = 1))
            Thread.Sleep(300)
            Assert.Equal(1, app.UI(filled))
            app.UI(Sub() app.Form.btnNextOne.PerformClick())
            Assert.True(app.Until(Function() filled() = 2))
            ' The second step gives the second fill, but the day must not yet be reported
            ' finished; only a third step ends the file.
            Assert.False(app.HasMessage("期貨檔案完成", 300))
            app.UI(Sub() app.Form.btnNextOne.PerformClick())
            Assert.True(app.HasMessage("期貨檔案完成"))
            Assert.Equal(2, app.UI(Function() app.Form.dicStrategy(TXF).balance))
            ' UI 執行緒上對現有報價成交的單不停在逐筆，畫面不卡
            Dim tsk = Task.Run(Function() app.Call("SendOrder", TXF, "buy", 23000.0, 1.0, "limit", ""))
            ' boolFree records whether the order returned within 5 s on its own; the loop after it
            ' keeps releasing pauseEvent so that a stuck call still ends and the app can close.
            Dim boolFree = tsk.Wait(5000)
            Do Until tsk.Wait(100)
                app.Member(Of BrokerTest)("testBroker").pauseEvent.Set()   ' 卡住時放行，測試才能結束
            Loop
            Assert.True(boolFree, "逐筆卡住 UI 執行緒")
            ' The last price is 22970, so a buy at 23000 fills at once: three fills in all and
            ' balance 3, not 4.
            Assert.Equal(3, app.UI(filled))
            ' 下單時已穿價的單只成交一次
            Assert.Equal(3, app.UI(Function() app.Form.dicStrategy(TXF).balance))
        End Using
    End Sub

    <Fact>
    Sub RangeGoesOnPastADayWhoseFilesCannotBeDownloaded()
        putDailyZips("084600,23010")
        ' Three days before datDay has no zip in Downloads, so the program has to try downloading
        ' it.
        Dim datMissing = datDay.AddDays(-3)
        Dim strProxy = Environment.GetEnvironmentVariable("https_proxy")
        ' 下載一律連不上，如沒有網路的機器（Mono 的 HttpClient 照 https_proxy 走代理）
        Environment.SetEnvironmentVariable("https_proxy", "http://localhost:1")
        Try
            Using app As New App
                app.Login()
                openBacktest(app)
                app.UI(Sub()
                           app.Form.dtStart.Value = datMissing
                           app.Form.dtEnd.Value = datDay
                           app.Form.btnBackTest.PerformClick()
                       End Sub)
                Assert.True(app.HasMessage($"取得{datMissing:yyyy_MM_dd}期貨資料失敗"))
                Assert.True(app.HasMessage($"取得{datMissing:yyyy_MM_dd}選擇權資料失敗"))
                Assert.True(app.HasMessage($"{datDay:yyyy_MM_dd}期貨檔案完成"))
                ' The range must still finish: the backtest button enabled again and the stop
                ' button disabled.
                Assert.True(app.Until(Function() app.Form.btnBackTest.Enabled AndAlso Not app.Form.btnStopBackTest.Enabled))
            End Using
        Finally
            ' The old value is put back even when an assert fails, since the variable holds for
            ' the whole process.
            Environment.SetEnvironmentVariable("https_proxy", strProxy)
        End Try
    End Sub

    <Fact>
    Sub TestModeTypedTmfQuoteReachesQuoteHandler()
        Using app As New App
            app.Login()
            ' 登入時已開盤的 CDF 策略：測試模式登出後，開始運作仍照存下的盤況，由打入的 TMF 報價掛委託線
            app.Call("addNewStrategy", CDF, Nothing)
            app.Feed($"quote {CDF} bid=1040:5,1035:5 ask=1055:5,1060:5 last=1045")
            app.Feed("session * 2 0")
            Assert.True(app.HasMessage($"{CDF}日盤已開盤"))
            app.UI(Sub()
                       app.Form.TabControl1.SelectedTab = app.Form.TabPage2
                       app.Form.Button1.Visible = True
                       app.Form.Button1.PerformClick()
                       app.Form.cbxTestMode.Checked = True
                   End Sub)
            ' Switching test mode on is expected to log out, putting the button text back to 登入,
            ' and to enable the TMF entry.
            Assert.True(app.Until(Function() app.Form.btnLogin.Text = "登入" AndAlso app.Form.nudTMF.Enabled))
            Assert.True(app.HasMessage("修改runSpider.vbs啟動後切換到虛擬下單"))
            app.UI(Sub()
                       Dim drS = app.Form.dicStrategy(CDF)
                       ' orderN = 2 is why two buy and two sell orders are expected at the end.
                       drS.ref = 9.13D : drS.stepR = 0.001 : drS.vol = 1 : drS.orderN = 2 : drS.minGap = 1 : drS.active = True
                       app.Form.cbStartWork.Checked = True
                   End Sub)
            ' Starting work switches to TabPage3; the test goes back to TabPage2 to type the
            ' quote.
            Assert.True(app.Until(Function() app.Form.TabControl1.SelectedTab Is app.Form.TabPage3))
            app.UI(Sub()
                       app.Form.TabControl1.SelectedTab = app.Form.TabPage2
                       ' The typed line is the code, bid, ask and last price, followed by two more
                       ' numbers.
                       app.Form.tbxTMF.Text = $"{TMF},22990,22992,22991,25300,20700"
                       app.Form.btnQuoteTMF.PerformClick()
                   End Sub)
            ' q is fetched once, so the checks pass only if this same Quote object is updated in
            ' place; the grid row is matched to it by reference.
            Dim q = app.UI(Function() app.Member(Of Dictionary(Of String, Quote))("dicQuote")(TMF))
            Assert.True(app.Until(Function() q.bid = 22990D AndAlso q.ask = 22992D AndAlso q.price = 22991D), $"{q.bid} {q.ask} {q.price}")
            Assert.Equal(22991D, app.UI(Function() app.Form.dicStrategy(TMF).price))
            Assert.Equal(22990D, app.UI(Function() app.Form.dgvInfo.Rows.Cast(Of DataGridViewRow).First(Function(r) r.DataBoundItem Is q).Cells("bid").Value))
            ' On timeout the message list is shown to tell which orders are missing.
            Assert.True(app.Until(Function() VirtualBrokerTests.working(app, "buy").Length = 2 AndAlso VirtualBrokerTests.working(app, "sell").Length = 2), String.Join(" | ", app.Messages()))
        End Using
    End Sub

    <Fact>
    Sub AlertShowsTheWarningText()
        Using app As New App
            app.Login()
            ' The click is posted with BeginInvoke so that UI returns at once even if the click
            ' opens a window that blocks until closed.
            app.UI(Sub() app.Form.BeginInvoke(Sub() app.Form.btnAlert.PerformClick()))
            Dim box As Form = Nothing
            Assert.True(app.Until(Function()
                                      ' The window is found by its title among all open forms.
                                      box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = "警語")
                                      Return box IsNot Nothing
                                  End Function))
            ' All its private String fields are joined, so the check does not depend on which
            ' field or control holds the text.
            Dim strShown = app.UI(Function() String.Join(" ", box.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                Where(Function(fi) fi.FieldType Is GetType(String)).Select(Function(fi) fi.GetValue(box))))
            ' Closed before the assert so that a failing check does not leave the window open for
            ' later tests.
            app.UI(Sub() box.Close())
            Assert.Contains(app.Member(Of String)("strAlert"), strShown)
        End Using
    End Sub
End Class
