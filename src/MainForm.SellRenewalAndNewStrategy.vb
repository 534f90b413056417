' Partial form logic that keeps each strategy's sell orders current and registers new strategies.
' renewStrategySellOrders acts only on active, non-spread strategies in session "2": it shuts the
' strategy down when the index-converted price passes stopUp, cancels sells and adjusts ref when
' inventory value is under InValueDown, and otherwise hands off to RenewStrategyOrders.
' CancelListOrders cancels booked orders and waits at most two seconds. addNewStrategy makes sure
' a quote exists, then builds and binds the strategy row. On settlement day it also adds the
' next-month strategy and a spread quote.
Partial Public Class MainForm
    Inherits Form

#Disable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Async Function renewStrategySellOrders(ByVal drS As Strategy, ByVal TMFask As Integer, ticks_5 As Dictionary(Of Decimal, Integer)) As Task
        Dim session As String = ""
        ' If the instrument has no session entry, session becomes Nothing and fails the "2" test
        ' below, so nothing is done.
        dicSession.TryGetValue(drS.instId, session)
        ' Ids containing '/' are spread quotes like the ones built in addNewStrategy, and they
        ' never get sell orders here.
        If session = "2" AndAlso drS.instId.Contains("/"c) = False AndAlso drS.active Then
            '策略生效中
            If drS.price <= drS.up AndAlso drS.price >= drS.down AndAlso drS.down > 0 AndAlso drS.priceInIndex > drS.stopUp Then
                '自設上限
                addText($"{drS.instId} 換算指數{drS.priceInIndex}高於自設上限{drS.stopUp}")

                ' The message runs alongside the cancel and close steps and is awaited only after
                ' both finish, before the strategy is saved.
                Dim tskMessage = Task.Run(AddressOf drS.Message)
                ' Cleared before the inventory is closed, so later calls stop at the active check
                ' and place no new orders for this strategy; its working orders are cancelled.
                drS.active = False
                Await clearStrategyOrders(drS)
                Await clearInventory(drS)
                Await tskMessage
                saveStrategy()
            Else
                If drS.InValue < drS.InValueDown Then
                    '庫存低於下限
                    Await CancelListOrders(drS.lstSellOrders)

                    ' Any afterDown value not matched below leaves ref alone and only the cancel
                    ' above takes effect.
                    Select Case drS.afterDown
                        Case "暫停"

                        Case "跟隨"
                            ' Here ref only moves up: with ref 100 and index 105 it becomes 105,
                            ' while index 95 keeps it at 100.
                            If drS.priceInIndex > drS.ref Then
                                drS.ref = drS.priceInIndex
                            End If
                        Case "平倉"
                            drS.ref = drS.priceInIndex
                            Await clearInventory(drS)
                    End Select

                    SyncPriceId(drS, False)
                Else

                    ' isSelling stops a second renewal from starting while an earlier one is still
                    ' awaiting.
                    If drS.isSelling = False Then
                        drS.isSelling = True

                        Try
                            Await RenewStrategyOrders(drS, False, TMFask, ticks_5)

                        Catch ex As Exception
                            addText($"RenewStrategyOrders: {drS.instId} {ex.Message}")
                        Finally
                            ' Reset in Finally so one failed renewal cannot block every later
                            ' renewal for this strategy.
                            drS.isSelling = False
                        End Try

                    End If

                End If
            End If
        End If

    End Function

    Private Async Function CancelListOrders(ByVal orderList As List(Of OrderEntry)) As Task

        Dim cancelList As New List(Of Task(Of Boolean))

        ' Walks backward because matched entries are removed from orderList inside the loop.
        For i = orderList.Count - 1 To 0 Step -1
            Dim o = orderList(i)
            Dim order As Order = Nothing

            If dicOrder.TryGetValue(o.OrderId, order) Then
                ' Orders with an empty bookId are neither cancelled nor removed, so they stay in
                ' the list.
                If order.bookId <> "" Then
                    cancelList.Add(CancelOrder(o.OrderId))
                    orderList.Remove(o)
                End If
            End If


        Next


        Dim dTask = Task.Delay(2000)

        ' Whichever finishes first wins: all cancels, or the 2000 ms delay.
        Dim cTask = Await Task.WhenAny(dTask, Task.WhenAll(cancelList))

        If cTask Is dTask Then
            ' On timeout, pending cancel completions are dropped and the cancel tasks are no
            ' longer awaited.
            dicCancelCompletion.Clear()
        End If

    End Function

    Private Async Sub btnNewStrategy_Click(sender As Object, e As EventArgs) Handles btnNewStrategy.Click
        Dim strInstId = cbInstId.Text


        If strInstId = "" Then
            addText("新增策略錯誤：尚未選擇商品")
            Exit Sub
        End If


        Await addNewStrategy(strInstId)
        TabControl1.SelectedTab = TabPage2
        If rbKgiBroker.Checked Then
            kgiBroker.QueryBalance(kgiBroker.strAcc)
        End If


    End Sub

    Private Async Function addNewStrategy(ByVal strInstId As String, Optional ByVal stra As Strategy = Nothing) As Task
        Dim q0 As Quote = Nothing
        '檢查Quote是否備妥，未備妥先新增
        If dicQuote.TryGetValue(strInstId, q0) Then
        Else
            ' addNewQuote may return Nothing, which sends the flow to the no-quote message below.
            q0 = Await addNewQuote(strInstId)
        End If
        If dicStrategy.ContainsKey(strInstId) Then
            ' For instruments whose first three characters are in strIndices, the duplicate is
            ' skipped silently.
            If strIndices.Contains(Mid(strInstId, 1, 3)) = False Then
                addText($"已存在{strInstId}的策略")
            End If
        Else


            If q0 IsNot Nothing Then

                If stra Is Nothing Then
                    stra = New Strategy With {.instId = strInstId}
                End If

                stra.ratio = q0.ratio
                stra.endDay = q0.endDay
                stra.price = q0.price
                stra.up = q0.up
                stra.down = q0.down
                If dicQuote.ContainsKey(strTMF) Then
                    Dim tmfPrice = dicQuote(strTMF).price
                    If tmfPrice > 0 Then
                        ' Convert.ToInt32 rounds halves to even, so 21050.5 becomes 21050.
                        stra.priceTMF = Convert.ToInt32(tmfPrice)
                    End If
                End If


                If dicStrategy.TryAdd(strInstId, stra) Then

                    ' getSession is tried a second time only if the first call returns False.
                    If Await kgiQuoter.getSession(strInstId) = False Then
                        Await kgiQuoter.getSession(strInstId)
                    End If


                    bindingStrategy.Add(stra)
                    ' Assumes the grid rows follow bindingStrategy order, so the new row is the
                    ' last one.
                    Dim tgtRow = dgvStrategy.Rows(bindingStrategy.Count - 1)

                    '股票期貨
                    If strIndices.Contains(Mid(strInstId, 1, 3)) = True Then
                        tgtRow.Cells("Details").Value = ""
                        tgtRow.Cells("Orders").Value = ""
                        tgtRow.Cells("Details").Style.BackColor = Color.FromArgb(160, 160, 160)
                        tgtRow.Cells("Orders").Style.BackColor = Color.FromArgb(160, 160, 160)
                        tgtRow.Cells("Details").Style.SelectionBackColor = Color.FromArgb(160, 160, 160)
                        tgtRow.Cells("Orders").Style.SelectionBackColor = Color.FromArgb(160, 160, 160)

                    Else
                        tgtRow.Cells("Details").Value = "修改"
                        tgtRow.Cells("Orders").Value = "檢視"

                        dicTradeMonitor(strInstId) = New TradeMonitor(stra)
                    End If
                End If

                ' Runs for an existing strategy too, whenever the quote's endDay string matches
                ' today's date.
                If Format(Now, "yyyyMMdd") = q0.endDay Then
                    '結算日 檢查隔月商品策略是否存在，不存在則新增
                    Dim strInstId3 As String = strInstId.Substring(0, 3)
                    Dim strInstIdMonth = kgiBroker.getProductDetailList(strInstId3)(1)
                    Await addNewStrategy(strInstIdMonth)
                    ' The spread id joins the current id with the last two characters of the next
                    ' month's id, so "ABCD4" and "ABCE4" give "ABCD4/E4".
                    Await addNewQuote($"{strInstId}/{strInstIdMonth.Substring(strInstIdMonth.Length - 2)}")

                    ShowBanner("請注意今日為結算日，將自動新增次月商品策略，與當次月價差報價，請調整策略設定與庫存，完成請記得存策略")

                End If

            Else
                addText($"沒有{strInstId}的報價，可能已結算")

            End If
        End If



    End Function

#Enable Warning BC42105 ' Function doesn't return a value on all code paths

End Class
