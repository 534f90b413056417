' Switches the shared `broker` field between the logged-in `kgiBroker` and `testBroker` when the
' user changes the broker radio buttons. Each switch awaits `CancelAll("All")` before the
' reference changes, then recolours the group box and rewrites the startup script. Quoter status
' events drive quote subscription and the loading of futures products, and they retry the login
' outside a morning time window. `cancelAllEffect` sends cancels for active orders and waits only
' briefly for them.
Partial Public Class MainForm
    Inherits Form

    Private Async Sub rbKgiBroker_CheckedChanged(sender As Object, e As EventArgs) Handles rbKgiBroker.CheckedChanged
        If rbKgiBroker.Checked Then
            ' Falling back to `rbTestBroker` raises its own CheckedChanged handler, so the test
            ' broker becomes active.
            If kgiBroker Is Nothing OrElse kgiBroker.brokerStatus.ToLower <> "login_ready" Then
                addText("請先登入凱基帳戶")
                rbTestBroker.Checked = True
                Exit Sub
            End If
            If cbxTestMode.Checked Then
                addText("測試模式不允許凱基下單")
                rbTestBroker.Checked = True
                Exit Sub
            End If
            ' Cancelling first keeps orders on the previous broker from being left behind when
            ' `broker` is reassigned.
            Await CancelAll("All")
            broker = kgiBroker
            kgiBroker.QueryBalance(kgiBroker.strAcc)
            kgiBroker.QueryEquity()
            grbBroker.BackColor = Color.LightBlue
            rewriteRunSpiderVbs(NameOf(rbKgiBroker))
            addText("修改runSpider.vbs啟動後切換到凱基下單")
        End If
        ' This runs on uncheck too, so the manual-order button follows the selection.
        btnHandOrder.Enabled = rbKgiBroker.Checked
    End Sub
    Private Async Sub rbTestBroker_CheckedChanged(sender As Object, e As EventArgs) Handles rbTestBroker.CheckedChanged
        If rbTestBroker.Checked Then
            If testBroker Is Nothing Then
                makeTestBroker()
            End If
            Await CancelAll("All")
            ' The handler waits a fixed three seconds after cancellation before assigning
            ' `testBroker`.
            Await Task.Delay(3000)
            broker = testBroker
            grbBroker.BackColor = Color.LightCoral
            rewriteRunSpiderVbs(NameOf(rbTestBroker))
            addText("修改runSpider.vbs啟動後切換到虛擬下單")
        End If
        btnChangeInv.Enabled = rbTestBroker.Checked
        nudInv.Enabled = rbTestBroker.Checked
    End Sub
    Private Async Sub kgiQuoter_OnStatus(strM As String) Handles kgiQuoter.OnStatus
        Select Case strM
            Case Is = "login_ready"
                Dim lstInstId = dicQuote.Keys.ToList
                kgiQuoter.QueryQuotes(lstInstId)
                kgiQuoter.subQuote(lstInstId)
                For Each instId In dicStrategy.Keys
                    ' A False result gets one more `getSession` call, and the outcome of that
                    ' retry is ignored.
                    If Not Await kgiQuoter.getSession(instId) Then
                        Await kgiQuoter.getSession(instId)
                    End If
                Next
                ' Clearing the flag lets a later "disconnected" event start a reconnect.
                boolConnectingQuoter = False
                intConnectQuoterTimes = 0
                Await getStockFut()
                Invoke(Sub() pnlControl.Enabled = True)
                addText("報價登入成功")
            Case Is = "login_failed"
                boolConnectingQuoter = False
                ' Retries happen only after 8:05 or before 4:45. For example, a failure at 06:00
                ' is logged nowhere and not retried.
                If TimeOfDay > #8:05:00 AM# Or TimeOfDay < #4:45:00 AM# Then
                    addText("報價伺服器登入失敗")
                    Await loginKgiQuoter()
                End If
            Case Is = "disconnected"
                If boolConnectingQuoter = False Then
                    addText("報價伺服器斷線")
                    If TimeOfDay > #8:05:00 AM# Or TimeOfDay < #4:45:00 AM# Then
                        ' A reconnect is attempted only while the login button reads "登出", meaning
                        ' a session is open.
                        If btnLogin.Text = "登出" Then
                            addText("報價伺服器重連中")
                            Await loginKgiQuoter()
                        End If
                    End If
                End If
        End Select
    End Sub
    Private Async Function getStockFut() As Task
        Dim strStock As List(Of String)
        Dim strSubStock As String
        ' `BeginInvoke` returns at once, so a caller awaiting this function resumes before the
        ' products load.
        If InvokeRequired Then
            BeginInvoke(Async Sub() Await getStockFut())
            Exit Function
        End If
        ' An empty product list makes the `(0)` index throw, and every step after the failing one
        ' is then skipped.
        Try
            '建立暫存單
            strTXF = kgiBroker.getProductDetailList("TXF")(0)
            Await addNewStrategy(strTXF)
            strMXF = kgiBroker.getProductDetailList("MXF")(0)
            Await addNewStrategy(strMXF)
            strTMF = kgiBroker.getProductDetailList("TMF")(0)
            Await addNewStrategy(strTMF)
            ' 取得股票期貨
            strStock = kgiBroker.getProductList("fut", "stock")
            Invoke(Sub()
                       cbComm.Items.Clear()
                       If strStockFut Is Nothing Then strStockFut = New List(Of String)
                       For Each stk In strStock
                           cbComm.Items.Add(stk)
                           ' Only distinct three-character prefixes are kept, so "ABCF4" and
                           ' "ABCG4" add "ABC" once.
                           strSubStock = stk.Substring(0, 3)
                           If Not strStockFut.Contains(strSubStock) Then strStockFut.Add(strSubStock)
                       Next
                   End Sub
                  )

        Catch ex As Exception
            addText("週日可能因券商伺服器休息，不能取得商品列表")
        End Try

    End Function

    Private Async Function cancelAllEffect(Optional boolClientId As Boolean = False) As Task

        Dim lstOut As New List(Of Task(Of Boolean))
        ' Only orders with `boolActive` set are cancelled.
        For Each strOrdId In dicOrder.Values.Where(Function(od) od.boolActive).Select(Function(od) od.orderId)
            lstOut.Add(CancelOrder(strOrdId))
        Next
        ' The wait is capped at one second. Cancels still pending after that keep running, and
        ' their results go unchecked.
        Await Task.WhenAny(Task.WhenAll(lstOut), Task.Delay(1000))
    End Function
End Class
