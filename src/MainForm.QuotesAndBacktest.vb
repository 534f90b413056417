' Handles quote registration, strategy loading and back-test replay for the form. addNewQuote gets
' contract info from the active quoter, stores a Quote in dicQuote and adds the same object to
' bindingQuote. readStrategy merges a JSON strategy list into dicStrategy and then spreads one
' strategy's price to all of them. The back-test handlers share boolStopBackTest and the button
' states, and replay days through testBroker while advancing dtStart.
Imports System.IO
Imports System.Reflection
Imports System.Text.Json

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    '新增報價
    Private Async Function addNewQuote(instId As String) As Task(Of Quote)
        If instId = "" Then
            addText("新增報價錯誤：尚未選擇商品")
            Return Nothing
        End If

        ' If no quoter has been chosen, the test broker is used, so the lookup below always has a
        ' source.
        If quoter Is Nothing Then
            Me.makeTestBroker()
            quoter = Me.testBroker
        End If

        ' Only the first call for an instId builds a Quote; a repeat call falls through and
        ' returns Nothing.
        If dicQuote.ContainsKey(instId) = False Then
            Dim dic = quoter.getInfo(instId)
            If dic Is Nothing Then
                addText($"{instId}不可交易")
            Else
                Dim quote = New Quote()
                quote.instId = instId
                quote.endDay = dic("endDay")
                quote.ratio = CInt(dic("ratio"))
                quote.up = CDec(dic("up"))
                quote.down = CDec(dic("down"))
                quote.market = dic("market")
                dicQuote.Add(instId, quote)

                ' When kgiQuoter is the quoter, the new instrument gets a snapshot query and a
                ' subscription, then a one-second wait before it is shown.
                If quoter Is kgiQuoter Then
                    Dim lstInstId = New List(Of String)
                    lstInstId.Add(instId)

                    kgiQuoter.QueryQuotes(lstInstId)

                    kgiQuoter.subQuote(lstInstId)
                    Await Task.Delay(1000)
                End If

                ' The same Quote instance is placed in dicQuote and in the grid binding.
                bindingQuote.Add(dicQuote(instId))
                bindingQuote.ResetBindings()
                Return quote
            End If
        End If
        Return Nothing
    End Function

    Private Async Sub btnReadStrategy_Click(sender As Object, e As EventArgs) Handles btnReadStrategy.Click
        Await readStrategy(If(rbTestBroker.Checked, "strategy_test.json", "strategy.json"))
    End Sub
    Private Async Function readStrategy(strFile As String) As Task
        Dim strRealFile = Path.Combine(strPath, strFile)
        If File.Exists(strRealFile) Then
            Dim strContent = File.ReadAllText(strRealFile)
            ' Property metadata is read once and reused for every strategy in the file.
            Dim pis = GetType(Strategy).GetProperties()

            For Each stra In JsonSerializer.Deserialize(Of List(Of Strategy))(strContent)
                Dim straToChange As Strategy = Nothing
                ' Unknown instruments go through addNewStrategy; known ones are updated in place,
                ' so existing references to them stay valid.
                If dicStrategy.TryGetValue(stra.instId, straToChange) = False Then
                    Await addNewStrategy(stra.instId, stra)
                Else
                    For Each pi As PropertyInfo In pis
                        ' instId is skipped because it is the dictionary key; a property is copied
                        ' only if it can be both read and written.
                        If pi.CanRead AndAlso pi.CanWrite AndAlso pi.Name <> "instId" Then
                            pi.SetValue(straToChange, pi.GetValue(stra))
                        End If
                    Next
                End If
            Next
            Await kgiQuoter.QueryClosePrice()
            ' Every strategy gets the strTMF strategy's price, converted with CInt, but only when
            ' that strategy is loaded.
            If dicStrategy.ContainsKey(strTMF) Then
                For Each stra In dicStrategy.Values
                    stra.priceTMF = CInt(dicStrategy(strTMF).price)
                Next
            End If

            Me.TabControl1.SelectedTab = Me.TabPage2
            If rbKgiBroker.Checked Then
                kgiBroker.QueryBalance(kgiBroker.strAcc)
            End If

        Else
            addText($"不存在{strFile}")
        End If
    End Function

    Private Async Sub btnBackTest_Click(sender As Object, e As EventArgs) Handles btnBackTest.Click
        btnBackTest.Enabled = False
        btnDailyTest.Enabled = False
        btnStopBackTest.Enabled = True
        ' The stop flag is reset here and checked once per day, before that day's download.
        boolStopBackTest = False

        If rbTestQuoter.Checked Then
            ' With cbStartWork checked, each active strategy is restarted from a zero balance
            ' before the replay.
            If cbStartWork.Checked Then
                For Each stra In dicStrategy.Values
                    If stra.active Then
                        stra.balance = 0
                        Await restartStrategy(stra.instId)
                    End If
                Next
            End If
            ' dtStart itself advances, so a stopped run resumes at the next unprocessed day.
            ' Example: Friday plus one day is Saturday, which then jumps two days to Monday.
            Do Until (dtStart.Value.Date > dtEnd.Value.Date)
                If boolStopBackTest Then Exit Do
                Await testBroker.DownloadAndProcessCSV(dtStart.Value.Date)
                dtStart.Value = dtStart.Value.AddDays(1)
                If dtStart.Value.DayOfWeek = DayOfWeek.Saturday Then
                    dtStart.Value = dtStart.Value.AddDays(2)
                End If
            Loop
        End If
        ' The buttons are restored whether the loop finished or was stopped; if rbTestQuoter is
        ' unchecked, no day is replayed.
        btnBackTest.Enabled = True
        btnDailyTest.Enabled = True
        btnStopBackTest.Enabled = False
    End Sub

    Private Async Sub btnDailyTest_Click(sender As Object, e As EventArgs) Handles btnDailyTest.Click
        btnBackTest.Enabled = False
        btnDailyTest.Enabled = False
        btnStopBackTest.Enabled = True
        boolStopBackTest = False

        If cbStartWork.Checked Then
            For Each stra In dicStrategy.Values
                If stra.active Then
                    stra.balance = 0
                    Await restartStrategy(stra.instId)
                End If
            Next
        End If

        ' Exactly one day is processed, and the picker then advances with the same weekend skip as
        ' the full back-test.
        Dim dtTarget = dtStart.Value.Date
        Await testBroker.DownloadAndProcessCSV(dtTarget)

        dtStart.Value = dtTarget.AddDays(1)
        If dtStart.Value.DayOfWeek = DayOfWeek.Saturday Then
            dtStart.Value = dtStart.Value.AddDays(2)
        End If

        btnBackTest.Enabled = True
        btnDailyTest.Enabled = True
        btnStopBackTest.Enabled = False
    End Sub

    'quote
    Private Async Sub btnNewQuote_Click(sender As Object, e As EventArgs) Handles btnNewQuote.Click
        Dim lstInstId = dicQuote.Keys.ToList()
        kgiQuoter.QueryQuotes(lstInstId)

        For Each instId As String In lstInstId
            Await kgiQuoter.getSession(instId)
        Next
    End Sub

    ''' <summary>
    ''' Open orders are cancelled first, then the test broker's local order dictionary is emptied if
    ''' a test broker exists.
    ''' </summary>
    Private Async Sub btnClearOrder_Click(sender As Object, e As EventArgs) Handles btnClearOrder.Click
        Await cancelAllEffect(False)
        If testBroker IsNot Nothing Then
            testBroker.dicOrder.Clear()
        End If
    End Sub

End Class
