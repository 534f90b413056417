' 凱基報價主機與下單主機的替身伺服器（程式以 stubs/KgiApi 的 QuoteCom / TradeCom 連線）。
' 執行：mono KgiServer.exe PORT [輸入檔]，只聽 127.0.0.1:PORT；先執行輸入檔各行，再讀主控台各行（quit 結束）。
' 契約與帳號來自同目錄的 kgi_data.txt（格式寫在該檔開頭）；到期日在今天以前的契約不列出，依到期日近到遠列出。
' 報價與盤別只由下列輸入行改變，並推給訂閱該契約的連線：
'   quote 契約 [bid=價:量,價:量,...] [ask=價:量,...] [last=價] [vol=量] [open=價] [high=價] [low=價] [up=價] [down=價] [close=價]
'       bid / ask 以最多五檔取代該邊整個委買／委賣（空值清空）；last 為一筆成交（vol 預設 1），
'       會更新開高低與總量；up / down 為漲跌停；close 為收盤價（查收盤價時送出）。
'       例：quote TMFA7 bid=23000:5,22999:3 ask=23001:4 last=23001 vol=2
'   session 契約|* 狀態 [盤別]     狀態 0 未開盤 1 預掛 2 開盤 3 收盤；盤別 0 日盤 1 夜盤。例：session * 2 0
'   pos                             列出各帳號的部位與權益數
'   wait 毫秒                       暫停（輸入檔用）
'   # 註解
' 委託：限價單回 live，買價 >= 最佳賣價（賣價 <= 最佳買價）時以該最佳價全部成交（當下或之後的報價），
' 非限價單以漲（跌）停價視之；刪單、改價量各有回報。部位 = 成交淨口數；權益數 = 資料檔的權益數 +
' 各成交以最新成交價（無成交時用收盤價）計算的損益。互抵改帳見 reciprocate。
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Intelligence

Namespace KgiServer

    Public Module Program
        Sub Main(args() As String)
            Console.OutputEncoding = New UTF8Encoding(False)
            Dim srv As New Server(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "kgi_data.txt"))
            srv.Start(CInt(args(0)))
            Console.WriteLine($"KGI 替身伺服器 127.0.0.1:{srv.Port}")
            If args.Length > 1 Then
                For Each strLine In File.ReadAllLines(args(1))
                    show(srv.Feed(strLine))
                Next
            End If
            Dim strInput = Console.ReadLine()
            While strInput IsNot Nothing AndAlso strInput.Trim <> "quit"
                show(srv.Feed(strInput))
                strInput = Console.ReadLine()
            End While
            If strInput Is Nothing Then Thread.Sleep(Timeout.Infinite)
            srv.Stop()
        End Sub

        Private Sub show(strText As String)
            If strText <> "" Then Console.WriteLine(strText)
        End Sub
    End Module

    Public Class Server

        Private Class Client
            Public Link As WireLink
            Public Id As String = ""
            Public LoggedIn As Boolean
            Public ReadOnly Subs As New HashSet(Of String)
        End Class

        Private Class AccountRow
            Public Id As String
            Public Branch As String
            Public Account As String
            Public Type As String
            Public Equity As Decimal
        End Class

        Private Class ContractState
            Public Row As ContractRow
            Public Bids As New List(Of KeyValuePair(Of Decimal, Integer))
            Public Asks As New List(Of KeyValuePair(Of Decimal, Integer))
            Public Last, Open, High, Low, Close As Decimal
            Public TotalQty As Integer
            Public Status As String = "0"
            Public Session As String = "0"

            Function Mark() As Decimal
                Return If(Last > 0, Last, Close)
            End Function
        End Class

        Private Class ServerOrder
            Public Client As Client
            Public Branch, Account, OrderId, BookId, WebId, Symbol, Side, OrderType As String
            Public Price As Decimal
            Public Vol As Integer
            Public Status As String = "live"
        End Class

        Private Class Position
            Public Net As Integer
            Public Cost As Decimal
        End Class

        Private ReadOnly gate As New Object
        Private ReadOnly lstAccount As New List(Of AccountRow)
        Private ReadOnly dicContract As New Dictionary(Of String, ContractState)
        Private ReadOnly dicPos As New Dictionary(Of String, Position)           ' "分公司,帳號,契約"
        Private ReadOnly dicOrder As New Dictionary(Of String, ServerOrder)      ' "分公司,帳號,委託單號"
        Private ReadOnly lstClient As New List(Of Client)
        Private listener As TcpListener
        Private intBook As Integer

        Public ReadOnly Property Port As Integer

        Public Sub New(dataFile As String)
            For Each strLine In File.ReadAllLines(dataFile)
                Dim f = strLine.Split("|"c)
                Select Case f(0)
                    Case "account"
                        lstAccount.Add(New AccountRow With {.Id = f(1), .Branch = f(2), .Account = f(3), .Type = f(4), .Equity = Num(f(5))})
                    Case "contract"
                        dicContract(f(1)) = New ContractState With {.Close = Num(f(8)), .Row = New ContractRow With {
                            .Id = f(1), .Code = f(2), .Name = f(3), .Kind = f(4), .SubType = f(5), .EndDate = f(6),
                            .ContractValue = CInt(f(7)), .Up = Num(f(9)), .Down = Num(f(10))}}
                End Select
            Next
        End Sub

        ''' <summary>開始在 127.0.0.1:intPort 接受連線；intPort 為 0 時由系統選一個空埠，見 Port</summary>
        Public Sub Start(intPort As Integer)
            listener = New TcpListener(IPAddress.Loopback, intPort)
            listener.Start()
            _Port = CType(listener.LocalEndpoint, IPEndPoint).Port
            Dim th As New Thread(AddressOf acceptLoop) With {.IsBackground = True}
            th.Start()
        End Sub

        Public Sub [Stop]()
            listener.Stop()
            SyncLock gate
                For Each cl In lstClient.ToList
                    cl.Link.Close()
                Next
            End SyncLock
        End Sub

        ''' <summary>執行一行輸入（與主控台輸入相同），傳回要顯示的文字</summary>
        Public Function Feed(strLine As String) As String
            Dim f = strLine.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If f.Length = 0 OrElse f(0).StartsWith("#") Then Return ""
            Try
                If f(0) = "wait" Then
                    Thread.Sleep(CInt(f(1)))
                    Return ""
                End If
                SyncLock gate
                    Select Case f(0)
                        Case "quote"
                            feedQuote(dicContract(f(1)), f)
                        Case "session"
                            For Each c In dicContract.Values.Where(Function(x) f(1) = "*" OrElse x.Row.Id = f(1))
                                c.Status = f(2)
                                If f.Length > 3 Then c.Session = f(3)
                                sendToSubs(c, sessionLine(c))
                            Next
                        Case "pos"
                            Return String.Join(vbLf, lstAccount.Select(Function(a) $"{a.Branch} {a.Account} 權益數 {Txt(equity(a.Branch, a.Account))} 部位 " &
                                String.Join(" ", positionsOf(a.Branch, a.Account).Select(Function(p) $"{p.Key}={p.Value}"))))
                        Case Else
                            Return $"無法解析：{strLine}"
                    End Select
                End SyncLock
            Catch ex As Exception
                Return $"無法執行：{strLine}（{ex.Message}）"
            End Try
            Return ""
        End Function

        Private Sub feedQuote(c As ContractState, f() As String)
            Dim boolBook, boolTrade, boolHighLow, boolUp, boolDown As Boolean
            Dim intQty = 1
            For Each item In f.Skip(2)
                Dim kv = item.Split("="c)
                Select Case kv(0)
                    Case "bid"
                        c.Bids = levels(kv(1)).OrderByDescending(Function(p) p.Key).ToList
                        boolBook = True
                    Case "ask"
                        c.Asks = levels(kv(1)).OrderBy(Function(p) p.Key).ToList
                        boolBook = True
                    Case "last"
                        c.Last = Num(kv(1))
                        boolTrade = True
                    Case "vol"
                        intQty = CInt(kv(1))
                    Case "open"
                        c.Open = Num(kv(1))
                    Case "high"
                        c.High = Num(kv(1))
                        boolHighLow = True
                    Case "low"
                        c.Low = Num(kv(1))
                        boolHighLow = True
                    Case "up"
                        c.Row.Up = Num(kv(1))
                        boolUp = True
                    Case "down"
                        c.Row.Down = Num(kv(1))
                        boolDown = True
                    Case "close"
                        c.Close = Num(kv(1))
                    Case Else
                        Throw New FormatException(item)
                End Select
            Next
            If boolTrade Then
                c.TotalQty += intQty
                If c.Open = 0 Then c.Open = c.Last
                If c.Last > c.High Then c.High = c.Last
                If c.Low = 0 OrElse c.Last < c.Low Then c.Low = c.Last
                boolHighLow = True
            End If
            If boolBook Then sendToSubs(c, {"P20080", c.Row.Id, levelText(c.Bids), levelText(c.Asks)})
            If boolTrade Then sendToSubs(c, {"P20020", c.Row.Id, Now.ToString("HHmmss", CultureInfo.InvariantCulture) & "00", Txt(c.Last), intQty.ToString})
            If boolHighLow Then sendToSubs(c, {"P20021", c.Row.Id, Txt(c.High), Txt(c.Low)})
            If boolUp Then sendToSubs(c, {"P20101", c.Row.Id, "U", Txt(c.Row.Up)})
            If boolDown Then sendToSubs(c, {"P20101", c.Row.Id, "D", Txt(c.Row.Down)})
            matchOrders(c)
        End Sub

        Private Shared Function levels(s As String) As IEnumerable(Of KeyValuePair(Of Decimal, Integer))
            Return s.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(
                Function(pq) New KeyValuePair(Of Decimal, Integer)(Num(pq.Split(":"c)(0)), CInt(pq.Split(":"c)(1))))
        End Function

        Private Shared Function levelText(lst As List(Of KeyValuePair(Of Decimal, Integer))) As String
            Return String.Join(",", lst.Take(5).Select(Function(p) $"{Txt(p.Key)}:{p.Value}"))
        End Function

        Private Shared Function sessionLine(c As ContractState) As String()
            Return {"P05005", c.Row.Id, c.Status, c.Session, Txt(c.Row.Up), Txt(c.Row.Down)}
        End Function

        Private Sub sendToSubs(c As ContractState, fields() As String)
            For Each cl In lstClient.Where(Function(x) x.LoggedIn AndAlso x.Subs.Contains(c.Row.Id))
                cl.Link.Send(fields)
            Next
        End Sub

        ' 未到期契約，近月在前
        Private Function listed() As IEnumerable(Of ContractState)
            Dim strToday = Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            Return dicContract.Values.Where(Function(c) String.CompareOrdinal(c.Row.EndDate, strToday) >= 0).OrderBy(Function(c) c.Row.EndDate)
        End Function

        Private Sub acceptLoop()
            Try
                While True
                    Dim cl As New Client With {.Link = New WireLink(listener.AcceptTcpClient())}
                    SyncLock gate
                        lstClient.Add(cl)
                    End SyncLock
                    cl.Link.Send("HELLO")
                    cl.Link.StartReading(Sub(f) onCommand(cl, f), Sub() onClosed(cl))
                End While
            Catch
            End Try
        End Sub

        Private Sub onClosed(cl As Client)
            SyncLock gate
                lstClient.Remove(cl)
            End SyncLock
            If cl.Id <> "" Then log($"{cl.Id} 連線結束")
        End Sub

        Private Sub log(strMsg As String)
            Console.WriteLine($"{Now:HH:mm:ss} {strMsg}")
        End Sub

        Private Sub onCommand(cl As Client, f() As String)
            SyncLock gate
                Try
                    If f(0) = "LOGIN" Then
                        If f(1) = "" OrElse f(2) = "" Then
                            cl.Link.Send("LOGIN_ERR", "帳號或密碼不可空白")
                            Exit Sub
                        End If
                        cl.Id = f(1)
                        cl.LoggedIn = True
                        For Each c In listed()
                            cl.Link.Send(c.Row.ToFields)
                        Next
                        cl.Link.Send("LOGIN_OK", "登入成功")
                        cl.Link.Send({"ACCOUNTS"}.Concat(accountsOf(cl.Id).Select(Function(a) $"{a.Branch},{a.Account},{a.Type}")).ToArray)
                        log($"{cl.Id} 登入")
                        Exit Sub
                    End If
                    If Not cl.LoggedIn Then
                        cl.Link.Send("ERR", "尚未登入")
                        Exit Sub
                    End If
                    Select Case f(0)
                        Case "LOGOUT"
                            cl.LoggedIn = False
                            cl.Link.Send("BYE")
                            cl.Link.Close()
                        Case "PRODUCTS"
                            For Each c In listed()
                                cl.Link.Send(c.Row.ToFields)
                            Next
                        Case "SUB", "UNSUB"
                            For Each sym In f.Skip(1)
                                If Not dicContract.ContainsKey(sym) Then
                                    cl.Link.Send("ERR", $"無此商品：{sym}")
                                ElseIf f(0) = "SUB" Then
                                    cl.Subs.Add(sym)
                                Else
                                    cl.Subs.Remove(sym)
                                End If
                            Next
                        Case "LAST"
                            Dim c = dicContract(f(1))
                            cl.Link.Send("P20026", c.Row.Id, Txt(c.Row.Up), Txt(c.Row.Down), levelText(c.Bids), levelText(c.Asks),
                                         Txt(c.Open), Txt(c.High), Txt(c.Low), Txt(c.Last), c.TotalQty.ToString)
                        Case "SESSION"
                            cl.Link.Send(sessionLine(dicContract(f(1))))
                        Case "CLOSE"
                            cl.Link.Send("CLOSE_BEGIN")
                            For Each c In cl.Subs.Select(Function(s) dicContract(s)).Where(Function(x) x.Close > 0)
                                cl.Link.Send("P20070", c.Row.Id, Txt(c.Open), Txt(c.High), Txt(c.Low), Txt(c.Close))
                            Next
                            cl.Link.Send("CLOSE_END")
                        Case "ORDER"
                            placeOrder(cl, f)
                        Case "CANCEL", "MODIFY"
                            Dim od As ServerOrder = Nothing
                            If Not dicOrder.TryGetValue($"{f(1)},{f(2)},{f(3)}", od) OrElse od.Status <> "live" Then
                                sendReply(If(od, New ServerOrder With {.Client = cl, .OrderId = f(3)}), "1",
                                          If(f(0) = "CANCEL", "canceled", "modified"), "委託不存在或已結束")
                            ElseIf f(0) = "CANCEL" Then
                                od.Status = "canceled"
                                sendReply(od, "0", "canceled", "")
                                log($"刪單 {od.OrderId} {od.Symbol}")
                            Else
                                od.Price = Num(f(4))
                                od.Vol = CInt(f(5))
                                sendReply(od, "0", "modified", "")
                                log($"改單 {od.OrderId} {od.Symbol} {od.Side} {Txt(od.Price)} x{od.Vol}")
                                matchOrders(dicContract(od.Symbol))
                            End If
                        Case "POS"
                            cl.Link.Send({"POS", f(1), f(2)}.Concat(positionsOf(f(1), f(2)).SelectMany(Function(p) {p.Key, p.Value.ToString})).ToArray)
                        Case "EQUITY"
                            cl.Link.Send("EQUITY", f(1), f(2), Txt(equity(f(1), f(2))))
                        Case "RECIP"
                            Dim boolApplied = reciprocate(f(2), f(3), f(4), f(5), f(6), CInt(f(7)))
                            cl.Link.Send("RECIP_RESULT", f(1), If(boolApplied, "1", "0"))
                            log($"互抵 {f(4)} {f(5)} {f(6)} {f(7)}：{If(boolApplied, "已改帳", "未改帳")}")
                        Case Else
                            cl.Link.Send("ERR", $"不明指令：{f(0)}")
                    End Select
                Catch ex As Exception
                    cl.Link.Send("ERR", $"{f(0)} 失敗：{ex.Message}")
                End Try
            End SyncLock
        End Sub

        Private Function accountsOf(strId As String) As List(Of AccountRow)
            Dim lst = lstAccount.Where(Function(a) a.Id = strId).ToList
            Return If(lst.Any, lst, lstAccount.Where(Function(a) a.Id = "*").ToList)
        End Function

        ' ORDER 分公司 帳號 委託單號 契約 buy|sell 價格 口數 委託類別
        Private Sub placeOrder(cl As Client, f() As String)
            Dim od As New ServerOrder With {.Client = cl, .Branch = f(1), .Account = f(2), .OrderId = f(3), .Symbol = f(4), .Side = f(5),
                .Price = Num(f(6)), .Vol = CInt(f(7)), .OrderType = f(8)}
            Dim c As ContractState = Nothing
            If Not dicContract.TryGetValue(od.Symbol, c) Then
                sendReply(od, "1", "live", "無此商品")
            ElseIf dicOrder.ContainsKey($"{od.Branch},{od.Account},{od.OrderId}") Then
                sendReply(od, "1", "live", "委託單號重複")
            Else
                If od.OrderType <> "limit" Then od.Price = If(od.Side = "buy", c.Row.Up, c.Row.Down)
                intBook += 1
                od.BookId = $"K{intBook:00000}"
                od.WebId = intBook.ToString
                dicOrder($"{od.Branch},{od.Account},{od.OrderId}") = od
                sendReply(od, "0", "live", "")
                log($"委託 {od.OrderId} {od.Symbol} {od.Side} {Txt(od.Price)} x{od.Vol}")
                matchOrders(c)
            End If
        End Sub

        Private Sub sendReply(od As ServerOrder, strCode As String, strType As String, strMsg As String)
            sendReply(od, strCode, strType, od.Price, od.Vol, strMsg)
        End Sub

        Private Sub sendReply(od As ServerOrder, strCode As String, strType As String, decPrice As Decimal, intVol As Integer, strMsg As String)
            od.Client.Link.Send("REPLY", strCode, strType, od.OrderId, od.BookId, od.WebId, od.Symbol, od.Side, Txt(decPrice), intVol.ToString,
                                od.OrderType, Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture), strMsg)
        End Sub

        ' 作用中的委託碰到或穿過對手最佳價時，以該價全部成交
        Private Sub matchOrders(c As ContractState)
            For Each od In dicOrder.Values.Where(Function(o) o.Status = "live" AndAlso o.Symbol = c.Row.Id).ToList
                If od.Side = "buy" AndAlso c.Asks.Count > 0 AndAlso od.Price >= c.Asks(0).Key Then
                    fill(od, c.Asks(0).Key)
                ElseIf od.Side = "sell" AndAlso c.Bids.Count > 0 AndAlso od.Price <= c.Bids(0).Key Then
                    fill(od, c.Bids(0).Key)
                End If
            Next
        End Sub

        Private Sub fill(od As ServerOrder, decPrice As Decimal)
            od.Status = "filled"
            Dim intSigned = If(od.Side = "buy", od.Vol, -od.Vol)
            Dim pos = getPos(od.Branch, od.Account, od.Symbol)
            pos.Net += intSigned
            pos.Cost += intSigned * decPrice
            sendReply(od, "0", "filled", decPrice, od.Vol, "")
            log($"成交 {od.OrderId} {od.Symbol} {od.Side} {Txt(decPrice)} x{od.Vol}")
        End Sub

        Private Function getPos(strBranch As String, strAccount As String, strSymbol As String) As Position
            Dim key = $"{strBranch},{strAccount},{strSymbol}"
            If Not dicPos.ContainsKey(key) Then dicPos(key) = New Position
            Return dicPos(key)
        End Function

        ''' <summary>帳號各契約的淨口數（不含 0）</summary>
        Public Function positionsOf(strBranch As String, strAccount As String) As Dictionary(Of String, Integer)
            SyncLock gate
                Return dicContract.Keys.Where(Function(s) dicPos.ContainsKey($"{strBranch},{strAccount},{s}") AndAlso getPos(strBranch, strAccount, s).Net <> 0).
                    ToDictionary(Function(s) s, Function(s) getPos(strBranch, strAccount, s).Net)
            End SyncLock
        End Function

        Private Function equity(strBranch As String, strAccount As String) As Decimal
            Dim decEquity = lstAccount.Where(Function(a) a.Branch = strBranch AndAlso a.Account = strAccount).Select(Function(a) a.Equity).FirstOrDefault
            For Each c In dicContract.Values
                Dim pos As Position = Nothing
                If dicPos.TryGetValue($"{strBranch},{strAccount},{c.Row.Id}", pos) Then
                    decEquity += (pos.Net * c.Mark - pos.Cost) * c.Row.ContractValue
                End If
            Next
            Return decEquity
        End Function

        ''' <summary>
        ''' 大小台互抵：TXF 與 code "0"~"4"：一口 TX 對 code 口 MX 加 20-5*code 口 TM；MXF 與 code "Y"：一口 MX 對 5 口 TM。
        ''' n 帶 TX（MXF 時為 MX）的方向。各腳都朝 0 減少且不越過 0 時才改帳，以最新價轉帳，損益不變。
        ''' </summary>
        Private Function reciprocate(strBranch As String, strAccount As String, strProduct As String, strMonth As String, strCode As String, n As Integer) As Boolean
            If n = 0 Then Return False
            Dim strSuffix = Chr(64 + CInt(strMonth.Substring(4, 2))) & strMonth.Substring(3, 1)
            Dim legs As New Dictionary(Of String, Integer)
            If strProduct = "TXF" AndAlso "01234".Contains(strCode) Then
                legs("TXF" & strSuffix) = -n
                legs("MXF" & strSuffix) = CInt(strCode) * n
                legs("TMF" & strSuffix) = (20 - 5 * CInt(strCode)) * n
            ElseIf strProduct = "MXF" AndAlso strCode = "Y" Then
                legs("MXF" & strSuffix) = -n
                legs("TMF" & strSuffix) = 5 * n
            Else
                Return False
            End If
            For Each leg In legs.Where(Function(l) l.Value <> 0)
                If Not dicContract.ContainsKey(leg.Key) Then Return False
                Dim intNet = getPos(strBranch, strAccount, leg.Key).Net
                If Math.Sign(intNet) <> -Math.Sign(leg.Value) OrElse Math.Abs(intNet) < Math.Abs(leg.Value) Then Return False
            Next
            For Each leg In legs
                Dim pos = getPos(strBranch, strAccount, leg.Key)
                pos.Net += leg.Value
                pos.Cost += leg.Value * dicContract(leg.Key).Mark
            Next
            Return True
        End Function

    End Class

End Namespace
