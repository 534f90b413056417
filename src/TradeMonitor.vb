''' <summary>
''' 監看一個策略商品1分鐘內的外盤 / 內盤成交量，累計達 minGap 即暫停該策略提前買賣。
''' </summary>
Public Class TradeMonitor
    Private ReadOnly drS As Strategy
    ''' <summary>
    ''' Each queue holds (time, volume) pairs for one side, oldest first.
    ''' </summary>
    Private ReadOnly qBuy As New Queue(Of KeyValuePair(Of Date, Decimal))
    Private ReadOnly qSell As New Queue(Of KeyValuePair(Of Date, Decimal))

    Sub New(stra As Strategy)
        drS = stra
    End Sub

    ''' <summary>
    ''' 外盤成交：達標則暫停提前賣並回傳策略，否則回傳 Nothing
    ''' </summary>
    Function CaptureBuyData(tick As Decimal) As Strategy
        If Capture(qBuy, tick) Then
            drS.pauseAdvanceSell = Now
            Return drS
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' 內盤成交：達標則暫停提前買並回傳策略，否則回傳 Nothing
    ''' </summary>
    Function CaptureSellData(tick As Decimal) As Strategy
        If Capture(qSell, tick) Then
            drS.pauseAdvanceBuy = Now
            Return drS
        End If
        Return Nothing
    End Function

    Private Function Capture(q As Queue(Of KeyValuePair(Of Date, Decimal)), tick As Decimal) As Boolean
        ' Locking the queue itself means buy and sell captures do not block each other.
        SyncLock q
            q.Enqueue(New KeyValuePair(Of Date, Decimal)(Now, tick))
            ' 只留1分鐘內的成交
            While Now.Subtract(q.Peek.Key).TotalSeconds > 60
                q.Dequeue()
            End While
            ' For example, with minGap 50, volumes 20, 15 and 20 within a minute sum to 55. The
            ' queue is then cleared, so the next count starts from zero.
            If q.Sum(Function(kv) kv.Value) >= drS.minGap Then
                q.Clear()
                Return True
            End If
        End SyncLock
        Return False
    End Function
End Class
