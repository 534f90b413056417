' Simulates a broker and quote feed for back-testing: orders are kept in memory and filled against
' trades replayed from TAIFEX daily tick files rather than a live connection.
' DownloadAndProcessCSV loads or downloads one day's futures and options zips. The CSV readers
' turn each matching trade line into a quote key and call modifyQuote, which creates or updates
' the stored quote with a synthetic bid and ask 0.1% either side of the trade. Each price change
' checks the working orders, and a crossed order goes to falseFilled, which removes it from
' dicOrder and raises a filled reply on the UI thread. PlaceOrder can also fill at once against
' the last stored quote, and all results leave through the interface events.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Public Class BrokerTest
    Implements IOrder
    Implements IQuote
    ''' <summary>
    ''' Handed unchanged to OnBalance by QueryBalance; nothing in this class adds entries to it.
    ''' </summary>
    Private dicBalance As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Fixed equity figure that QueryEquity reports; fills do not change it.
    ''' </summary>
    Private intEquity As Integer = 1000000
    ''' <summary>
    ''' Latest quote per instrument key, written by the replay code and read by order placement,
    ''' possibly from different threads. DownloadAndProcessCSV clears it at the start of each day.
    ''' </summary>
    Private dicQuote As New Concurrent.ConcurrentDictionary(Of String, Quote)
    ''' <summary>
    ''' Working orders by order id. An order leaves this map when it is filled or canceled, so the
    ''' other methods treat presence here as meaning the order can still trade.
    ''' </summary>
    Public dicOrder As New Concurrent.ConcurrentDictionary(Of String, Order)
    Private frmMain As MainForm
    ''' <summary>
    ''' Created signaled, so the first one-by-one fill passes without waiting.
    ''' </summary>
    Friend pauseEvent As New Threading.ManualResetEvent(True)
    ''' <summary>
    ''' The account is always testAcc; the id and password are only stored.
    ''' </summary>
    Public Sub New(strId As String, strPw As String, mf As MainForm)
        _strID = strId
        _strPW = strPw
        _strAcc = "testAcc"
        frmMain = mf
    End Sub
    ''' <summary>
    ''' Nothing is released here; it only stops finalization.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
    Public Property strAcc As String Implements IOrder.strAcc

    Public ReadOnly Property strID As String

    Public ReadOnly Property strPW As String

    Public Event OnBalance As IOrder.OnBalanceEventHandler Implements IOrder.OnBalance

    Public Event OnReply As IOrder.OnReplyEventHandler Implements IOrder.OnReply

    Public Event OnAccount As IOrder.OnAccountEventHandler Implements IOrder.OnAccount

    Public Event OnEquity As IOrder.OnEquityEventHandler Implements IOrder.OnEquity

    Public Event OnQuote As IQuote.OnQuoteEventHandler Implements IQuote.OnQuote

    Public Event OnError As IOrder.OnErrorEventHandler

    Private Event QuoteError As IQuote.OnErrorEventHandler
    Public Function getInfo(instId As String) As Dictionary(Of String, String) Implements IQuote.getInfo
        Dim ratioFilePath As String = "ratio.json"
        Dim ratioJsonData As String = System.IO.File.ReadAllText(ratioFilePath)
        Dim dictRatio As Dictionary(Of String, Decimal) = System.Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, Decimal))(ratioJsonData)
        Dim strProd As String = Mid(instId, 1, 3)
        ' A product missing from ratio.json gets ratio 0. Both JSON files are read from the
        ' working directory on every call.
        Dim decRatio As Decimal = If(dictRatio.ContainsKey(strProd), dictRatio(strProd), 0D)
        Dim stockFile As String = "market.json"
        Dim stkjsonData As String = System.IO.File.ReadAllText(stockFile)
        Dim dictMarket As Dictionary(Of String, List(Of String)) = System.Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, List(Of String)))(stkjsonData)

        Dim market As String = ""
        ' The option lists are checked after the futures lists, so a product in both ends up as
        ' opt, and one in neither leaves market empty. All six list names must exist in
        ' market.json or the lookup throws.
        If dictMarket("IndexFut").Contains(strProd) OrElse dictMarket("StockFut").Contains(strProd) OrElse dictMarket("EtfFut").Contains(strProd) Then
            market = "fut"
        End If
        If dictMarket("IndexOpt").Contains(strProd) OrElse dictMarket("StockOpt").Contains(strProd) OrElse dictMarket("EtfOpt").Contains(strProd) Then
            market = "opt"
        End If
        Return New Dictionary(Of String, String) From {
            {"endDay", ""}, ' 結算日 string
            {"ratio", decRatio}, '乘數 decimal
            {"up", 1000000}, ' price ceiling 當天最高成交價 decimal
            {"down", frmMain.getTick(instId, 0.000001)}, '最小升降單位 tick
            {"market", market} '市場別 string
        }
    End Function
    Private intOrderId As Integer = 0
    ''' <summary>
    ''' A four-digit wrapping counter followed by the wall-clock HHmmss: the 12th call at 09:30:05
    ''' gives 0012093005. Interlocked keeps concurrent callers from sharing a counter value. The
    ''' counter repeats every 10000 calls, so two ids match only if a wrap lands on the same HHmmss.
    ''' </summary>
    Public Function GetOrderId() As String Implements IOrder.GetOrderId
        Return $"{(Threading.Interlocked.Increment(intOrderId) Mod 10000).ToString("D4")}{Format(Now, "HHmmss")}"
    End Function

    ''' <summary>
    ''' Registers the order and reports it live synchronously on the calling thread, then tries an
    ''' immediate fill against the stored quote. With no stored quote the order waits for the next
    ''' price change.
    ''' </summary>
    Public Function PlaceOrder(strOrderId As String, od As Order) As String Implements IOrder.PlaceOrder
        od.orderId = strOrderId
        ' TryAdd keeps an existing entry if the id is already present.
        dicOrder.TryAdd(strOrderId, od)
        Dim reply As Reply = New Reply With {.replyType = "live", .bookId = strOrderId, .orderId = strOrderId, .instId = od.instId,
                    .price = od.price, .vol = od.vol, .orderType = od.orderType, .code = 0, .errMsg = "",
                    .side = od.side, .replyTime = od.changeTime}
        RaiseEvent OnReply(reply)
        Try
            If dicQuote.ContainsKey(od.instId) Then
                Dim q = dicQuote(od.instId)
                frmMain.addText($"{od.side} at {od.price} when {If(od.side = "buy", q.ask, q.bid)}")
                ' Fills only when the limit strictly crosses the synthetic spread, and at that
                ' side's price. With a stored price of 100 (ask 100.1, bid 99.9), a buy at 100.2
                ' fills at 100.1, while a buy at exactly 100.1 stays working.
                If q.price > 0 And ((od.side = "buy" And od.price > q.ask) Or (od.side = "sell" And od.price < q.bid)) Then
                    falseFilled(od, od.changeTime, If(od.side = "buy", q.ask, q.bid))
                End If
            End If
        Catch ex As Exception
            ' Failures are only logged to the form; the order stays in dicOrder and the id is
            ' still returned.
            frmMain.addText(ex.Message)

        End Try

        Return strOrderId
    End Function

    ''' <summary>
    ''' Places the order normally, then checks it against a caller-supplied quote using inclusive
    ''' limits and a positive ask or bid. A buy at 100.1 against q0.ask 100.1 fills here even though
    ''' PlaceOrder's strict test let it rest.
    ''' </summary>
    Public Function placeOrderWithQuote(strOrderId As String, od As Order, q0 As Quote) As String
        PlaceOrder(strOrderId, od)
        ' PlaceOrder 已照存的報價成交時，委託已離開 dicOrder，不再成交第二次
        If Not dicOrder.ContainsKey(strOrderId) Then Return strOrderId
        Dim condBuy As Boolean = od.side = "buy" AndAlso q0.ask > 0 AndAlso od.price >= q0.ask
        Dim condSell As Boolean = od.side = "sell" AndAlso q0.bid > 0 AndAlso od.price <= q0.bid

        If condBuy Then
            falseFilled(od, od.changeTime, q0.ask)
        ElseIf condSell Then
            falseFilled(od, od.changeTime, q0.bid)
        End If

        Return strOrderId
    End Function
    ''' <summary>
    ''' Reports the whole order volume as filled at filledPrice. It removes the order before raising
    ''' the reply, so later quote checks or cancels no longer see it. Invoke runs the handlers on
    ''' the UI thread, and the caller waits for them.
    ''' </summary>
    Private Sub falseFilled(od As Order, time As String, filledPrice As Decimal)
        'return a filled reply
        Dim rpl As Reply = copyOrder2Reply(od)
        rpl.price = filledPrice
        rpl.vol = od.vol
        rpl.replyType = "filled"
        rpl.replyTime = time
        dicOrder.TryRemove(od.orderId, Nothing)
        frmMain.Invoke(Sub() RaiseEvent OnReply(rpl))
        ' This blocks the replay thread until pauseEvent is set; it starts set, so it waits only
        ' after a Reset. A fill on the UI thread never waits, so 下一筆 stays clickable.
        If frmMain.cbOneByOne.Checked AndAlso frmMain.InvokeRequired Then pauseEvent.WaitOne() : pauseEvent.Reset()
    End Sub
    ''' <summary>
    ''' replyTime is not set here; falseFilled and CancelOrder set it, and ModifyOrder leaves it
    ''' empty.
    ''' </summary>
    Private Function copyOrder2Reply(od As Order) As Reply
        Return New Reply() With {.bookId = od.bookId, .code = 0,
                                .price = od.price, .instId = od.instId,
                                .orderId = od.orderId, .orderType = od.orderType,
                                .side = od.side, .vol = od.vol, .errMsg = ""}
    End Function
    ''' <summary>
    ''' Stores a first quote with ask and bid 0.1% above and below the trade price, so 20000 gives
    ''' 20020 and 19980. Only when the key was new, live orders through the trade price fill at the
    ''' trade price itself, not at the ask or bid. No OnQuote is raised for a new quote.
    ''' </summary>
    Private Sub newQuote(instId As String, price As Decimal, time As String)
        Dim q As New Quote() With {.instId = instId, .price = price, .tick = 0.0001D,
            .ask = price * 1.001, .avol = 1, .bid = price * 0.999, .bvol = 1, .down = frmMain.getTick(instId, 0.000000001), .up = 1000000, .tim = time, .isTick = True, .isBidAsk = True}
        If dicQuote.TryAdd(instId, q) Then
            For Each o In dicOrder.Values
                If o.instId = instId AndAlso o.status = "live" Then
                    If (o.side = "buy" And o.price > price) Or (o.side = "sell" And o.price < price) Then
                        falseFilled(o, time, q.price)
                    End If
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Updates the stored quote for a replayed trade, or creates it via newQuote on the
    ''' instrument's first trade. Order checks run before OnQuote is raised, so fill replies reach
    ''' listeners ahead of the quote that caused them.
    ''' </summary>
    Public Sub modifyQuote(instId As String, price As Decimal, time As String)
        If dicQuote.ContainsKey(instId) Then
            Dim q As Quote = dicQuote(instId)
            ' The Chinese AM/PM markers in the time text are swapped for AM and PM before CDate
            ' parses it.
            Dim datOld = CDate(q.tim.Replace("上午", "AM").Replace("下午", "PM"))
            Dim datNew = CDate(time.Replace("上午", "AM").Replace("下午", "PM"))
            ' A session is taken to start at 08:45 on the incoming trade's date. A stored quote
            ' stamped before that, such as 13:44 the previous day, followed by a trade at 08:45 or
            ' later, is rebuilt from scratch instead of being compared with the old price.
            Dim datSessionOpen = New Date(datNew.Year, datNew.Month, datNew.Day, 8, 45, 0)
            If datOld < datSessionOpen AndAlso datNew >= datSessionOpen Then
                '換日，先刪除，再建新報價
                dicQuote.TryRemove(instId, Nothing)
                newQuote(instId, price, time)
                Exit Sub
            End If
            ' An unchanged price raises no event and checks no orders.
            If q.price = price Then
                Exit Sub
            End If
            q.price = price
            q.ask = price * 1.001
            q.bid = price * 0.999
            q.tim = time
            compareQandO(q)
            frmMain.Invoke(Sub() RaiseEvent OnQuote(q))
        Else
            newQuote(instId, price, time)
        End If
    End Sub
    ''' <summary>
    ''' Fills each live order on this instrument that the quote crosses, either by the trade price
    ''' or by the synthetic spread. With trade 100 and ask 100.1, a buy at 100.05 fills because it
    ''' is above the trade price, while a buy at 99.95 stays working.
    ''' </summary>
    Public Sub compareQandO(q0 As Quote)
        ' Removing filled orders inside this loop is allowed because a ConcurrentDictionary
        ' enumerator tolerates changes made during enumeration.
        For Each o In dicOrder.Values
            If o.instId = q0.instId AndAlso o.status = "live" Then
                Dim boolCrossed = False
                If o.side = "buy" Then
                    boolCrossed = o.price > q0.price
                Else
                    boolCrossed = o.price < q0.price
                End If
                ' The spread test uses inclusive limits and needs a positive price and volume on
                ' that side.
                If Not boolCrossed AndAlso o.side = "buy" Then
                    boolCrossed = o.price >= q0.ask AndAlso q0.ask > 0 AndAlso q0.avol > 0
                ElseIf Not boolCrossed Then
                    boolCrossed = o.price <= q0.bid AndAlso q0.bid > 0 AndAlso q0.bvol > 0
                End If
                If boolCrossed Then

                    ' The fill is stamped with wall-clock time, not replay time, and priced at the
                    ' order's own limit. An order priced exactly at the quote's up or down value
                    ' fills at the trade price instead, falling back to its limit if the trade
                    ' price is not positive.
                    falseFilled(o, Format(Now, "HH:mm:ss"), If(o.price = q0.up Or
                           o.price = q0.down, If(q0.price > 0, q0.price, o.price), o.price))
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' The reply is built from the stored order, not the argument, so it carries any price and
    ''' volume set by ModifyOrder. An unknown id raises OnError and returns False.
    ''' </summary>
    Public Function CancelOrder(od As Order) As Boolean Implements IOrder.CancelOrder
        If dicOrder.ContainsKey(od.orderId) Then
            Dim rpl As Reply = copyOrder2Reply(dicOrder(od.orderId))
            rpl.replyType = "canceled"
            rpl.replyTime = Format(Now, "HH:mm:ss")
            dicOrder.TryRemove(od.orderId, Nothing)
            RaiseEvent OnReply(rpl)
            Return True
        Else
            RaiseEvent OnError($"{od.orderId}不是測試單")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Changes the stored order in place and reports it. The new price is not checked against the
    ''' quote until the next price change reaches compareQandO. An unknown id returns False without
    ''' an event.
    ''' </summary>
    Public Function ModifyOrder(od As Order, newPrice As Decimal, newVol As Integer) As Boolean Implements IOrder.ModifyOrder
        If dicOrder.ContainsKey(od.orderId) Then
            Dim oNew = dicOrder(od.orderId)
            oNew.price = newPrice
            oNew.vol = newVol
            Dim rpl As Reply = copyOrder2Reply(oNew)
            rpl.replyType = "modified"

            RaiseEvent OnReply(rpl)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reported under the account passed in, which shadows the strAcc property here.
    ''' </summary>
    Public Function QueryBalance(strAcc As String) As Boolean Implements IOrder.QueryBalance
        RaiseEvent OnBalance(strAcc, dicBalance)
        Return True
    End Function

    Public Function QueryEquity() As Boolean Implements IOrder.QueryEquity
        RaiseEvent OnEquity(strAcc, intEquity)
        Return True
    End Function

    ''' <summary>
    ''' Raises OnQuote synchronously for each known key and continues past unknown ones. The result
    ''' is False if any key was missing, and True for an empty list.
    ''' </summary>
    Public Function QueryQuotes(lstInstId As List(Of String)) As Boolean Implements IQuote.QueryQuotes
        Dim retVal = True
        For Each instId In lstInstId
            If dicQuote.ContainsKey(instId) Then
                RaiseEvent OnQuote(dicQuote(instId))
            Else
                retVal = False
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Replays one trading day, futures first and then options, each from a cached zip under
    ''' Downloads or from the exchange site, parsing the zip's first entry line by line. Clearing
    ''' quotes first sends each instrument's first trade of the day through newQuote. Progress and
    ''' failure messages both go out through OnError.
    ''' </summary>
    Public Async Function DownloadAndProcessCSV(dat As Date) As Task
        dicQuote.Clear()
        Dim strDate = Format(dat, "yyyy_MM_dd")
        Dim zipData As Byte()
        Dim url As String

        '----------------Futures----------------------------
        Dim destinationPath As String = Path.Combine(MainForm.strPath, "Downloads", $"Daily_{strDate}.zip")
        If File.Exists(destinationPath) Then
            zipData = Await Task.Run(Function() File.ReadAllBytes(destinationPath))
        Else
            Using client As New HttpClient()
                url = $"https://www.taifex.com.tw/file/taifex/Dailydownload/DailydownloadCSV/Daily_{strDate}.zip"
                ' 連不上下載主機（例外或逾時）也走下載失敗的路：該日沒有資料，區間回測繼續下一日
                Using response = Await client.GetAsync(url).ContinueWith(Function(t) If(t.Status = TaskStatus.RanToCompletion, t.Result, New HttpResponseMessage(Net.HttpStatusCode.ServiceUnavailable)))
                    ' A failed or canceled request has already become a 503 response, so it lands
                    ' in the failure branch. On success the file is fetched a second time as bytes
                    ' and cached for later runs.
                    If response.IsSuccessStatusCode Then
                        zipData = Await client.GetByteArrayAsync(url)
                        Await Task.Run(Sub() File.WriteAllBytes(destinationPath, zipData))
                    Else
                        zipData = Nothing
                        RaiseEvent OnError($"取得{strDate}期貨資料失敗")
                    End If
                End Using
            End Using
        End If
        ' The ?. yields Nothing when zipData is Nothing, which the If treats as false, so a failed
        ' day skips parsing.
        If zipData?.Length > 0 Then
            Using zipReader = New ZipArchive(New MemoryStream(zipData), ZipArchiveMode.Read)
                Using sr = New StreamReader(zipReader.Entries(0).Open, System.Text.Encoding.Default)
                    ' Task.Run unwraps the async parser's task, so the reader and archive stay
                    ' open until parsing finishes.
                    Await Task.Run(Function() FuturesCSV(sr))

                End Using
            End Using
            RaiseEvent OnError($"{strDate}期貨檔案完成")
        End If

        '------Options-------------------------------------------
        destinationPath = Path.Combine(MainForm.strPath, "Downloads", $"OptionsDaily_{strDate}.zip")
        If File.Exists(destinationPath) Then
            zipData = Await Task.Run(Function() File.ReadAllBytes(destinationPath))
        Else
            url = $"https://www.taifex.com.tw/file/taifex/Dailydownload/OptionsDailydownloadCSV/OptionsDaily_{strDate}.zip"
            Using client As New HttpClient()

                Using response = Await client.GetAsync(url).ContinueWith(Function(t) If(t.Status = TaskStatus.RanToCompletion, t.Result, New HttpResponseMessage(Net.HttpStatusCode.ServiceUnavailable)))
                    If response.IsSuccessStatusCode Then
                        zipData = Await client.GetByteArrayAsync(url)
                        Await Task.Run(Sub() File.WriteAllBytes(destinationPath, zipData))
                    Else
                        ' Clearing zipData here keeps the futures bytes from above from being
                        ' parsed as options.
                        zipData = Nothing
                        RaiseEvent OnError($"取得{strDate}選擇權資料失敗")
                    End If
                End Using
            End Using
        End If
        If zipData?.Length > 0 Then
            Using zipReader = New ZipArchive(New MemoryStream(zipData), ZipArchiveMode.Read)
                Using sr = New StreamReader(zipReader.Entries(0).Open, System.Text.Encoding.Default)
                    Await Task.Run(Function() OptionsCSV(sr))

                End Using
            End Using
            RaiseEvent OnError($"{strDate}選擇權檔案完成")
        End If
    End Function

    ''' <summary>
    ''' Reads a futures tick file after its header line and stops early when the form's stop flag is
    ''' set. Lines whose month field holds a slash are skipped. Each line whose key is in
    ''' dicStrategy goes straight to modifyQuote on this background thread.
    ''' </summary>
    Private Async Function FuturesCSV(reader As StreamReader) As Task
        reader.ReadLine()
        While reader.Peek >= 0
            If frmMain.boolStopBackTest Then Exit While
            Dim line = Await reader.ReadLineAsync
            Dim values = Split(line, ",")
            Dim mon = Split(Trim(values(2)), "/")
            If mon.Length = 1 Then
                Dim prod = Trim(values(1))
                ' TX, TE and MTX map to TXF, EXF and MXF, and an MTX month containing W becomes MX
                ' plus its last character. Other products keep their file code.
                Select Case prod
                    Case "TX"
                        prod = "TXF"
                    Case "TE"
                        prod = "EXF"
                    Case "MTX"
                        If mon(0).Contains("W") Then
                            prod = "MX" & Right(mon(0), 1)
                        Else
                            prod = "MXF"
                        End If
                End Select
                ' The key is the product, then a month letter (month + 64, so 01 is A and 12 is
                ' L), then the fourth character of the month field. TX with 202406 gives TXFF4,
                ' and MTX with 202406W2 gives MX2F4.
                Dim key = prod & Chr(CInt(mon(0).Substring(4, 2)) + 64) & mon(0)(3)
                If frmMain.dicStrategy.ContainsKey(key) Then
                    ' mon has one element on this path, so the price always comes from the fifth
                    ' field.
                    Dim price As Decimal = If(mon.Count = 1, Trim(values(4)), Trim(values(6)))
                    ' The date and time fields are joined and must parse as yyyyMMddHHmmss. The
                    ' Date becomes text when passed to modifyQuote.
                    Dim tim As Date = Date.ParseExact(Trim(values(0)) & Trim(values(3)), "yyyyMMddHHmmss", Nothing)
                    modifyQuote(key, price, tim)
                End If
            Else

            End If
        End While
    End Function
    ''' <summary>
    ''' Reads an options tick file after two header lines and builds the same kind of key as the
    ''' futures reader, with the strike in the middle.
    ''' </summary>
    Private Async Function OptionsCSV(reader As StreamReader) As Task
        Dim dicDecimal As Dictionary(Of String, Decimal) =
            System.Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, Decimal))(File.ReadAllText("stkDecimal.json"))
        reader.ReadLine()
        reader.ReadLine()
        While reader.Peek >= 0
            If frmMain.boolStopBackTest Then Exit While
            Dim line = Await reader.ReadLineAsync
            Dim values = Split(line, ",")
            Dim prod = Trim(values(1))
            ' The strike is scaled by 10 to the number of decimals listed for the product in
            ' stkDecimal.json (0 if absent) and padded to five digits. 18000 stays 18000, and 52.5
            ' with one decimal becomes 00525.
            Dim strPrc As String = Format(CDec(Trim(values(2))) * Math.Pow(10, If(dicDecimal.ContainsKey(prod), dicDecimal(prod), 0)), "00000")
            Dim contract = Trim(values(3))
            ' An eight-character TXO month such as 202406W2 makes the product TX2 and cuts the
            ' month to 202406.
            If prod = "TXO" And contract.Length = 8 Then
                prod = "TX" & contract(7)
                contract = contract.Substring(0, 6)
            End If
            ' Calls use month + 64 (A to L) and puts month + 76 (M to X), followed by the fourth
            ' character of the month. TXO at 18000 in 202406 gives TXO18000F4 for a call and
            ' TXO18000R4 for a put.
            contract = Chr(CInt(contract.Substring(4, 2)) +
                If(Trim(values(4)) = "C",
                    64, 76)) & contract(3)
            Dim quoteKey As String = $"{prod}{strPrc}{contract}"
            If frmMain.dicStrategy.ContainsKey(quoteKey) Then
                Dim dat = Date.ParseExact(Trim(values(0)) & Trim(values(5)), "yyyyMMddHHmmss", Nothing)
                Dim price = CDec(values(6))
                ' Each update runs on the UI thread through Invoke, so the loop waits for it, and
                ' falseFilled's one-by-one pause never applies to these fills.
                frmMain.Invoke(Sub() modifyQuote(quoteKey, price, dat))
            End If
        End While
    End Function
End Class
