' 凱基下單 API（TradeCom）的替身：連到 stubs/KgiServer 的替身伺服器，只有 src/KGI.vb 用到的成員。
' 接收執行緒只處理同步等待的回答（互抵），其餘事件依序在另一條事件執行緒上發出，
' 所以事件處理器同步等待 UI 執行緒時，UI 執行緒上的 Reciprocate 仍收得到回答。
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Threading
Imports Intelligence

Namespace TradeCom

    Public Class Contract
        Public Id As String
        Public Code As String
        Public Name As String
        Public Kind As String          ' fut / opt
        Public SubType As String       ' index / stock / etf
        Public EndDate As String       ' yyyyMMdd
    End Class

    Public Class OrderReply
        Public Code As String          ' "0" 成功
        Public ReplyType As String     ' live / modified / canceled / filled
        Public OrderId As String
        Public BookId As String
        Public WebId As String
        Public Symbol As String
        Public Side As String          ' buy / sell
        Public Price As Decimal        ' 成交回報為成交價
        Public Volume As Integer       ' 成交回報為成交量
        Public OrderType As String
        Public Time As String          ' HH:mm:ss
        Public Message As String
    End Class

    Public Class OrderCom
        Implements IDisposable

        Public Event OnLogin(success As Boolean, msg As String)
        Public Event OnAccounts(accounts As List(Of String))        ' "分公司,帳號,F"
        Public Event OnOrderReply(rpl As OrderReply)
        Public Event OnPositions(branch As String, account As String, positions As Dictionary(Of String, Integer))
        Public Event OnEquity(branch As String, account As String, equity As Decimal)
        Public Event OnDisconnected(msg As String)

        Public ReadOnly Property IsLoggedIn As Boolean

        Private ReadOnly strHost As String
        Private ReadOnly intPort As Integer
        Private link As WireLink
        Private boolDisposed As Boolean
        Private intReq As Integer
        Private ReadOnly lstContract As New List(Of Contract)
        Private ReadOnly dicWait As New ConcurrentDictionary(Of String, TaskCompletionSource(Of Boolean))

        Public Sub New(host As String, port As Integer)
            strHost = host
            intPort = port
        End Sub

        Public Sub Connect()
            If link IsNot Nothing Then link.Close()
            Dim myLink = New WireLink(New TcpClient(strHost, intPort))
            Dim queue As New BlockingCollection(Of String())
            link = myLink
            Dim th As New Thread(
                Sub()
                    For Each f In queue.GetConsumingEnumerable()
                        If myLink Is link AndAlso Not boolDisposed Then onLine(f)
                    Next
                End Sub) With {.IsBackground = True}
            th.Start()
            myLink.StartReading(
                Sub(f)
                    Dim tcs As TaskCompletionSource(Of Boolean) = Nothing
                    If f(0) = "RECIP_RESULT" Then
                        If dicWait.TryGetValue(f(1), tcs) Then tcs.TrySetResult(f(2) = "1")
                    Else
                        queue.Add(f)
                    End If
                End Sub,
                Sub()
                    queue.Add({"CLOSED"})
                    queue.CompleteAdding()
                End Sub)
        End Sub

        Public Sub Login(id As String, pw As String)
            SyncLock lstContract
                lstContract.Clear()
            End SyncLock
            link.Send("LOGIN", id, pw)
        End Sub

        Public Sub Logout()
            link.Send("LOGOUT")
        End Sub

        ''' <summary>未到期的契約，依伺服器列出的順序（近月在前）</summary>
        Public Function GetContracts() As List(Of Contract)
            SyncLock lstContract
                Return lstContract.ToList
            End SyncLock
        End Function

        Public Function PlaceOrder(branch As String, account As String, orderId As String, symbol As String, side As String,
                                   price As Decimal, vol As Integer, orderType As String) As Boolean
            Return sendReady("ORDER", branch, account, orderId, symbol, side, Txt(price), vol.ToString(CultureInfo.InvariantCulture), orderType)
        End Function

        Public Function CancelOrder(branch As String, account As String, orderId As String) As Boolean
            Return sendReady("CANCEL", branch, account, orderId)
        End Function

        Public Function ModifyOrder(branch As String, account As String, orderId As String, price As Decimal, vol As Integer) As Boolean
            Return sendReady("MODIFY", branch, account, orderId, Txt(price), vol.ToString(CultureInfo.InvariantCulture))
        End Function

        Public Function QueryPositions(branch As String, account As String) As Boolean
            Return sendReady("POS", branch, account)
        End Function

        Public Function QueryEquity(branch As String, account As String) As Boolean
            Return sendReady("EQUITY", branch, account)
        End Function

        ''' <summary>
        ''' 大小台互抵：product TXF 時 code "0"~"4" 表示一口 TX 對 code 口 MX 加 20-5*code 口 TM；
        ''' product MXF、code "Y" 表示一口 MX 對 5 口 TM。n 帶 TX（或 MX）的方向。等伺服器回答至多 3 秒，回傳是否已改帳。
        ''' </summary>
        Public Function Reciprocate(branch As String, account As String, product As String, month As String, code As Char, n As Integer) As Boolean
            Dim strReq = Interlocked.Increment(intReq).ToString(CultureInfo.InvariantCulture)
            Dim tcs As New TaskCompletionSource(Of Boolean)
            dicWait(strReq) = tcs
            Dim boolApplied = sendReady("RECIP", strReq, branch, account, product, month, code, n.ToString(CultureInfo.InvariantCulture)) AndAlso
                tcs.Task.Wait(3000) AndAlso tcs.Task.Result
            dicWait.TryRemove(strReq, tcs)
            Return boolApplied
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            boolDisposed = True
            If link IsNot Nothing Then link.Close()
        End Sub

        Private Function sendReady(ParamArray fields() As String) As Boolean
            Return IsLoggedIn AndAlso link.Send(fields)
        End Function

        Private Sub onLine(f() As String)
            Select Case f(0)
                Case "PROD"
                    Dim row = ContractRow.FromFields(f)
                    If row.Id.Contains("/"c) Then Exit Select   ' 下單端的契約清單只列單式契約，價差只供報價
                    SyncLock lstContract
                        lstContract.Add(New Contract With {.Id = row.Id, .Code = row.Code, .Name = row.Name, .Kind = row.Kind,
                                        .SubType = row.SubType, .EndDate = row.EndDate})
                    End SyncLock
                Case "LOGIN_OK"
                    _IsLoggedIn = True
                    RaiseEvent OnLogin(True, f(1))
                Case "LOGIN_ERR"
                    RaiseEvent OnLogin(False, f(1))
                Case "ACCOUNTS"
                    RaiseEvent OnAccounts(f.Skip(1).ToList)
                Case "REPLY"
                    RaiseEvent OnOrderReply(New OrderReply With {.Code = f(1), .ReplyType = f(2), .OrderId = f(3), .BookId = f(4), .WebId = f(5),
                        .Symbol = f(6), .Side = f(7), .Price = Num(f(8)), .Volume = CInt(f(9)), .OrderType = f(10), .Time = f(11), .Message = f(12)})
                Case "POS"
                    Dim dic As New Dictionary(Of String, Integer)
                    For i = 3 To f.Length - 2 Step 2
                        dic(f(i)) = CInt(f(i + 1))
                    Next
                    RaiseEvent OnPositions(f(1), f(2), dic)
                Case "EQUITY"
                    RaiseEvent OnEquity(f(1), f(2), Num(f(3)))
                Case "CLOSED"
                    _IsLoggedIn = False
                    RaiseEvent OnDisconnected("與下單主機的連線已中斷")
            End Select
        End Sub

    End Class

End Namespace
