''' <summary>
''' 一個商品的五檔：賣價由高到低在上、買價由高到低在下，由 MainForm.SyncTick 更新。
''' </summary>
Public Class FormTick
    Inherits Form

    ''' <summary>
    ''' showBook reads q without a null check, so it has to be assigned before the first showBook
    ''' call.
    ''' </summary>
    Friend q As Quote
    Private ReadOnly lblPrice As New Label With {.Dock = DockStyle.Top, .Height = 24, .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly dgvTick As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}

    Sub New()
        Me.Size = New Size(300, 360)
        dgvTick.Columns.Add("bvol", "買量")
        dgvTick.Columns.Add("price", "價格")
        dgvTick.Columns.Add("avol", "賣量")
        dgvTick.Columns("bvol").DefaultCellStyle.ForeColor = Color.Red
        dgvTick.Columns("avol").DefaultCellStyle.ForeColor = Color.Green
        Me.Controls.Add(dgvTick)
        Me.Controls.Add(lblPrice)
    End Sub

    ''' <summary>
    ''' bid5 / ask5 為呼叫端先複製好的五檔
    ''' </summary>
    Friend Sub showBook(bid5 As KeyValuePair(Of Decimal, Integer)(), ask5 As KeyValuePair(Of Decimal, Integer)())
        Me.Text = q.instId
        lblPrice.Text = $"成交價 {q.price}  {q.tim}"
        ' Rows are rebuilt from scratch on each call, so the grid never keeps levels from an
        ' earlier book.
        dgvTick.Rows.Clear()
        ' Asks are listed first and bids second, each highest first, so prices fall down the grid
        ' with the best ask just above the best bid. Asks 102 and 101 with bids 100 and 99 give
        ' rows 102, 101, 100, 99, with ask volume on the right and bid volume on the left.
        For Each kv In ask5.OrderByDescending(Function(x) x.Key)
            dgvTick.Rows.Add("", kv.Key, kv.Value)
        Next
        For Each kv In bid5.OrderByDescending(Function(x) x.Key)
            dgvTick.Rows.Add(kv.Value, kv.Key, "")
        Next
    End Sub
End Class
