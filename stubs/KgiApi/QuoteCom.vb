' 凱基報價 API（Intelligence.QuoteCom）的替身：連到 stubs/KgiServer 的替身伺服器，只有 kgiQuote.vb 呼叫到的成員。
' 事件都在接收執行緒上發出。
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Text
Imports Package

Namespace Intelligence

    Public Enum COM_STATUS
        CS_WAIT_LOGIN
        CS_READY
        CS_LOGIN_ERROR
        CS_ACCOUNT_ERROR
        CS_LOGOUT
        CS_CONNECT_ERROR
        CS_TEST_MODE
        CS_RECOVERY_DATA
    End Enum

    Public Enum RECOVER_STATUS
        RS_BEGIN
        RS_DONE
    End Enum

    ''' <summary>ComStatus 的值</summary>
    Public Enum COM_STATE
        DISCONNECTED
        WAIT_LOGIN
        LOGIN_READY
    End Enum

    Public Class QuoteCom
        Implements IDisposable

        Public Event OnRcvMessage(sender As Object, pkg As PackageBase)
        Public Event OnGetStatus(sender As Object, status As COM_STATUS, msg As Byte())
        Public Event OnRecoverStatus(sender As Object, Topic As String, status As RECOVER_STATUS, RecoverCount As UInteger)

        Public ReadOnly Property ComStatus As COM_STATE = COM_STATE.DISCONNECTED

        Private link As WireLink
        Private boolDisposed As Boolean
        Private intRecover As UInteger
        Private ReadOnly dicDetail As New ConcurrentDictionary(Of String, P001802)
        Private ReadOnly dicBase As New ConcurrentDictionary(Of String, P001805)
        Private ReadOnly dicStock As New ConcurrentDictionary(Of String, PI30001)
        Private ReadOnly dicMarket As New ConcurrentDictionary(Of String, String)

        Public Sub New(host As String, port As Integer, sid As String, token As String)
        End Sub

        Public Sub Connect(host As String, port As Integer)
            If link IsNot Nothing Then link.Close()
            link = New WireLink(New TcpClient(host, port))
            Dim myLink = link
            myLink.StartReading(AddressOf onLine, Sub() onClosed(myLink))
        End Sub

        Public Sub Login2(id As String, pw As String)
            link.Send("LOGIN", id, pw)
        End Sub

        Public Sub Logout()
            link.Send("LOGOUT")
        End Sub

        Public Sub LoadTaifexProductXML()
            link.Send("PRODUCTS", "0")
        End Sub

        Public Sub LoadTaifexProductXMLT1()
            link.Send("PRODUCTS", "1")
        End Sub

        Public Function RetriveLastPrice(symbol As String, flag As Boolean) As Short
            Return sendReady("LAST", symbol)
        End Function

        Public Function RetriveClosePrice() As Short
            Return sendReady("CLOSE")
        End Function

        Public Function SubQuote(symbol As String, flag As Boolean) As Short
            Return sendReady("SUB", symbol)
        End Function

        Public Function SubQuotes(symbols As String, flag As Boolean) As Short
            Return sendReady({"SUB"}.Concat(symbols.Split("|"c)).ToArray)
        End Function

        Public Function UnsubQuote(symbol As String, flag As Boolean) As Short
            Return sendReady("UNSUB", symbol)
        End Function

        Public Function UnsubQuotes(symbols As String) As Short
            Return sendReady({"UNSUB"}.Concat(symbols.Split("|"c)).ToArray)
        End Function

        Public Function GetSubQuoteMsg(rc As Short) As String
            Return If(rc = 0, "訂閱成功", "訂閱失敗：尚未登入")
        End Function

        Public Function AskTaifexSession(symbol As String) As Short
            Return sendReady("SESSION", symbol)
        End Function

        Public Function GetTaifexProductDetail(symbol As String) As P001802
            Dim pk As P001802 = Nothing
            dicDetail.TryGetValue(symbol, pk)
            Return pk
        End Function

        Public Function GetTaifexProductBase(code As String) As P001805
            Dim pk As P001805 = Nothing
            dicBase.TryGetValue(code, pk)
            Return pk
        End Function

        Public Function GetProductSTOCK(symbol As String) As PI30001
            Dim pk As PI30001 = Nothing
            dicStock.TryGetValue(symbol, pk)
            Return pk
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            boolDisposed = True
            If link IsNot Nothing Then link.Close()
        End Sub

        ' 已登入才送出，回傳 0；否則 -1
        Private Function sendReady(ParamArray fields() As String) As Short
            If ComStatus <> COM_STATE.LOGIN_READY OrElse Not link.Send(fields) Then Return -1
            Return 0
        End Function

        Private Sub raiseStatus(status As COM_STATUS, msg As String)
            RaiseEvent OnGetStatus(Me, status, Encoding.UTF8.GetBytes(msg))
        End Sub

        Private Sub onClosed(myLink As WireLink)
            If boolDisposed OrElse myLink IsNot link Then Exit Sub
            _ComStatus = COM_STATE.DISCONNECTED
            raiseStatus(COM_STATUS.CS_CONNECT_ERROR, "與報價主機的連線已中斷")
        End Sub

        Private Sub onLine(f() As String)
            If boolDisposed Then Exit Sub
            Select Case f(0)
                Case "HELLO"
                    _ComStatus = COM_STATE.WAIT_LOGIN
                    raiseStatus(COM_STATUS.CS_WAIT_LOGIN, "")
                Case "PROD"
                    Dim row = ContractRow.FromFields(f)
                    dicDetail(row.Id) = New P001802 With {.EndDate = row.EndDate, .RisePrice = row.Up, .FallPrice = row.Down,
                        .ComType = If(row.Kind = "fut", "0"c, "1"c)}
                    dicBase(row.Code) = New P001805 With {.ContractValue = row.ContractValue}
                    dicStock(row.Id) = New PI30001 With {.Bull_Price = row.Up, .Bear_Price = row.Down}
                    dicMarket(row.Id) = row.Kind
                Case "LOGIN_OK"
                    _ComStatus = COM_STATE.LOGIN_READY
                    raiseStatus(COM_STATUS.CS_READY, f(1))
                Case "LOGIN_ERR"
                    raiseStatus(COM_STATUS.CS_LOGIN_ERROR, f(1))
                Case "BYE"
                    _ComStatus = COM_STATE.WAIT_LOGIN
                    raiseStatus(COM_STATUS.CS_LOGOUT, "")
                Case "CLOSE_BEGIN"
                    intRecover = 0
                    RaiseEvent OnRecoverStatus(Me, "CLOSE", RECOVER_STATUS.RS_BEGIN, 0)
                    raiseStatus(COM_STATUS.CS_RECOVERY_DATA, "")
                Case "CLOSE_END"
                    RaiseEvent OnRecoverStatus(Me, "CLOSE", RECOVER_STATUS.RS_DONE, intRecover)
                    raiseStatus(COM_STATUS.CS_RECOVERY_DATA, "")
                Case "P20070"
                    intRecover += 1UI
                    RaiseEvent OnRcvMessage(Me, New PI20070 With {.DT = 20070, .MESSAGE_KIND = "F"c, .DECIMAL_LOCATOR = 2, .PROD_ID = f(1),
                        .OPEN_PRICE = scaled(f(2)), .DAY_HIGH_PRICE = scaled(f(3)), .DAY_LOW_PRICE = scaled(f(4)), .CLOSE_PRICE = scaled(f(5))})
                Case "P20026"
                    Dim pk As New PI20026 With {.DT = 20026, .Symbol = f(1), .RiseStopPrice = Num(f(2)), .FallStopPrice = Num(f(3)),
                        .FirstMatchPrice = Num(f(6)), .DayHighPrice = Num(f(7)), .DayLowPrice = Num(f(8)), .MatchPrice = Num(f(9)),
                        .MatchTotalQty = CInt(f(10))}
                    fillDepth(pk.BUY_DEPTH, f(4))
                    fillDepth(pk.SELL_DEPTH, f(5))
                    RaiseEvent OnRcvMessage(Me, pk)
                Case "P20080"
                    Dim pk As New PI20080 With {.DT = 20080, .Symbol = f(1)}
                    fillDepth(pk.BUY_DEPTH, f(2))
                    fillDepth(pk.SELL_DEPTH, f(3))
                    RaiseEvent OnRcvMessage(Me, pk)
                Case "P20020"
                    Dim strMarket As String = ""
                    dicMarket.TryGetValue(f(1), strMarket)
                    RaiseEvent OnRcvMessage(Me, New PI20020 With {.DT = 20020, .Symbol = f(1), .MatchTime = CInt(f(2)), .Price = Num(f(3)),
                        .MatchQuantity = CInt(f(4)), .Market = strMarket})
                Case "P20021"
                    RaiseEvent OnRcvMessage(Me, New PI20021 With {.DT = 20021, .Symbol = f(1), .DayHighPrice = Num(f(2)), .DayLowPrice = Num(f(3))})
                Case "P20101"
                    RaiseEvent OnRcvMessage(Me, New PI20101 With {.DT = 20101, .Symbol = f(1), .Side = f(2), .Price = Num(f(3))})
                Case "P05005"
                    RaiseEvent OnRcvMessage(Me, New PI05005 With {.DT = 5005, .Symbol = f(1), .Status = f(2), .Session = f(3),
                        .RiseLimitPrice = Num(f(4)), .FallLimitPrice = Num(f(5))})
                Case "ERR"
                    RaiseEvent OnRcvMessage(Me, New P001702 With {.DT = 1702, .ToLog = f(1)})
            End Select
        End Sub

        Private Shared Function scaled(s As String) As Long
            Return CLng(Num(s) * 100)
        End Function

        ' "價:量,價:量" 依序填入五檔，不足補 0
        Private Shared Sub fillDepth(depth() As DEPTH, s As String)
            Dim levels = s.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            For i = 0 To 4
                depth(i) = New DEPTH
                If i < levels.Length Then
                    Dim pq = levels(i).Split(":"c)
                    depth(i).PRICE = Num(pq(0))
                    depth(i).QUANTITY = CInt(pq(1))
                End If
            Next
        End Sub

    End Class

End Namespace
