Imports System.IO
Imports System.Threading

Public Class StrategyFileTests
    <Fact>
    Sub NewStrategyFromPickedContractGetsItsRow()
        Using app As New App
            app.Login()
            app.UI(Sub() app.Form.cbComm.SelectedItem = app.Form.cbComm.Items.Cast(Of String).First(Function(s) s.StartsWith("CDF")))
            Assert.True(app.UI(Function() app.Form.cbInstId.Items.Contains("CDFL6")))
            app.UI(Sub()
                       app.Form.cbInstId.SelectedItem = "CDFL6"
                       app.Form.btnNewStrategy.PerformClick()
                   End Sub)
            Assert.True(app.Until(Function() app.Form.dgvStrategy.Rows.Cast(Of DataGridViewRow).Any(Function(r) CType(r.DataBoundItem, Strategy).instId = "CDFL6")))
            Dim cells = app.UI(Function()
                                   Dim rw = app.Form.dgvStrategy.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, Strategy).instId = "CDFL6")
                                   Return {rw.Cells("Details").Value, rw.Cells("Orders").Value}
                               End Function)
            Assert.Equal({"修改", "檢視"}, cells)
        End Using
    End Sub

    <Fact>
    Sub SavedStrategiesAreReadBackFromTheBrokersFile()
        For Each strFile In {"strategy.json", "strategy_test.json"}
            File.Delete(Path.Combine(MainForm.strPath, strFile))
        Next
        Using app As New App
            app.Login()
            Dim txf = app.UI(Function() app.Form.dicStrategy("TXFL6"))
            app.UI(Sub()
                       txf.ref = 23100
                       app.Form.btnSaveStrategy.PerformClick()
                       app.Form.rbTestBroker.Checked = True
                       txf.ref = 22900
                       txf.vol = 2
                       app.Form.dicStrategy("MXFL6").stepR = 0.01
                       app.Form.btnSaveStrategy.PerformClick()
                   End Sub)
            Assert.True(File.Exists(Path.Combine(MainForm.strPath, "strategy.json")))
            Assert.True(File.Exists(Path.Combine(MainForm.strPath, "strategy_test.json")))

            app.Call("removeStrategy", "MXFL6")
            Assert.True(app.Until(Function() Not app.Form.dicStrategy.ContainsKey("MXFL6")))
            app.UI(Sub()
                       txf.ref = 0
                       txf.vol = 0
                       app.Form.btnReadStrategy.PerformClick()
                   End Sub)
            Assert.True(app.Until(Function() txf.ref = 22900 AndAlso txf.vol = 2 AndAlso app.Form.dicStrategy.ContainsKey("MXFL6")))
            Assert.Equal(0.01, app.UI(Function() app.Form.dicStrategy("MXFL6").stepR))

            app.UI(Sub()
                       app.Form.rbTestBroker.Checked = False
                       app.Form.btnReadStrategy.PerformClick()
                   End Sub)
            Assert.True(app.Until(Function() txf.ref = 23100))
        End Using
    End Sub

    ''' <summary>
    ''' /restart 只能由啟動程式帶入：在輸出資料夾的複本放 idpw.txt，設定指向另一台替身伺服器，以 mono 啟動
    ''' </summary>
    <Fact>
    Sub RestartArgumentLogsInAgainWithSavedIdPw()
        Dim strDir = Path.Combine(Path.GetTempPath(), "spider_restart_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        For Each strFile In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(strFile, Path.Combine(strDir, Path.GetFileName(strFile)))
        Next
        Dim srv As New KgiServer.Server(Path.Combine(strDir, "kgi_data.txt"))
        srv.Start(0)
        Dim strConfig = Path.Combine(strDir, "凱基蛛網.exe.config")
        File.WriteAllText(strConfig, File.ReadAllText(strConfig).Replace("iquote.kgi.com.tw", "127.0.0.1").
                          Replace("itrade.kgi.com.tw", "127.0.0.1").Replace("""8000""", $"""{srv.Port}"""))
        File.WriteAllLines(Path.Combine(strDir, "idpw.txt"), {"R123456789", "pw"})
        Dim sw As New StringWriter
        Dim oldOut = Console.Out
        Console.SetOut(TextWriter.Synchronized(sw))
        Dim p = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(strDir, "凱基蛛網.exe")}"" /restart ""盤中斷線""") With {
                              .UseShellExecute = False, .WorkingDirectory = strDir})
        Try
            Dim sWatch = Stopwatch.StartNew()
            While Not sw.ToString().Contains("R123456789 登入") AndAlso sWatch.ElapsedMilliseconds < 30000
                Thread.Sleep(100)
            End While
            Assert.Contains("R123456789 登入", sw.ToString())
        Finally
            p.Kill()
            p.WaitForExit(5000)
            Console.SetOut(oldOut)
            srv.Stop()
        End Try
        Directory.Delete(strDir, True)
    End Sub
End Class
