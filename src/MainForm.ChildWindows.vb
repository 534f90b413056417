Partial Public Class MainForm
    Inherits Form

    ' 策略列的 修改 / 檢視；TXF、MXF、TMF 列的格子是空字串，不開視窗
    ' 用 CellContentClick（放開滑鼠時）：Mono 的 CellClick 在按下時觸發，對話框關閉後下一次點擊會被吃掉
    Private Sub dgvStrategy_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvStrategy.CellContentClick
        ' Header cells report an index of -1, which would throw when used to index Columns or
        ' Rows.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim strCol = dgvStrategy.Columns(e.ColumnIndex).Name
        If strCol <> "Details" AndAlso strCol <> "Orders" Then Return
        If CStr(dgvStrategy.Rows(e.RowIndex).Cells(e.ColumnIndex).Value) = "" Then Return
        Dim drS As Strategy = dgvStrategy.Rows(e.RowIndex).DataBoundItem
        If strCol = "Details" Then
            Using fSet As New Settings(drS)
                ' The strategy is removed only when the dialog closes with OK and its remove box
                ' is ticked; the dialog is disposed either way.
                If fSet.ShowDialog() = DialogResult.OK AndAlso fSet.cbRemove.Checked Then
                    removeStrategy(drS.instId)
                End If
            End Using
        Else
            ' One order window is reused for every strategy and is rebuilt only after it has been
            ' closed; setting drS decides which strategy SyncPriceId will refresh it for.
            If fomPriceOrder Is Nothing OrElse fomPriceOrder.IsDisposed Then fomPriceOrder = New PriceId()
            fomPriceOrder.drS = drS
            fomPriceOrder.showOrders(True, drS.lstBuyOrders.ToList())
            fomPriceOrder.showOrders(False, drS.lstSellOrders.ToList())
            fomPriceOrder.Show()
            fomPriceOrder.Activate()
        End If
    End Sub

    ' 報價列雙擊開五檔
    Private Sub dgvInfo_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvInfo.CellDoubleClick
        If e.RowIndex < 0 Then Return
        ' One book window is reused as well; setting q decides which instrument SyncTick will
        ' refresh it for.
        If fomTick Is Nothing OrElse fomTick.IsDisposed Then fomTick = New FormTick()
        fomTick.q = dgvInfo.Rows(e.RowIndex).DataBoundItem
        fomTick.showBook(fomTick.q.bid5.ToArray(), fomTick.q.ask5.ToArray())
        fomTick.Show()
        fomTick.Activate()
    End Sub

    ''' <summary>
    ''' 委託線變動時由下單流程（常在背景執行緒）呼叫；清單在呼叫端先複製，再交給 UI 執行緒顯示。
    ''' </summary>
    Sub SyncPriceId(drS As Strategy, isBuy As Boolean)
        Dim f = fomPriceOrder
        ' The window is read once into f, so the checks and the update below act on the same
        ' window; calls for any other strategy are dropped.
        If Me.boolClosing OrElse f Is Nothing OrElse f.IsDisposed OrElse f.drS IsNot drS Then Return
        Dim lstO = If(isBuy, drS.lstBuyOrders, drS.lstSellOrders).ToList()
        If Me.InvokeRequired Then
            ' The checks are repeated inside the queued call because the window may be closed or
            ' switched to another strategy before the UI thread runs it.
            Me.BeginInvoke(Sub() If Not f.IsDisposed AndAlso f.drS Is drS Then f.showOrders(isBuy, lstO))
        Else
            f.showOrders(isBuy, lstO)
        End If
    End Sub

    ''' <summary>
    ''' 報價的五檔更新後呼叫；五檔在呼叫端先複製，再交給 UI 執行緒顯示。
    ''' </summary>
    Sub SyncTick(instId As String)
        Dim f = fomTick
        If Me.boolClosing OrElse f Is Nothing OrElse f.IsDisposed OrElse f.q.instId <> instId Then Return
        ' Both sides are copied before queuing, so the UI thread draws the book as it was when
        ' this call ran.
        Dim bid5 = f.q.bid5.ToArray()
        Dim ask5 = f.q.ask5.ToArray()
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() If Not f.IsDisposed AndAlso f.q.instId = instId Then f.showBook(bid5, ask5))
        Else
            f.showBook(bid5, ask5)
        End If
    End Sub
End Class
