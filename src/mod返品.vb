' Builds a purchase-return slip row by row and then writes it with one insert. Each call to
' fncAdd返品明細 turns one split input row into a detail record in mlstM. Along the way it resolves
' the supplier, 帳合先 and department masters, expands set products into component rows in mlstBara
' through fncAdd返品バラ, and adds the line to the running header totals on gobjSITZ.mudtT through
' subAdd仕入合計. Every detail call rewrites the slip key in mudtKey, so the last row's values are the
' ones inserted. fnc返品_1伝票_Insert runs after the detail calls: it copies the lists into gobjSITZ,
' inserts with retries, and clears the header and lists so the next slip starts empty.
Option Explicit On
Option Strict On

Imports MyLib
Imports clsSITZ.ClsSITZ
Imports clsSYOHN.mclsSYOHN

Module mod返品
    ''' <summary>
    ''' Slip key shared by the detail calls, which overwrite it on each row, and by the insert,
    ''' which hands it to gobjSITZ. Its date is also read by the bara expansion for rate lookups.
    ''' </summary>
    Private mudtKey As Data_Key
    ''' <summary>
    ''' Detail rows of the current slip in input order. intLine is taken from the count of rows
    ''' already kept.
    ''' </summary>
    Private mlstM As New List(Of Data_M)
    ''' <summary>
    ''' Component rows from set expansion; each one carries its parent's intLine.
    ''' </summary>
    Private mlstBara As New List(Of Data_M)
    Private mlstT As New List(Of Data_T)
    ''' <summary>
    ''' Source record numbers of the rows taken into this slip, passed to fncReWriteFlg_C after a
    ''' successful insert. Zero-quantity rows are recorded here even though they add no detail.
    ''' </summary>
    Private mlstRecNum As New List(Of Long)
    ''' <summary>
    ''' Five per-rate price buckets, indices 0 to 4, filled by SetPriceAtTaxRate and summed by
    ''' Get合計税込額.
    ''' </summary>
    Private mudtRatePrice(4) As RatePrice
    ''' <summary>
    ''' Returns 0 on success. It returns -2, -3 or -4 when the supplier, department or 帳合先 lookup
    ''' fails and gblnErrOK is off; the row is then dropped. When gblnErrOK is on, the row is kept
    ''' but flagged and the code becomes -12, -13 or -14. A failed set expansion gives -11. A later
    ''' failure overwrites an earlier code. A nonzero intErrField flags the row without changing the
    ''' return value.
    ''' </summary>
    Public Function fncAdd返品明細(strRowData As String(), udtSYOHN As Data, intErrField As Integer) As Integer
        Dim udtM As Data_M = Nothing
        Dim i As Integer = 0
        Dim intKubn As Integer = 2
        Dim blnFound As Boolean
        Dim intSiire As Integer = 0
        Dim intTAXCOMP As Integer = 0
        Dim intTAXKUBN As Integer = 0
        Dim intCyouai As Integer = 0
        Dim intErr As Integer = 0

        Dim dec返品額1 As Decimal = 0
        Dim dec返品額2 As Decimal = 0

        ' A non-numeric amount field leaves the amount at 0, and an amount that is not positive
        ' keeps the master prices.
        If IsNumeric(strRowData(11)) Then dec返品額1 = CDec(strRowData(11))
        If IsNumeric(strRowData(12)) Then dec返品額2 = CDec(strRowData(12))

        ' Record type "53" gives slip class 12; every other type gives 2.
        If strRowData(0) = "53" Then intKubn = 12

        ' The product master supplies the default supplier only when gintDataKeta is below 60. A
        ' non-blank field 9 overrides it either way.
        If gintDataKeta < 60 Then
            intSiire = udtSYOHN.mintSIIRE
        End If

        '帳合先コード取得
        If Not String.IsNullOrWhiteSpace(strRowData(10)) Then
            intCyouai = CInt(strRowData(10))
        End If
        If Not String.IsNullOrWhiteSpace(strRowData(9)) Then
            intSiire = CInt(strRowData(9))
        End If

        ' When the row has no 帳合先, it is taken from the supplier master. A missing supplier is
        ' reported here as -4 or -14, before the main supplier lookup below.
        If intCyouai = 0 Then
            gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data() {New clsSIIRE.mclsSIIRE.Data}
            gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
            gobjSIIRE.mudtSIIRE(0).mintCD = intSiire
            blnFound = gobjSIIRE.fnc仕入先_get()
            If Not blnFound Then
                If gblnErrOK Then
                    intErr = -14
                Else
                    Return -4
                End If
            Else
                intCyouai = gobjSIIRE.mudtSIIRE(0).mintCYOUAI
            End If
        End If
        ' An explicit 帳合先 that differs from the supplier must exist in the supplier master; only
        ' its existence is checked, and its record is replaced by the next lookup.
        If Not intSiire = intCyouai AndAlso Not intCyouai = 0 Then
            gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data() {New clsSIIRE.mclsSIIRE.Data}
            gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
            gobjSIIRE.mudtSIIRE(0).mintCD = intCyouai
            blnFound = gobjSIIRE.fnc仕入先_get()
            If Not blnFound Then
                If gblnErrOK Then
                    intErr = -14
                Else
                    Return -4
                End If
            End If
        End If

        '仕入先マスタ取得
        gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data() {New clsSIIRE.mclsSIIRE.Data}
        ' The supplier is read again because the lookups above may have left the 帳合先's record in
        ' gobjSIIRE. This record supplies the tax settings, the 帳合先 when gint帳合先Type is 1, and the
        ' HAHOU and SOUGAKU values read further down.
        gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
        gobjSIIRE.mudtSIIRE(0).mintCD = intSiire
        blnFound = gobjSIIRE.fnc仕入先_get()
        If Not blnFound Then
            If gblnErrOK Then
                intErr = -12
            Else
                Return -2
            End If
        Else
            intTAXCOMP = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP
            intTAXKUBN = gobjSIIRE.mudtSIIRE(0).mintTAXKUBN
            If gint帳合先Type = 1 Then intCyouai = gobjSIIRE.mudtSIIRE(0).mintCYOUAI
        End If

        '部門マスタによる課税フラグの置き換え
        If udtSYOHN.mintSIRTAX = 9 Then
            ' A product tax class of 9 defers to the department master's purchase tax class.
            gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data() {New clsBUMON.mclsBUMON.Data}
            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = udtSYOHN.mintBUMON
            blnFound = gobjBumon.fnc部門_get()
            If Not blnFound Then
                If gblnErrOK Then
                    intErr = -13
                Else
                    Return -3
                End If
            End If
            udtSYOHN.mintSIRTAX = gobjBumon.mudtBUMON(0).mintSIRTAX
        End If

        ' A supplier with SOUGAKU 1 turns every class except 2 into class 1; for example, class 0
        ' becomes 1 and class 2 stays. The resulting class drives pricing, the N fields and the
        ' totals bucket in subAdd仕入合計.
        If gobjSIIRE.mudtSIIRE(0).mintSOUGAKU = 1 And Not udtSYOHN.mintSIRTAX = 2 Then udtSYOHN.mintSIRTAX = 1

        ' The key fields come from this row, so for a multi-row slip the last row's store,
        ' supplier, slip number and date win.
        mudtKey.intS_DATE = gintPC処理日
        mudtKey.intTENPO = CInt(strRowData(1))
        mudtKey.intKUBN = intKubn
        mudtKey.intSIIRE = intSiire
        ' Field 6 gets a "20" prefix to make an eight-digit date integer. If the first six
        ' characters of field 15 are a positive number, they replace it, and gint返品DDATE = 1
        ' replaces both with a fixed value. This date selects the tax rates below.
        mudtKey.intDDATE = CInt("20" & strRowData(6))
        '返品Keyのデバッグ時の日付チェック追加
        If Len(strRowData(15)) >= 6 Then
            Dim strDATE As String = strRowData(15).Substring(0, 6)
            If fncCheck_CInt(strDATE) > 0 Then
                mudtKey.intDDATE = CInt("20" & strDATE)
            End If
        End If
        If gint返品DDATE = 1 Then mudtKey.intDDATE = 20991231
        mudtKey.intDENP = CInt(strRowData(3))
        mudtKey.intCYOUAI = intCyouai

        ' The responsible person and machine serial go straight onto gobjSITZ, so they also
        ' reflect the last row added.
        gobjSITZ.mlngTANTO = CLng(strRowData(8))      '仕入.LSTTNコード

        gobjSITZ.mintTNMTNO = CInt(strRowData(2))     '仕入.LSTTNマシン通番

        'Ｍレコードへの書き込み
        udtM.intLine = mlstM.Count + 1
        udtM.intMKUBN = udtSYOHN.mintSETKUB   ' 行区分
        udtM.intBGYO = 0                                                      ' バラ行
        udtM.lngTANTO = gobjSITZ.mlngTANTO               ' 担当者コード
        udtM.intMAKER = udtSYOHN.mintMAKER               ' メーカーコード
        udtM.intBUMON = udtSYOHN.mintBUMON                           ' 部門コード
        udtM.lngJAN = udtSYOHN.mlngCD                ' ＪＡＮコード
        udtM.intTOKUBAI = 0                                       ' 特売商品
        udtM.intHAHOU = gobjSIIRE.mudtSIIRE(0).mintHAHOU                     ' 発注方法
        udtM.intITAK = udtSYOHN.mintITAK                 ' 委託コード
        udtM.intTAXKUBN = udtSYOHN.mintSIRTAX
        udtM.decKOSU = CDec(strRowData(5))                           ' 個数 '13073 一桁目も対応するように

        ' Master unit prices are the defaults; positive return amounts below replace them.
        udtM.decDKIN = udtSYOHN.mdecDKIN               ' 請求単価（税抜）仮単価
        udtM.decDKINS = udtSYOHN.mdecDKINS           ' 請求単価（税込）仮単価
        udtM.decUKIN = udtSYOHN.mdecUKIN               ' 売上単価（税抜）
        udtM.decUKINS = udtSYOHN.mdecUKINS           ' 売上単価（税込）


        ' Class 2 sets the tax-excluded and tax-included prices to the same amount, with no rate
        ' applied.
        If udtM.intTAXKUBN = 2 Then '11/17 原価と売価の判断。定価
            If 0 < dec返品額1 Then
                udtM.decDKINS = dec返品額1
                udtM.decDKIN = dec返品額1
            End If
            If 0 < dec返品額2 Then
                udtM.decUKINS = dec返品額2
                udtM.decUKIN = dec返品額2
            End If
        Else
            ' Amount 1 is the cost and is treated as tax-excluded. Its tax-included price is
            ' computed with the D tax number at the slip date.
            If 0 < dec返品額1 Then
                udtM.decDKIN = dec返品額1 '11/17
                udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE) '売上、仕入で端数処理を行うのは原価
            End If
            ' Amount 2 is the selling price and is treated as tax-included by default. When field
            ' 14 is "0", it is treated as tax-excluded instead and the included price is derived
            ' from it.
            If 0 < dec返品額2 Then
                udtM.decUKINS = dec返品額2
                udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intDDATE) '売上、仕入で端数処理を行うのは原価
                If Trim(strRowData(14)) = "0" Then
                    udtM.decUKIN = dec返品額2
                    udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intDDATE) '売上、仕入で端数処理を行うのは原価
                End If
            End If
        End If
        ' Line totals are price times quantity rounded to whole units, with separate rounding
        ' modes for cost and selling prices. For example, 98.5 × 3 = 295.5 becomes 295 or 296
        ' depending on the mode.
        udtM.decDKEI = fncRound(udtM.decDKIN * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decDKEIS = fncRound(udtM.decDKINS * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decUKEI = fncRound(udtM.decUKIN * udtM.decKOSU, 0, gintRound仕入_売価)
        udtM.decUKEIS = fncRound(udtM.decUKINS * udtM.decKOSU, 0, gintRound仕入_売価)         ' 売上金額（税込）
        udtM.intZKOSIN = 0                    ' 増減個数
        ' The N fields hold the tax-included values for class 1 and the tax-excluded values for
        ' every other class.
        If udtM.intTAXKUBN = 1 Then
            udtM.decDKINN = udtM.decDKINS
            udtM.decUKINN = udtM.decUKINS
            udtM.decDKEIN = udtM.decDKEIS
            udtM.decUKEIN = udtM.decUKEIS
        Else
            udtM.decDKINN = udtM.decDKIN
            udtM.decUKINN = udtM.decUKIN
            udtM.decDKEIN = udtM.decDKEI
            udtM.decUKEIN = udtM.decUKEI
        End If
        udtM.intchkDelete = 0
        ' A field error from the caller or any master lookup failure marks the row with 99999999,
        ' which also blocks set expansion and totals.
        If intErrField = 0 And intErr = 0 Then udtM.intERR = 0 Else udtM.intERR = 99999999
        '---------------------------------------　2007.01.16
        udtM.intGENKA = udtSYOHN.mintGENKA                           ' 原価率
        udtM.decTEIKA = udtSYOHN.mdecTEIKA                           ' 定価
        ' A positive field 16 overrides the master cost rate and list price. GENKA becomes the
        ' cost unit price rounded to an integer, and TEIKA takes the tax-included or tax-excluded
        ' selling price depending on gint定価Tax.
        If fncCheck_CLng(strRowData(16)) > 0 Then
            udtM.intGENKA = CInt(udtM.decDKIN)
            If gint定価Tax = 0 Then
                udtM.decTEIKA = udtM.decUKINS
            Else
                udtM.decTEIKA = udtM.decUKIN
            End If
        End If
        '---------------------------------------　2020/04/03　修正

        If gblnQFLA Then 'Ｍレコードの内容をカラーサイズ有りの時へ合わせる。
            ' Color and size fields are filled only under gblnQFLA; the unit name stays blank when
            ' the product has no unit code.
            udtM.intCOLOR_N = 1                        ' カラーN
            udtM.strNAME = udtSYOHN.mstrNM                     ' 商品名称
            udtM.decWDKIN = udtSYOHN.mdecIRISUU                     ' 入数

            If udtSYOHN.mintTANI > 0 Then
                udtM.strSIZENAME = fncGetNM_MyTable(gdtbTANI, udtSYOHN.mintTANI)             ' 単位
            Else
                udtM.strSIZENAME = ""             ' 単位
            End If
            udtM.intHINBAN_Flag = 0                                ' 品番有りフラグ
        End If
        ' Rates are looked up at the slip date, so the date override above also changes the rates
        ' stored here.
        udtM.intTAXNO = udtSYOHN.EffectiveTaxNo1
        udtM.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, mudtKey.intDDATE)
        udtM.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
        udtM.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, mudtKey.intDDATE)

        ' Only error-free set products with a nonzero quantity are expanded. A negative result
        ' flags the row and sets -11. A result of zero components turns the row into an ordinary
        ' line by resetting MKUBN.
        If udtSYOHN.mintSETKUB = 1 AndAlso udtM.intERR = 0 AndAlso Not udtM.decKOSU = 0 Then
            i = fncAdd返品バラ(udtM, udtSYOHN)
            If i < 0 Then
                udtM.intERR = 99999999
                intErr = -11
            ElseIf i = 0 Then
                udtM.intMKUBN = 0
            End If
        End If
        '2006.03.08　バラ個数エラー時でもＭレコードは作成する。
        If (0 <= i) Or gblnErrOK Then
            If Not udtM.decKOSU = 0 Then
                mlstM.Add(udtM)
            End If
            mlstRecNum.Add(glngNowRecNum)
        End If
        ' Only error-free rows with a nonzero quantity reach the header totals.
        If udtM.intERR = 0 And Not udtM.decKOSU = 0 Then Call subAdd仕入合計(udtM, udtSYOHN, intTAXCOMP, intTAXKUBN)

        Return intErr

    End Function

    ''' <summary>
    ''' Expands a set product into component rows. It returns the component count from the set
    ''' master; a zero or negative result from fncGetAll is passed back unchanged, and a component
    ''' missing from the product master gives -1. Components found before a miss remain in mlstBara.
    ''' </summary>
    Private Function fncAdd返品バラ(udtM As Data_M, udtSYOHN As Data) As Integer
        Dim blnMaster As Boolean = False
        Dim blnFound As Boolean
        Dim udtMB As Data_M = Nothing
        Dim j As Integer = 0
        Dim i As Integer = 0

        With gobjSETMF
            .mintKaisya = udtSYOHN.mintKAISYA
            .mintTenpo = udtSYOHN.mintTENPO
            .mlngCd = udtSYOHN.mlngCD
            ' With gintSyohnTenpoLock = 1, the set master is read under store 0 instead of the
            ' product's store.
            If gintSyohnTenpoLock = 1 Then .mintTenpo = 0
        End With

        j = gobjSETMF.fncGetAll()
        If j <= 0 Then Return j
        ' mudtSETMF is read from index 1 up to the returned count.
        For i = 1 To j
            gobjSYOHN.sub商品_Clear_All()
            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintNowKaisya      '商品マスタセット
                .mintTENPO = udtSYOHN.mintTENPO
                .mlngCD = gobjSETMF.mudtSETMF(i).mlngJAN
            End With
            blnFound = gobjSYOHN.fnc商品_get()
            ' blnMaster is never set to True here, so a component is written only when it is
            ' found.
            If blnFound = True Or blnMaster = True Then
                udtMB.intLine = udtM.intLine
                udtMB.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB   ' 行区分
                udtMB.intBGYO = gobjSETMF.mudtSETMF(i).mintGYO  ' バラ行
                udtMB.lngTANTO = udtM.lngTANTO '21/11/26 実行時の担当者コードをセットするよう変更
                udtMB.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER   ' メーカーコード
                udtMB.intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON                           ' 部門コード
                udtMB.lngJAN = gobjSETMF.mudtSETMF(i).mlngJAN       ' ＪＡＮコード
                udtMB.intTOKUBAI = 0                                       ' 特売商品
                udtMB.intHAHOU = udtM.intHAHOU                 ' 発注方法
                udtMB.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK              ' 委託コード
                udtMB.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
                ' Component quantity is the set-master quantity per set times the parent's
                ' returned quantity; for example, 2 per set × 3 sets gives 6. Prices come from the
                ' set master, not from the component's product master.
                udtMB.decKOSU = gobjSETMF.mudtSETMF(i).mdecKOSU * udtM.decKOSU  ' 個数 数量×セット個数
                udtMB.decDKIN = gobjSETMF.mudtSETMF(i).mdecDKIN            ' 仮単価（税抜）
                udtMB.decDKINS = gobjSETMF.mudtSETMF(i).mdecDKINS           ' 仮単価（税込）
                udtMB.decUKIN = gobjSETMF.mudtSETMF(i).mdecUKIN             ' 売上単価（税抜）
                udtMB.decUKINS = gobjSETMF.mudtSETMF(i).mdecUKINS           ' 売上単価（税込）
                udtMB.decDKEI = fncRound(udtMB.decDKIN * udtMB.decKOSU, 0, gintRound仕入_原価)          ' 仮金額（税抜）
                udtMB.decDKEIS = fncRound(udtMB.decDKINS * udtMB.decKOSU, 0, gintRound仕入_原価)          ' 仮金額（税込）
                udtMB.decUKEI = fncRound(udtMB.decUKIN * udtMB.decKOSU, 0, gintRound仕入_売価)        ' 売上金額（税抜）
                udtMB.decUKEIS = fncRound(udtMB.decUKINS * udtMB.decKOSU, 0, gintRound仕入_売価)        ' 売上金額（税込）
                udtMB.intZKOSIN = 0                    ' 増減個数
                ' The N fields follow the parent product's tax class (0 gives tax-excluded), not
                ' the component's class.
                If udtSYOHN.mintSIRTAX = 0 Then
                    udtMB.decDKINN = udtMB.decDKIN
                    udtMB.decUKINN = udtMB.decUKIN
                    udtMB.decDKEIN = udtMB.decDKEI
                    udtMB.decUKEIN = udtMB.decUKEI
                Else
                    udtMB.decDKINN = udtMB.decDKINS
                    udtMB.decUKINN = udtMB.decUKINS
                    udtMB.decDKEIN = udtMB.decDKEIS
                    udtMB.decUKEIN = udtMB.decUKEIS
                End If
                udtMB.intchkDelete = 0

                '21/06/03 部門による課税区分の見直し
                If udtMB.intTAXKUBN = 9 Then
                    ' A component with class 9 takes its department's class only when the
                    ' department is found; otherwise it stays 9.
                    gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data() {New clsBUMON.mclsBUMON.Data}
                    gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                    gobjBumon.mudtBUMON(0).mintCD = udtMB.intBUMON
                    If gobjBumon.fnc部門_get() = True Then udtMB.intTAXKUBN = gobjBumon.mudtBUMON(0).mintSIRTAX
                End If

                ' Rates use the slip date already stored in mudtKey by fncAdd返品明細.
                udtMB.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                udtMB.decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)
                udtMB.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                udtMB.decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)

                '-----------------------------------------------------------------------

                ' バラＭに書込む
                mlstBara.Add(udtMB)
            Else
                j = -1
                Exit For
            End If
        Next
        Return j
    End Function

    ''' <summary>
    ''' Writes the accumulated slip once, after all rows for the slip have been added. Returns
    ''' whether the insert succeeded; the state is cleared either way.
    ''' </summary>
    Public Function fnc返品_1伝票_Insert() As Boolean
        Dim blnOK As Boolean = False
        Dim i As Integer

        ' ReDim to Count gives Count + 1 elements and CopyTo starts at 1, so index 0 stays empty
        ' and the arrays are 1-based. With 3 details, mudtM has 4 elements and mintM_udt_Max
        ' becomes 3.
        ReDim gobjSITZ.mudtM(mlstM.Count)
        ReDim gobjSITZ.mudtMB(mlstBara.Count)
        mlstM.CopyTo(gobjSITZ.mudtM, 1)
        mlstBara.CopyTo(gobjSITZ.mudtMB, 1)
        ' The input slip number is replaced by a sequence number when gintDataKeta is below 60 or
        ' the number is at or below gint自動伝票番号.
        If gintDataKeta < 60 Or mudtKey.intDENP <= gint自動伝票番号 Then
            gobjCommDB.pfcGetSirtzSEQ_999()
            mudtKey.intDENP = gobjCommDB.mintSirtzSEQ_999
        End If

        gobjSITZ.mudtKey = mudtKey
        With gobjSITZ
            .mintKaisya = gintNowKaisya
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjSITZ.mudtM.Length - 1
            .mintMB_udt_Max = gobjSITZ.mudtMB.Length - 1
        End With

        ' gintPackType 1 sets DENPR on the header before the insert.
        If gintPackType = 1 Then gobjSITZ.mudtT.intDENPR = 1

        ' Makes up to three attempts, pausing 5 seconds after each failure except the last. The
        ' loop leaves i at the attempt count, which the log reports.
        For i = 1 To 3
            blnOK = gobjSITZ.FncSITZ_Insert_Syori()
            If blnOK Or i = 3 Then
                Exit For
            Else
                System.Threading.Thread.Sleep(5000)
            End If
        Next

        ' Success flags the source records; failure adds the detail count to gint書込失敗件数.
        If blnOK Then
            Call fncReWriteFlg_C(mlstRecNum)
        Else
            gint書込失敗件数 += gobjSITZ.mintM_udt_Max
        End If
        Write_Log("返品Insert", "返品Insert Ret=" & blnOK.ToString & "  リトライ回数=" & i.ToString & "  明細件数=" & gobjSITZ.mintM_udt_Max.ToString & "  バラ件数=" & gobjSITZ.mintMB_udt_Max.ToString)

        ' Header totals and row lists are cleared after every outcome, so rows from a failed slip
        ' are not carried into the next one.
        Call subClearT()

        Call subClear返品()

        Return blnOK
    End Function
    ''' <summary>
    ''' Adds one detail to the header totals on gobjSITZ.mudtT and recomputes the header tax from
    ''' all lines so far. Every call rewrites the derived fields, so their values after the last
    ''' line describe the whole slip.
    ''' </summary>
    Private Sub subAdd仕入合計(udtM As Data_M, udtSYOHN As Data, intTAXCOMP As Integer, intTAXKUBN As Integer)
        Dim dec消費税額 As Decimal = 0

        With gobjSITZ

            .mudtT.lngTANTO = udtM.lngTANTO
            .mudtT.decTKOSU = .mudtT.decTKOSU + udtM.decKOSU
            .mudtT.decTDKEI = .mudtT.decTDKEI + udtM.decDKEI      ' 仮請求金額（税抜）
            .mudtT.decTDKEIS = .mudtT.decTDKEIS + udtM.decDKEIS     ' 仮請求金額（税込）
            .mudtT.decTDKEIN = .mudtT.decTDKEIN + udtM.decDKEIN     ' 仮請求金額（内税）
            .mudtT.decTUKEI = .mudtT.decTUKEI + udtM.decUKEI      ' 売上金額（税抜）
            .mudtT.decTUKEIS = .mudtT.decTUKEIS + udtM.decUKEIS     ' 売上金額（税込）
            .mudtT.decTUKEIN = .mudtT.decTUKEIN + udtM.decUKEIN     ' 売上金額（内税）

            ' The bucket follows the product's class after department and SOUGAKU replacement.
            ' Class 0 lines also feed the rate buckets used for the tax amount. Classes 1 and 2 go
            ' to their own bases, and any other class reaches only the plain totals.
            Select Case udtSYOHN.mintSIRTAX
                Case 0
                    .mudtT.decSZEI_TAISYO_D = .mudtT.decSZEI_TAISYO_D + udtM.decDKEI ' 仮請求金額（売上課税）
                    .mudtT.decSZEI_TAISYO_U = .mudtT.decSZEI_TAISYO_U + udtM.decUKEI ' 売上金額（売上課税）
                    SetPriceAtTaxRate(udtM, mudtRatePrice)
                Case 1
                    .mudtT.decUZEI_TAISYO_D = .mudtT.decUZEI_TAISYO_D + udtM.decDKEI
                    .mudtT.decUZEI_TAISYO_U = .mudtT.decUZEI_TAISYO_U + udtM.decUKEI
                Case 2
                    .mudtT.decHZEI_TAISYO_D = .mudtT.decHZEI_TAISYO_D + udtM.decDKEI
                    .mudtT.decHZEI_TAISYO_U = .mudtT.decHZEI_TAISYO_U + udtM.decUKEI
            End Select

            ' Tax is recomputed from all rate buckets using the supplier's TAXCOMP setting.
            dec消費税額 = Get合計税込額(mudtRatePrice, intTAXCOMP)
            .mudtT.decNEBIKI = 0
            .mudtT.decSORYO = 0
            ' For supplier TAXKUBN 1, the tax is the Get合計税込額 result minus the class 0 cost base;
            ' otherwise the header tax is zero.
            If intTAXKUBN = 1 Then
                .mudtT.decTAXKIN = dec消費税額 - .mudtT.decSZEI_TAISYO_D          ' 外税：消費税＝消費税-売上課税対象(仮伝)_単価
            Else
                .mudtT.decTAXKIN = 0          ' 消費税
            End If
            .mudtT.intITAK = udtM.intITAK             ' 委託区分

            .mudtT.decSKEI = 0           ' 成約金額
            .mudtT.lngTEGATA = 0        ' 手形金額
            .mudtT.intTEDATE = 0        ' 手形期日
            .mudtT.decTESURYO = 0        ' 手数料
            .mudtT.lngZAN = 0           ' 繰越残

            .mudtT.strMEMO = ""          ' メモ
            ' The K fields copy the running D totals and tax.
            .mudtT.decTKKEI = .mudtT.decTDKEI            ' 仮請求金額（税抜）（課税）
            .mudtT.decTKKEIS = .mudtT.decTDKEIS           ' 仮請求金額（税込）（課税）
            .mudtT.decTKKEIN = .mudtT.decTDKEIN           ' 仮請求金額（内税）（課税）
            .mudtT.decSZEI_TAISYO_K = .mudtT.decSZEI_TAISYO_D
            .mudtT.decTPKEIN = 0          ' 売上金額（内税）（課税）
            .mudtT.decTAXKKIN = .mudtT.decTAXKIN          ' 仮請求消費税（課税）
        End With
    End Sub
    ''' <summary>
    ''' Empties the per-slip lists and all five rate buckets, so amounts from one slip do not leak
    ''' into the next; fnc返品_1伝票_Insert calls it after every insert.
    ''' </summary>
    Public Sub subClear返品()
        If mlstM IsNot Nothing Then
            mlstM.Clear()
        End If
        If mlstBara IsNot Nothing Then
            mlstBara.Clear()
        End If
        If mlstRecNum IsNot Nothing Then
            mlstRecNum.Clear()
        End If

        For i As Integer = 0 To mudtRatePrice.Length - 1
            mudtRatePrice(i).decTaxRate = Nothing
            mudtRatePrice(i).decPrice = Nothing
        Next
    End Sub


End Module
