' Writes a restart script, checks a signed per-user licence file, and starts or restarts
' per-instrument trading strategies. Authenticate splits the licence file into a Base64 payload
' and a signature, has VerifySignature check them against an embedded RSA public key, then checks
' the user name and expiry date inside the payload. startStrategy runs at most one start at a time
' for each instrument id, using a SemaphoreSlim created on first use and kept in
' dicInstIdSemaphores. restartStrategy cancels orders, clears the order lists and may reset ref
' before calling startStrategy. Neither strategy path does anything unless cbStartWork is checked
' and the strategy is active.
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Private Sub rewriteRunSpiderVbs(brokerFlag As String)
        Dim runSpiderPath = Path.Combine(Application.StartupPath, "runSpider.vbs")
        ' The script relaunches the executable from its own folder with the "runas" verb, which
        ' asks for elevation, and passes "/restart runSpider" followed by brokerFlag, inserted as
        ' is inside the quoted argument.
        Dim content As String = $"Set fso = CreateObject(""Scripting.FileSystemObject"")
Set WshShell = CreateObject(""WScript.Shell"")
Set shellApp = CreateObject(""Shell.Application"")

currentFolder = fso.GetParentFolderName(WScript.ScriptFullName)
WshShell.CurrentDirectory = currentFolder

shellApp.ShellExecute ""凱基蛛網.exe"", ""/restart runSpider {brokerFlag}"", currentFolder, ""runas"", 1
"
        Try
            ' Encoding.Unicode writes UTF-16 with a byte order mark, so the script host keeps the
            ' non-ASCII executable name intact.
            System.IO.File.WriteAllText(runSpiderPath, content, System.Text.Encoding.Unicode)
        Catch ex As Exception
            ' A failed write is only logged, and the caller is not told.
            addText($"寫出runSpider.vbs失敗{ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the user name on success and the literal string "False" on every failure, so callers
    ''' must compare strings rather than test a Boolean.
    ''' </summary>
    Public Function Authenticate(user As String) As String
        ' The relative path is resolved against the current working directory, not StartupPath.
        Dim localFile As String = $"{user}_crypto.kgi"
        If Not File.Exists(localFile) Then Return "False"
        Try
            Dim fileContent As String = File.ReadAllText(localFile)
            ' The expected form is "payload.signature". Base64 never contains '.', so a valid file
            ' yields exactly two parts.
            Dim parts As String() = fileContent.Split(".")
            If parts.Length <> 2 Then Return "False"
            If Not VerifySignature(parts(0), parts(1)) Then Return "False"
            Dim decodedData As Byte() = Convert.FromBase64String(parts(0))
            Dim lisense As String = System.Text.Encoding.UTF8.GetString(decodedData)
            ' The decoded payload is "user|yyyy-MM-dd". If there is no '|', index 1 throws, and
            ' the Catch turns that into "False".
            Dim lisenseParts As String() = lisense.Split("|")
            If lisenseParts(0) <> user Then Return "False"
            Dim expDate As DateTime = DateTime.ParseExact(lisenseParts(1), "yyyy-MM-dd", Nothing)
            addText($"{lisenseParts(0)}有效期限{lisenseParts(1)}")
            ' The comparison is strict, so on the expiry day itself Now.Date equals expDate and
            ' the licence still passes.
            If DateTime.Now.Date > expDate Then Return "False"
            Return user
        Catch ex As Exception
            addText($"讀取授權時發生錯誤: {ex.Message}")
            Return "False"
        End Try
    End Function

    Private Function VerifySignature(dataBase64 As String, signBase64 As String) As Boolean
        Try
            Dim data As Byte() = Convert.FromBase64String(dataBase64)
            Dim Sign As Byte() = Convert.FromBase64String(signBase64)
            ' VerifyData hashes the decoded payload bytes with SHA-256, not the Base64 text, and
            ' checks a PKCS#1 v1.5 signature.
            Using rsa As New RSACryptoServiceProvider()
                rsa.FromXmlString("<RSAKeyValue><Modulus>wiNlZmMoZjLEmrzrv42y/4QK5/Hd+WP9vHBMuVihGs8ZERf4dE5NwbKCHHUhMm81OmFGc+FJBLfyRqiD3m2K2t4Rq5TR6zCSHIfoSawuCzYdTP6MrXmB0cf3AYC+Yf+hSBlaDWZQ+LxsyGwmAjQcB+r/VikbxCDzg0YJLA5Z8Mlk4U04wpe/n33VnuA3sp1X17QrQJ6X+LKeNriJ1InS0K/dTdUmuq38fjoYYgtcbRlTAJ/LwkT55bEdcDTqHiEw8gxljRK2z8tW2kqtX4Cb/cT/692j08VcmMh+0wisFDTYVoNv0QeOXw5jFzra5SRqVpDyQasdpuQIRwZsVkz7/Q==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>")

                Using sha256 As SHA256 = SHA256.Create()
                    Return rsa.VerifyData(data, sha256, Sign)
                End Using
            End Using
        Catch
            ' Bad Base64 or any other error counts as an invalid signature.
            Return False
        End Try
    End Function

    Private Async Function restartStrategy(strInstId As String) As Task
        If cbStartWork.Checked Then
            Dim strategy As Strategy = Nothing
            dicStrategy.TryGetValue(strInstId, strategy)
            If strategy IsNot Nothing AndAlso strategy.active Then
                ' Cancellation is awaited before the lists are cleared, so startStrategy places
                ' new orders from empty lists.
                Await CancelAll(strInstId)
                strategy.lstBuyOrders.Clear()
                strategy.lstSellOrders.Clear()
                If cbResetFirstRef.Checked Then strategy.ref = strategy.priceInIndex
                Await startStrategy(strInstId)
            End If
        End If
    End Function

    Private Async Function startStrategy(strInstId As String) As Task
        Dim strategy As Strategy = Nothing
        dicStrategy.TryGetValue(strInstId, strategy)
        If strategy Is Nothing OrElse dicSession(strInstId) <> "2" Then Return
        If cbStartWork.Checked AndAlso strategy.active Then
            Dim semaphore As Threading.SemaphoreSlim
            ' Checking and adding under one lock means concurrent calls for the same id share a
            ' single semaphore.
            SyncLock dicInstIdSemaphores
                If Not dicInstIdSemaphores.ContainsKey(strInstId) Then
                    dicInstIdSemaphores.Add(strInstId, New Threading.SemaphoreSlim(1, 1))
                End If
                semaphore = dicInstIdSemaphores(strInstId)
            End SyncLock
            Await semaphore.WaitAsync()
            Try
                ' Prices always come from the strTMF snapshot, whatever strInstId is. A side with
                ' a price of zero is skipped, so bid 0 and ask 17000 renew only the sell orders.
                If dicQuote.ContainsKey(strTMF) Then
                    Dim snapShot As Quote = dicQuote(strTMF)
                    Dim listTask As New List(Of Task)
                    If snapShot.bid > 0 Then listTask.Add(renewStrategyBuyOrders(strategy, CInt(snapShot.bid), Nothing))
                    If snapShot.ask > 0 Then listTask.Add(renewStrategySellOrders(strategy, CInt(snapShot.ask), Nothing))
                    ' After 6 seconds a timeout is logged and the semaphore is released, but the
                    ' renew tasks are not cancelled.
                    Dim delayTask As Task = Task.Delay(6000)
                    Dim firstTask As Task = Await Task.WhenAny(delayTask, Task.WhenAll(listTask))
                    If firstTask Is delayTask Then addText($"{strInstId}訂單回報超時")
                End If
            Catch ex As Exception
                addText($"startStrategy: {strInstId} {ex.Message}")
            Finally
                semaphore.Release()
            End Try
        End If
    End Function
End Class
