' Event handlers of the main form connect its controls to the quote and order sources and to the
' order and strategy grids. Choosing the test quoter makes testBroker both quoter and broker and
' enables the back-test controls, while makeKgiQuoter rebuilds kgiQuoter from the ID and password
' boxes. Orders are held in both dicOrder and bindingOrder: od_PropertyChanged repaints a row when
' its status changes, dgvOrder_CellFormatting colours the row from that status, and
' clearCanceledOrder removes canceled orders from both collections. cbOneByOne and btnNextOne step
' a back test through testBroker.pauseEvent, and closeAndOpen restarts the process using the time
' of the last message in lstR as a guard.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Private WithEvents quoter As IQuote
    Private WithEvents kgiQuoter As kgiQuote

    Private Sub btnClearMessage_Click(sender As Object, e As EventArgs) Handles btnClearMessage.Click
        Try

            ' The file name carries a timestamp down to the second, so two saves in the same
            ' second write to the same file.
            Using sw As New StreamWriter(System.IO.Path.Combine(strPath, "Msg", $"msg{Format(Now, "yyMMddHHmmss")}.txt"))

                For Each ln As String In lstR.Items
                    sw.WriteLine(ln)
                Next
            End Using
        Catch ex As Exception
            addText($"寫出訊息失敗{ex.Message}")
        End Try
        ' The list is cleared whether or not the write succeeded.
        lstR.Items.Clear()
    End Sub

    Private Sub rbTestQuoter_CheckedChanged(sender As Object, e As EventArgs) Handles rbTestQuoter.CheckedChanged
        If rbTestQuoter.Checked Then
            Label4.Visible = True
            Label5.Visible = True
            ' Checking rbTestBroker and locking grbBroker keeps the test quoter paired with
            ' testBroker as broker.
            rbTestBroker.Checked = True
            grbBroker.Enabled = False
            ' testBroker is built only once and then reused on later switches.
            If testBroker Is Nothing Then
                makeTestBroker()
            End If

            quoter = testBroker
            ' DropDown lets any instrument id be typed for a back test, while DropDownList in the
            ' other branch allows only listed ids.
            cbInstId.DropDownStyle = ComboBoxStyle.DropDown
            dtStart.Enabled = True
            dtEnd.Enabled = True
            btnBackTest.Enabled = True
            btnDailyTest.Enabled = True
            broker = testBroker
            cbOneByOne.Enabled = True
            cbOneByOne.Checked = False

        Else
            Label4.Visible = False
            Label5.Visible = False
            cbInstId.DropDownStyle = ComboBoxStyle.DropDownList
            dtStart.Enabled = False
            dtEnd.Enabled = False
            btnBackTest.Enabled = False
            btnDailyTest.Enabled = False

            ' If cbOneByOne was checked, unchecking it raises its handler, which sets pauseEvent
            ' so a paused test resumes.
            cbOneByOne.Checked = False
            cbOneByOne.Enabled = False
            btnNextOne.Enabled = False
        End If
    End Sub

    Private Sub rbKgiQuoter_CheckedChanged(sender As Object, e As EventArgs) Handles rbKgiQuoter.CheckedChanged
        If rbKgiQuoter.Checked Then
            grbBroker.Enabled = True
            ' If kgiQuoter was never built, quoter keeps its old value; makeKgiQuoter assigns it
            ' later because it checks rbKgiQuoter.
            If kgiQuoter Is Nothing Then
                Return
            End If
            quoter = kgiQuoter
        End If
    End Sub

    Private Sub makeKgiQuoter()
        ' quoter is cleared first so it never keeps pointing at the instance disposed below.
        If quoter Is kgiQuoter Then
            quoter = Nothing
        End If

        If kgiQuoter IsNot Nothing Then
            ' Handlers are removed before Dispose so the old instance no longer calls
            ' kgiQuoter_OnQuote.
            kgiQuoter.RemoveAllQuoteHandlers()
            kgiQuoter.Dispose()
        End If
        kgiQuoter = New kgiQuote(tbxID.Text, tbxPW.Text, Me)

        kgiQuoter.AddQuoteHandler(AddressOf kgiQuoter_OnQuote)
        If rbKgiQuoter.Checked Then
            quoter = kgiQuoter
        End If
    End Sub


    Private Sub btnHandOrder_Click(sender As Object, e As EventArgs) Handles btnHandOrder.Click
        TabControl1.SelectedTab = TabPage3

        Dim fHandOrder As New HandOrder(Me)
        fHandOrder.Show()
    End Sub

    Private Sub kgiBroker_OnError(strMsg As String) Handles kgiBroker.OnError
        ' kgiBroker errors are written here only while kgiBroker is not the active broker.
        If broker IsNot kgiBroker Then
            addText(strMsg)
        End If
    End Sub

    Private Sub kgiQuoter_OnError(strMsg As String) Handles kgiQuoter.OnError

        If quoter IsNot kgiQuoter Then
            addText(strMsg)
        End If
    End Sub

    Private Sub btnSaveIdPw_Click(sender As Object, e As EventArgs) Handles btnSaveIdPw.Click
        Try
            ' False overwrites the file, so only the latest ID and password are kept. CurrentUser
            ' scope means only the same Windows user can unprotect the password.
            Using sw As New StreamWriter(System.IO.Path.Combine(strPath, "idpw.txt"), False)
                sw.WriteLine(tbxID.Text)
                ' 密碼以目前使用者的 DPAPI 加密後存成 Base64，不存明碼
                sw.WriteLine(Convert.ToBase64String(ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(tbxPW.Text), Nothing, DataProtectionScope.CurrentUser)))
            End Using
        Catch ex As Exception
            addText($"寫出帳密失敗{ex.Message}")
        End Try
    End Sub

    Private Sub od_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "status" Then
            Dim od As Order = CType(sender, Order)
            ' The row index is taken as the order's position in bindingOrder. A missing order (-1)
            ' or an index past the grid's rows is skipped. Invalidating the row makes
            ' CellFormatting recolour it.
            Dim v As Integer = bindingOrder.IndexOf(od)
            If v >= 0 AndAlso v < dgvOrder.Rows.Count Then dgvOrder.InvalidateRow(v)
        End If
    End Sub

    ''' <summary>
    ''' A row's colours come from its bound order each time it is drawn, so they follow the order
    ''' when newer orders are inserted above it or rows are removed. Statuses without colours keep
    ''' the grid's own.
    ''' </summary>
    Private Sub dgvOrder_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgvOrder.CellFormatting
        Dim od = TryCast(dgvOrder.Rows(e.RowIndex).DataBoundItem, Order)
        If od IsNot Nothing Then
            Select Case od.status
                Case "filled"
                    Dim drS As Strategy = Nothing
                    dicStrategy.TryGetValue(od.instId, drS)
                    ' If no strategy matches instId, a filled row keeps the grid's colours.
                    If drS IsNot Nothing Then
                        If od.side = "buy" Then
                            ' For example, a buy filled at exactly the strategy's up price is dark
                            ' blue with white text, while any other buy price is light blue. Any
                            ' side other than "buy" follows the sell branch and compares against
                            ' down.
                            If od.price = drS.up Then
                                e.CellStyle.BackColor = Color.DarkBlue
                                e.CellStyle.ForeColor = Color.White
                            Else
                                e.CellStyle.BackColor = Color.LightBlue
                            End If
                        Else
                            If od.price = drS.down Then
                                e.CellStyle.BackColor = Color.DarkRed
                                e.CellStyle.ForeColor = Color.White
                            Else
                                e.CellStyle.BackColor = Color.LightCoral
                            End If
                        End If
                    End If
                Case "canceled"
                    e.CellStyle.BackColor = Color.LightGray
                    e.CellStyle.ForeColor = Color.DarkGray
                Case "failed"
                    e.CellStyle.BackColor = Color.Black
                    e.CellStyle.ForeColor = Color.Yellow
                    ' One font for every failed cell: formatting runs for each cell at each paint.
                    Static fntFailed As New Font(dgvOrder.DefaultCellStyle.Font, FontStyle.Bold Or FontStyle.Italic)
                    e.CellStyle.Font = fntFailed
                ' Live orders and unknown statuses leave the cell style untouched.
                Case "live"

                Case Else

            End Select
        End If
    End Sub

    Private Sub closeAndOpen(strMsg As String)
        If cbStartWork.Checked And rbKgiBroker.Checked Then
            ' A restart is considered only while cbStartWork and rbKgiBroker are both checked and
            ' kgiBroker is missing or not in the "login_ready" state.
            If kgiBroker Is Nothing OrElse kgiBroker.brokerStatus() <> "login_ready" Then
                ' Example: if the last message is at 10:00:00 and it is now 10:00:45, 45 > 30 and
                ' the process restarts. At 10:00:20 only a refusal is logged.
                If Now.Subtract(GetEarliestLogTime()).TotalSeconds > 30 Then
                    Process.Start(Application.ExecutablePath, $"/restart ""{strMsg}""")
                    ' The new process is started with /restart and the message before this process
                    ' exits.
                    Environment.Exit(0)
                Else
                    addText("距離上次重啟不到30秒，禁止再重啟")
                End If
            End If
        End If
    End Sub

    Public Function GetEarliestLogTime() As DateTime
        If lstR.Items.Count > 0 Then
            ' The last item of lstR is read, and its first 19 characters must match yyyy/MM/dd
            ' HH:mm:ss, otherwise Substring or ParseExact throws. With an empty list, Now is
            ' returned, which makes the elapsed time zero and blocks a restart.
            Dim d As String = lstR.Items.Item(lstR.Items.Count - 1).ToString.Substring(0, 19)
            Return DateTime.ParseExact(d, "yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)
        Else
            Return Now
        End If
    End Function

    Private Sub btnClearCancel_Click(sender As Object, e As EventArgs) Handles btnClearCancel.Click
        clearCanceledOrder()
    End Sub

    Private Sub clearCanceledOrder()
        ' Keys are copied with ToList so entries can be removed from dicOrder inside the loop.
        For Each strOrderId As String In dicOrder.Keys.ToList
            Dim od As Order = dicOrder(strOrderId)
            If od.status = "canceled" Then
                ' The handler is removed first so a removed order can no longer invalidate grid
                ' rows.
                RemoveHandler od.PropertyChanged, AddressOf od_PropertyChanged
                dicOrder.TryRemove(strOrderId, od)
                bindingOrder.Remove(od)
            End If
        Next
    End Sub

    Private Sub btnModifyStrategy_Click(sender As Object, e As EventArgs) Handles btnModifyStrategy.Click
        For Each cll As DataGridViewCell In dgvStrategy.SelectedCells
            ' Every selected cell gets the text, in any column.
            ' Mono 的繫結格子不替字串轉型，先轉成該欄的型別
            cll.Value = Convert.ChangeType(tbxModifyStrategy.Text, If(cll.OwningColumn.ValueType, cll.ValueType))
        Next
    End Sub

    Private Sub btnLogin_TextChanged(sender As Object, e As EventArgs) Handles btnLogin.TextChanged
        ' Colour and tooltip follow the caption, so code that switches the login text also
        ' switches the look. Any other caption leaves both unchanged.
        If btnLogin.Text = "登入" Then
            btnLogin.BackColor = Color.LightCoral
            ToolTip1.SetToolTip(btnLogin, "輸入帳密登入，有效帳號才能交易")
        ElseIf btnLogin.Text = "登出" Then
            btnLogin.BackColor = Color.LightBlue
            ToolTip1.SetToolTip(btnLogin, "登出即斷線，期間的回報無法取得")
        End If
    End Sub

    Private Sub cbOneByOne_CheckedChanged(sender As Object, e As EventArgs) Handles cbOneByOne.CheckedChanged
        ' Reset makes testBroker wait at pauseEvent until btnNextOne is pressed, and Set lets the
        ' test run freely. cbOneByOne is enabled only in test-quoter mode, after testBroker
        ' exists.
        If cbOneByOne.Checked Then
            btnNextOne.Enabled = True
            testBroker.pauseEvent.Reset()

        Else
            btnNextOne.Enabled = False
            testBroker.pauseEvent.Set()
        End If

    End Sub

    Private Sub btnNextOne_Click(sender As Object, e As EventArgs) Handles btnNextOne.Click
        ' The released fill resets the event itself (falseFilled), so the next fill pauses again.
        testBroker.pauseEvent.Set()
    End Sub

    Private Sub btnRemoveStrategy_Click(sender As Object, e As EventArgs) Handles btnRemoveStrategy.Click
        removeStrategy(tbxComm.Text)
    End Sub

    Private Sub lblTimer_DoubleClick(sender As Object, e As EventArgs) Handles lblTimer.DoubleClick
        ' Button1's visibility toggles only when the account text ends with this fixed suffix.
        If Strings.Right(cbAccount.Text, 5) = "13579" Then Button1.Visible = Not Button1.Visible

    End Sub


    Private Sub btnAlert_Click(sender As Object, e As EventArgs) Handles btnAlert.Click
        MsgBox(strAlert, MsgBoxStyle.ApplicationModal, "警語")
    End Sub

    Private Sub btnChangeInv_Click(sender As Object, e As EventArgs) Handles btnChangeInv.Click
        For Each cll As DataGridViewCell In dgvStrategy.SelectedCells
            ' Only cells in the balance column change, and every selected balance cell gets the
            ' same value. CInt rounds a fractional value half to even, so 2.5 becomes 2.
            If dgvStrategy.Columns(cll.ColumnIndex).Name = "balance" Then
                Dim rw As DataGridViewRow = dgvStrategy.Rows(cll.RowIndex)
                Dim drS As Strategy = CType(rw.DataBoundItem, Strategy)
                drS.balance = CInt(nudInv.Value)
            End If
        Next
    End Sub

    Private Sub MainForm_Closing(sender As Object, e As CancelEventArgs)
    End Sub

    Private Sub btnAggregate_Click(sender As Object, e As EventArgs) Handles btnAggregate.Click
        ' The form gets the shared order dictionary and a flag for whether the test broker is
        ' selected.
        Dim aop As New AggregateOptionForm(dicOrder, rbTestBroker.Checked)
        aop.Show()
    End Sub

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are disposed only on an explicit Dispose, and the base class is disposed
            ' in Finally even if that throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
