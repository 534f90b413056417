Imports System.Collections.Concurrent

''' <summary>
''' 總成交：已成交（status filled）的委託依商品合計買賣量、成交均價與淨部位。
''' </summary>
Public Class AggregateOptionForm
    Inherits Form

    ''' <summary>
    ''' The grid is filled once here, from the orders present at construction, so later changes to
    ''' dicOrder do not show until a new form is opened.
    ''' </summary>
    Sub New(dicOrder As ConcurrentDictionary(Of String, Order), isTest As Boolean)
        Me.Text = $"總成交（{If(isTest, "虛擬", "實單")}）"
        Me.Size = New Size(560, 320)
        Dim dgvAggregate As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        dgvAggregate.Columns.Add("instId", "商品")
        dgvAggregate.Columns.Add("buyVol", "買進量")
        dgvAggregate.Columns.Add("buyAvg", "買進均價")
        dgvAggregate.Columns.Add("sellVol", "賣出量")
        dgvAggregate.Columns.Add("sellAvg", "賣出均價")
        dgvAggregate.Columns.Add("net", "淨部位")
        ' Only orders with status "filled" count, giving one row per instId in ascending key
        ' order, and an order whose side is neither "buy" nor "sell" adds to neither total.
        For Each grp In dicOrder.Values.Where(Function(od) od.status = "filled").GroupBy(Function(od) od.instId).OrderBy(Function(g) g.Key)
            Dim lstBuy = grp.Where(Function(od) od.side = "buy").ToList()
            Dim lstSell = grp.Where(Function(od) od.side = "sell").ToList()
            Dim buyVol = lstBuy.Sum(Function(od) od.filled)
            Dim sellVol = lstSell.Sum(Function(od) od.filled)
            ' This is a volume-weighted average: buying 2 at 100 and 3 at 110 gives (200 + 330) /
            ' 5 = 106. With no volume it shows 0 rather than dividing by zero.
            Dim buyAvg = If(buyVol > 0, lstBuy.Sum(Function(od) od.filled * od.avgFilled) / buyVol, 0D)
            Dim sellAvg = If(sellVol > 0, lstSell.Sum(Function(od) od.filled * od.avgFilled) / sellVol, 0D)
            ' Net is bought minus sold volume (5 bought, 2 sold gives 3), and the averages are
            ' rounded to two places for display only.
            dgvAggregate.Rows.Add(grp.Key, buyVol, Math.Round(buyAvg, 2), sellVol, Math.Round(sellAvg, 2), buyVol - sellVol)
        Next
        Me.Controls.Add(dgvAggregate)
    End Sub
End Class
