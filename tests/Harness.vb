Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' 以程式本身的方式啟動 MainForm。Mono 的 WinForms 同步內容只屬於第一個 UI 執行緒，
''' 所以整個測試程序共用一條執行 Application.Run 的 UI 執行緒，每個測試在其上開一個新的主視窗。
''' </summary>
Public Class App
    Implements IDisposable

    ''' <summary>
    ''' Created in the constructor on the UI thread; every helper below invokes through it.
    ''' </summary>
    Public Form As MainForm
    ''' <summary>
    ''' UI 執行緒上未處理的例外
    ''' </summary>
    Public Shared ReadOnly Errors As New List(Of String)
    ''' <summary>
    ''' Hidden form whose Application.Run keeps the shared UI thread's message loop alive; created
    ''' once and reused by every App.
    ''' </summary>
    Private Shared host As Form

    ''' <summary>
    ''' Starts the UI thread and waits up to 30 s for the host to be shown; on timeout it returns
    ''' host as it stands, without failing.
    ''' </summary>
    Private Shared Function startUI() As Form
        Dim ready As New ManualResetEventSlim(False)
        Dim th As New Thread(Sub()
                                 ' Exceptions thrown on the UI thread go into Errors instead of
                                 ' ending the loop; Login's failure message includes them.
                                 AddHandler Application.ThreadException, Sub(o, e) Errors.Add(e.Exception.ToString())
                                 host = New Form With {.ShowInTaskbar = False, .Opacity = 0}
                                 AddHandler host.Shown, Sub() ready.Set()
                                 Application.Run(host)
                             End Sub)
        ' WinForms needs an STA thread; as a background thread it does not keep the test process
        ' alive.
        th.SetApartmentState(ApartmentState.STA)
        th.IsBackground = True
        th.Start()
        ready.Wait(30000)
        Return host
    End Function

    Sub New()
        ' Relative paths, such as those used by MainForm, then resolve against the test output
        ' folder.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' Only the first App in the process starts the UI thread.
        If host Is Nothing Then startUI()
        ' Errors is shared, so it is cleared to hold only this test's exceptions.
        Errors.Clear()
        Dim ready As New ManualResetEventSlim(False)
        ' MainForm is created and shown on the host's thread so it runs in the one message loop.
        host.Invoke(Sub()
                        Form = New MainForm()
                        AddHandler Form.Shown, Sub() ready.Set()
                        Form.Show()
                    End Sub)
        Assert.True(ready.Wait(30000), "主視窗未開啟")
    End Sub

    Function UI(Of T)(f As Func(Of T)) As T
        ' Invoke runs f on the UI thread and waits for it, returning Object, which is cast back to
        ' T.
        Return CType(Form.Invoke(f), T)
    End Function

    Sub UI(a As Action)
        Form.Invoke(a)
    End Sub

    ''' <summary>
    ''' 在 UI 執行緒上反覆檢查條件，直到成立或逾時
    ''' </summary>
    Function Until(cond As Func(Of Boolean), Optional ms As Integer = 15000) As Boolean
        ' Each check runs on the UI thread, 50 ms apart; on timeout it returns False and leaves
        ' the assert to the caller.
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < ms
            If UI(cond) Then Return True
            Thread.Sleep(50)
        End While
        Return False
    End Function

    ''' <summary>
    ''' MainForm 的私有欄位或屬性
    ''' </summary>
    Function Member(Of T)(name As String) As T
        ' Fields are tried first, instance or static, of any visibility; then instance properties,
        ' both by exact name.
        Dim fi = GetType(MainForm).GetField(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public)
        If fi IsNot Nothing Then Return CType(fi.GetValue(Form), T)
        Return CType(GetType(MainForm).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Form), T)
    End Function

    ''' <summary>
    ''' 在 UI 執行緒上呼叫 MainForm 的私有方法；回傳 Task 者等它完成
    ''' </summary>
    Function [Call](name As String, ParamArray args() As Object) As Object
        ' The first method with this name and this many parameters is taken, so overloads with the
        ' same count are not told apart.
        Dim mi = GetType(MainForm).GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        ' The method runs on the UI thread, but its Task is waited on from the test thread,
        ' leaving the UI loop free to run the method's continuations.
        Dim res = UI(Function() mi.Invoke(Form, args))
        Dim tsk = TryCast(res, Task)
        If tsk IsNot Nothing Then
            Assert.True(tsk.Wait(30000), $"{name} 逾時")
            ' Result is read by reflection because the Task's result type is unknown; a plain Task
            ' has no Result, so the Task itself is returned.
            Dim pi = tsk.GetType().GetProperty("Result")
            If pi IsNot Nothing Then Return pi.GetValue(tsk)
        End If
        Return res
    End Function

    Function Messages() As List(Of String)
        Return UI(Function() Form.lstR.Items.Cast(Of String).ToList())
    End Function

    Function HasMessage(text As String, Optional ms As Integer = 15000) As Boolean
        ' Matches a substring of any line in lstR, polled the same way as Until.
        Return Until(Function() Form.lstR.Items.Cast(Of String).Any(Function(m) m.Contains(text)), ms)
    End Function

    Public Server As KgiServer.Server
    ''' <summary>
    ''' 在設定（App.config）指向的本機埠啟動 KGI 替身伺服器，再以 btnLogin 登入直到策略與控制項就緒
    ''' </summary>
    Sub Login(Optional strId As String = "A123456789", Optional strPw As String = "pw")
        ' A new server each Login, built from the generated data file and listening on the port
        ' App.config names as TradePort; Dispose stops it.
        Server = New KgiServer.Server(testData())
        Server.Start(CInt(ConfigurationManager.AppSettings("TradePort")))
        UI(Sub()
               Form.tbxID.Text = strId
               Form.tbxPW.Text = strPw
               Form.btnLogin.PerformClick()
           End Sub)
        ' With an empty id or password no readiness wait is done, and the caller checks the
        ' outcome.
        If strId <> "" AndAlso strPw <> "" Then
            ' Ready means the control panel is enabled, cbComm has entries, and a strategy row for
            ' the near TMF contract is bound.
            Assert.True(Until(Function() Form.pnlControl.Enabled AndAlso Form.cbComm.Items.Count > 0 AndAlso
                                  Form.dgvStrategy.Rows.Cast(Of DataGridViewRow).Any(Function(r) CType(r.DataBoundItem, Strategy).instId = TMF), 30000), $"登入未完成：{Form.dgvStrategy.Rows.Count} " & String.Join(" | ", Messages()) & String.Join(" | ", Errors))
        End If
    End Sub

    ''' <summary>
    ''' 測試用資料檔：帳號照 kgi_data.txt，各商品的契約換成本月起三個月（第三個星期三到期）及相鄰兩月的價差，
    ''' 測試不隨日期過期；DHF 本月契約今天到期（結算日）
    ''' </summary>
    Private Shared Function testData() As String
        Dim strData = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "kgi_data.txt")
        Dim lstLine = File.ReadAllLines(strData).Where(Function(l) Not l.StartsWith("contract|")).ToList()
        ' Field 2 is the product code; only the first contract line of each product serves as the
        ' template for its rebuilt lines.
        For Each strRow In File.ReadAllLines(strData).Where(Function(l) l.StartsWith("contract|")).GroupBy(Function(l) l.Split("|"c)(2)).Select(Function(g) g.First())
            Dim f = strRow.Split("|"c)
            Dim lstRow As New List(Of String())
            For i = 0 To 2
                ' Third Wednesday: a month starting on Sunday (DayOfWeek 0) gives (10 - 0) Mod 7 =
                ' 3, so the first Wednesday is day 4 and adding 14 gives day 18.
                Dim m = New Date(Today.Year, Today.Month, 1).AddMonths(i)
                ' Code, month letter and last year digit, e.g. TXF with month 3 gives "TXFC" and
                ' the digit.
                f(1) = $"{f(2)}{Chr(64 + m.Month)}{m.Year Mod 10}"
                f(6) = Format(If(f(2) = "DHF" AndAlso i = 0, Today, m.AddDays((10 - m.DayOfWeek) Mod 7 + 14)), "yyyyMMdd")
                lstLine.Add(String.Join("|", f))
                ' ToArray copies f, which the next pass overwrites.
                lstRow.Add(f.ToArray())
            Next
            ' 價差（近月/次月），隨近月到期
            For i = 0 To 1
                ' A spread appends the next month's code without its three-letter product, e.g.
                ' TXFC6 and TXFD6 give TXFC6/D6, and keeps the near leg's expiry.
                lstRow(i)(1) &= "/" & lstRow(i + 1)(1).Substring(3)
                lstLine.Add(String.Join("|", lstRow(i)))
            Next
        Next
        ' Written to the temp folder, replacing the file from the previous Login.
        Dim strFile = Path.Combine(Path.GetTempPath(), "kgi_test_data.txt")
        File.WriteAllLines(strFile, lstLine)
        Return strFile
    End Function

    ''' <summary>
    ''' 商品（TXF、MXF、TMF、CDF）在測試資料中未到期的近月契約代碼
    ''' </summary>
    Shared Function Near(strCode As String) As String
        Dim m = New Date(Today.Year, Today.Month, 1)
        ' Same third-Wednesday rule as testData: once this month's has passed, next month's
        ' contract, which testData also generates, is used.
        If m.AddDays((10 - m.DayOfWeek) Mod 7 + 14) < Today Then m = m.AddMonths(1)
        Return $"{strCode}{Chr(64 + m.Month)}{m.Year Mod 10}"
    End Function

    ''' <summary>
    ''' 替身伺服器的一行輸入（quote / session ...）
    ''' </summary>
    Function Feed(strLine As String) As String
        Return Server.Feed(strLine)
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Closing may throw if the form is already gone; that is ignored so that the server
            ' still stops.
            Form.Invoke(Sub() Form.Close())
        Catch
        End Try
        ' Server is Nothing when Login was never called.
        Server?.Stop()
    End Sub
End Class

''' <summary>
''' 程式週末不啟動下單、不做定時查詢：靠開盤下單或定時步驟的測試只在平日執行
''' </summary>
Public Class WeekdayFactAttribute
    Inherits FactAttribute

    Sub New()
        ' Skip is set at construction, so xUnit reports these tests as skipped on Saturday and
        ' Sunday.
        If {DayOfWeek.Saturday, DayOfWeek.Sunday}.Contains(Today.DayOfWeek) Then Skip = "週末不啟動下單"
    End Sub
End Class

''' <summary>
''' 測試資料中各商品未到期的近月契約代碼
''' </summary>
Public Module Contracts
    ''' <summary>
    ''' Computed once, on first use of the module, from that day's date.
    ''' </summary>
    Public ReadOnly TXF As String = App.Near("TXF")
    Public ReadOnly MXF As String = App.Near("MXF")
    Public ReadOnly TMF As String = App.Near("TMF")
    Public ReadOnly CDF As String = App.Near("CDF")
    ''' <summary>
    ''' 今天結算的 DHF 契約
    ''' </summary>
    Public ReadOnly DHF As String = $"DHF{Chr(64 + Today.Month)}{Today.Year Mod 10}"
End Module
