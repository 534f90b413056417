''' <summary>
''' 委託回報：屬性依宣告順序即為 filled.csv / virtue.csv 的欄位。Code 為 "0" 表示成功。
''' </summary>
Public Class Reply
    Public Property Code As String = ""
    ''' <summary>
    ''' sent, live, modified, canceled, filled
    ''' </summary>
    Public Property replyType As String = ""
    Public Property orderId As String = ""
    Public Property bookId As String = ""
    Public Property WEBID As String = ""
    Public Property instId As String = ""
    Public Property side As String = ""
    Public Property price As Decimal
    Public Property vol As Integer
    Public Property orderType As String = ""
    Public Property errMsg As String = ""
    Public Property replyTime As String = ""
End Class
