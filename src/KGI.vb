Imports System.Configuration
Imports TradeCom

''' <summary>
''' 凱基下單（MainForm 的 kgiBroker）：經 TradeCom 連下單主機，帳號鍵為 "分公司_帳號"。
''' </summary>
Public Class KGI
    Implements IOrder

    ''' <summary>
    ''' WithEvents connects this object's events to the tcom_ handlers below. It is created once in
    ''' the constructor from the shared host and port.
    ''' </summary>
    Private WithEvents tcom As OrderCom
    ' 下單主機（App.config）
    Friend Shared ReadOnly strHost As String = If(ConfigurationManager.AppSettings("TradeHost"), "itrade.kgi.com.tw")
    ''' <summary>
    ''' With no "TradePort" setting the port falls back to 8000. A non-numeric setting makes CInt
    ''' throw while the shared fields initialize.
    ''' </summary>
    Friend Shared ReadOnly intPort As Integer = CInt(If(ConfigurationManager.AppSettings("TradePort"), "8000"))
    Public ReadOnly Property strID As String
    Public ReadOnly Property strPW As String
    ''' <summary>
    ''' The value is expected as "branch_account". Every broker call splits it on "_" and reads
    ''' parts 0 and 1, so a value with no underscore throws when part 1 is read.
    ''' </summary>
    Public Property strAcc As String Implements IOrder.strAcc

    Public Event OnLogin(strMsg As String)                                    ' login_ready, login_failed, disconnected
    Public Event OnAccount As IOrder.OnAccountEventHandler Implements IOrder.OnAccount
    Public Event OnBalance As IOrder.OnBalanceEventHandler Implements IOrder.OnBalance
    Public Event OnEquity As IOrder.OnEquityEventHandler Implements IOrder.OnEquity
    Public Event OnReply As IOrder.OnReplyEventHandler Implements IOrder.OnReply
    Public Event OnError As IOrder.OnErrorEventHandler

    ''' <summary>
    ''' It holds "disconnected", "login_ready" or "login_failed", set by setLogin and
    ''' tcom_OnDisconnected.
    ''' </summary>
    Private strStatus As String = "disconnected"
    Private tcsLogin As TaskCompletionSource(Of Boolean) = Nothing
    Private tcsLogout As TaskCompletionSource(Of Boolean) = Nothing
    Private intOrderId As Integer = 0

    Public Sub New(strID As String, strPW As String)
        _strID = strID
        _strPW = strPW
        tcom = New OrderCom(strHost, intPort)
    End Sub

    Public Function brokerStatus() As String
        Return strStatus
    End Function

    ''' <summary>
    ''' This waits up to 5 seconds for setLogin to complete tcsLogin, through tcom_OnLogin or the
    ''' Catch below. A timeout only marks "login_failed", and a late successful OnLogin can still
    ''' set "login_ready" afterwards.
    ''' </summary>
    Public Async Function login() As Task
        tcsLogin = New TaskCompletionSource(Of Boolean)()
        Try
            tcom.Connect()
            tcom.Login(strID, strPW)
        Catch ex As Exception
            RaiseEvent OnError($"下單連線錯誤：{ex.Message}")
            setLogin("login_failed")
        End Try
        ' If Connect or Login threw, the Catch has already completed tcsLogin, so this returns at
        ' once without the timeout message.
        If Await Task.WhenAny(tcsLogin.Task, Task.Delay(5000)) IsNot tcsLogin.Task Then
            RaiseEvent OnError("下單登入逾時")
            setLogin("login_failed")
        End If
    End Function

    Public Async Function logout() As Task
        tcsLogout = New TaskCompletionSource(Of Boolean)()
        tcom.Logout()
        ' This waits up to 4 seconds for tcom_OnDisconnected. A timeout raises an error but leaves
        ' strStatus as it was.
        If Await Task.WhenAny(tcsLogout.Task, Task.Delay(4000)) IsNot tcsLogout.Task Then
            RaiseEvent OnError("下單登出逾時")
        End If
    End Function

    Private Sub setLogin(strMsg As String)
        strStatus = strMsg
        RaiseEvent OnLogin(strMsg)
        ' TrySetResult ignores an already completed task, and ?. skips it before any login, so
        ' setLogin can run several times per login without throwing.
        tcsLogin?.TrySetResult(True)
    End Sub

    Private Sub tcom_OnLogin(success As Boolean, msg As String) Handles tcom.OnLogin
        If Not success Then RaiseEvent OnError($"下單登入失敗：{msg}")
        setLogin(If(success, "login_ready", "login_failed"))
    End Sub

    Private Sub tcom_OnAccounts(accounts As List(Of String)) Handles tcom.OnAccounts
        RaiseEvent OnAccount(accounts)
    End Sub

    Private Sub tcom_OnDisconnected(msg As String) Handles tcom.OnDisconnected
        strStatus = "disconnected"
        RaiseEvent OnLogin("disconnected")
        tcsLogout?.TrySetResult(True)
    End Sub

    Private Sub tcom_OnOrderReply(r As OrderReply) Handles tcom.OnOrderReply
        RaiseEvent OnReply(New Reply With {.Code = r.Code, .replyType = r.ReplyType, .orderId = r.OrderId, .bookId = r.BookId,
                           .WEBID = r.WebId, .instId = r.Symbol, .side = r.Side, .price = r.Price, .vol = r.Volume,
                           .orderType = r.OrderType, .errMsg = r.Message, .replyTime = r.Time})
    End Sub

    Private Sub tcom_OnPositions(branch As String, account As String, positions As Dictionary(Of String, Integer)) Handles tcom.OnPositions
        ' The account key is built as "branch_account", the same form strAcc uses.
        RaiseEvent OnBalance($"{branch}_{account}", positions)
    End Sub

    Private Sub tcom_OnEquity(branch As String, account As String, equity As Decimal) Handles tcom.OnEquity
        RaiseEvent OnEquity($"{branch}_{account}", equity)
    End Sub

    ''' <summary>
    ''' Unlike the other calls, the account comes from the argument rather than strAcc.
    ''' </summary>
    Public Function QueryBalance(strAccount As String) As Boolean Implements IOrder.QueryBalance
        Dim ary = Split(strAccount, "_")
        Return tcom.QueryPositions(ary(0), ary(1))
    End Function

    Public Function QueryEquity() As Boolean Implements IOrder.QueryEquity
        Dim ary = Split(strAcc, "_")
        Return tcom.QueryEquity(ary(0), ary(1))
    End Function

    Public Function PlaceOrder(orderId As String, od As Order) As String Implements IOrder.PlaceOrder
        Dim ary = Split(strAcc, "_")
        If Not tcom.PlaceOrder(ary(0), ary(1), orderId, od.instId, od.side, od.price, od.vol, od.orderType) Then
            ' 沒送出也回一筆失敗回報，等待這筆委託的人才會結束
            RaiseEvent OnReply(New Reply With {.Code = "-1", .replyType = "sent", .orderId = orderId, .instId = od.instId,
                               .side = od.side, .price = od.price, .vol = od.vol, .orderType = od.orderType,
                               .errMsg = "下單主機未連線", .replyTime = Format(Now, "HH:mm:ss")})
        End If
        ' The id is returned whether or not the order went out. A failed send is reported only
        ' through OnReply.
        Return orderId
    End Function

    Public Function CancelOrder(od As Order) As Boolean Implements IOrder.CancelOrder
        Dim ary = Split(strAcc, "_")
        Return tcom.CancelOrder(ary(0), ary(1), od.orderId)
    End Function

    Public Function ModifyOrder(od As Order, newPrice As Decimal, newVol As Integer) As Boolean Implements IOrder.ModifyOrder
        Dim ary = Split(strAcc, "_")
        Return tcom.ModifyOrder(ary(0), ary(1), od.orderId, newPrice, newVol)
    End Function

    Public Function GetOrderId() As String Implements IOrder.GetOrderId
        ' The id is HHmmss followed by a four-digit counter: at 09:30:15 with counter 12345 it is
        ' "0930152345". Interlocked keeps concurrent increments distinct, and ids in the same
        ' second repeat only after 10000 further ids.
        Return $"{Format(Now, "HHmmss")}{(Threading.Interlocked.Increment(intOrderId) Mod 10000).ToString("D4")}"
    End Function

    ''' <summary>商品清單，"代碼(名稱)"</summary>
    Public Function getProductList(strType As String, strSubType As String) As List(Of String)
        ' Distinct leaves one entry per "code(name)" text, even when several contracts share them.
        Return tcom.GetContracts().Where(Function(c) c.Kind = strType AndAlso c.SubType = strSubType).
            Select(Function(c) $"{c.Code}({c.Name})").Distinct().ToList()
    End Function

    ''' <summary>商品的契約代碼，近月在前</summary>
    Public Function getProductDetailList(strCode As String) As List(Of String)
        ' This is sorted by ascending EndDate, so element 0 is the nearest expiry. An unknown code
        ' gives an empty list.
        Return tcom.GetContracts().Where(Function(c) c.Code = strCode).OrderBy(Function(c) c.EndDate).
            Select(Function(c) c.Id).ToList()
    End Function

    ''' <summary>一口 TX 對 4 口 MX 互抵（n 帶 TX 方向），strMonth 為 yyyyMM</summary>
    Public Function SendReciprocateRequest(strMonth As String, n As Integer) As Boolean
        Dim ary = Split(strAcc, "_")
        ' The product is fixed to "TXF" and the code to '4', with only the month and count from
        ' the caller.
        Return tcom.Reciprocate(ary(0), ary(1), "TXF", strMonth, "4"c, n)
    End Function

    ''' <summary>TXF：一口 TX 對 code 口 MX 加 20-5*code 口 TM；MXF 與 "Y"：一口 MX 對 5 口 TM</summary>
    Public Function ApplyReciprocate(strProduct As String, strMonth As String, code As Char, n As Integer) As Boolean
        Dim ary = Split(strAcc, "_")
        Return tcom.Reciprocate(ary(0), ary(1), strProduct, strMonth, code, n)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        tcom.Dispose()
        GC.SuppressFinalize(Me)
    End Sub

End Class
