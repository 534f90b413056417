Imports System.IO
Imports System.Threading

Public Class StrategyFileTests
    <Fact>
    Sub NewStrategyFromPickedContractGetsItsRow()
        Using app As New App
            app.Login()
            ' Picking the commodity entry that starts with CDF fills cbInstId with its contracts;
            ' CDF must be among them before it can be selected.
            app.UI(Sub() app.Form.cbComm.SelectedItem = app.Form.cbComm.Items.Cast(Of String).First(Function(s) s.StartsWith("CDF")))
            Assert.True(app.UI(Function() app.Form.cbInstId.Items.Contains(CDF)))
            app.UI(Sub()
                       app.Form.cbInstId.SelectedItem = CDF
                       app.Form.btnNewStrategy.PerformClick()
                   End Sub)
            ' Rows are matched through DataBoundItem as a Strategy, so the wait passes only once
            ' the grid is bound to the new strategy.
            Assert.True(app.Until(Function() app.Form.dgvStrategy.Rows.Cast(Of DataGridViewRow).Any(Function(r) CType(r.DataBoundItem, Strategy).instId = CDF)))
            Dim cells = app.UI(Function()
                                   Dim rw = app.Form.dgvStrategy.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, Strategy).instId = CDF)
                                   Return {rw.Cells("Details").Value, rw.Cells("Orders").Value}
                               End Function)
            ' The Details and Orders columns are button texts: 修改 (edit) and 檢視 (view).
            Assert.Equal({"修改", "檢視"}, cells)
        End Using
    End Sub

    <Fact>
    Sub SavedStrategiesAreReadBackFromTheBrokersFile()
        ' Both files are deleted, so the existence checks below prove this run wrote them.
        For Each strFile In {"strategy.json", "strategy_test.json"}
            File.Delete(Path.Combine(MainForm.strPath, strFile))
        Next
        Using app As New App
            app.Login()
            Dim straTxf = app.UI(Function() app.Form.dicStrategy(TXF))
            ' The file written depends on the broker radio. The first save, under the KGI broker,
            ' stores ref 23100 in strategy.json. After rbTestBroker is checked, the second save
            ' stores ref 22900, vol 2 and MXF stepR 0.01 in strategy_test.json.
            app.UI(Sub()
                       straTxf.ref = 23100
                       app.Form.btnSaveStrategy.PerformClick()
                       app.Form.rbTestBroker.Checked = True
                       straTxf.ref = 22900
                       straTxf.vol = 2
                       app.Form.dicStrategy(MXF).stepR = 0.01
                       app.Form.btnSaveStrategy.PerformClick()
                   End Sub)
            Assert.True(File.Exists(Path.Combine(MainForm.strPath, "strategy.json")))
            Assert.True(File.Exists(Path.Combine(MainForm.strPath, "strategy_test.json")))

            ' MXF is removed and the TXF fields are zeroed, so the values can only come back by
            ' reading a file.
            app.Call("removeStrategy", MXF)
            Assert.True(app.Until(Function() Not app.Form.dicStrategy.ContainsKey(MXF)))
            app.UI(Sub()
                       straTxf.ref = 0
                       straTxf.vol = 0
                       app.Form.btnReadStrategy.PerformClick()
                   End Sub)
            ' rbTestBroker is still checked, so the read uses strategy_test.json: 22900, vol 2,
            ' and MXF back again.
            Assert.True(app.Until(Function() straTxf.ref = 22900 AndAlso straTxf.vol = 2 AndAlso app.Form.dicStrategy.ContainsKey(MXF)))
            ' 讀策略查收盤價：兩次查詢重疊時都正常結束
            Dim kq = app.Member(Of kgiQuote)("kgiQuoter")
            ' Both QueryClosePrice calls start in one UI call, so they overlap; both tasks must
            ' finish within 30000 ms, and the restored MXF stepR must not be changed by them.
            Assert.True(Task.WhenAll(app.UI(Function() {kq.QueryClosePrice(), kq.QueryClosePrice()})).Wait(30000))
            Assert.Equal(0.01, app.UI(Function() app.Form.dicStrategy(MXF).stepR))

            app.UI(Sub()
                       ' Unchecking rbTestBroker makes the next read use strategy.json, which is
                       ' why ref returns to 23100.
                       app.Form.rbTestBroker.Checked = False
                       app.Form.btnReadStrategy.PerformClick()
                   End Sub)
            Assert.True(app.Until(Function() straTxf.ref = 23100))
        End Using
    End Sub

    ''' <summary>
    ''' /restart 只能由啟動程式帶入：在輸出資料夾的複本放 idpw.txt，設定指向另一台替身伺服器，以 mono 啟動
    ''' </summary>
    <Fact>
    Sub RestartArgumentLogsInAgainWithSavedIdPw()
        ' A fresh temp copy of the output folder gives the child process its own config, idpw.txt
        ' and runSpider.vbs, apart from the shared MainForm.strPath.
        Dim strDir = Path.Combine(Path.GetTempPath(), "spider_restart_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        For Each strFile In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(strFile, Path.Combine(strDir, Path.GetFileName(strFile)))
        Next
        Dim srv As New KgiServer.Server(Path.Combine(strDir, "kgi_data.txt"))
        ' Port 0 lets the server pick a free port, and srv.Port is then written into the copied
        ' config in place of "8000", with both KGI host names pointed at 127.0.0.1.
        srv.Start(0)
        Dim strConfig = Path.Combine(strDir, "凱基蛛網.exe.config")
        File.WriteAllText(strConfig, File.ReadAllText(strConfig).Replace("iquote.kgi.com.tw", "127.0.0.1").
                          Replace("itrade.kgi.com.tw", "127.0.0.1").Replace("""8000""", $"""{srv.Port}"""))
        File.WriteAllLines(Path.Combine(strDir, "idpw.txt"), {"R123456789", "pw"})
        Dim sw As New StringWriter
        Dim oldOut = Console.Out
        ' Console output of this process, where the server runs, is captured;
        ' TextWriter.Synchronized is used because writes can come from other threads while the
        ' loop below reads sw.
        Console.SetOut(TextWriter.Synchronized(sw))
        Dim p = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(strDir, "凱基蛛網.exe")}"" /restart runSpider rbTestBroker") With {
                              .UseShellExecute = False, .WorkingDirectory = strDir})
        Try
            ' One stopwatch bounds both waits, so the login and the rewrite of runSpider.vbs share
            ' a single 30000 ms budget.
            Dim sWatch = Stopwatch.StartNew()
            While Not sw.ToString().Contains("R123456789 登入") AndAlso sWatch.ElapsedMilliseconds < 30000
                Thread.Sleep(100)
            End While
            Assert.Contains("R123456789 登入", sw.ToString())
            ' runSpider.vbs 帶的 rbTestBroker：選虛擬下單，並照它重寫 runSpider.vbs
            Dim strVbs = Path.Combine(strDir, "runSpider.vbs")
            Dim written = Function() File.Exists(strVbs) AndAlso File.ReadAllText(strVbs).Contains("/restart runSpider rbTestBroker")
            While Not written() AndAlso sWatch.ElapsedMilliseconds < 30000
                Thread.Sleep(100)
            End While
            Assert.True(written())
        Finally
            ' The child is killed and waited for before the folder is deleted, since its files sit
            ' in that folder; the console is restored before the server stops.
            p.Kill()
            p.WaitForExit(5000)
            Console.SetOut(oldOut)
            srv.Stop()
            Directory.Delete(strDir, True)
        End Try
    End Sub
End Class
