' Nets a signed TX position against MX and TM positions of the opposite sign, tier by tier, then
' cancels leftover MX against leftover TM. SimulateOffset keeps three working counters and passes
' them ByRef to Offset_TX_MX_TM once per tier. Each tier therefore sees only what earlier tiers
' left, so the call order decides the result.
Option Strict On
Option Explicit On

Module ReciprocatePlanner

    ''' <summary>
    ''' 模擬一次「互相抵銷」處理：先做五層換算，殘餘 MX 與 TM 再抵銷。
    ''' </summary>
    ''' <param name="tx">目前 TX 口數（可正可負）</param>
    ''' <param name="mx">目前 MX 口數（可正可負）</param>
    ''' <param name="tm">目前 TM 口數（可正可負）</param>
    ''' <returns>
    ''' (tier4MX, tier3MX5TM, tier2MX10TM, tier1MX15TM, tier20TM, mxTmCancel, TX, (MX, TM))
    ''' </returns>

    Public Function SimulateOffset(tx As Integer, mx As Integer, tm As Integer) _
    As (tier4MX As Integer,
        tier3MX5TM As Integer,
        tier2MX10TM As Integer,
        tier1MX15TM As Integer,
        tier20TM As Integer,
        mxTmCancel As Integer,
        Tx_Final As Integer,
        MXTM_Final As (Integer, Integer))

        Dim remTX As Integer = tx
        Dim remMX As Integer = mx
        Dim remTM As Integer = tm

        Dim tier4MX As Integer = 0
        Dim tier3MX5TM As Integer = 0
        Dim tier2MX10TM As Integer = 0
        Dim tier1MX15TM As Integer = 0
        Dim tier20TM As Integer = 0
        Dim mxTmCancel As Integer = 0
        ' Tiers run from MX-heavy (4 MX per TX) to TM-only (20 TM per TX). Example: tx=2, mx=-5,
        ' tm=-12 gives tier4MX=1 (5\4), leaving tx=1, mx=-1, tm=-12; no later tier fits, so
        ' Tx_Final is 1.
        tier4MX = Offset_TX_MX_TM(remTX, remMX, remTM, 4, 0)

        tier3MX5TM = Offset_TX_MX_TM(remTX, remMX, remTM, 3, 5)

        tier2MX10TM = Offset_TX_MX_TM(remTX, remMX, remTM, 2, 10)

        tier1MX15TM = Offset_TX_MX_TM(remTX, remMX, remTM, 1, 15)

        tier20TM = Offset_TX_MX_TM(remTX, remMX, remTM, 0, 20)


        ' Only opposite signs cancel, at 1 MX per 5 TM, and a TM remainder smaller than 5 in size
        ' stays. Example: remMX=3, remTM=-12 gives 12\5=2 units, so mxTmCancel=2, MX becomes 1 and
        ' TM becomes -2.
        If remMX <> 0 AndAlso remTM <> 0 AndAlso Math.Sign(remMX) <> Math.Sign(remTM) Then
            Dim mxAbs As Integer = Math.Abs(remMX)
            Dim tmUnits As Integer = Math.Abs(remTM) \ 5
            Dim cancelCount As Integer = Math.Min(mxAbs, tmUnits)
            If cancelCount > 0 Then
                Dim mxSign As Integer = Math.Sign(remMX)
                mxTmCancel = mxSign * cancelCount
                remMX -= mxSign * cancelCount
                remTM += mxSign * 5 * cancelCount
            End If
        End If


        Return (tier4MX, tier3MX5TM, tier2MX10TM, tier1MX15TM, tier20TM, mxTmCancel, remTX, (remMX, remTM))
    End Function

    ''' <summary>
    ''' Returns the units taken, signed like wTX, and moves all three counters toward zero. A leg
    ''' with a nonzero per-unit amount must be strictly opposite in sign to wTX, otherwise nothing
    ''' is matched and 0 is returned.
    ''' </summary>
    Private Function Offset_TX_MX_TM(ByRef wTX As Integer,
                                ByRef wMX As Integer,
                                ByRef wTM As Integer,
                                mxPerUnit As Integer,
                                tmPerUnit As Integer) As Integer
        ' 傳回與 wTX 同向的對抗量（符號與其一致）；方向不允許則 0
        Dim matched As Integer = 0

        If wTX > 0 Then
            Dim allow As Boolean = True
            If mxPerUnit > 0 AndAlso wMX >= 0 Then allow = False
            If tmPerUnit > 0 AndAlso wTM >= 0 Then allow = False
            If allow Then
                Dim txAvail As Integer = wTX
                ' An unused leg gets Integer.MaxValue, so Math.Min is limited only by the legs
                ' this tier actually needs.
                Dim mxAvail As Integer = If(mxPerUnit = 0, Integer.MaxValue, Math.Abs(wMX) \ mxPerUnit)
                Dim tmAvail As Integer = If(tmPerUnit = 0, Integer.MaxValue, Math.Abs(wTM) \ tmPerUnit)
                Dim matchedPos As Integer = Math.Min(txAvail, Math.Min(mxAvail, tmAvail))
                If matchedPos > 0 Then
                    matched = matchedPos
                    wTX -= matchedPos
                    If mxPerUnit > 0 Then wMX += mxPerUnit * matchedPos
                    If tmPerUnit > 0 Then wTM += tmPerUnit * matchedPos
                End If
            End If

        ElseIf wTX < 0 Then
            Dim allow As Boolean = True
            If mxPerUnit > 0 AndAlso wMX <= 0 Then allow = False
            If tmPerUnit > 0 AndAlso wTM <= 0 Then allow = False
            If allow Then
                ' Mirrors the positive branch with every sign reversed: MX and TM must be positive
                ' and are reduced.
                Dim txAvail As Integer = Math.Abs(wTX)
                Dim mxAvail As Integer = If(mxPerUnit = 0, Integer.MaxValue, Math.Abs(wMX) \ mxPerUnit)
                Dim tmAvail As Integer = If(tmPerUnit = 0, Integer.MaxValue, Math.Abs(wTM) \ tmPerUnit)
                Dim matchedNeg As Integer = Math.Min(txAvail, Math.Min(mxAvail, tmAvail))
                If matchedNeg > 0 Then
                    matched = -matchedNeg
                    wTX += matchedNeg           ' TX 朝 0 方向移動
                    If mxPerUnit > 0 Then wMX -= mxPerUnit * matchedNeg
                    If tmPerUnit > 0 Then wTM -= tmPerUnit * matchedNeg
                End If
            End If
        End If

        Return matched
    End Function

End Module
