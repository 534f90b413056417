''' <summary>
''' 手動下單：輸入商品、買賣、價格、口數，經 MainForm.SendOrder 送出，錯誤由 SendOrder 的檢查訊息回應。
''' </summary>
Public Class HandOrder
    Inherits Form

    ''' <summary>
    ''' Order entry is handed to this form instance, which does the sending.
    ''' </summary>
    Private ReadOnly mf As MainForm
    Private ReadOnly tbxInstId As New TextBox With {.Location = New Point(60, 12), .Size = New Size(120, 23)}
    Private ReadOnly rbBuy As New RadioButton With {.Text = "買", .Location = New Point(60, 42), .Size = New Size(50, 23), .Checked = True}
    Private ReadOnly rbSell As New RadioButton With {.Text = "賣", .Location = New Point(120, 42), .Size = New Size(50, 23)}
    Private ReadOnly tbxPrice As New TextBox With {.Location = New Point(60, 72), .Size = New Size(120, 23)}
    Private ReadOnly tbxVol As New TextBox With {.Location = New Point(60, 102), .Size = New Size(120, 23)}
    ''' <summary>
    ''' WithEvents is needed so the Handles clause on btnSend_Click can attach to the button.
    ''' </summary>
    Private WithEvents btnSend As New Button With {.Text = "送出", .Location = New Point(60, 134), .Size = New Size(120, 27)}

    Sub New(mf As MainForm)
        Me.mf = mf
        Me.Text = "手動下單"
        Me.ClientSize = New Size(200, 175)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
        ' The controls use fixed coordinates inside a fixed 200x175 client area, with labels at
        ' x=12 and inputs at x=60 on matching rows.
        Me.Controls.AddRange({New Label With {.Text = "商品", .Location = New Point(12, 15), .AutoSize = True}, tbxInstId,
                              New Label With {.Text = "買賣", .Location = New Point(12, 44), .AutoSize = True}, rbBuy, rbSell,
                              New Label With {.Text = "價格", .Location = New Point(12, 75), .AutoSize = True}, tbxPrice,
                              New Label With {.Text = "口數", .Location = New Point(12, 105), .AutoSize = True}, tbxVol, btnSend})
    End Sub

    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        ' Val reads only the leading numeric text and returns 0 when there is none: "12.5x" gives
        ' 12.5 and "abc" gives 0. The side is "sell" only when the buy option is unchecked, the
        ' type is always "limit", and the instrument id is trimmed.
        mf.SendOrder(tbxInstId.Text.Trim(), If(rbBuy.Checked, "buy", "sell"), Val(tbxPrice.Text), Val(tbxVol.Text), "limit", "")
    End Sub
End Class
