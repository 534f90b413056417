' Turns broker replies, quotes and strategy state into order actions for the main form. A reply
' goes through newOrder, which updates or creates the Order in dicOrder, completes any task
' waiting on that order id, adds new orders to the bound grid and, for qualifying fills, moves the
' strategy balance through Filled; writeFilled separately appends the reply to a CSV file. Quotes
' are merged into the stored quote and strategy by updateQuote. For quoting, InLineOneSide
' estimates queue positions, makeCandidates builds a best-first price ladder, and selectCandidates
' returns the send and cancel tasks. checkTotalInventory hedges net exposure with TXF, MXF and TMF
' orders, or falls back to checkReciprocate.
Imports System.IO

Partial Public Class MainForm
    Inherits Form


    ''' <summary>
    ''' Each property in this array becomes one CSV column in writeFilled, in array order, so adding
    ''' a property to Reply adds a column without code changes here.
    ''' </summary>
    Private Shared ReadOnly ReplyProps As System.Reflection.PropertyInfo()
    ''' <summary>
    ''' Root folder for the reply CSVs; writeFilled adds a "filled" or "virtue" subfolder under it.
    ''' </summary>
    Public Shared strPath As String

    Private Sub writeFilled(re As Reply)
        ' With the test broker selected, replies that carry a WEBID are not written; only those
        ' with an empty WEBID reach the file.
        If Me.rbTestBroker.Checked AndAlso re.WEBID <> "" Then Return

        ' 用關鍵字排除日後欄位增減的問題
        Dim values As New List(Of String)()
        For Each prop In ReplyProps
            ' 根據 CSV 規則，把任何可能影響格式的逗號 / 換行 / 雙引號做轉義
            Dim s = If(prop.GetValue(re)?.ToString(), "")
            ' Quotes the value only when it holds a comma, quote, CR or LF; for example a"b,c is
            ' written as "a""b,c".
            If s.IndexOfAny(New Char() {","c, """"c, ControlChars.Lf, ControlChars.Cr}) > -1 Then
                s = $"""{s.Replace("""", """""")}"""   ' """ + escape + """
            End If
            values.Add(s)
        Next

        ' The same word names both the folder and the file, so the target is filled\filled.csv for
        ' the KGI broker and virtue\virtue.csv otherwise.
        Dim strFilled As String = If(Me.rbKgiBroker.Checked, "filled", "virtue")
        ' The local date in yyyyMMdd form is appended as one extra last column after all property
        ' columns.
        Dim strReply = String.Join(","c, values) & $",{Format(Now, "yyyyMMdd")}"
        Try
            Dim filePath = Path.Combine(strPath, strFilled, $"{strFilled}.csv")

            ' 作為跨次過帳時要打開及關閉 不作批次紀錄 故不用 TextWriter
            File.AppendAllText(filePath, strReply + vbCrLf)

        Catch ex As Exception
            ' The fallback file is named to the second, so failures in different seconds go to
            ' separate files, while failures in the same second append to one file.
            Dim strT As String = Format(Now, "yyyyMMddHHmmss")
            Dim filePath2 = Path.Combine(strPath, strFilled, $"{strT}.csv")

            ' 主要錯誤復原
            addText($"寫出成交檔失敗{ex.Message}，嘗試寫到{strT}.csv")

            ' 失敗則在不同檔案重試 寫完隨之關閉
            Try
                Using writer As New StreamWriter(filePath2, True)
                    writer.WriteLine(strReply)
                End Using
            Catch ex2 As Exception
                addText($"寫出成交檔失敗{ex2.Message}")
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Merges one reply into the order table, then completes the waiters that SendOrder and
    ''' CancelOrder registered for the same order id.
    ''' </summary>
    Private Sub newOrder(re As Reply)
        Dim od As Order = Nothing
        ' SendOrder 已存的委託沿用原單，只更新回報帶來的欄位
        If dicOrder.TryGetValue(re.orderId, od) Then
            ' A blank bookId in a reply keeps the stored one; selectCandidates only cancels orders
            ' whose bookId is set.
            If re.bookId <> "" Then od.bookId = re.bookId
            od.notes = re.errMsg
            od.changeTime = re.replyTime
        Else
            od = New Order() With {
            .bookId = re.bookId, .instId = re.instId, .orderId = re.orderId, .WEBID = re.WEBID, .orderType = re.orderType, .side = re.side,
            .price = re.price, .vol = re.vol, .notes = re.errMsg, .changeTime = re.replyTime
        }
        End If

        ' Only Code "0" goes through the replyType switch; any other code marks the order failed
        ' and completes both waiters with False.
        If re.Code = "0" Then
            Select Case re.replyType
                Case "sent"
                    od.status = "sent"
                Case "live"
                    od.status = "live"
                    setOrderTcs(re.orderId, True)
                ' A "modified" reply changes only the fields set above and leaves the status as it
                ' was.
                Case "modified"
                Case "canceled"
                    od.status = "canceled"
                    setOrderTcs(re.orderId, False)
                    setCancelTcs(re.orderId, True)
                Case "filled"
                    ' A fill reply is treated as a complete fill: vol and filled both take the
                    ' reply volume, and the price becomes the average fill price.
                    od.avgFilled = re.price
                    od.vol = re.vol
                    od.filled = re.vol
                    od.status = "filled"
                    setOrderTcs(re.orderId, True)
                    setCancelTcs(re.orderId, False)
                    ' Strategy balance moves only for orders whose clientId has an underscore and
                    ' whose instrument has a strategy.
                    If (od.clientId.Contains("_"c) And dicStrategy.ContainsKey(re.instId)) Then Filled(re)
                Case Else
                    addText($"非預期replyType: {re.replyType}")
            End Select
        Else
            od.status = "failed"
            setOrderTcs(re.orderId, False)
            setCancelTcs(re.orderId, False)
        End If

        ' TryAdd succeeds only for orders not yet in dicOrder, so each order is bound to the grid
        ' and gets its PropertyChanged handler once.
        If Me.dicOrder.TryAdd(od.orderId, od) Then
            addBindingOrder(od)
        End If
    End Sub


    ''' <summary>
    ''' TryRemove takes the waiter out before completing it, so later replies for the same id find
    ''' nothing and each waiter completes once.
    ''' </summary>
    Private Sub setCancelTcs(ByVal orderId As String, ByVal result As Boolean)
        Dim tcs As TaskCompletionSource(Of Boolean) = Nothing
        If dicCancelCompletion.TryRemove(orderId, tcs) Then
            tcs.TrySetResult(result)
        End If
    End Sub

    ''' <summary>
    ''' The entry is removed inside the lock right after SetResult, so a second reply for the same
    ''' id finds no entry.
    ''' </summary>
    Private Sub setOrderTcs(ByVal orderId As String, ByVal result As Boolean)
        SyncLock dicOrderCompletion
            If dicOrderCompletion.ContainsKey(orderId) Then
                dicOrderCompletion(orderId).SetResult(result)
                dicOrderCompletion.Remove(orderId)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Uses the blocking Invoke, so the caller waits until the order is in the grid; new orders go
    ''' to the top.
    ''' </summary>
    Private Sub addBindingOrder(od As Order)
        If Me.InvokeRequired Then
            Me.Invoke(Sub() Me.addBindingOrder(od))
        Else
            AddHandler od.PropertyChanged, AddressOf Me.od_PropertyChanged
            Me.bindingOrder.Insert(0, od)
        End If
    End Sub

    ''' <summary>
    ''' q is an incoming partial quote and q0 the stored one; most fields are copied only when
    ''' positive or non-empty, so a partial message does not wipe stored values.
    ''' </summary>
    Private Sub updateQuote(q As Quote, q0 As Quote, drS As Strategy)
        If q IsNot Nothing AndAlso q0 IsNot Nothing AndAlso q.instId = q0.instId Then
            If q.isTick Then
                If q.price <> q0.price Then q0.price = q.price
                If q.tick > 0 Then q0.tick = q.tick
                If q.open > 0 Then q0.open = q.open
            End If

            If q.high > 0 Then q0.high = q.high
            If q.low > 0 Then q0.low = q.low
            If q.tim <> "" Then q0.tim = q.tim
            ' SyncTick runs after the trade fields and high, low and time are merged, so it sees
            ' the updated values.
            If q.isTick Then SyncTick(q.instId)

            If q.isBidAsk Then
                If q.bid <> q0.bid Then q0.bid = q.bid
                If q.ask <> q0.ask Then q0.ask = q.ask
                ' With no trade price yet, the mid is used only if bid and ask are positive,
                ' inside the limits and below 1,000,000. Example: bid 100, ask 102 gives 101.
                If q0.price = 0 AndAlso q0.bid > 0 AndAlso q0.bid >= q0.down AndAlso q0.bid < 1000000 AndAlso q0.ask <= q0.up AndAlso q0.ask < 1000000 AndAlso q0.ask > 0 Then _
                q0.price = (q.bid + q.ask) / 2
                If q.bvol <> q0.bvol Then q0.bvol = q.bvol
                If q.avol <> q0.avol Then q0.avol = q.avol
                ' Copies the five-level depth into q0's existing containers.
                q0.bid5.CopyFrom(q.bid5)
                q0.ask5.CopyFrom(q.ask5)
                SyncTick(q.instId)
            End If

            If q.isUpDown Then
                If q.up > 0 Then q0.up = q.up
                If q.down > 0 Then q0.down = q.down
                ' With no trade price yet, the middle of the limits is used; up 110 and down 90
                ' give 100.
                If q0.price = 0 Then q0.price = (q0.up + q0.down) / 2
            Else
                ' When the message has no limits, the stored limits are copied back into q, so q
                ' carries them after this call.
                q.up = q0.up
                q.down = q0.down
            End If

        End If

        If drS IsNot Nothing Then
            ' The strategy takes the stored price only when it is positive, so a zero never
            ' overwrites a known strategy price.
            If drS.price <> q0.price AndAlso q0.price > 0 Then drS.price = q0.price
            If q.isUpDown Then
                If drS.up <> q0.up Then drS.up = q0.up
                If drS.down <> q0.down Then drS.down = q0.down
            End If
        End If
    End Sub

    ''' <summary>
    ''' Estimates each own order's place in the queue: ThisLine is the volume ahead at its own
    ''' price, and InLine adds all volume at better prices. Returns True if any order's position
    ''' changed.
    ''' </summary>
    Private Function InLineOneSide(newDict As Dictionary(Of Decimal, Integer), oldDict As Dictionary(Of Decimal, Integer), bestPrice As Decimal, orders As List(Of OrderEntry), isBuy As Boolean) As Boolean
        InLineOneSide = False
        Dim sum As Double = 0.0

        ' Own order prices are merged in so that levels with our orders but no book volume are
        ' still visited; buys go from high to low and sells from low to high.
        For Each tick In newDict.Keys.Concat(orders.Select(Function(o) o.Price)).Distinct().OrderByDescending(Function(p) If(isBuy, p, -p))
            Dim newVol = If(newDict.ContainsKey(tick), newDict(tick), 0)
            Dim oldVol = If(oldDict.ContainsKey(tick), oldDict(tick), 0)
            ' Only decreases count, because new volume joins behind existing orders.
            Dim volDelta As Integer = Math.Min(newVol - oldVol, 0)

            For Each order In orders.Where(Function(o) o.Price = tick)
                If If(isBuy, order.Price > bestPrice, order.Price < bestPrice) Then
                    order.ThisLine = 0
                    order.InLine = 0
                    InLineOneSide = True
                Else
                    ' A decrease is shared in proportion to the volume ahead. Example: oldVol 11,
                    ' newVol 6, ThisLine 4 gives -5*4/10 = -2, so ThisLine becomes 2, clamped to
                    ' 0..6.
                    Dim decreaseAhead = If(oldVol <= 1, volDelta, volDelta * order.ThisLine / (oldVol - 1))      ' 只考慮掛單量減少的情況
                    order.ThisLine += decreaseAhead
                    order.ThisLine = Math.Max(0, Math.Min(newVol, order.ThisLine))

                    Dim newInLine = sum + order.ThisLine
                    If order.InLine <> newInLine Then
                        InLineOneSide = True
                        order.InLine = newInLine
                    End If
                End If
            Next
            ' The full new volume of this level is added, so every order at a worse price has all
            ' of it ahead.
            sum += newVol
        Next
    End Function

    ''' <summary>
    ''' Returns the strategy's orders together with one "Z" entry for every tick price between the
    ''' lowest and highest price seen, sorted from most to least favourable queue position.
    ''' </summary>
    Private Function makeCandidates(instid As String, lstOrders As List(Of OrderEntry), dicTick5 As Dictionary(Of Decimal, Integer), isBuy As Boolean) As List(Of OrderEntry)
        Dim candidates As New List(Of OrderEntry)
        candidates.AddRange(lstOrders)

        If dicTick5.Count > 0 Then
            Dim sum As Integer = 0
            ' Non-positive book prices are ignored.
            Dim referredPrices = dicTick5.Keys.Where(Function(p) p > 0)
            Dim allPrices = lstOrders.Select(Function(o) o.Price).Union(referredPrices).ToList()
            If allPrices.Count > 0 Then
                Dim maxP = allPrices.Max()
                Dim minP = allPrices.Min()

                Dim allTick = minP
                ' Fills gaps one tick at a time from the lowest price; with prices 100 and 103 and
                ' a tick of 1, the steps add 101 and 102.
                While allTick < maxP
                    allTick += getTick(instid, allTick)
                    If Not allPrices.Contains(allTick) Then
                        allPrices.Add(allTick)
                    End If
                End While
            End If

            allPrices = allPrices.OrderBy(Function(p) If(isBuy, -p, p)).ToList()

            For Each p In allPrices
                Dim qty As Integer = 0
                dicTick5.TryGetValue(p, qty)
                sum += qty
                ' Each "Z" entry carries the cumulative book volume up to and including this
                ' price, together with the volume at this price. Its one-character id makes
                ' selectCandidates treat it as not yet sent.
                candidates.Add(New OrderEntry(p, "Z", sum, qty))
            Next
        End If

        ' 排序：由優先到不優先，限價單在tick中的相對順序
        Return candidates.OrderBy(Function(o) o.InLine).ThenBy(Function(o) If(isBuy, -o.Price, +o.Price)).ToList()
    End Function

    ''' <summary>
    ''' Walks the candidates best-first, keeps or sends orders at chosen gaps and cancels the
    ''' others, then tops up to orderN orders; returns the send and cancel tasks.
    ''' </summary>
    Private Function selectCandidates(candidates As List(Of OrderEntry), drS As Strategy, decRef As Decimal, isBuy As Boolean) As List(Of Task)
        Dim nFilled As Integer = 0
        Dim lineFilled As Double = 0
        Dim lineLast = If(candidates.Count > 0, candidates(candidates.Count - 1).InLine, 0)
        Dim boolFoundWanted As Boolean = False
        Dim lstActive = If(isBuy, drS.lstBuyOrders, drS.lstSellOrders)

        Dim lstOP As New List(Of Task)      ' 回傳連線問題所須執行的動作
        Dim side = If(isBuy, "buy", "sell")     ' 下單方向
        Dim boolAdvanceProcess As Boolean       ' 比目前更優旗幟
        Dim pAdvancePrice As Decimal
        Dim lstAdvancePrice As New List(Of Decimal)
        If isBuy Then
            ' Prices better than the reference are used only when the position is not already long
            ' on the buy side (or short on the sell side) and more than 60 seconds have passed
            ' since the pause time.
            boolAdvanceProcess = drS.balance <= 0 AndAlso Now.Subtract(drS.pauseAdvanceBuy).TotalSeconds > 60        ' 1分鐘內買進單就不再進階買
        Else
            boolAdvanceProcess = drS.balance >= 0 AndAlso Now.Subtract(drS.pauseAdvanceSell).TotalSeconds > 60      ' 1分鐘內未有完全成交就不再追賣
        End If

        For Each o In candidates
            Dim boolNotW As Boolean = False      ' 勿下旗幟
            Dim boolInsideT0 = If(isBuy, o.Price <= decRef, o.Price >= decRef)          ' 在0檔內側
            ' Only the first candidate at or behind the reference price (at or below it for buys,
            ' at or above it for sells) is Wanted; every later candidate is not.
            If boolFoundWanted Then o.Wanted = False Else o.Wanted = boolInsideT0
            Dim boolSameP As Boolean = o.InLine = lineLast
            If o.Wanted Then
                boolFoundWanted = True
                If drS.orderN > 0 Then boolNotW = True
            ElseIf boolInsideT0 OrElse boolAdvanceProcess Then
                If nFilled = 0 Then
                    ' For the first kept order, an unsent candidate needs InLine of at least
                    ' 3×minGap and a sent order needs 2×minGap; with minGap 10 that is 30 or 20.
                    boolNotW = boolSameP OrElse o.InLine >= drS.minGap * If(o.OrderId.Length <= 1, 3, 2)
                ElseIf nFilled < drS.orderN AndAlso o.Price <> pAdvancePrice AndAlso Not lstAdvancePrice.Contains(o.Price) Then
                    ' Later keeps need a new price, room under orderN, and at least minGap of
                    ' volume behind the previously kept order.
                    boolNotW = boolSameP OrElse (o.InLine - lineFilled >= drS.minGap)
                End If
            End If

            ' A candidate is kept only inside the strategy's price limits; otherwise it falls to
            ' the cancel branch.
            If boolNotW AndAlso o.Price <= drS.up AndAlso o.Price >= drS.down Then
                nFilled += 1
                pAdvancePrice = o.Price
                lstAdvancePrice.Add(pAdvancePrice)
                lineFilled = o.InLine
                ' Unsent candidates get a real order id and are sent; orders that already have an
                ' id are just kept.
                If o.OrderId.Length <= 1 Then
                    o.OrderId = broker.GetOrderId()
                    If Not lstActive.Contains(o) Then lstActive.Add(o)
                    lstOP.Add(SendOrder(drS.instId, side, o.Price, drS.vol, "limit", o.OrderId))
                End If
            Else
                Dim od As Order = Nothing
                ' Candidates without an acknowledged order in dicOrder, including every "Z" entry,
                ' are dropped without a cancel.
                If dicOrder.TryGetValue(o.OrderId, od) AndAlso od.bookId <> "" Then      ' 有回報才執行 cancel
                    lstOP.Add(CancelOrder(o.OrderId))
                    lstActive.Remove(o)
                End If
            End If
        Next

        ' 補上委託單不足的部份
        If nFilled < drS.orderN Then
            ' Top-up starts from the last kept price, or from the reference price when no
            ' candidate was Wanted.
            If Not boolFoundWanted Then pAdvancePrice = decRef
            For i = 1 To drS.orderN - nFilled
                ' For buys the tick is looked up just below the current price, so a price on a
                ' tick-size boundary steps down by the smaller tick beneath it.
                pAdvancePrice += If(isBuy, -getTick(drS.instId, pAdvancePrice - 0.000001), getTick(drS.instId, pAdvancePrice))
                If pAdvancePrice <= drS.up AndAlso pAdvancePrice >= drS.down Then
                    ' The new entry's queue position is set to lineFilled plus (minGap+1) per
                    ' added order.
                    Dim current As New OrderEntry(pAdvancePrice, broker.GetOrderId(), lineFilled + (drS.minGap + 1) * i, drS.minGap + 1)
                    lstActive.Add(current)
                    lstOP.Add(SendOrder(drS.instId, side, current.Price, drS.vol, "limit", current.OrderId))
                End If
            Next
        End If

        ' The tasks are returned unawaited; the caller decides when to wait on them.
        Return lstOP
    End Function

    ''' <summary>
    ''' Does nothing once the form is closing; otherwise it posts the line to the UI thread without
    ''' waiting and adds it to the top of the log with a timestamp.
    ''' </summary>
    Sub addText(strM As String)
        If Me.boolClosing Then Return
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() Me.addText(strM))
        Else
            Me.lstR.Items.Insert(0, Format(Now, "yyyy/MM/dd HH:mm:ss ") & strM)
        End If
    End Sub
    Public Sub ShowBanner(text As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() ShowBanner(text))
            Return
        End If

        ' --- 只執行一次的防重複旗標 -------------------------------- 
        If _bannerShown Then Return          ' 已經顯示就直接返回
        ' The flag stays set after the banner is closed, so the banner appears at most once for
        ' the life of the form.
        _bannerShown = True                  ' 立刻設旗，避免第二次事件搶跑

        ' --- 建立並配置 Banner 控制項 ----------------------------- 
        Dim bannerPnl As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 38,
            .BackColor = Color.Goldenrod,
            .Padding = New Padding(10, 7, 10, 7)
             }
        Dim lbl As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.White,
            .Text = text           ' 第一次直接用傳入的文字
          }
        Dim closeBtn As New Button With {
            .Dock = DockStyle.Right,
            .Width = 38,
            .FlatStyle = FlatStyle.Flat,
            .Text = "×",
            .ForeColor = Color.White,
            .BackColor = Color.Transparent
          }
        closeBtn.FlatAppearance.BorderSize = 0
        ' Closing disposes the panel together with its label and button.
        AddHandler closeBtn.Click, Sub()
                                       bannerPnl.Visible = False
                                       bannerPnl.Dispose()
                                   End Sub
        bannerPnl.Controls.Add(lbl)
        bannerPnl.Controls.Add(closeBtn)
        Me.Controls.Add(bannerPnl)
        bannerPnl.BringToFront()
    End Sub

    Private Sub Filled(re As Reply)
        Dim drS As Strategy = Nothing
        ' Buys add and sells subtract the reply volume; balance 2 with a sell of 3 gives -1. The
        ' strategy price becomes the fill price.
        If dicStrategy.TryGetValue(re.instId, drS) Then drS.balance += (re.vol * If(re.side = "buy", +1, -1)) : drS.price = re.price

    End Sub
    ''' <summary>
    ''' Runs only when work is enabled, on a weekday, with all three futures in session "2", no live
    ''' index orders and every relevant strategy priced; then at most once per 60 seconds unless
    ''' forced.
    ''' </summary>
    Private Sub checkTotalInventory(boolForceCheck As Boolean)
        If Not Me.cbStartWork.Checked Then Return

        If Today.DayOfWeek = DayOfWeek.Saturday Or Today.DayOfWeek = DayOfWeek.Sunday Then Return
        If dicStrategy.ContainsKey(strTXF) AndAlso dicSession.ContainsKey(strTXF) AndAlso dicSession(strTXF) = "2" Then
        Else
            Return
        End If
        If dicStrategy.ContainsKey(strMXF) AndAlso dicSession.ContainsKey(strMXF) AndAlso dicSession(strMXF) = "2" Then
        Else
            Return
        End If
        If dicStrategy.ContainsKey(strTMF) AndAlso dicSession.ContainsKey(strTMF) AndAlso dicSession(strTMF) = "2" Then
        Else
            Return
        End If

        If dicOrder.Values.Any(Function(o) strIndices.Contains(o.instId.Substring(0, 3)) AndAlso o.status = "live" AndAlso Not o.instId.Contains("/"c)) Then Return
        If dicStrategy.Values.Any(Function(s) (s.active OrElse strIndices.Contains(s.instId.Substring(0, 3))) AndAlso s.price = 0) Then Return

        Dim nTotal As Integer, nIndices As Integer
        If boolForceCheck OrElse Now.Subtract(datLastCheckInventory).TotalSeconds >= 60 Then
            datLastCheckInventory = Now
            For Each drS In dicStrategy.Values
                If strIndices.Contains(drS.instId.Substring(0, 3)) Then
                    nIndices += drS.InValue
                Else
                    If drS.active Then nTotal += drS.InValue
                End If
            Next

            If strTMF <> "" AndAlso dicQuote(strTMF).price > 0 Then
                ' Net value is turned into TMF units, truncated toward zero: a total of 2,500,000
                ' at a price of 20,000 gives 2,500,000/200,000 = 12.5, so 12.
                Dim m As Integer = CInt(Fix((nTotal + nIndices) / (dicQuote(strTMF).price * 10D)))
                Dim n As Integer = Math.Abs(m)
                If n > 0 Then
                    ' All open orders in the three contracts are cancelled before the hedge is
                    ' sent.
                    CancelAll(strTXF)
                    CancelAll(strMXF)
                    CancelAll(strTMF)

                    ' 計算TMF
                    Dim nTXF As Integer = n \ 20
                    n -= nTXF * 20
                    Dim nMXF As Integer = n \ 5
                    n -= nMXF * 5
                    Dim nTMF As Integer = n
                    ' A positive net value is sold, and buys are priced at the up limit and sells
                    ' at the down limit.
                    Dim side As String = If(m > 0, "sell", "buy")
                    If nTXF > 0 Then SendOrder(strTXF, side, If(side = "buy", dicQuote(strTXF).up, dicQuote(strTXF).down), nTXF, "limit", "")
                    If nMXF > 0 Then SendOrder(strMXF, side, If(side = "buy", dicQuote(strMXF).up, dicQuote(strMXF).down), nMXF, "limit", "")
                    If nTMF > 0 Then SendOrder(strTMF, side, If(side = "buy", dicQuote(strTMF).up, dicQuote(strTMF).down), nTMF, "limit", "")
                Else
                    ' 在這裡執行大小互抵的動作
                    checkReciprocate()
                End If
            Else
                addText("沒有TMF商品或報價為0")
            End If
        End If
    End Sub


    Private Sub checkReciprocate()
        ' The balance rewrite at the end depends on this order of contracts: TXF, MXF, TMF.
        Dim n0 As Integer = dicStrategy(strTXF).balance
        Dim n1 As Integer = dicStrategy(strMXF).balance
        Dim n2 As Integer = dicStrategy(strTMF).balance
        Dim plan = ReciprocatePlanner.SimulateOffset(n0, n1, n2)

        Dim boolSuccess As Boolean = True
        ' Requests are sent only when KGI is selected and is the active broker; otherwise
        ' boolSuccess stays True and the balances are set straight from the plan.
        If Me.rbKgiBroker.Checked AndAlso Me.broker Is Me.kgiBroker Then
            Dim strM As String = dicStrategy(strTXF).endDay.Substring(0, 6)     ' 目前月份
            ' And, unlike AndAlso, still makes every later request after one fails; the result
            ' records whether all of them succeeded.
            If plan.tier4MX <> 0 Then boolSuccess = boolSuccess And Me.kgiBroker.SendReciprocateRequest(strM, plan.tier4MX)     ' 需要新的互抵？
            If plan.tier3MX5TM <> 0 Then boolSuccess = boolSuccess And Me.kgiBroker.ApplyReciprocate("TXF", strM, "3"c, plan.tier3MX5TM)       ' 大小互抵部份
            If plan.tier2MX10TM <> 0 Then boolSuccess = boolSuccess And Me.kgiBroker.ApplyReciprocate("TXF", strM, "2"c, plan.tier2MX10TM)
            If plan.tier1MX15TM <> 0 Then boolSuccess = boolSuccess And Me.kgiBroker.ApplyReciprocate("TXF", strM, "1"c, plan.tier1MX15TM)
            If plan.tier20TM <> 0 Then boolSuccess = boolSuccess And Me.kgiBroker.ApplyReciprocate("TXF", strM, "0"c, plan.tier20TM)
            If plan.mxTmCancel <> 0 Then boolSuccess = boolSuccess And Me.kgiBroker.ApplyReciprocate("MXF", strM, "Y"c, plan.mxTmCancel)       ' 大小互抵部份
        End If

        ' Balances are replaced by the planned finals only if every request succeeded; otherwise
        ' they are left unchanged.
        If boolSuccess Then
            dicStrategy(strTXF).balance = plan.Tx_Final
            dicStrategy(strMXF).balance = plan.MXTM_Final.Item1
            dicStrategy(strTMF).balance = plan.MXTM_Final.Item2
        Else
            addText("大、小、微台互抵改帳失敗")
        End If
    End Sub

End Class
