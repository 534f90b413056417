' 凱基報價 API 的替身：Package 命名空間的封包與商品資料，只有 kgiQuote.vb 讀到的欄位。
Namespace Package

    Public Class PackageBase
        Public DT As Integer
    End Class

    Public Class DEPTH
        Public PRICE As Decimal
        Public QUANTITY As Integer
    End Class

    ''' <summary>期貨完整行情快照（漲跌停、五檔、成交、開高低）</summary>
    Public Class PI20026
        Inherits PackageBase
        Public Symbol As String
        Public RiseStopPrice As Decimal
        Public FallStopPrice As Decimal
        Public BUY_DEPTH(4) As DEPTH
        Public SELL_DEPTH(4) As DEPTH
        Public FirstDerivedBuyPrice As Decimal
        Public FirstDerivedBuyQty As Integer
        Public FirstDerivedSellPrice As Decimal
        Public FirstDerivedSellQty As Integer
        Public MatchTotalQty As Integer
        Public MatchPrice As Decimal
        Public FirstMatchPrice As Decimal
        Public DayHighPrice As Decimal
        Public DayLowPrice As Decimal
    End Class

    ''' <summary>收盤價（價格為整數，小數位數 DECIMAL_LOCATOR）</summary>
    Public Class PI20070
        Inherits PackageBase
        Public MESSAGE_KIND As Char
        Public DECIMAL_LOCATOR As Byte
        Public PROD_ID As String
        Public OPEN_PRICE As Long
        Public DAY_HIGH_PRICE As Long
        Public DAY_LOW_PRICE As Long
        Public CLOSE_PRICE As Long
    End Class

    ''' <summary>成交</summary>
    Public Class PI20020
        Inherits PackageBase
        Public Symbol As String
        Public MatchTime As Integer     ' HHMMSS 後接兩位
        Public Price As Decimal
        Public MatchQuantity As Integer
        Public Market As String
    End Class

    ''' <summary>最高最低價</summary>
    Public Class PI20021
        Inherits PackageBase
        Public Symbol As String
        Public DayHighPrice As Decimal
        Public DayLowPrice As Decimal
    End Class

    ''' <summary>五檔</summary>
    Public Class PI20080
        Inherits PackageBase
        Public Symbol As String
        Public BUY_DEPTH(4) As DEPTH
        Public SELL_DEPTH(4) As DEPTH
        Public FIRST_DERIVED_BUY_PRICE As Decimal
        Public FIRST_DERIVED_BUY_QTY As Integer
        Public FIRST_DERIVED_SELL_PRICE As Decimal
        Public FIRST_DERIVED_SELL_QTY As Integer
    End Class

    ''' <summary>漲跌停變動，Side 為 U 或 D</summary>
    Public Class PI20101
        Inherits PackageBase
        Public Symbol As String
        Public Side As String
        Public Price As Decimal
    End Class

    ''' <summary>盤別狀態：Status 0 未開盤 1 預掛 2 開盤 3 收盤；Session 0 日盤 1 夜盤</summary>
    Public Class PI05005
        Inherits PackageBase
        Public Symbol As String
        Public Status As String
        Public Session As String
        Public RiseLimitPrice As Decimal
        Public FallLimitPrice As Decimal
    End Class

    ''' <summary>查詢錯誤</summary>
    Public Class P001702
        Inherits PackageBase
        Public ToLog As String
    End Class

    ''' <summary>期貨契約明細</summary>
    Public Class P001802
        Public EndDate As String
        Public RisePrice As Decimal
        Public FallPrice As Decimal
        Public ComType As Char          ' "0"c 期貨，"1"c 選擇權
    End Class

    ''' <summary>期貨商品基本資料</summary>
    Public Class P001805
        Public ContractValue As Integer
    End Class

    ''' <summary>漲跌停價</summary>
    Public Class PI30001
        Public Bull_Price As Decimal
        Public Bear_Price As Decimal
    End Class

End Namespace
