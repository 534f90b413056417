Imports System.IO

''' <summary>
''' 交易接口規範
''' </summary>
Public Interface IOrder
    Inherits IDisposable

    Delegate Sub OnErrorEventHandler(strMsg As String)

    Property strAcc As String

    ''' <summary>
    ''' 清算完成事件
    ''' </summary>
    ''' <param name="accountId">帳號ID</param>
    ''' <param name="balance">餘額</param>
    ''' <remarks>包含各幣別的餘額資訊</remarks>
    Event OnBalance(accountId As String, balance As Dictionary(Of String, Integer))

    ''' <summary>
    ''' 查詢淨值完成事件
    ''' </summary>
    ''' <param name="accountId">帳號ID</param>
    ''' <param name="equity">淨值</param>
    Event OnEquity(accountId As String, equity As Decimal)

    ''' <summary>
    ''' 委託回報事件 (訂單委託成功或成交後透過此事件通知)
    ''' </summary>
    ''' <param name="od">訂單類別</param>
    Event OnReply(od As Reply)

    Event OnAccount(lstAcc As List(Of String))

    ''' <summary>
    ''' 查詢餘額方法
    ''' </summary>
    ''' <param name="strAccount">帳號</param>
    ''' <returns>成功呼叫</returns>
    Function QueryBalance(strAccount As String) As Boolean

    ''' <summary>
    ''' 查詢淨值方法
    ''' </summary>
    ''' <returns>成功呼叫</returns>
    Function QueryEquity() As Boolean

    ''' <summary>
    ''' 委託下單
    ''' </summary>
    ''' <param name="orderId">委託單號</param>
    ''' <param name="od">訂單類別</param>
    ''' <returns>成功呼叫</returns>
    Function PlaceOrder(orderId As String, od As Order) As String

    ''' <summary>
    ''' 取消委託
    ''' </summary>
    ''' <param name="od">訂單類別</param>
    ''' <returns>成功呼叫</returns>
    Function CancelOrder(od As Order) As Boolean

    ''' <summary>
    ''' 更改訂單
    ''' </summary>
    ''' <param name="od">訂單類別</param>
    ''' <param name="newPrice">新價格</param>
    ''' <param name="newVol">新數量</param>
    ''' <returns>成功呼叫</returns>
    Function ModifyOrder(od As Order, newPrice As Decimal, newVol As Integer) As Boolean

    ''' <summary>
    ''' 要求新的委託單號
    ''' </summary>
    ''' <returns>新委託單號</returns>
    Function GetOrderId() As String
End Interface

''' <summary>
''' 行情接口規範
''' </summary>
Public Interface IQuote
    Inherits IDisposable

    Delegate Sub OnErrorEventHandler(strMsg As String)

    Event OnQuote(q As Quote)

    ''' <summary>
    ''' 請求數據方法
    ''' </summary>
    ''' <param name="lstInstId">標的代碼列表</param>
    ''' <returns>是否成功呼叫</returns>
    Function QueryQuotes(lstInstId As List(Of String)) As Boolean

    ''' <summary>
    ''' 取得幣別初始資料列表
    ''' </summary>
    ''' <param name="instId">標的代碼</param>
    Function getInfo(instId As String) As Dictionary(Of String, String)

End Interface

''' <summary>
''' Two-way lookup between future symbols and spot codes, filled once from a CSV in the constructor
''' and read-only afterwards.
''' </summary>
Public Class StockFutureMapper
    Private ReadOnly futureToSpot As Dictionary(Of String, String)
    Private ReadOnly spotToFuture As Dictionary(Of String, String)

    Public Sub New(csvFilePath As String)
        futureToSpot = New Dictionary(Of String, String)()
        spotToFuture = New Dictionary(Of String, String)()

        ' A missing file throws before any parsing starts, so a constructed mapper always has its
        ' file read.
        If Not File.Exists(csvFilePath) Then
            Throw New FileNotFoundException("找不到CSV檔案", csvFilePath)
        End If

        Using reader As New StreamReader(csvFilePath)
            ' Starts False so the first line of the file, taken as the header, is skipped.
            Dim headerSkipped As Boolean = False

            While Not reader.EndOfStream
                Dim line As String = reader.ReadLine()
                If Not headerSkipped Then
                    headerSkipped = True
                    Continue While
                End If
                ' A plain comma split with no quote handling. Any row that does not give exactly
                ' two fields, including blank lines, is dropped without error.
                Dim values() As String = line.Split(","c)
                If values.Length = 2 Then
                    Dim futureSymbol As String = values(0).Trim()
                    Dim spotCode As String = values(1).Trim()

                    ' Keys are compared case-sensitively and a repeated key overwrites the earlier
                    ' one. If two futures share a spot code, the reverse lookup keeps only the
                    ' last row.
                    futureToSpot(futureSymbol) = spotCode
                    spotToFuture(spotCode) = futureSymbol
                End If
            End While
        End Using
    End Sub

    Public Function TryGetSpotCode(ByVal futureSymbol As String, ByRef spotCode As String) As Boolean
        Return futureToSpot.TryGetValue(futureSymbol, spotCode)
    End Function

    Public Function TryGetFutureSymbol(ByVal spotCode As String, ByRef futureSymbol As String) As Boolean
        Return spotToFuture.TryGetValue(spotCode, futureSymbol)
    End Function
End Class
