Option Explicit On

Imports Intelligence
Imports Package

''' <summary>
''' Wraps a QuoteCom client behind IQuote. The constructor creates the client, login and logout
''' drive it through its status callbacks, and the subscription methods forward symbol lists to it.
''' Each incoming package is copied onto a pooled Quote object, handed to listeners, and then
''' released back to the pool.
''' </summary>
Public Class kgiQuote
    Implements IQuote

    ''' <summary>
    ''' Members must not be used after Dispose, because Dispose sets this to Nothing; the three
    ''' qcom_ handlers are attached by the AddHandler calls in the constructor.
    ''' </summary>
    Private WithEvents qcom As QuoteCom
    Public ReadOnly Property strID As String
    Public ReadOnly Property strPW As String

    Public Event OnQuote(q As Quote) Implements IQuote.OnQuote                ' 報價結構
    Public Event OnQuoteAsync(q As Quote)                                     ' 報價結構（非同步處理）
    Public Event OnError As IQuote.OnErrorEventHandler                        ' 報價錯誤
    Public Event OnStatus(strM As String)

    ''' <summary>
    ''' Raised for every 5005 package with the raw symbol, status code and session code, after the
    ''' price limits have been published.
    ''' </summary>
    Public Event OnSession(strInstId As String, status As String, session As String)

    ''' <summary>
    ''' Login resets this before Connect, the CS_WAIT_LOGIN status sets it, and login waits on it
    ''' before sending credentials; login leaves it set when it finishes.
    ''' </summary>
    Private connectEvent As New Threading.ManualResetEvent(False)
    Private disposedValue As Boolean = False
    ''' <summary>
    ''' Supplies Quote objects through GetNext; UseQuote and UseQuoteAsync return each one with
    ''' Release once listeners are done.
    ''' </summary>
    Private qPool As New QuotePool(500)
    ' 報價主機（App.config）
    Private Shared ReadOnly strHost As String = If(System.Configuration.ConfigurationManager.AppSettings("QuoteHost"), "iquote.kgi.com.tw")
    ''' <summary>
    ''' Host and port are read once per process from appSettings and fall back to built-in defaults
    ''' when a key is absent; a non-numeric QuotePort makes CInt throw during type initialization.
    ''' </summary>
    Private Shared ReadOnly intPort As Integer = CInt(If(System.Configuration.ConfigurationManager.AppSettings("QuotePort"), "8000"))
    Private _mf As MainForm

    ''' <summary>
    ''' Only stores the credentials and form and builds the client; no connection is made until
    ''' login. The form supplies tick sizes to RenewBidAsk.
    ''' </summary>
    Public Sub New(strID As String, strPW As String, mf As MainForm)
        _strID = strID
        _strPW = strPW
        _mf = mf

        ' 註冊字碼頁編碼提供者
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)

        qcom = New QuoteCom(strHost, intPort, "API", "<QUOTE_TOKEN>")

        AddHandler qcom.OnRcvMessage, AddressOf qcom_OnRcvMessage    ' 註冊收值事件
        AddHandler qcom.OnGetStatus, AddressOf qcom_OnGetStatus      ' 註冊主機狀態事件
        AddHandler qcom.OnRecoverStatus, AddressOf qcom_OnRecoverStatus ' 註冊核心主機資料狀態事件

    End Sub

    ''' <summary>
    ''' Lowercased name of the client's current ComStatus enum value.
    ''' </summary>
    Friend Function quoterStatus() As String
        Return qcom.ComStatus.ToString.ToLower
    End Function

    ''' <summary>
    ''' Requests the last price of each symbol; the replies arrive later through qcom_OnRcvMessage.
    ''' A nonzero return code makes the result False, but the remaining symbols are still requested;
    ''' an empty list returns True.
    ''' </summary>
    Public Function QueryQuotes(lstInstId As List(Of String)) As Boolean Implements IQuote.QueryQuotes
        Dim success = True
        For Each instId In lstInstId
            If qcom.RetriveLastPrice(instId, False) <> 0 Then success = False
        Next
        Return success
    End Function

    ''' <summary>
    ''' Symbols are joined with "|". Several symbols go through SubQuotes and one through SubQuote;
    ''' with an empty list nothing is sent, rc stays 0, and the message for code 0 is returned.
    ''' </summary>
    Public Function subQuote(lstInstId As List(Of String)) As String
        Dim rc As Short
        Dim quotes = String.Join("|", lstInstId)
        If lstInstId.Count > 1 Then
            rc = qcom.SubQuotes(quotes, False)
        ElseIf lstInstId.Count = 1 Then
            rc = qcom.SubQuote(quotes, False)
        End If
        Return qcom.GetSubQuoteMsg(rc)

    End Function

    ''' <summary>
    ''' Uses the same joining and single/multiple split as subQuote; an empty list sends nothing.
    ''' </summary>
    Friend Sub unSubQuote(lstInstId As List(Of String))
        ' 取消訂閱報價
        Dim quotes = String.Join("|", lstInstId)
        If lstInstId.Count > 1 Then
            qcom.UnsubQuotes(quotes)
        ElseIf lstInstId.Count = 1 Then
            qcom.UnsubQuote(quotes, False)
        End If

    End Sub

    ''' <summary>
    ''' Looks up product detail by the full id and product base by its first three characters (Mid
    ''' is 1-based). Both lookups must succeed, otherwise Nothing is returned. "up" becomes 1000000
    ''' when RisePrice equals its type's default, and "market" is "fut" only for ComType '0'.
    ''' </summary>
    Public Function getInfo(instId As String) As Dictionary(Of String, String) Implements IQuote.getInfo
        Dim pk01802 = qcom.GetTaifexProductDetail(instId)
        Dim pk01805 = qcom.GetTaifexProductBase(Mid(instId, 1, 3))
        If Not pk01802 Is Nothing AndAlso Not pk01805 Is Nothing Then
            Return New Dictionary(Of String, String) From
                    {{"endDay", pk01802.EndDate},
                     {"ratio", pk01805.ContractValue},
                     {"up", If(pk01802.RisePrice = Nothing, 1000000, pk01802.RisePrice)},
                     {"down", pk01802.FallPrice},
                     {"market", If(pk01802.ComType = "0"c, "fut", "opt")}}
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing when the stock product is not found; otherwise the bull and bear prices
    ''' serve as the up and down limits.
    ''' </summary>
    Friend Function getStockInfo(instId As String) As Dictionary(Of String, Decimal)
        Dim pi30001 = qcom.GetProductSTOCK(instId)
        If Not pi30001 Is Nothing Then
            Return New Dictionary(Of String, Decimal) From
                    {{"up", pi30001.Bull_Price},
                     {"down", pi30001.Bear_Price}}
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The client is released only when disposing is True, but the flag is set on every call, so a
    ''' second call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                qcom.Dispose()
                qcom = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' 請勿變更此程式碼。請將清除程式碼放入 'Dispose(disposing As Boolean)'
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub qcom_OnRecoverStatus(sender As Object, Topic As String, status As RECOVER_STATUS, RecoverCount As UInteger)

    End Sub

    ''' <summary>
    ''' When this is not Nothing, a close-price request is in flight; overlapping QueryClosePrice
    ''' calls all wait on the same source.
    ''' </summary>
    Private tcsQueryClosePrice As TaskCompletionSource(Of Boolean) = Nothing
    ''' <summary>
    ''' Counts CS_RECOVERY_DATA statuses since the last QueryClosePrice finished; the second one
    ''' completes the close-price wait.
    ''' </summary>
    Private recoverCount As Integer = 0
    ''' <summary>
    ''' Pending getSession waits keyed by symbol. It is locked because it is filled by callers and
    ''' completed from the receive callback.
    ''' </summary>
    Private tcsSession As New Dictionary(Of String, TaskCompletionSource(Of Boolean))

    Private Sub qcom_OnGetStatus(sender As Object, status As COM_STATUS, msg() As Byte)
        Select Case status
            Case COM_STATUS.CS_READY
                ' The product XML is reloaded on every ready status, before listeners hear
                ' "login_ready" and before login's wait is released.
                qcom.LoadTaifexProductXML()
                RaiseEvent OnStatus("login_ready")
                If tcsLogin IsNot Nothing Then tcsLogin.SetResult(True)

            Case COM_STATUS.CS_WAIT_LOGIN
                ' Lets login stop blocking on connectEvent and send Login2 as soon as the host
                ' asks for credentials.
                connectEvent.Set()

            ' tcsLogin is not completed here, so a pending login returns only through its 4-second
            ' timeout.
            Case COM_STATUS.CS_LOGIN_ERROR, COM_STATUS.CS_ACCOUNT_ERROR
                RaiseEvent OnError($"報價登入失敗，msg: {Text.Encoding.UTF8.GetString(msg)}")
                RaiseEvent OnStatus("login_failed")

            Case COM_STATUS.CS_LOGOUT
                ' TrySetResult is used because both CS_LOGOUT and CS_CONNECT_ERROR may complete
                ' the same logout wait.
                If tcsLogout IsNot Nothing Then tcsLogout.TrySetResult(True)
            Case COM_STATUS.CS_CONNECT_ERROR
                RaiseEvent OnError($"報價斷線: {Text.Encoding.UTF8.GetString(msg)}")

                If tcsLogout IsNot Nothing Then tcsLogout.TrySetResult(True)

            ' Listed so that test mode is not reported through Case Else.
            Case COM_STATUS.CS_TEST_MODE
            Case COM_STATUS.CS_RECOVERY_DATA
                ' Example: the first recovery status raises the counter to 1 and does nothing; the
                ' second raises it to 2 and completes the wait. Any further statuses before
                ' QueryClosePrice resets the counter do nothing.
                recoverCount += 1
                If recoverCount = 2 Then
                    If tcsQueryClosePrice IsNot Nothing Then tcsQueryClosePrice.SetResult(True)
                End If

            Case Else
                ' Any status not handled above is reported by its enum name.
                RaiseEvent OnError(status.ToString)
        End Select

    End Sub

    ''' <summary>
    ''' Only the first caller sends RetriveClosePrice; later overlapping callers join its wait. The
    ''' wait lasts up to 65 seconds, and a timeout is reported but the method still returns
    ''' normally.
    ''' </summary>
    Public Async Function QueryClosePrice() As Task
        ' 如果當下沒有任何 quote 指令在執行，才執行 QueryClosePrice() 指令
        If tcsQueryClosePrice Is Nothing Then
            tcsQueryClosePrice = New TaskCompletionSource(Of Boolean)()
            qcom.RetriveClosePrice()
        End If

        ' 重疊的查詢各自等同一個 tcs；先結束者清掉欄位後，後者仍用自己取得的這份
        Dim tcs = tcsQueryClosePrice
        Dim finished = Await Task.WhenAny(Task.Delay(65000), tcs.Task)
        If finished IsNot tcs.Task Then
            RaiseEvent OnError("QueryClosePrice timeout")
        End If
        ' Clearing the field lets the next call send a new request; the counter is reset so the
        ' next request again needs two recovery statuses.
        tcsQueryClosePrice = Nothing
        recoverCount = 0

    End Function

    Public Async Function getSession(instId As String) As Task(Of Boolean)
        ' RunContinuationsAsynchronously keeps the awaiting code from running inline inside the
        ' receive handler's SyncLock when TrySetResult is called there.
        Dim localTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        SyncLock tcsSession
            ' A second request for the same symbol replaces the earlier entry, so the earlier
            ' caller can only end by timeout.
            tcsSession.Item(instId) = localTcs
        End SyncLock
        Dim result As Boolean = False
        ' A nonzero return code means the request was not accepted, so the result stays False
        ' without waiting.
        If qcom.AskTaifexSession(instId) = 0 Then
            ' The answer arrives as a 5005 package, which completes this source; after 5 seconds
            ' the result is False.
            Dim finished = Await Task.WhenAny(Task.Delay(5000), localTcs.Task)
            If finished Is localTcs.Task Then
                result = Await localTcs.Task
            End If
        End If
        SyncLock tcsSession
            ' The entry is removed on every path, including timeout and rejection.
            tcsSession.Remove(instId)
        End SyncLock

        Return result

    End Function

    ''' <summary>
    ''' Each field is non-Nothing only while its operation runs, which both guards against re-entry
    ''' and lets the status callback complete the wait.
    ''' </summary>
    Private tcsLogin As TaskCompletionSource(Of Boolean) = Nothing
    Private tcsLogout As TaskCompletionSource(Of Boolean) = Nothing

    Friend Async Function login() As Task
        ' A second login while one is pending only reports an error and returns.
        If tcsLogin IsNot Nothing Then
            RaiseEvent OnError("報價已在登入中")
        Else
            tcsLogin = New TaskCompletionSource(Of Boolean)()
            connectEvent.Reset()
            Try
                ' Connect errors are reported, but the sequence continues to the wait and Login2.
                qcom.Connect(strHost, intPort)
            Catch ex As Exception
                RaiseEvent OnError($"報價連線錯誤：{ex.Message}")
            End Try
            ' This runs before any Await, so it blocks the calling thread for up to 5 seconds; it
            ' returns whether or not the event was signalled.
            connectEvent.WaitOne(5000)
            Try
                qcom.Login2(strID, strPW)
            Catch ex As Exception
                RaiseEvent OnError($"報價登入錯誤：{ex.Message}")
            End Try
            ' quote.OnGetStatus() の中の iquote.CS_READY == 3 を待つ
            Dim finished = Await Task.WhenAny(tcsLogin.Task, Task.Delay(4000))
            ' A timeout is only reported and no exception is thrown; the client's status later
            ' shows the real outcome.
            If finished IsNot tcsLogin.Task Then
                RaiseEvent OnError("報價登入逾時")
            End If
            connectEvent.Set()

            ' Cleared on every path so another login can start.
            tcsLogin = Nothing
        End If

    End Function

    ''' <summary>
    ''' Completed by CS_LOGOUT or CS_CONNECT_ERROR, with a 4-second limit. A second call while one
    ''' is pending only reports an error.
    ''' </summary>
    Friend Async Function logout() As Task
        If tcsLogout IsNot Nothing Then
            RaiseEvent OnError("報價原本就已在登出中")
        Else
            tcsLogout = New TaskCompletionSource(Of Boolean)()
            ' The progress notice goes out through OnError, like every other message in this
            ' class.
            RaiseEvent OnError("報價登出中")
            Try
                qcom.Logout()
            Catch ex As Exception
                RaiseEvent OnError($"報價登出錯誤：{ex.Message}")
            End Try
            Dim finished = Await Task.WhenAny(tcsLogout.Task, Task.Delay(4000))
            If finished IsNot tcsLogout.Task Then
                RaiseEvent OnError("報價登出逾時")
            End If
            tcsLogout = Nothing

        End If

    End Function
    ''' <summary>建立一個 Bid/Ask Tree 包含中間價位，不足5檔自動補上</summary>
    Private Sub RenewBidAsk(q As Quote)

        ' 連動補價位
        If q.bid5.Any Then
            ' The best bid is the highest price key, and bvol is the volume at that price.
            q.bid = q.bid5.Keys.Max
            q.bvol = q.bid5.Item(q.bid)
            Dim up = q.bid
            Dim down = q.bid5.Keys.Min
            Dim i As Integer = 1
            ' Runs at least four steps and keeps going until it reaches the lowest existing bid,
            ' inserting zero-volume levels in the gaps. Example with tick 0.5 and keys 100, 99.5
            ' and 98: 99 and 98.5 are added and the loop stops at 98. With a single key of 100,
            ' four levels from 99.5 down to 98 are added.
            While i <= 4 OrElse up > down
                ' A millionth is subtracted before the lookup so that the tick size comes from the
                ' price band just below the current price, where the next lower level lies.
                up -= _mf.getTick(q.instId, CDbl(up) - 0.000001)
                If Not q.bid5.ContainsKey(up) Then q.bid5.Item(up) = 0
                i += 1
            End While
        End If
        If q.ask5.Any Then
            ' The best ask is the lowest price key. The loop mirrors the bid side, stepping upward
            ' with the tick size at the current price until it reaches at least the highest
            ' existing ask.
            q.ask = q.ask5.Keys.Min
            q.avol = q.ask5.Item(q.ask)
            Dim down = q.ask
            Dim up = q.ask5.Keys.Max
            Dim i As Integer = 1
            While i <= 4 OrElse down < up
                down += _mf.getTick(q.instId, CDbl(down))
                If Not q.ask5.ContainsKey(down) Then q.ask5.Item(down) = 0
                i += 1
            End While
        End If

    End Sub

    ''' <summary>
    ''' UseQuoteAsync enumerates this list on every message; handlers are added through
    ''' AddQuoteHandler and are only removed all at once.
    ''' </summary>
    Private ReadOnly OnQuoteAsyncHandlers As New List(Of Func(Of Quote, Task))

    Public Sub AddQuoteHandler(handler As Func(Of Quote, Task))
        OnQuoteAsyncHandlers.Add(handler)
    End Sub

    ' 移除處理程式
    Public Sub RemoveAllQuoteHandlers()
        OnQuoteAsyncHandlers.Clear()
    End Sub

    ''' <summary>
    ''' Listeners receive a pooled object that goes back to the pool as soon as the event returns,
    ''' so they must copy anything they keep. Exceptions from the action or from listeners do not
    ''' propagate.
    ''' </summary>
    Private Sub UseQuote(action As Action(Of Quote))
        Dim q = qPool.GetNext()
        Try
            action.Invoke(q)
            ' 引發事件
            RaiseEvent OnQuote(q)
        Catch ex As Exception
        Finally
            qPool.Release(q)
        End Try
    End Sub

    ''' <summary>
    ''' All handlers are started before any is awaited, so they run concurrently on the same Quote.
    ''' The object is released only after every task has finished; handlers may use it until their
    ''' task completes, but not after. Exceptions are only printed to debug output.
    ''' </summary>
    Public Async Function UseQuoteAsync(action As Action(Of Quote)) As Task
        Dim q = qPool.GetNext()
        Try
            action.Invoke(q)
            ' 執行所有註冊的處理程式
            Dim tasks As New List(Of Task)
            For Each h In OnQuoteAsyncHandlers
                tasks.Add(h.Invoke(q))
            Next
            Await Task.WhenAll(tasks)
        Catch ex As Exception
            Debug.Print("UseQuoteAsync: " & ex.Message)
        Finally
            qPool.Release(q)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same joining and single/multiple split as unSubQuote; an empty list sends nothing.
    ''' </summary>
    Public Sub CancelQuote(lstInstId As List(Of String))
        ' 取消訂閱報價
        Dim quotes = String.Join("|", lstInstId)
        If lstInstId.Count > 1 Then
            qcom.UnsubQuotes(quotes)
        ElseIf lstInstId.Count = 1 Then
            qcom.UnsubQuote(quotes, False)
        End If

    End Sub

    ''' <summary>
    ''' Dispatches on the package's DT code and casts to the matching package type. Most cases fill
    ''' one pooled Quote through UseQuoteAsync, and since this is an Async Sub, each case awaits its
    ''' handlers.
    ''' </summary>
    Private Async Sub qcom_OnRcvMessage(sender As Object, pkg As PackageBase)
        Select Case pkg.DT

            ' Both codes share the PI20026 layout: a full snapshot of limits, five depth levels,
            ' last match and day range.
            Case 20026, 23026
                With CType(pkg, PI20026)
                    Await UseQuoteAsync(
                        Sub(q)
                            q.instId = .Symbol
                            ' A symbol containing "/" is treated as a stock, and the price-limit
                            ' filter below is skipped for it.
                            Dim isStock = q.instId.Contains("/")
                            q.isUpDown = True
                            q.up = .RiseStopPrice
                            q.down = .FallStopPrice

                            q.isBidAsk = True
                            For i As Integer = 0 To 4
                                ' Quantities outside 1 to 999999 are ignored.
                                If .BUY_DEPTH(i).QUANTITY > 0 AndAlso .BUY_DEPTH(i).QUANTITY < 1000000 Then
                                    ' VB binds AndAlso tighter than Or, so this reads as (price
                                    ' within down..up) Or isStock.
                                    If .BUY_DEPTH(i).PRICE <= q.up AndAlso
                                        .BUY_DEPTH(i).PRICE >= q.down Or
                                        isStock Then
                                        q.bid5.Item(.BUY_DEPTH(i).PRICE) = .BUY_DEPTH(i).QUANTITY
                                    End If
                                End If
                                If .SELL_DEPTH(i).QUANTITY > 0 AndAlso .SELL_DEPTH(i).QUANTITY < 1000000 Then
                                    If .SELL_DEPTH(i).PRICE <= q.up AndAlso
                                        .SELL_DEPTH(i).PRICE >= q.down Or
                                        isStock Then
                                        q.ask5.Item(.SELL_DEPTH(i).PRICE) = .SELL_DEPTH(i).QUANTITY
                                    End If
                                End If
                            Next
                            ' 處理 1 檔後五檔的報價
                            If .FirstDerivedBuyQty > 0 AndAlso .FirstDerivedBuyQty < 1000000 Then
                                If .FirstDerivedBuyPrice <= q.up AndAlso
                                    .FirstDerivedBuyPrice >= q.down Or
                                    isStock Then
                                    Dim existTotal As Decimal = 0
                                    q.bid5.TryGetValue(.FirstDerivedBuyPrice, existTotal)
                                    q.bid5.Item(.FirstDerivedBuyPrice) = .FirstDerivedBuyQty + existTotal
                                End If
                            End If
                            If .FirstDerivedSellQty > 0 AndAlso .FirstDerivedSellQty < 1000000 Then
                                If .FirstDerivedSellPrice <= q.up AndAlso
                                    .FirstDerivedSellPrice >= q.down Or
                                    isStock Then
                                    Dim existTotal As Decimal = 0
                                    q.ask5.TryGetValue(.FirstDerivedSellPrice, existTotal)
                                    q.ask5.Item(.FirstDerivedSellPrice) = .FirstDerivedSellQty + existTotal
                                End If
                            End If

                            ' Runs after merging so that the best bid and ask and the zero-filled
                            ' levels reflect the derived quantities.
                            RenewBidAsk(q)

                            q.isTick = True
                            ' When nothing has matched yet, the price is the midpoint of the two
                            ' sides: a bid of 100 and an ask of 101 give 100.5. It is set only if
                            ' both sides have volume.
                            If .MatchTotalQty > 0 Then
                                q.price = .MatchPrice
                            ElseIf q.bvol > 0 AndAlso q.avol > 0 Then
                                q.price = (q.bid + q.ask) / 2
                            End If
                            ' Zero marks this as a snapshot rather than a trade volume.
                            q.tick = 0

                            q.open = .FirstMatchPrice
                            q.high = .DayHighPrice
                            q.low = .DayLowPrice

                        End Sub)
                End With


            Case 20070
                With CType(pkg, PI20070)
                    ' Earlier records of the same message are ignored; only the final one produces
                    ' a Quote.
                    If .MESSAGE_KIND = "F"c Then '最後一筆資料
                        Await UseQuoteAsync(
                            Sub(q)
                                ' Prices arrive as integers scaled by a power of ten. With
                                ' DECIMAL_LOCATOR 2, e is 100 and a CLOSE_PRICE of 12345 becomes
                                ' 123.45.
                                Dim e As Int32 = Math.Pow(10, CInt(CStr(.DECIMAL_LOCATOR)))
                                q.instId = .PROD_ID
                                q.isTick = True
                                q.isClose = True
                                q.price = CDec(.CLOSE_PRICE / e)
                                q.open = CDec(.OPEN_PRICE / e)
                                q.high = CDec(.DAY_HIGH_PRICE / e)
                                q.low = CDec(.DAY_LOW_PRICE / e)

                            End Sub)

                    End If
                End With


            Case 20020
                With CType(pkg, PI20020)
                    '.MatchTime 以 HHMMSS 後接兩位數表示
                    Dim hour As Integer = .MatchTime \ 1000000
                    Dim minute As Integer = (.MatchTime Mod 1000000) \ 10000
                    Dim second As Integer = (.MatchTime Mod 10000) \ 100

                    Await UseQuoteAsync(
                        Sub(q)
                            q.instId = .Symbol
                            q.isTick = True
                            q.price = .Price
                            q.tick = .MatchQuantity
                            q.market = .Market
                            q.tim = $"{hour:00}:{minute:00}:{second:00}"

                        End Sub)

                End With

            Case 20021
                With CType(pkg, PI20021)
                    Await UseQuoteAsync(
                        Sub(q)
                            q.instId = .Symbol
                            q.high = .DayHighPrice
                            q.low = .DayLowPrice

                        End Sub)

                End With

            ' Carries depth only: the same five levels, quantity filter and derived-level merge as
            ' 20026, but without the price-limit filter.
            Case 20080
                With CType(pkg, PI20080)
                    Await UseQuoteAsync(
                        Sub(q)
                            q.instId = .Symbol
                            q.isBidAsk = True
                            For i As Integer = 0 To 4
                                If .BUY_DEPTH(i).QUANTITY > 0 AndAlso .BUY_DEPTH(i).QUANTITY < 1000000 Then
                                    q.bid5.Item(.BUY_DEPTH(i).PRICE) = .BUY_DEPTH(i).QUANTITY
                                End If
                                If .SELL_DEPTH(i).QUANTITY > 0 AndAlso .SELL_DEPTH(i).QUANTITY < 1000000 Then
                                    q.ask5.Item(.SELL_DEPTH(i).PRICE) = .SELL_DEPTH(i).QUANTITY
                                End If
                            Next
                            '處理 1 檔後五檔的報價
                            If .FIRST_DERIVED_BUY_QTY > 0 AndAlso .FIRST_DERIVED_BUY_QTY < 1000000 Then
                                Dim existTotal As Decimal = 0
                                q.bid5.TryGetValue(.FIRST_DERIVED_BUY_PRICE, existTotal)
                                q.bid5.Item(.FIRST_DERIVED_BUY_PRICE) = .FIRST_DERIVED_BUY_QTY + existTotal
                            End If
                            If .FIRST_DERIVED_SELL_QTY > 0 AndAlso .FIRST_DERIVED_SELL_QTY < 1000000 Then
                                Dim existTotal As Decimal = 0
                                q.ask5.TryGetValue(.FIRST_DERIVED_SELL_PRICE, existTotal)
                                q.ask5.Item(.FIRST_DERIVED_SELL_PRICE) = .FIRST_DERIVED_SELL_QTY + existTotal
                            End If

                            RenewBidAsk(q)

                        End Sub)

                End With

            Case 20101
                With CType(pkg, PI20101)
                    Await UseQuoteAsync(
                        Sub(q)
                            q.instId = .Symbol
                            q.isUpDown = True
                            ' Only the "U" and "D" sides set a limit; any other side value sets
                            ' the flag and leaves both limits unchanged.
                            If .Side = "U" Then
                                q.up = .Price
                            End If
                            If .Side = "D" Then
                                q.down = .Price
                            End If

                        End Sub)

                End With

            Case 5005
                With CType(pkg, PI05005)
                    Await UseQuoteAsync(
                        Sub(q)
                            q.instId = .Symbol
                            q.isUpDown = True
                            q.up = .RiseLimitPrice
                            q.down = .FallLimitPrice

                        End Sub)

                    ' The morning and afternoon flags are only ever set to True, so each product
                    ' XML reload happens at most once per object.
                    If .Status = "1" Or .Status = "2" Then '1：交易員開啟行情。2：交易所開啟行情。
                        If .Session = "0" Then '0：早盤
                            If morning = False Then
                                qcom.LoadTaifexProductXML()
                                morning = True
                            End If
                        ElseIf .Session = "1" Then '1：專案一(盤後)
                            If afternoon = False Then
                                qcom.LoadTaifexProductXMLT1()
                                afternoon = True
                            End If
                        End If
                    End If
                    RaiseEvent OnSession(.Symbol, .Status, .Session)

                    Dim tcs As TaskCompletionSource(Of Boolean) = Nothing
                    SyncLock tcsSession
                        ' Completes a pending getSession wait for this symbol; TrySetResult
                        ' tolerates a source that is already completed.
                        If tcsSession.TryGetValue(.Symbol, tcs) AndAlso tcs IsNot Nothing Then
                            tcs.TrySetResult(True)
                        End If
                    End SyncLock

                End With


            ' The error package is passed on as its log text through OnError.
            Case 1702
                ' 報價歷史下載錯誤代碼。
                With CType(pkg, P001702)
                    ' 引發事件
                    RaiseEvent OnError(.ToLog)
                End With
        End Select

    End Sub

    ''' <summary>
    ''' Set by the 5005 handling to mark which product XML reload has already been done.
    ''' </summary>
    Private morning As Boolean = False
    Private afternoon As Boolean = False

End Class
