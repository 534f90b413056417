' Keeps a strategy's buy or sell order ladder near a goal price derived from its reference and the
' current index value, and flattens the position when limits are crossed. renewStrategyBuyOrders
' is the buy-side entry point: it checks the stop and upper-band conditions and otherwise runs
' RenewStrategyOrders under the isBuying flag. RenewStrategyOrders aligns the goal to a tick,
' prunes dead entries and awaits the revision tasks chosen by makeCandidates and selectCandidates.
' clearInventory sends one limit order for the whole balance, throttled per instrument through
' dicClearInv.
Imports System.Threading

Partial Public Class MainForm


    ''' <summary>
    ''' Acts only when the strategy is active, its session value is "2", the checked radio button
    ''' matches the current broker object, and orderN is at least 1.
    ''' </summary>
    Async Function RenewStrategyOrders(drS As Strategy, isBuy As Boolean, indexValue As Integer, ticks_5 As Dictionary(Of Decimal, Integer)) As Task
        Dim session As String = ""
        dicSession.TryGetValue(drS.instId, session)
        Dim quote As Quote
        If drS.active AndAlso session = "2" Then
            If (rbKgiBroker.Checked And broker Is kgiBroker) Or (rbTestBroker.Checked And broker Is testBroker) Then
                If drS.orderN >= 1 Then
                    ' Without passed-in depth, the stored quote's bid5 (buy) or ask5 (sell) is
                    ' used; no quote means the function returns without acting.
                    If ticks_5 Is Nothing Then
                        quote = Nothing
                        If dicQuote.TryGetValue(drS.instId, quote) Then
                            ticks_5 = If(isBuy, quote.bid5, quote.ask5)
                        End If
                    End If

                    If ticks_5 Is Nothing Then Exit Function

                    '----------------------------------
                    '計算期望價格
                    '----------------------------------
                    Dim goalPrice As Decimal = CType(drS.ref * If(isBuy, (1 / (1 + drS.stepR)), (1 + drS.stepR)) * indexValue * 10 / drS.ratio, Decimal)

                    '----------------------------------
                    '取得在 list 中的第一個委託
                    '----------------------------------
                    Dim lstOrders As List(Of OrderEntry) = If(isBuy, drS.lstBuyOrders, drS.lstSellOrders)
                    ' FirstOrDefault yields 0 when no entry is Wanted, so the band checks below
                    ' then nearly always re-round goalPrice.
                    Dim firstOrderPrice As Decimal = lstOrders.Where(Function(o) o.Wanted).Select(Function(o) o.Price).FirstOrDefault()

                    '----------------------------------
                    '依 tick 調整期望價格
                    '----------------------------------
                    Dim marginTick As Decimal = getTick(drS.instId, goalPrice)
                    ' The band keeps the current price unless the goal moves far enough. Buy
                    ' example with tick 0.5 and first price 100: goal 100.3 stays 100; goal 100.7
                    ' becomes Int(201.4)*0.5 = 100.5.
                    If isBuy Then
                        '買單：偏離第一個委託時，取不高於 goalPrice 的 tick
                        If (goalPrice > (firstOrderPrice + marginTick)) OrElse goalPrice < firstOrderPrice - 0.1 * marginTick Then
                            goalPrice = Int(goalPrice / marginTick) * marginTick
                        Else
                            goalPrice = firstOrderPrice
                        End If

                    Else
                        '賣單：偏離第一個委託時，取高於 goalPrice 的 tick
                        If goalPrice < firstOrderPrice - marginTick OrElse goalPrice > firstOrderPrice + 0.1 * marginTick Then
                            ' Sell goals round strictly upward, so an exact multiple moves a tick:
                            ' goal 100.0 with tick 0.5 becomes (200+1)*0.5 = 100.5.
                            goalPrice = (Int(goalPrice / marginTick) + 1) * marginTick
                        Else
                            goalPrice = firstOrderPrice
                        End If

                    End If

                    Dim quoteCts As CancellationToken = drS.ReplaceNewQuoteCts(isBuy)
                    Dim revisionList As List(Of OrderEntry)
                    Dim revisionTasks As List(Of Task)
                    Try
                        ' Once quoteCts is cancelled, this delay throws
                        ' OperationCanceledException, which the empty catch below swallows, so
                        ' that pass ends silently.
                        Await Task.Delay(10, quoteCts) '將目前執行緒 affinity 放開，以便進到競價佇列

                        If isBuy Then
                            ' Records the latest index value for this side atomically, since other
                            ' calls can run concurrently.
                            System.Threading.Interlocked.Exchange(tmfBid, indexValue)
                        Else
                            System.Threading.Interlocked.Exchange(tmfAsk, indexValue)

                        End If

                        ' Entries whose order was refused, cancelled, failed or cleared leave the
                        ' ladder, so their slots are placed again.
                        lstOrders.RemoveAll(Function(o) Not dicOrder.ContainsKey(o.OrderId) OrElse {"canceled", "failed"}.Contains(dicOrder(o.OrderId).status))
                        revisionList = makeCandidates(drS.instId, lstOrders, ticks_5, isBuy)
                        revisionTasks = selectCandidates(revisionList, drS, goalPrice, isBuy)
                        If revisionTasks.Count > 0 Then
                            ' 同步佇列中的優先權
                            SyncPriceId(drS, isBuy)

                            ' 加入 5 秒逾時警告
                            Dim timeoutTask = Task.Delay(5000)
                            ' WhenAny returns without rethrowing, so faults from the revision
                            ' tasks are not surfaced here; on timeout the tasks are only logged,
                            ' not stopped.
                            Dim completedTask = Await Task.WhenAny(timeoutTask, Task.WhenAll(revisionTasks))

                            If completedTask Is timeoutTask Then
                                addText($"[逾時警告] {drS.instId} 批次委託執行超過 5 秒，部分操作可能未完成。")
                            End If
                        End If

                    Catch ex1 As OperationCanceledException
                    Catch ex1 As Exception
                        addText($"RenewStrategyOrders: {drS.instId} {ex1.Message}")
                    End Try
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' Calls within 60 seconds of the previous attempt for the same instId do nothing.
    ''' </summary>
    Async Function clearInventory(drS As Strategy) As Task
        ' 連續失敗判斷
        If Not dicClearInv.ContainsKey(drS.instId) OrElse Now.Subtract(dicClearInv(drS.instId)).TotalSeconds > 60 Then
            ' The timestamp is stored before the balance check, so even a zero-balance call starts
            ' a new 60-second window.
            dicClearInv(drS.instId) = Now
            If drS.balance = 0 Then
            Else
                ' A long balance sells at down and a short one buys at up; balance -3 sends buy 3
                ' at up.
                Dim bs As String = If(drS.balance > 0, "sell", "buy")
                Dim drPrice As Decimal = If(drS.balance > 0, drS.down, drS.up)
                Dim qty As Integer = Math.Abs(drS.balance)
                Await SendOrder(drS.instId, bs, drPrice, qty, "limit", "")
            End If
        End If

    End Function


    Async Function renewStrategyBuyOrders(drS As Strategy, TMFbid As Integer, ticks_5 As Dictionary(Of Decimal, Integer)) As Task
        Dim sess As String
        ' Instrument ids containing "/" are never renewed here.
        If Not drS.instId.Contains("/"c) Then
            sess = ""
            dicSession.TryGetValue(drS.instId, sess)
            If sess = "2" AndAlso drS.active Then
                ' The stop applies only while price lies within [down, up] with down positive, and
                ' priceInIndex has fallen below stopDown.
                If drS.price >= drS.down AndAlso drS.down > 0 AndAlso drS.price <= drS.up AndAlso drS.priceInIndex < drS.stopDown Then
                    addText($"{drS.instId} 換算指數{drS.priceInIndex}低於自設下限{drS.stopDown}")
                    ' Cancellation runs alongside the flattening order, and active is cleared
                    ' first so the strategy is saved as stopped. Its working orders are cancelled
                    ' before the flattening order is sent.
                    Dim tskCancel = Task.Run(Sub() drS.CancelAndDisposeQuoteCts())
                    drS.active = False
                    Await clearStrategyOrders(drS)
                    Await clearInventory(drS)
                    Await tskCancel
                    saveStrategy()
                ElseIf drS.InValue > drS.InValueUp Then

                    ' Above the upper band, working buy orders are cancelled first; afterUp then
                    ' decides how ref moves.
                    Await CancelListOrders(drS.lstBuyOrders)

                    ' 依設定決定超過上軌後的處理方式
                    Select Case drS.afterUp
                        Case "暫停"
                        Case "跟隨"
                            ' Follow mode only lowers ref, so it tracks falling prices but never
                            ' rises.
                            If drS.priceInIndex < drS.ref Then
                                drS.ref = drS.priceInIndex
                            End If

                        Case "平倉"
                            drS.ref = drS.priceInIndex
                            ' Close mode resets ref to the current level and flattens, subject to
                            ' clearInventory's 60-second throttle.
                            Await clearInventory(drS)
                    End Select
                    SyncPriceId(drS, True)

                ElseIf drS.isBuying Then
                Else
                    ' 小於上軌；可買入
                    drS.isBuying = True
                    ' isBuying, set just above, sends a call that arrives while this renewal is
                    ' awaited into the empty isBuying branch, so renewals do not overlap.
                    Try
                        Await RenewStrategyOrders(drS, True, TMFbid, ticks_5)
                    Catch ex As Exception
                        addText($"RenewStrategyOrders: {drS.instId} {ex.Message}")
                    Finally
                        ' Reset even when the renewal throws; the exception is only logged here.
                        drS.isBuying = False
                    End Try
                End If
            End If
        End If
    End Function

End Class
