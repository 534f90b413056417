Imports System.ComponentModel

''' <summary>
''' 報價結構：dgvInfo 以 bindingQuote 顯示其公開屬性。bid5 / ask5 為 價格 -> 量 的五檔，永不為 Nothing。
''' </summary>
Public Class Quote
    Public Property instId As String = ""
    Public Property market As String = ""
    Public Property endDay As String = ""
    Public Property ratio As Integer
    Public Property up As Decimal
    Public Property down As Decimal
    Public Property price As Decimal
    Public Property tick As Decimal
    Public Property open As Decimal
    Public Property high As Decimal
    Public Property low As Decimal
    Public Property tim As String = ""
    Public Property bid As Decimal
    Public Property ask As Decimal
    Public Property bvol As Integer
    Public Property avol As Integer
    ''' <summary>
    ''' Browsable(False) keeps the two depth dictionaries out of the columns generated for dgvInfo.
    ''' </summary>
    <Browsable(False)>
    Public Property bid5 As New Dictionary(Of Decimal, Integer)
    <Browsable(False)>
    Public Property ask5 As New Dictionary(Of Decimal, Integer)

    ''' <summary>
    ''' These flags are fields, not properties, so data binding never shows them as columns.
    ''' </summary>
    Friend isTick As Boolean        ' 含成交價
    Friend isBidAsk As Boolean      ' 含買賣五檔
    Friend isUpDown As Boolean      ' 含漲跌停
    Friend isClose As Boolean       ' 收盤價
    Friend inUse As Boolean         ' QuotePool 使用中

    ''' <summary>
    ''' 交回 QuotePool 前清空所有欄位與五檔
    ''' </summary>
    Sub Reset()
        ' The depth dictionaries are cleared rather than replaced, so they stay the same
        ' non-Nothing objects. inUse is left unchanged here.
        instId = "" : market = "" : endDay = "" : tim = ""
        ratio = 0 : up = 0 : down = 0 : price = 0 : tick = 0 : open = 0 : high = 0 : low = 0
        bid = 0 : ask = 0 : bvol = 0 : avol = 0
        bid5.Clear()
        ask5.Clear()
        isTick = False : isBidAsk = False : isUpDown = False : isClose = False
    End Sub
End Class
