' 凱基 API 替身與替身伺服器共用的連線碼（KgiApi 編入，KgiServer 連結同一檔）。
' 協定：UTF-8 文字行，一行一則訊息，欄位以 Tab 分隔，第一欄為指令；數字一律以不變文化格式書寫。
' 用戶端 → 伺服器：LOGIN id pw | LOGOUT | PRODUCTS 盤別 | SUB 契約… | UNSUB 契約… | LAST 契約 | SESSION 契約 | CLOSE
'   ORDER 分公司 帳號 單號 契約 buy|sell 價 量 類別 | CANCEL 分公司 帳號 單號 | MODIFY 分公司 帳號 單號 價 量
'   POS 分公司 帳號 | EQUITY 分公司 帳號 | RECIP 序號 分公司 帳號 商品 yyyyMM 代碼 口數
' 伺服器 → 用戶端：HELLO（連上）| PROD 契約欄位…（登入及 PRODUCTS）| LOGIN_OK 訊息 | LOGIN_ERR 訊息 | ACCOUNTS 分公司,帳號,F …
'   P20026 契約 漲停 跌停 委買 委賣 開 高 低 成交價 總量（委買／委賣為 "價:量,價:量"）| P20080 契約 委買 委賣
'   P20020 契約 HHmmss00 價 量 | P20021 契約 高 低 | P20101 契約 U|D 價 | P05005 契約 狀態 盤別 漲停 跌停
'   CLOSE_BEGIN | P20070 契約 開 高 低 收 | CLOSE_END | ERR 訊息 | BYE
'   REPLY 代碼 類別 單號 書號 網單號 契約 買賣 價 量 委託類別 HH:mm:ss 訊息 | POS 分公司 帳號 契約 口數 … | EQUITY 分公司 帳號 權益數
'   RECIP_RESULT 序號 1|0
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Intelligence

    Friend Class WireLink
        Private ReadOnly tcp As TcpClient
        Private ReadOnly sw As StreamWriter
        Private ReadOnly sr As StreamReader
        Private ReadOnly lockSend As New Object

        Sub New(client As TcpClient)
            tcp = client
            tcp.NoDelay = True
            Dim ns = tcp.GetStream()
            sw = New StreamWriter(ns, New UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbLf}
            sr = New StreamReader(ns, New UTF8Encoding(False))
        End Sub

        Function Send(ParamArray fields() As String) As Boolean
            Try
                SyncLock lockSend
                    sw.WriteLine(String.Join(vbTab, fields))
                End SyncLock
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>在新執行緒逐行讀取，每行交給 onLine，連線結束時呼叫 onClosed</summary>
        Sub StartReading(onLine As Action(Of String()), onClosed As Action)
            Dim th As New Thread(
                Sub()
                    Try
                        Dim line = sr.ReadLine()
                        While line IsNot Nothing
                            onLine(line.Split(ControlChars.Tab))
                            line = sr.ReadLine()
                        End While
                    Catch
                    End Try
                    onClosed()
                End Sub) With {.IsBackground = True}
            th.Start()
        End Sub

        Sub Close()
            tcp.Close()
        End Sub
    End Class

    Friend Module WireText
        Function Num(s As String) As Decimal
            Return Decimal.Parse(s, CultureInfo.InvariantCulture)
        End Function

        Function Txt(d As Decimal) As String
            Return d.ToString(CultureInfo.InvariantCulture)
        End Function
    End Module

    ''' <summary>商品檔一列（PROD 行）：代碼、商品、名稱、fut/opt、index/stock/etf、到期日、契約乘數、漲停、跌停</summary>
    Friend Class ContractRow
        Public Id As String
        Public Code As String
        Public Name As String
        Public Kind As String
        Public SubType As String
        Public EndDate As String
        Public ContractValue As Integer
        Public Up As Decimal
        Public Down As Decimal

        Function ToFields() As String()
            Return {"PROD", Id, Code, Name, Kind, SubType, EndDate, ContractValue.ToString(CultureInfo.InvariantCulture), Txt(Up), Txt(Down)}
        End Function

        Shared Function FromFields(f() As String) As ContractRow
            Return New ContractRow With {.Id = f(1), .Code = f(2), .Name = f(3), .Kind = f(4), .SubType = f(5), .EndDate = f(6),
                .ContractValue = Integer.Parse(f(7), CultureInfo.InvariantCulture), .Up = Num(f(8)), .Down = Num(f(9))}
        End Function
    End Class

End Namespace
