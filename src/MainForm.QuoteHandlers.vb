' Handles incoming quotes for the form. The broker handler makes sure a stored snapshot exists for
' the instrument, pauses advance orders when a tick reaches the stored ask or bid, and then
' refreshes the grid on the UI thread. The test-broker handler merges each quote field into the
' stored snapshot and the matching strategy. Quotes for strTMF drive order renewal across
' strategies, and depth changes on other instruments drive per-strategy renewal through
' updateInLine. The stored snapshot in dicQuote holds the previous state, so comparisons against
' it must run before its bid, ask and depth are overwritten.
Imports System.Threading

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Quotes that arrive before the form handle exists are dropped entirely, so no snapshot is
    ''' created and no orders are paused for them.
    ''' </summary>
    Private Async Function kgiQuoter_OnQuote(q As Quote) As Task
        Dim drS As Strategy = Nothing
        Dim q0 As Quote
        If Me.IsHandleCreated Then
            q0 = Nothing
            ' A close quote never creates a snapshot, so a close for an unseen instrument leaves
            ' q0 Nothing and skips everything below.
            If dicQuote.TryGetValue(q.instId, q0) = False AndAlso q.isClose = False Then
                'quote instId沒資料 而且 不是沖銷的quote! 
                q0 = Await addNewQuote(q.instId)
            End If
            '開始比對下單線
            If q0 IsNot Nothing Then
                If q.isTick Then
                    Dim monitor As TradeMonitor = Nothing
                    If dicTradeMonitor.TryGetValue(q.instId, monitor) Then
                        Dim buyDrS As Strategy
                        Dim sellDrS As Strategy

                        ' The tick is compared with the stored ask and bid before the grid update
                        ' replaces them. For example, with ask 100 and bid 99, a tick at 100
                        ' captures buy data and a tick at 99 captures sell data. A tick strictly
                        ' between the two captures nothing.
                        If q.price >= q0.ask Then
                            buyDrS = monitor.CaptureBuyData(q.tick)

                            If buyDrS IsNot Nothing Then
                                Await MassPauseOrders(buyDrS.lstSellOrders)
                                addText($"{q.instId} pauseAdvanceSell {buyDrS.instId}")
                            End If
                        ElseIf q.price <= q0.bid Then
                            sellDrS = monitor.CaptureSellData(q.tick)

                            If sellDrS IsNot Nothing Then
                                Await MassPauseOrders(sellDrS.lstBuyOrders)
                                addText($"{q.instId} pauseAdvanceBuy {sellDrS.instId}")
                            End If
                        End If
                    End If
                End If
                '比對完畢

                drS = Nothing
                dicStrategy.TryGetValue(q.instId, drS)
                ' The grid and quote list are touched only on the UI thread, and q0 is replaced
                ' with whatever updateDataGridView returns, so the test-broker comparison below
                ' sees the updated snapshot.
                Await Invoke(
                    Async Function()
                        If q.isClose = False Then
                            refreshQuoteList(q)
                            q0 = updateDataGridView(q, q0, drS)
                        End If
                        Return Task.CompletedTask
                    End Function)
                ' Comparison against the test broker runs only when it is the active broker and
                ' its radio button is selected.
                If broker Is testBroker And testBroker IsNot Nothing And rbTestBroker.Checked Then
                    Invoke(Sub() testBroker.compareQandO(q0))
                End If
            End If
        End If
    End Function
    Private Async Function MassPauseOrders(orders As List(Of OrderEntry)) As Task
        '關閉排序用
        Dim lstTo As New List(Of Task)
        ' Only orders whose Wanted flag is False are cancelled. Their ids are materialised into a
        ' list first, so the following RemoveAll cannot disturb the enumeration.
        For Each cOrderId As String In orders.Where(Function(o) o.Wanted = False).Select(Of String)(Function(o As OrderEntry) o.OrderId).ToList
            lstTo.Add(CancelOrder(cOrderId))
        Next
        ' Entries are removed from the strategy's list right away, without waiting for the
        ' cancellations to be confirmed.
        orders.RemoveAll(Function(o) o.Wanted = False)
        ' The wait is capped at 2 seconds, and a cancellation still pending after that keeps
        ' running unobserved.
        Await Task.WhenAny(Task.Delay(2000), Task.WhenAll(lstTo))
    End Function
    Private Async Function tmfQuote(q As Quote) As Task
        Dim lstTo As New List(Of Task)
        Dim iBid As Integer = q.bid
        Dim iAsk As Integer = q.ask
        ' The previous TMF bid and ask are read through Volatile.Read, so a value written by
        ' another thread is seen. A renewal side fires only when its new price differs from these
        ' values.
        Dim iBid1 As Integer = Volatile.Read(tmfBid)
        Dim iAsk1 As Integer = Volatile.Read(tmfAsk)

        If q.isTick Then
            For Each drS As Strategy In dicStrategy.Values
                drS.priceTMF = q.price
            Next
        End If
        Dim cSession As String = ""
        dicSession.TryGetValue(strTMF, cSession)
        ' Nothing is renewed unless the strTMF session is "2". Each strategy's own session must
        ' also be "2" for its orders to be renewed.
        If cSession = "2" Then
            If q.isBidAsk Then
                If cbStartWork.Checked Then
                    For Each drS As Strategy In dicStrategy.Values
                        Dim tmpSession As String = ""
                        dicSession.TryGetValue(drS.instId, tmpSession)
                        If tmpSession = "2" Then
                            If iBid <> iBid1 Then
                                lstTo.Add(renewStrategyBuyOrders(drS, iBid, Nothing))
                            End If
                            If iAsk <> iAsk1 Then
                                lstTo.Add(renewStrategySellOrders(drS, iAsk, Nothing))
                            End If
                        End If
                    Next
                End If
            End If
            ' The wait is capped at 2 seconds, so slow renewals do not hold up the handler
            ' indefinitely.
            Await Task.WhenAny(Task.WhenAll(lstTo), Task.Delay(2000))
        End If
    End Function
    ''' <summary>
    ''' Unlike kgiQuoter_OnQuote, this handler creates a snapshot even for close quotes. It then
    ''' copies fields into that snapshot only when they carry data: a tick above zero, and a high,
    ''' low or time that is positive or non-empty.
    ''' </summary>
    Private Async Sub OnQuote(q As Quote) Handles testBroker.OnQuote
        Dim drS As Strategy = Nothing
        dicStrategy.TryGetValue(q.instId, drS)

        Dim q0 As Quote = Nothing
        dicQuote.TryGetValue(q.instId, q0)
        If q0 Is Nothing Then
            q0 = Await addNewQuote(q.instId)
        End If
        If q0 IsNot Nothing Then
            If q.isTick Then
                If q.price <> q0.price Then
                    q0.price = q.price
                End If
                If q.tick > 0 Then
                    q0.tick = q.tick
                End If
            End If
            If q.isUpDown Then
                If q0.up <> q.up Then
                    q0.up = q.up
                End If
                If q0.down <> q.down Then
                    q0.down = q.down
                End If
            End If
            If q.high > 0 Then
                q0.high = q.high
            End If
            If q.low > 0 Then
                q0.low = q.low
            End If
            If q.tim <> "" Then
                q0.tim = q.tim
            End If
            If drS IsNot Nothing Then
                If q.isTick And drS.price <> q.price Then
                    drS.price = q.price
                End If

                If q.isUpDown Then
                    If drS.up <> q0.up Then
                        drS.up = q0.up
                    End If
                    If drS.down <> q0.down Then
                        drS.down = q0.down
                    End If

                End If

            End If
            ' This comparison runs while q0 still holds the old bid, ask and depth, because those
            ' fields are updated only further down.
            testBroker.compareQandO(q0)
            If q.instId = strTMF Then
                Dim lstTo As New List(Of Task)
                For Each stg As Strategy In dicStrategy.Values
                    If q.isTick Then
                        stg.priceTMF = q.price
                    End If
                    If cbStartWork.Checked Then
                        If q.isBidAsk Then
                            ' Here q0.bid and q0.ask are still the previous values, so each side
                            ' is renewed only when that side of the TMF price actually moved.
                            If q.bid <> q0.bid Then
                                lstTo.Add(renewStrategyBuyOrders(stg, q.bid, Nothing))
                            End If
                            If q.ask <> q0.ask Then
                                lstTo.Add(renewStrategySellOrders(stg, q.ask, Nothing))
                            End If
                        End If
                    End If
                Next
                Await Task.WhenAny(Task.WhenAll(lstTo), Task.Delay(2000))
            End If
            If q.isBidAsk Then
                ' Instruments whose first three characters appear in strIndices skip depth-driven
                ' renewal. Substring(0, 3) requires an instId of at least three characters.
                If strIndices.Contains(q.instId.Substring(0, 3)) = False Then
                    If drS IsNot Nothing Then
                        ' updateInLine must see the old depth in q0, which is why it runs before
                        ' bid5 and ask5 are copied below.
                        Await updateInLine(q, q0, drS)
                    End If
                End If
                If q.bid <> q0.bid Then
                    q0.bid = q.bid
                End If
                If q.ask <> q0.ask Then
                    q0.ask = q.ask
                End If
                If q.bvol <> q0.bvol Then
                    q0.bvol = q.bvol
                End If
                If q.avol <> q0.avol Then
                    q0.avol = q.avol
                End If
                q0.bid5.CopyFrom(q.bid5)
                q0.ask5.CopyFrom(q.ask5)
                SyncTick(q.instId)
            End If
        End If
    End Sub

    Private Async Function updateInLine(q As Quote, q0 As Quote, drS As Strategy) As Task
        ' The indexer throws when no strTMF quote is stored yet, so this method relies on that
        ' snapshot already existing.
        Dim qTMF As Quote = dicQuote(strTMF)
        Dim lsTo As New List(Of Task)
        ' A side is renewed when InLineOneSide reports a relevant change between the new and old
        ' five-level depth. Renewal is priced off the TMF best bid or ask, and the instrument's
        ' new depth is passed along.
        If InLineOneSide(q.bid5, q0.bid5, q.bid, drS.lstBuyOrders, True) Then
            lsTo.Add(renewStrategyBuyOrders(drS, qTMF.bid, q.bid5))
        End If
        If InLineOneSide(q.ask5, q0.ask5, q.ask, drS.lstSellOrders, False) Then
            lsTo.Add(renewStrategySellOrders(drS, qTMF.ask, q.ask5))
        End If
        If lsTo.Count > 0 Then
            Dim ta As Task = Task.WhenAll(lsTo)
            ' Renewals get up to 6 seconds. When the delay wins the race, a timeout message is
            ' logged and the renewals keep running.
            Dim rta As Task = Await Task.WhenAny(Task.Delay(6000), ta)
            If rta IsNot ta Then
                addText($"{drS.instId}排序更新下單超時")
            End If
        End If
    End Function
End Class
