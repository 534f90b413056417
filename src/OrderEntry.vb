''' <summary>
''' 策略委託線上的一格：InLine 為自最佳價起算的排隊位置，ThisLine 為該價位內的位置。
''' </summary>
Public Class OrderEntry
    Public Property Price As Decimal
    Public Property OrderId As String
    Public Property InLine As Double
    Public Property ThisLine As Double
    Public Property Wanted As Boolean

    ''' <summary>
    ''' The constructor leaves Wanted False; it has to be set afterwards.
    ''' </summary>
    Sub New(price As Decimal, orderId As String, inLine As Double, thisLine As Double)
        Me.Price = price
        Me.OrderId = orderId
        Me.InLine = inLine
        Me.ThisLine = thisLine
    End Sub
End Class
