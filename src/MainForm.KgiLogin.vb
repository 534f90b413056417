' Drives the broker and quote-feed logins for the main form and reacts to their events. A
' successful broker login starts the quoter login, and the quoter's session events then cancel
' orders or start strategies for each instrument. Shared counters space out retries with a growing
' delay. Shared flags keep a second attempt from starting while one is running or the form is
' closing. A one-second TCP probe decides whether to attempt a login or retry.
Imports System.Net.Sockets

Partial Public Class MainForm
    Inherits Form

    Private Async Function loginKgiQuoter() As Task

        ' Only counts 0 and 1 pass, so the delays are 0 s and then 5 s.
        If intConnectQuoterTimes < 2 And boolConnectingQuoter = False And boolClosing = False Then
            Await Task.Delay(intConnectQuoterTimes * 5000)
            intConnectQuoterTimes += 1
            ' If the host is unreachable the counter has already risen, so the recursive retry at
            ' the bottom eventually falls into the limit branch.
            If IsInternetAvailable(KGI.strHost, KGI.intPort) Then
                boolConnectingQuoter = True
                If kgiQuoter Is Nothing Then makeKgiQuoter()
                ' When already logged in, the counter resets and the group boxes are enabled on
                ' the UI thread through BeginInvoke.
                If kgiQuoter.quoterStatus.ToLower = "login_ready" Then
                    addText("報價已登入")
                    boolConnectingQuoter = False
                    intConnectQuoterTimes = 0
                    BeginInvoke(
                    Sub()
                        grbMarket.Enabled = True
                        grbTarget.Enabled = True
                    End Sub)
                Else
                    addText("報價登入中")
                    Await kgiQuoter.login()
                End If

            Else

                ' Retries recursively; the busy flag was never set on this path, so the next call
                ' passes the check.
                Await loginKgiQuoter()

            End If
        Else
            addText("報價重連次數達到3次")
        End If
    End Function

    Private Async Sub kgiQuoter_OnSession(strInstId As String, status As String, session As String) Handles kgiQuoter.OnSession
        ' The first status seen for an instrument is stored against an empty string, so it always
        ' passes the duplicate checks below.
        If dicSession.ContainsKey(strInstId) = False Then dicSession.Add(strInstId, "")
        ' Session "0" is day trading; any other value is treated as night.
        Dim strSession As String = If(session = "0", "日盤", "夜盤")
        Select Case status
            Case "0"
                '未開盤
                If dicSession(strInstId) = "0" Then
                    Exit Sub
                End If
                addText($"{strInstId}{strSession}未開盤")
                dicSession(strInstId) = status
                Await CancelAll(strInstId)
            Case "1"
                '預掛單
                If dicSession(strInstId) = "1" Then
                    Exit Sub
                End If
                addText($"{strInstId}{strSession}預掛")
                dicSession(strInstId) = status
                Await CancelAll(strInstId)
            Case "2"
                '開盤
                If dicSession(strInstId) = "2" Then
                    Exit Sub
                End If
                dicSession(strInstId) = status
                ' On weekends no strategy starts; it only logs when the instrument has an active
                ' strategy.
                If {DayOfWeek.Saturday, DayOfWeek.Sunday}.Contains(Today.DayOfWeek) = True Then
                    Dim objStrategy As Strategy = Nothing
                    If dicStrategy.TryGetValue(strInstId, objStrategy) = True Then
                        If objStrategy.active = True Then addText($"{strInstId}週末不啟動下單")
                    End If
                Else

                    Await Task.Delay(1000)

                    ' Product code is the first three characters; an id shorter than three
                    ' characters makes Substring throw.
                    Dim strProductType As String = strInstId.Substring(0, 3)

                    If cbStartWork.Checked = True Then

                        ' TMF, MXF and TXF are never auto-started; Invoke runs startStrategy
                        ' synchronously on the UI thread.
                        If {"TMF", "MXF", "TXF"}.Contains(strProductType) = False Then
                            Invoke(
                            Sub()
                                startStrategy(strInstId)
                            End Sub)
                        End If

                    End If
                End If

                addText($"{strInstId}{strSession}已開盤")
            Case "3"
                '收盤
                If dicSession(strInstId) = "3" Then
                    Exit Sub
                End If
                addText($"{strInstId}{strSession}收盤")
                dicSession(strInstId) = status
                Await CancelAll(strInstId)
        End Select

    End Sub

#Region "交易"

    Private Async Sub kgiBroker_OnLogin(strMsg As String) Handles kgiBroker.OnLogin
        Select Case strMsg
            Case "login_ready"
                '登入成功
                BeginInvoke(
                Sub()
                    btnLogin.Text = "登出"
                    cbxTestMode.Enabled = True
                End Sub)
                boolConnectingBroker = False
                intConnectBrokerTimes = 0
                addText("下單登入成功")

                ' The quote feed logs in only after the broker has succeeded.
                If kgiQuoter Is Nothing Then makeKgiQuoter()
                Await loginKgiQuoter()

            Case "login_failed"
                '登入失敗
                BeginInvoke(
                Sub()
                    btnLogin.Text = "登入"
                End Sub)
                boolConnectingBroker = False
            Case "disconnected"
                '斷線重連
                If boolConnectingBroker = True Then Exit Sub
                If btnLogin.Text = "登出" Then
                    If {DayOfWeek.Saturday, DayOfWeek.Sunday}.Contains(Today.DayOfWeek) = False Then
                        ' A reconnect happens only on weekdays, outside 04:45 to 08:05. For
                        ' example, 03:00 reconnects but 06:00 does not.
                        If TimeOfDay > #08:05:00# Or TimeOfDay < #04:45:00# Then
                            If boolClosing = True Then Exit Sub
                            closeAndOpen("盤中斷線")
                        End If
                    End If
                Else
                    ' Not logged in, so the market and target groups are disabled instead.
                    BeginInvoke(
                    Sub()
                        grbMarket.Enabled = False
                        grbTarget.Enabled = False
                    End Sub)
                End If
            Case Else
                addText($"停止登入：{strMsg}")
        End Select
    End Sub

    Private Async Function makeKgiBroker() As Task
        ' The active broker is detached first, and the old instance is disposed with a 3 s pause
        ' before a new one is built from the text boxes.
        If broker Is kgiBroker Then broker = Nothing
        If kgiBroker IsNot Nothing Then
            kgiBroker.Dispose()
            kgiBroker = Nothing
            Await Task.Delay(3000)
        End If
        kgiBroker = New KGI(tbxID.Text, tbxPW.Text)
        If rbKgiBroker.Checked Then broker = kgiBroker
    End Function

    Private Async Function loginKgi() As Task
        ' Up to three attempts, with delays of 0, 5 and 10 s.
        If intConnectBrokerTimes < 3 Then
            If boolConnectingBroker = False And boolClosing = False Then
                Await Task.Delay(intConnectBrokerTimes * 5000)
                intConnectBrokerTimes += 1
                If IsInternetAvailable(KGI.strHost, KGI.intPort) Then
                    ' Empty credentials stop here with the attempt counter already raised.
                    If tbxID.Text = "" Or tbxPW.Text = "" Then
                        addText("請先輸入帳密")
                        Exit Function
                    End If
                    boolConnectingBroker = True
                    addText("下單連線中…")
                    Await kgiBroker.login()
                Else
                    Await loginKgi()
                End If
            End If
        Else
            BeginInvoke(
            Sub()
                btnLogin.Text = "登入"
            End Sub)

            ' Answering Yes resets both counters and both busy flags, then starts over.
            If MsgBox("重連次數達到三次，是否繼續嘗試？", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton1) = MsgBoxResult.Yes Then
                intConnectBrokerTimes = 0
                intConnectQuoterTimes = 0
                boolConnectingQuoter = False
                boolConnectingBroker = False
                Await loginKgi()
            End If

        End If
    End Function


#End Region

    ' 一秒內能否連上主機
    Private Function IsInternetAvailable(host As String, port As Integer) As Boolean
        Try
            Using client As New TcpClient()
                ' Wait(1000) returns False if the connect has not finished within one second, and
                ' AndAlso then skips the Connected check.
                Return client.ConnectAsync(host, port).Wait(1000) AndAlso client.Connected
            End Using
        Catch
            ' Connection errors raised through Wait land here as an unreachable host.
            Return False
        End Try
    End Function

End Class
