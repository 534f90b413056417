' Runs the form's timed schedule and a manual test mode. The timer handler compares the current
' time of day with datLast, the time seen on the previous tick, so each scheduled action fires
' only on the first tick after its threshold. Those actions clear session states, reconnect,
' request sessions, exit the program, and query balance, equity and quotes. The test-mode controls
' build synthetic Quote objects and pass them to kgiQuoter_OnQuote as if the quoter had sent them.
' reConnect does one repair step per call, so several calls are needed to go from no broker to
' requested sessions.
Partial Public Class MainForm
    Inherits Form
    '
    ' 定時
    Private Async Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' On weekends all scheduled work is skipped, but the clock label, datLast and boolTrading
        ' are still updated.
        If {DayOfWeek.Sunday, DayOfWeek.Saturday}.Contains(Today.DayOfWeek) Then GoTo lblTimer_Text
        If cbStartWork.Checked And rbKgiBroker.Checked Then
            ' Each check pairs "now after T" with "previous tick at or before T", so it is true
            ' only on the first tick past T.
            If TimeOfDay > #8:31:00 AM# AndAlso datLast <= #8:31:00 AM# Then ' 8:31 am
                If kgiBroker Is Nothing OrElse kgiBroker.brokerStatus <> "login_ready" Then
                End If
            ElseIf TimeOfDay > #2:00:00 PM# AndAlso datLast <= #2:00:00 PM# OrElse
                   TimeOfDay > #5:00:05 AM# AndAlso datLast <= #5:00:05 AM# Then
                ' Blanks every stored session state so the 8:45:10 or 5:25:10 pass below requests
                ' each session again.
                For Each instId As String In dicSession.Keys
                    dicSession(instId) = ""
                Next
            ElseIf TimeOfDay > #2:51:00 PM# AndAlso datLast <= #2:51:00 PM# Then ' 2:51 pm
                ' The button shows the logout text only while logged in, so reconnecting happens
                ' only then.
                If btnLogin.Text = "登出" Then
                    Await reConnect()
                End If
            End If
        End If
        '
        If TimeOfDay > #8:45:10 AM# AndAlso datLast <= #8:45:10 AM# OrElse
           TimeOfDay > #5:25:10 PM# AndAlso datLast <= #5:25:10 PM# Then
        Else
            ' Session requests run only on the first tick after 8:45:10 am or 5:25:10 pm.
            GoTo lblTimer_Text
        End If
        '
        For Each strategy As Strategy In dicStrategy.Values
            ' A strategy's session is requested when its instrument has no entry or its state is
            ' anything other than "2".
            If (Not dicSession.ContainsKey(strategy.instId)) OrElse dicSession(strategy.instId) <> "2" Then
                Await kgiQuoter.getSession(strategy.instId)
            End If
        Next
        '
lblTimer_Text:
        lblTimer.Text = Format(Now, "HH:mm:ss")
        ' The exit test runs before datLast is overwritten, otherwise the 5:00:06 am crossing
        ' could not be seen.
        If cbAutoClose.Checked AndAlso datLast < #5:00:06 AM# AndAlso TimeOfDay >= #5:00:06 AM# Then Environment.Exit(0)   ' 5:00:06 am -> close
        datLast = TimeOfDay
        ' AndAlso binds tighter than OrElse, so this reads (outside 5:00:06 am to 3:00:03 pm)
        ' OrElse (between 8:45:03 am and 1:45:06 pm). For example, 10:00 and 4:00 pm give True,
        ' and 6:00 am gives False.
        boolTrading = Not (datLast >= #5:00:06 AM# AndAlso datLast <= #3:00:03 PM#) OrElse datLast > #8:45:03 AM# AndAlso datLast < #1:45:06 PM#
        '
        If Second(datLast) = bytSecond Then
            If rbKgiBroker.Checked AndAlso kgiBroker IsNot Nothing Then
                kgiBroker.QueryBalance(kgiBroker.strAcc)
                kgiBroker.QueryEquity()
            End If
            If cbStartWork.Checked Then checkTotalInventory(False)
        End If
        If Second(datLast) = (bytSecond + 10) Mod 60 Then
            If kgiQuoter IsNot Nothing AndAlso kgiQuoter.quoterStatus = "login_ready" Then
                kgiQuoter.QueryQuotes(dicQuote.Keys.ToList)
            End If
        End If
    End Sub
    '
    ' 報價 TMF, CDF
    Private Async Sub btnQuote_Click(sender As Object, e As EventArgs) Handles btnQuoteTMF.Click, btnQuoteCDF.Click
        ' The text must hold instId,bid,ask,price,up,down separated by commas. Fewer than six
        ' fields throws.
        Dim strq As String = If(sender Is btnQuoteTMF, tbxTMF.Text, tbxCDF.Text)
        Dim strs As String() = Split(strq, ",")
        Dim quote As New Quote With {
            .instId = strs(0),
            .bid = strs(1),
            .ask = strs(2),
            .price = strs(3),
            .up = strs(4),
            .down = strs(5), .isTick = True, .isBidAsk = True, .isUpDown = True
        }
        Await kgiQuoter_OnQuote(quote)
    End Sub
    '
    ' 改變 CDF Tick
    Private Async Sub nudCDF_ValueChanged(sender As Object, e As EventArgs) Handles nudCDF.ValueChanged
        If Not cbxTestMode.Checked Then Exit Sub
        '
        Dim tickSize As Decimal = getTick(tbxComm.Text, nudCDF.Value)
        nudCDF.Increment = tickSize
        ' Decimal places follow the tick size: 5 gives 0, 0.5 gives 1, and 0.05 gives 2.
        nudCDF.DecimalPlaces = If(tickSize >= 1, 0, If(tickSize >= 0.1, 1, 2))
        ' Bid and ask sit one tick on either side of the chosen price. Up and down are set to
        ' values the price never reaches.
        Dim quote As New Quote With {
            .instId = tbxComm.Text,
            .bid = nudCDF.Value - tickSize,
            .ask = nudCDF.Value + tickSize,
            .price = nudCDF.Value,
            .up = 1000000,
            .down = 0, .isTick = True, .isBidAsk = True, .isUpDown = True
            }
        Await kgiQuoter_OnQuote(quote)
    End Sub
    '
    ' 改變 TMF Tick
    Private Async Sub nudTMF_ValueChanged(sender As Object, e As EventArgs) Handles nudTMF.ValueChanged
        If Not cbxTestMode.Checked Then Exit Sub
        '
        ' {TXF, MXF, TMF}
        For Each com As String In strIndices
            ' First throws if no strategy key starts with the prefix, and Substring throws on keys
            ' shorter than three characters.
            Dim instId As String = (From n In dicStrategy.Keys Where n.Substring(0, 3) = com).First
            Dim quote As New Quote With {
                .instId = instId,
                .bid = nudTMF.Value - 1,
                .ask = nudTMF.Value + 1,
                .price = nudTMF.Value,
                .up = 1000000,
                .down = 0, .isTick = True, .isBidAsk = True, .isUpDown = True
                }
            Await kgiQuoter_OnQuote(quote)
        Next
    End Sub
    '
    ' 測試 TestMode
    Private Async Sub cbxTestMode_CheckedChanged(sender As Object, e As EventArgs) Handles cbxTestMode.CheckedChanged
        ' Test mode forces the test broker and logs out, then waits two seconds before enabling
        ' the test controls.
        If cbxTestMode.Checked Then
            rbTestBroker.Checked = True
            If btnLogin.Text = "登出" Then
                btnLogin.PerformClick()
                Await Task.Delay(2000)
            End If
        End If
        For Each ctl As Control In {Label13, Label12, Label9, tbxComm, nudCDF, nudTMF}
            ctl.Enabled = cbxTestMode.Checked
        Next
    End Sub
    '
    ' 重新連線註冊
    Private Async Function reConnect() As Task
        ' Only the first missing piece is repaired per call: broker, broker login, quoter, quoter
        ' login, then sessions.
        If kgiBroker Is Nothing Then
            Await makeKgiBroker()
        ElseIf kgiBroker.brokerStatus.ToLower <> "login_ready" Then
            Await kgiBroker.login
        ElseIf kgiQuoter Is Nothing Then
            makeKgiQuoter()
        ElseIf kgiQuoter.quoterStatus.ToLower <> "login_ready" Then
            Await kgiQuoter.login
        Else
            For Each instId As String In dicStrategy.Keys
                If Not dicSession.ContainsKey(instId) OrElse dicSession(instId) <> "2" Then
                    ' A failed request is retried once.
                    If Not Await kgiQuoter.getSession(instId) Then
                        Await kgiQuoter.getSession(instId)
                    End If
                End If
            Next
        End If
    End Function
    '
End Class
