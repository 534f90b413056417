' Cancels single orders, handles the login button, and starts or stops strategies for the form.
' CancelOrder finds the order in dicOrder and marks it canceling. The test broker answers
' directly. For the KGI broker it first waits up to 500 ms on the order's entry in
' dicOrderCompletion, then registers a completion source in dicCancelCompletion under orderId and
' waits up to 5 s for it to get a result. Logging out cancels all orders first when the KGI broker
' is working, then logs out the broker and the quoter. startAllStrategy empties the shared
' completion and semaphore dictionaries, then requests a session for each started strategy and
' clears orders for each other one.
Partial Public Class MainForm
    Inherits Form

    Private Async Function CancelOrder(strOrdId As String) As Task(Of Boolean)
        Dim objOrder As Order = Nothing
        ' An unknown id returns False and changes no state.
        If dicOrder.TryGetValue(strOrdId, objOrder) = False Then Return False
        Dim lstCancelableStatus As String() = {
            "new", "sent", "live", "partially_filled", "canceling"
        }

        ' A status outside both lists is forced to "canceled"; for example "rejected" becomes
        ' "canceled", while "filled" stays as it is. Either way the result is False.
        If (lstCancelableStatus.Contains(objOrder.status) = False) Then
            If ({"filled", "failed", "canceled"}.Contains(objOrder.status) = False) Then
                objOrder.status = "canceled"
            End If
            Return False
        End If
        ' This is set before the broker call, so a repeated CancelOrder on the same order still
        ' passes the check, because "canceling" is a cancelable status.
        objOrder.status = "canceling"
        If (broker Is testBroker AndAlso testBroker IsNot Nothing) Then
            Return testBroker.CancelOrder(objOrder)
        ElseIf (broker Is kgiBroker) Then
            Dim tcsLinkOrderCompletion As TaskCompletionSource(Of Boolean) = Nothing
            Dim boolLinkOrderCompletionResult As Boolean = True
            ' With no registered completion source the result stays True and the cancel is sent at
            ' once.
            If dicOrderCompletion.TryGetValue(strOrdId, tcsLinkOrderCompletion) Then
                Dim tskLinkOrderCompletionTest As Task = Await Task.WhenAny(
                    Task.Delay(500),
                    tcsLinkOrderCompletion.Task
                )
                ' The completion task won the race, so it has finished and reading Result does not
                ' block. A False result skips the cancel.
                If (tskLinkOrderCompletionTest Is tcsLinkOrderCompletion.Task) Then
                    boolLinkOrderCompletionResult = tcsLinkOrderCompletion.Task.Result
                Else
                    boolLinkOrderCompletionResult = False
                    addText($"刪單失敗：訂單 {strOrdId} 尚未收到委託回報，暫無法刪單。")
                End If
            End If
            If (boolLinkOrderCompletionResult) Then
                Dim tcsCancelRequest As TaskCompletionSource(Of Boolean) = New TaskCompletionSource(Of Boolean)()
                ' TryAdd fails while a cancel for the same orderId is still pending, so a
                ' duplicate request returns False instead of sending again.
                If dicCancelCompletion.TryAdd(objOrder.orderId, tcsCancelRequest) Then
                    If (kgiBroker.CancelOrder(objOrder)) Then
                        Dim tskCancelResponseTest As Task = Await Task.WhenAny(
                            tcsCancelRequest.Task, Task.Delay(5000)
                        )
                        If (tskCancelResponseTest Is tcsCancelRequest.Task) Then
                            Return tcsCancelRequest.Task.Result
                        Else
                            addText($"刪單逾時：{objOrder.orderId}")
                            Dim tcsDelResult As TaskCompletionSource(Of Boolean) = Nothing
                            ' Removing the entry after the timeout lets a later CancelOrder
                            ' register again.
                            dicCancelCompletion.TryRemove(objOrder.orderId, tcsDelResult)
                            Return False
                        End If
                    Else
                        Dim tcsRemoveResult As TaskCompletionSource(Of Boolean) = Nothing
                        ' The broker rejected the request, so the entry is dropped for the same
                        ' reason.
                        dicCancelCompletion.TryRemove(objOrder.orderId, tcsRemoveResult)
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If ' KGI Broker

        ' This is reached when broker is neither the test broker nor kgiBroker.
        Return False
    End Function

    Private Async Sub btnLogin_Click(sender As Object, e As EventArgs) Handles btnLogin.Click
        ' The button caption serves as the login state.
        If (Me.btnLogin.Text = "登入") Then
            If (cbxTestMode.Checked) Then
                addText("測試模試不允許登入")
            Else
                intConnectBrokerTimes = 0
                intConnectQuoterTimes = 0
                boolConnectingBroker = False
                boolConnectingQuoter = False
                clearAllOrder()
                Await makeKgiBroker()


                ' The status is compared in lower case. If the new broker is already ready, only
                ' the caption changes. Otherwise loginKgi runs and this handler leaves the caption
                ' unchanged.
                If (kgiBroker.brokerStatus().ToLower = "login_ready") Then
                    btnLogin.Text = "登出"
                Else
                    Await loginKgi()
                End If
            End If ' 非測試模式
        ElseIf (Me.btnLogin.Text = "登出") Then
            ' The caption, the broker choice and the work checkbox are reset before logout is
            ' tried, so they change even when logout is refused.
            btnLogin.Text = "登入"
            rbTestBroker.Checked = True
            cbStartWork.Checked = False
            If (Not kgiBroker Is Nothing AndAlso kgiBroker.brokerStatus.ToLower = "login_ready") Then
                Await logoutKgi()
            Else
                addText("手動登出下單失敗：非登入狀態")
            End If
        End If ' 登出
    End Sub 'Click()

    Private Async Function logoutKgi() As Task
        ' And does not short-circuit, so both operands are evaluated. CancelAll runs only when
        ' kgiBroker is in use and work has started.
        If (broker Is kgiBroker And rbKgiBroker.Checked) Then
            If (cbStartWork.Checked) Then
                Await CancelAll("All")
            End If
        End If

        Try
            addText("登出中")
            '登出KGI
            If (kgiBroker IsNot Nothing AndAlso kgiBroker.brokerStatus().ToLower = "login_ready") Then
                ' A separate Try lets a failed broker logout still reach the quoter logout.
                Try
                    Await kgiBroker.logout()
                Catch ex As Exception
                    addText($"下單登出錯誤：{ex.Message}")
                End Try
            End If ' 下單登出

            '報價登出
            If (kgiQuoter IsNot Nothing AndAlso kgiQuoter.quoterStatus().ToLower = "login_ready") Then
                ' The ids are copied from the dicQuote keys into a list before the unsubscribe
                ' call.
                Dim lstInstId As List(Of String) = dicQuote.Keys.ToList()
                Try
                    kgiQuoter.unSubQuote(lstInstId)
                    Await kgiQuoter.logout()
                Catch ex As Exception
                    addText($"報價登出錯誤：{ex.Message}")
                End Try
            End If '報價登出
        Catch ex As Exception
            addText(ex.Message)
        End Try
    End Function 'logoutKgi

    Private Async Sub startAllStrategy()
        dicOrderCompletion.Clear()
        dicCancelCompletion.Clear()
        dicInstIdSemaphores.Clear()
        ' Strategies are handled one at a time, because each session request or clear is awaited
        ' before the next.
        For Each stra In dicStrategy.Values
            If cbStartWork.Checked AndAlso stra.active Then
                ' The stored state is forgotten, so an already open session is handled as it opens
                ' (kgiQuoter_OnSession starts the strategy). One retry if the first request returns False;
                ' when neither is answered (test mode is logged out), the stored state is kept.
                Dim strSession As String = Nothing
                dicSession.TryGetValue(stra.instId, strSession)
                dicSession(stra.instId) = ""
                If Not Await kgiQuoter.getSession(stra.instId) AndAlso Not Await kgiQuoter.getSession(stra.instId) Then dicSession(stra.instId) = strSession
                Me.TabControl1.SelectedTab = Me.TabPage3
            Else
                Await clearStrategyOrders(stra)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stopped or inactive strategies lose all orders, and both price lists are resynced after
    ''' clearing.
    ''' </summary>
    Private Async Function clearStrategyOrders(stra As Strategy) As Task
        ' The lists are cleared only after CancelAll returns. Buy orders are synced with True and
        ' sell orders with False.
        Await CancelAll(stra.instId)
        stra.lstBuyOrders.Clear()
        SyncPriceId(stra, True)
        stra.lstSellOrders.Clear()
        SyncPriceId(stra, False)
    End Function

    Private Async Sub cbInstId_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbInstId.SelectedIndexChanged
        ' Each selection change adds a quote for the combo box's current text.
        Await addNewQuote(cbInstId.Text)
    End Sub

End Class
