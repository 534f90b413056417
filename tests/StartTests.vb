Imports System.IO

Public Class StartTests
    <Fact>
    Sub StartOpensMainWindowWithTabsGridsAndFolders()
        Using app As New App
            Assert.Equal("凱基蛛網", app.UI(Function() app.Form.Text))
            Assert.Equal({"策略", "回報", "報價"}, app.UI(Function() app.Form.TabControl1.TabPages.Cast(Of TabPage).Select(Function(p) p.Text).ToArray()))
            Assert.True(app.UI(Function() app.Form.dgvStrategy.Columns.Contains("Details") AndAlso app.Form.dgvStrategy.Columns.Contains("balance")))
            Assert.True(app.UI(Function() app.Form.dgvOrder.Columns.Contains("status") AndAlso app.Form.dgvInfo.Columns.Contains("bid")))
            For Each strFolder In {"filled", "virtue", "Msg", "Downloads"}
                Assert.True(Directory.Exists(Path.Combine(MainForm.strPath, strFolder)), strFolder)
            Next
            ' The Like pattern matches only digits, so the label must have been filled by the
            ' timer, not left at its design text.
            Assert.True(app.Until(Function() app.Form.lblTimer.Text Like "##:##:##"))
        End Using
    End Sub

    <Fact>
    Sub SavedIdPwFillsTheBoxesAtTheNextStart()
        ' The file is deleted first, so the second start can fill the boxes only from the file
        ' saved in this test.
        File.Delete(Path.Combine(MainForm.strPath, "idpw.txt"))
        Using app As New App
            app.UI(Sub()
                       app.Form.tbxID.Text = "A123456789"
                       app.Form.tbxPW.Text = "pw1"
                       app.Form.btnSaveIdPw.PerformClick()
                   End Sub)
        End Using
        ' 密碼不以明碼寫進檔案
        Assert.DoesNotContain("pw1", File.ReadAllLines(Path.Combine(MainForm.strPath, "idpw.txt")))
        Using app As New App
            ' A fresh App reads idpw.txt at start; the password must come back as pw1 even though
            ' the file does not hold it in plain text.
            Assert.Equal("A123456789", app.UI(Function() app.Form.tbxID.Text))
            Assert.Equal("pw1", app.UI(Function() app.Form.tbxPW.Text))
        End Using
        File.Delete(Path.Combine(MainForm.strPath, "idpw.txt"))
    End Sub
End Class
