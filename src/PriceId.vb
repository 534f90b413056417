''' <summary>
''' 檢視：一個策略的買、賣委託線（lstBuyOrders / lstSellOrders），由 MainForm.SyncPriceId 更新。
''' </summary>
Public Class PriceId
    Inherits Form

    ''' <summary>
    ''' drS must be assigned before showOrders is called, because that method reads drS.instId for
    ''' the title.
    ''' </summary>
    Friend drS As Strategy
    ''' <summary>
    ''' Each field calls makeGrid separately, so the buy grid and the sell grid are two different
    ''' controls.
    ''' </summary>
    Private ReadOnly dgvBuy As DataGridView = makeGrid()
    Private ReadOnly dgvSell As DataGridView = makeGrid()

    Sub New()
        Me.Size = New Size(760, 420)
        Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        Dim grbBuy As New GroupBox With {.Text = "買單", .Dock = DockStyle.Fill}
        Dim grbSell As New GroupBox With {.Text = "賣單", .Dock = DockStyle.Fill}
        grbBuy.Controls.Add(dgvBuy)
        grbSell.Controls.Add(dgvSell)
        tlp.Controls.Add(grbBuy, 0, 0)
        tlp.Controls.Add(grbSell, 1, 0)
        Me.Controls.Add(tlp)
    End Sub

    Private Shared Function makeGrid() As DataGridView
        Dim dgv As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' The column order must match the value order in showOrders' Rows.Add.
        dgv.Columns.Add("Price", "價格")
        dgv.Columns.Add("OrderId", "委託單號")
        dgv.Columns.Add("InLine", "排隊位置")
        dgv.Columns.Add("ThisLine", "價位內位置")
        dgv.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Wanted", .HeaderText = "期望價"})
        Return dgv
    End Function

    ''' <summary>
    ''' 依排隊位置由前到後列出一邊的委託
    ''' </summary>
    Friend Sub showOrders(isBuy As Boolean, lstO As List(Of OrderEntry))
        Me.Text = $"{drS.instId} 委託線"
        Dim dgv = If(isBuy, dgvBuy, dgvSell)
        ' Only the grid for the given side is cleared and refilled; the other side's rows stay as
        ' they were.
        dgv.Rows.Clear()
        ' OrderBy sorts a copy and keeps equal items in their list order, leaving lstO unchanged.
        ' For example, InLine values 3, 1 and 2 show as rows 1, 2 and 3.
        For Each o In lstO.OrderBy(Function(x) x.InLine)
            dgv.Rows.Add(o.Price, o.OrderId, o.InLine, o.ThisLine, o.Wanted)
        Next
    End Sub
End Class
