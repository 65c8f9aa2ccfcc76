''' <summary>
''' Collects the detail rows of one return slip from split CSV lines and writes the slip to the
''' database. Each fncAdd返品明細Mate2 call fills in the shared key and builds one detail row. For set
''' products it also expands the components into a separate list. It adds error-free, non-zero rows
''' into the slip totals held on gobjSITZ.mudtT. fnc返品Mate2_1伝票_Insert then copies the collected
''' lists into gobjSITZ, writes with retries, marks the source records and clears the lists. The
''' next slip can then start from an empty state.
''' </summary>
Module mod返品Mate2

    ''' <summary>
    ''' Slip key shared by every row of the current slip; each detail call overwrites it, so the
    ''' values from the last row added are the ones written.
    ''' </summary>
    Private mudtKey As clsSITZ.ClsSITZ.Data_Key            ' key情報
    ''' <summary>
    ''' Detail rows of the current slip in arrival order; Count + 1 gives the next row's line
    ''' number.
    ''' </summary>
    Private mlstM As New List(Of clsSITZ.ClsSITZ.Data_M)
    ''' <summary>
    ''' Component rows of set products, filled by fncAdd返品バラ and written as the slip's component
    ''' array.
    ''' </summary>
    Private mlstBara As New List(Of clsSITZ.ClsSITZ.Data_M)
    Private mlstT As New List(Of clsSITZ.ClsSITZ.Data_T)
    ''' <summary>
    ''' Source record numbers of the rows accepted into this slip, passed to fncReWriteFlg_C only
    ''' after a successful write.
    ''' </summary>
    Private mlstRecNum As New List(Of Long)
#Region "Rateと実額　より　消費税額の合計を求める"
    ''' <summary>
    ''' Five per-rate slots (indexes 0 to 4) filled by SetPriceAtTaxRate for taxable rows and read
    ''' by Get合計税込額; subClear返品Mate2 zeroes them between slips.
    ''' </summary>
    Private mudtRatePrice(4) As RatePrice
#End Region

    ''' <summary>
    ''' 返品Mate2の明細部を合計に書込む
    ''' </summary>
    ''' <param name="strRowData">CSVの行を「,」で分割したデータ</param>
    ''' <param name="udtSYOHN">クラス：商品(読込済み)</param>
    ''' <param name="intErrField"></param>
    ''' <returns>0=エラーなし、0>エラーあり</returns>
    Public Function fncAdd返品明細Mate2(strRowData() As String, udtSYOHN As clsSYOHN.mclsSYOHN.Data, intErrField As Integer) As Integer
        Dim strWk As String = fncMake1Line(strRowData)

        Dim udtM As New clsSITZ.ClsSITZ.Data_M
        Dim intSIIRE As Integer = Nothing
        Dim intKUBN As Integer = 2        '返品
        Dim intTAXCOMP As Integer = 0
        Dim intTAXKUBN As Integer = 0
        Dim intBARA As Integer = 0
        Dim intCyousai As Integer = 0
        Dim intErr As Integer = 0

        Dim decZKIN_T As Decimal = 0
        Dim decZKIN_D As Decimal = 0

        ' Only numeric price fields are parsed; anything else leaves 0, and the price blocks below
        ' replace master prices only when the value is positive.
        If IsNumeric(strRowData(11)) Then
            decZKIN_T = CDec(strRowData(11))
        End If

        If IsNumeric(strRowData(12)) Then
            decZKIN_D = CDec(strRowData(12))
        End If

        ' Record type "53" switches the category from 2 to 12; every other type keeps 2.
        If strRowData(0) = "53" Then
            intKUBN = 12              '返品(外税商品値引)
        End If

        ' Blank fields leave 0; a non-blank, non-numeric value makes CInt throw instead of
        ' returning an error code.
        If Not String.IsNullOrWhiteSpace(strRowData(10)) Then
            intCyousai = CInt(strRowData(10))
        End If

        If Not String.IsNullOrWhiteSpace(strRowData(9)) Then
            intSIIRE = CInt(strRowData(9))
        End If
        ' When gintDataKeta is below 60, the product master's supplier replaces any supplier read
        ' from field 9.
        If CInt(gintDataKeta) < 60 Then
            intSIIRE = udtSYOHN.mintSIIRE
        End If
        ' The account supplier is only checked for existence when it is non-zero and differs from
        ' the supplier; it is not used for anything else here. On a miss, -14 is recorded if
        ' errors are tolerated, otherwise the call returns -4 and no row is kept.
        If intSIIRE <> intCyousai Then
            '帳合先とは違う仕入先の場合仕入先マスタを更新、参照する
            If intCyousai <> 0 Then
                gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
                gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
                gobjSIIRE.mudtSIIRE(0).mintCD = intCyousai
                If gobjSIIRE.fnc仕入先_get = False Then
                    If gblnErrOK Then
                        intErr = -14
                    Else
                        Return -4
                    End If
                End If
            End If
        End If

        ' This lookup runs last so gobjSIIRE holds the supplier's own record, which later supplies
        ' the total-display mode and intHAHOU. If it fails, -12 is recorded when errors are
        ' tolerated; otherwise the call returns -2.
        gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
        gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
        gobjSIIRE.mudtSIIRE(0).mintCD = intSIIRE
        If gobjSIIRE.fnc仕入先_get = False Then
            If gblnErrOK Then
                intErr = -12
            Else
                Return -2
            End If
        Else
            intTAXCOMP = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP
            intTAXKUBN = gobjSIIRE.mudtSIIRE(0).mintTAXKUBN
            ' With gint帳合先Type = 1, the account code comes from the supplier master and overrides
            ' field 10.
            If gint帳合先Type = 1 Then
                intCyousai = gobjSIIRE.mudtSIIRE(0).mintCYOUAI
            End If

        End If

        ' Tax class 9 defers to the department's purchase tax class (-13 or -3 when the department
        ' is missing). The replaced value on udtSYOHN is what later steps and subAdd仕入合計 read.
        If udtSYOHN.mintSIRTAX = 9 Then
            gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = udtSYOHN.mintBUMON
            If gobjBumon.fnc部門_get = False Then
                If gblnErrOK Then
                    intErr = -13
                Else
                    Return -3
                End If
            End If
            udtSYOHN.mintSIRTAX = gobjBumon.mudtBUMON(0).mintSIRTAX
        End If

        ' A supplier using total display (1) turns every class except 2 into class 1, so such rows
        ' are treated as tax-included.
        If gobjSIIRE.mudtSIIRE(0).mintSOUGAKU = 1 And (udtSYOHN.mintSIRTAX <> 2) Then
            '総額表示方式が「総額(税込)」の場合で非課税以外の場合
            udtSYOHN.mintSIRTAX = 1
        End If

        ' The key is rebuilt from each row: processing date, store from field 1, category,
        ' supplier, date, slip number from field 3 and account code.
        mudtKey.intS_DATE = gintPC処理日
        mudtKey.intTENPO = CInt(strRowData(1))
        ' 分類区分
        mudtKey.intKUBN = intKUBN
        mudtKey.intSIIRE = intSIIRE      '仕入先CD
        '入力日 ﾌｫｰﾏｯﾄ取得 Start
        mudtKey.intDDATE = CInt("20" & strRowData(6))
        ' When field 15 has at least six characters and its first six parse to a positive number,
        ' that value replaces the field 6 date by the same "20" prefix rule.
        If Len(strRowData(15)) >= 6 Then
            Dim strTDATE As String = strRowData(15).Substring(0, 6)

            If fncCheck_CInt(strTDATE) > 0 Then
                mudtKey.intDDATE = CInt("20" & strTDATE)
            End If
        End If

        ' Setting gint返品DDATE = 1 forces a fixed constant date, and tax rates below are looked up
        ' with that date.
        If gint返品DDATE = 1 Then
            mudtKey.intDDATE = 20991231
        End If
        '入力日 ﾌｫｰﾏｯﾄ取得 End
        mudtKey.intDENP = CInt(strRowData(3))  '伝票NO
        mudtKey.intCYOUAI = intCyousai
        ' Staff and shipment numbers are stored on gobjSITZ itself, so the last row's values are
        ' the ones written.
        gobjSITZ.mlngTANTO = CLng(strRowData(8))           '担当者
        gobjSITZ.mintTNMTNO = CInt(strRowData(2))          '出荷No(取込№)

        ' Line numbers are 1-based and count only rows added to mlstM; a skipped zero-quantity row
        ' lets the next row reuse the number.
        udtM.intLine = mlstM.Count + 1                            ' 行番号
        udtM.intMKUBN = udtSYOHN.mintSETKUB                       '（取引区分）商品マスタをセット
        udtM.intBGYO = 0                                          '（明細行）
        udtM.lngTANTO = gobjSITZ.mlngTANTO
        udtM.intMAKER = udtSYOHN.mintMAKER
        udtM.intBUMON = udtSYOHN.mintBUMON                        ' 部門CD
        udtM.lngJAN = udtSYOHN.mlngCD                             ' JANCD
        udtM.intTOKUBAI = 0
        udtM.intHAHOU = gobjSIIRE.mudtSIIRE(0).mintHAHOU
        udtM.intITAK = udtSYOHN.mintITAK                          ' 委託
        udtM.intTAXKUBN = udtSYOHN.mintSIRTAX                     ' 税区分
        udtM.decKOSU = CDec(strRowData(5))                        ' 個数
        udtM.decDKIN = udtSYOHN.mdecDKIN                          ' 原単価
        udtM.decDKINS = udtSYOHN.mdecDKINS                        ' 原単価(税込)
        udtM.decUKIN = udtSYOHN.mdecUKIN                          ' 売単価
        udtM.decUKINS = udtSYOHN.mdecUKINS                        ' 売単価(税込)

        '内税の場合、仕切金額をそのまま使用
        If udtM.intTAXKUBN = 2 Then

            ' For class 2 a positive CSV price is copied into both the excluded and included
            ' fields with no tax conversion.
            If 0 < decZKIN_T Then
                udtM.decDKINS = decZKIN_T
                udtM.decDKIN = decZKIN_T                        ' 原単価 
            End If

            If 0 < decZKIN_D Then
                udtM.decUKINS = decZKIN_D
                udtM.decUKIN = decZKIN_D
            End If

        Else

            ' For other classes the field 11 cost is taken as tax-excluded, and the included cost
            ' is derived with the D tax number at the slip date.
            If 0 < decZKIN_T Then
                udtM.decDKIN = decZKIN_T                        ' 原単価
                udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If

            ' The field 12 sale price is normally taken as tax-included and the excluded price
            ' derived. When field 14 is "0", it is taken as tax-excluded and the included price
            ' derived instead.
            If 0 < decZKIN_D Then
                udtM.decUKINS = decZKIN_D
                udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intDDATE)
                If Trim(strRowData(14)) = "0" Then
                    udtM.decUKIN = decZKIN_D
                    udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intDDATE)
                End If
            End If
        End If


        ' Totals are unit price times quantity rounded to zero decimals with the purchase rounding
        ' modes. For example, 123.4 × 3 = 370.2 becomes 370 or 371 depending on gintRound仕入_原価.
        udtM.decDKEI = fncRound(udtM.decDKIN * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decDKEIS = fncRound(udtM.decDKINS * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decUKEI = fncRound(udtM.decUKIN * udtM.decKOSU, 0, gintRound仕入_売価)
        udtM.decUKEIS = fncRound(udtM.decUKINS * udtM.decKOSU, 0, gintRound仕入_売価)

        udtM.intZKOSIN = 0                                        ' 前回個数

        ' 含み計算用(原価)
        If udtM.intTAXKUBN = 1 Then
            ' The N fields hold the amounts used for the inclusive calculation: tax-included
            ' values for class 1, tax-excluded values for every other class.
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
        ' Any field error from the caller or any tolerated lookup error marks the row with
        ' 99999999. Such rows are neither expanded nor totalled.
        If intErrField = 0 And intErr = 0 Then
            udtM.intERR = 0
        Else
            udtM.intERR = 99999999
        End If


        udtM.strHINBAN = udtSYOHN.mstrHINBAN                      ' 品番
        udtM.intCOLONO = udtSYOHN.mintCOLONO
        udtM.intSIZENO = udtSYOHN.mintSIZENO
        udtM.intKISETU = udtSYOHN.mintKISETU

        ' The previous-amount fields start equal to the current totals because a new return row
        ' has no earlier state.
        udtM.decKKEI = udtM.decDKEI
        udtM.decKKEIS = udtM.decDKEIS                             ' 前回仕切金額(税込)
        udtM.decKKEIN = udtM.decDKEIN                             ' 前回仕切金額(含)
        udtM.decPKEIN = 0                                         ' 前回発注金額(含)

        If gblnColorNameType = True Then
            udtM.strCOLONAME = udtSYOHN.mstrCOLOR                   ' カラー名称
        Else
            '色名称_Customテーブルより
            udtM.strCOLONAME = CStr(fncGetNM_MyTable(gdtbCOLOR, udtSYOHN.mintCOLONO))
            ' Names from the custom tables are cut to 10 bytes to fit the row field.
            udtM.strCOLONAME = fncTrimByteSize(udtM.strCOLONAME, 10)
        End If

        If gblnSizeNameType = True Then
            udtM.strSIZENAME = udtSYOHN.mstrSSIZE                     ' サイズ名称
        Else
            'サイズ名称_Customテーブルより
            udtM.strSIZENAME = CStr(fncGetNM_MyTable(gdtbSIZE, udtSYOHN.mintSIZENO))
            udtM.strSIZENAME = fncTrimByteSize(udtM.strSIZENAME, 10)
        End If

        udtM.intHDenp = 0                                         ' 複写時 返品加算フラグ
        udtM.intJAN_Flag = 0                                      ' JAN入力フラグ
        udtM.intHINBAN_Flag = 0                                   ' 品番マスタなしフラグ
        udtM.intTAG_Flag = 0                                      ' タグ対象品フラグ
        udtM.intNDATE = 0                                         ' 値下ＤＡＴＥ
        udtM.lngJan_Old = 0                                       ' 前回JAN
        udtM.decZKOSU_Old = 0                                     ' 前回個数
        udtM.decZDKEI_Old = 0                                     ' 前回原価計
        udtM.decZUKEI_Old = 0                                     ' 前回売価計

        udtM.intHINBAN_N = udtSYOHN.mintHINBAN_N
        udtM.intCOLOR_N = udtSYOHN.mintCOLOR_N

        udtM.intGENKA = udtSYOHN.mintGENKA                        ' 原価方式
        udtM.decTEIKA = udtSYOHN.mdecTEIKA                        ' 定価
        ' A positive field 16 replaces the costing value with the cost unit price and the list
        ' price with the sale price. gint定価Tax = 0 picks the tax-included sale price; any other
        ' value picks the tax-excluded one.
        If fncCheck_CLng(strRowData(16)) > 0 Then
            udtM.intGENKA = udtM.decDKIN
            If gint定価Tax = 0 Then
                udtM.decTEIKA = udtM.decUKINS
            Else
                udtM.decTEIKA = udtM.decUKIN
            End If

        End If
        ' Tax numbers and rates are resolved for the slip date, so the date steps above must run
        ' first.
        udtM.intTAXNO = udtSYOHN.EffectiveTaxNo1
        udtM.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, mudtKey.intDDATE)

        udtM.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
        udtM.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, mudtKey.intDDATE)

        ' バラでバラ登録フラグONかつバラ明細発生は明細ではなくバラテーブルの方に
        ' コピーする！
        ' よってこのタイミングでは、バラに入れて、明細にはまだ入れない
        If udtSYOHN.mintSETKUB = 1 AndAlso udtM.intERR = 0 _
            AndAlso udtM.decKOSU <> 0 Then
            ' Only error-free set products with non-zero quantity are expanded; the component rows
            ' go to mlstBara, and the set row itself is still added below.
            intBARA = fncAdd返品バラ(udtM, udtSYOHN)
            If intBARA < 0 Then          '何かしらのエラーがあった場合（エラーは引数受取チェックのみなので、通常はない）
                '明細のエラーフラグをONに
                udtM.intERR = 99999999
                intErr = -11
            End If

            ' Zero components means no set, so the category is reset to 0.
            If intBARA = 0 Then
                '一つもバラが無かったらセットは無し
                ''消化分類区分を0にする
                udtM.intMKUBN = 0
            End If
        End If
        'エラー時は明細に登録する
        If 0 <= intBARA Or gblnErrOK Then
            '個数=0は無効仕入なのでスルー
            If udtM.decKOSU <> 0 Then
                ' 内訳明細に加算
                mlstM.Add(udtM)
            End If

            ' レコード番号保持
            mlstRecNum.Add(glngNowRecNum)
        End If
        ' 内訳合計に加算
        If udtM.intERR = 0 And udtM.decKOSU <> 0 Then
            ' The row joins mlstM when expansion did not fail or errors are tolerated, and only if
            ' its quantity is non-zero. Its record number is kept either way, so zero-quantity
            ' records are still flagged after a write. Only error-free, non-zero rows reach the
            ' totals.
            subAdd仕入合計(udtM, udtSYOHN, intTAXCOMP, intTAXKUBN)
        End If

        ' Returns 0 when clean, or the last tolerated negative error code.
        fncAdd返品明細Mate2 = intErr
    End Function

    ''' <summary>
    ''' 返品バラ追加(固定店Lockあり)
    ''' </summary>
    ''' <param name="udtM">（ByVal）クラス：明細(読込済み)</param>
    ''' <param name="udtSYOHN">（ByVal）クラス：商品(読込済み)</param>
    ''' <returns>0=対象無し、1以上=件数、0>エラー</returns>
    Private Function fncAdd返品バラ(udtM As clsSITZ.ClsSITZ.Data_M, udtSYOHN As clsSYOHN.mclsSYOHN.Data) As Integer

        ' Reads every component of the set product from gobjSETMF. Each component is looked up in
        ' the product master and turned into one mlstBara row. Returns the component count, 0 for
        ' none, or a negative value on failure.
        Dim blnOK As Boolean = False
        Dim blnRet As Boolean
        Dim intSETMFCount As Integer = Nothing
        Dim intSETMFNow As Integer = Nothing
        Dim intBarasu As Integer = Nothing
        Dim udtB As New clsSITZ.ClsSITZ.Data_M
        Dim strNAME As String = ""
        Dim intLENMAX As Integer = 10
        ' With gintSyohnTenpoLock = 1 the set master is searched with store 0, so one set
        ' definition serves every store.
        With gobjSETMF
            .mintKaisya = udtSYOHN.mintKAISYA
            .mintTenpo = udtSYOHN.mintTENPO
            .mlngCd = udtSYOHN.mlngCD

            If gintSyohnTenpoLock = 1 Then
                .mintTenpo = 0
            End If
        End With

        intSETMFCount = gobjSETMF.fncGetAll
        ' Zero or a negative count is returned unchanged; the caller treats 0 as "not a set" and
        ' negative as an error.
        If intSETMFCount <= 0 Then
            '一件も無かった
            Return intSETMFCount
        End If

        ' The set master array is read from index 1 up to the count returned by fncGetAll.
        For intSETMFNow = 1 To intSETMFCount  '該当するセットの数だけループ

            ' Each component overwrites gobjSYOHN.mudtSYOHN(0), so that shared record is left
            ' holding the last component looked up.
            gobjSYOHN.sub商品_Clear_All()
            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintNowKaisya
                .mintTENPO = udtSYOHN.mintTENPO
                .mlngCD = gobjSETMF.mudtSETMF(intSETMFNow).mlngJAN
            End With
            blnRet = gobjSYOHN.fnc商品_get()
            If blnRet = True Or blnOK = True Then
                '売担区分などはもともとのセットのもの（後で渡されてくる）
                udtB.intLine = udtM.intLine                  ' 行番号
                udtB.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
                udtB.intBGYO = gobjSETMF.mudtSETMF(intSETMFNow).mintGYO ' 明細行（バラ順）
                udtB.lngTANTO = udtM.lngTANTO                ' 担当者
                udtB.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
                udtB.intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON             ' 部門CD
                udtB.lngJAN = gobjSETMF.mudtSETMF(intSETMFNow).mlngJAN ' JANCD
                udtB.intTOKUBAI = 0
                udtB.intHAHOU = udtM.intHAHOU
                udtB.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
                udtB.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX ' 課税区分
                ' Component quantity is the per-set quantity times the returned set quantity; for
                ' example, 2 per set × 3 sets gives 6.
                udtB.decKOSU = gobjSETMF.mudtSETMF(intSETMFNow).mdecKOSU * udtM.decKOSU  ' 個数

                '仕入単価,売り単価はDKIN,UKINから求める
                '  仕入単価、売り単価
                '  DKIN,DKINS, UKIN,UKINS
                '     --> (SETMFより)
                udtB.decDKIN = gobjSETMF.mudtSETMF(intSETMFNow).mdecDKIN       ' 原単価
                ' Component unit prices come from the set master, not from the component's product
                ' master.
                udtB.decDKINS = gobjSETMF.mudtSETMF(intSETMFNow).mdecDKINS     ' 原単価(税込)
                udtB.decUKIN = gobjSETMF.mudtSETMF(intSETMFNow).mdecUKIN       ' 売単価
                udtB.decUKINS = gobjSETMF.mudtSETMF(intSETMFNow).mdecUKINS     ' 売単価(税込)

                ' Component totals use the same rounding modes as detail rows.
                udtB.decDKEI = fncRound(udtB.decDKIN * udtB.decKOSU, 0, gintRound仕入_原価)
                udtB.decDKEIS = fncRound(udtB.decDKINS * udtB.decKOSU, 0, gintRound仕入_原価)
                udtB.decUKEI = fncRound(udtB.decUKIN * udtB.decKOSU, 0, gintRound仕入_売価)
                udtB.decUKEIS = fncRound(udtB.decUKINS * udtB.decKOSU, 0, gintRound仕入_売価)

                udtB.intZKOSIN = 0                           ' 前回個数

                ' 含み計算用(返品バラ)
                If udtSYOHN.mintSIRTAX = 1 Then
                    ' The N-field choice follows the parent set product's tax class, not the
                    ' component's own class.
                    udtB.decDKINN = udtB.decDKINS
                    udtB.decUKINN = udtB.decUKINS
                    udtB.decDKEIN = udtB.decDKEIS
                    udtB.decUKEIN = udtB.decUKEIS

                Else
                    udtB.decDKINN = udtB.decDKIN
                    udtB.decUKINN = udtB.decUKIN
                    udtB.decDKEIN = udtB.decDKEI
                    udtB.decUKEIN = udtB.decUKEI

                End If
                udtB.intchkDelete = 0

                ' A component with class 9 takes its department's class only if the department is
                ' found; otherwise it keeps 9.
                If udtB.intTAXKUBN = 9 Then
                    gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
                    gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                    gobjBumon.mudtBUMON(0).mintCD = udtB.intBUMON
                    If gobjBumon.fnc部門_get() = True Then
                        udtB.intTAXKUBN = gobjBumon.mudtBUMON(0).mintSIRTAX
                    End If
                End If
                udtB.strHINBAN = "" & gobjSYOHN.mudtSYOHN(0).mstrHINBAN        ' 品番
                udtB.intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO
                udtB.intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO
                udtB.intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU

                udtB.decKKEIN = udtB.decDKEIN
                udtB.decPKEIN = 0
                udtB.decKKEI = udtB.decDKEI
                udtB.decKKEIS = udtB.decDKEIS

                udtB.intNDATE1 = 0                           ' 売変用伝票日付

                udtB.intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1   ' 企画コード1
                udtB.intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2   ' 企画コード2
                udtB.intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3   ' 企画コード3
                udtB.intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4   ' 企画コード4
                udtB.intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5   ' 企画コード5
                udtB.intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6   ' 企画コード6


                udtB.intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1   ' 品区分1
                udtB.intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2   ' 品区分2
                udtB.intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA ' 原価方式
                udtB.intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES   ' 消化請求区分

                udtB.intMGyo = 0                             ' 元になったセット明細行

                If gblnColorNameType = True Then
                    udtB.strCOLONAME = "" & gobjSYOHN.mudtSYOHN(0).mstrCOLOR
                Else
                    strNAME = fncGetNM_MyTable(gdtbCOLOR, udtB.intCOLONO)
                    udtB.strCOLONAME = fncTrimByteSize(strNAME, intLENMAX)
                End If

                If gblnSizeNameType = True Then
                    udtB.strSIZENAME = "" & gobjSYOHN.mudtSYOHN(0).mstrSSIZE
                Else
                    strNAME = fncGetNM_MyTable(gdtbSIZE, udtB.intSIZENO)
                    udtB.strSIZENAME = fncTrimByteSize(strNAME, intLENMAX)
                End If


                udtB.strHINKUBNNM = ""
                udtB.strKISETUNM = CStr(fncGetNM_MyTable(gdtb季節, udtB.intKISETU))

                udtB.strBUMONNM = ""

                udtB.decTAGKOSU = 0
                udtB.intTAG_Flag = 0                         ' タグフラグ

                udtB.intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
                udtB.intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N
                udtB.intHINBAN_Flag = 0
                ' The name comes from the hinban master only when maker and hinban are both set;
                ' otherwise it stays empty.
                udtB.strNAME = ""
                If udtB.intMAKER <> 0 And Trim(udtB.strHINBAN) <> "" Then
                    gobjHinban.mintKAISYA = gintNowKaisya
                    gobjHinban.mintMAKER = udtB.intMAKER
                    gobjHinban.mstrHINBAN = "" & udtB.strHINBAN
                    If gobjHinban.Fnc品番_Check() Then
                        udtB.strNAME = "" & gobjHinban.mstrHINBAN_NM
                    End If
                End If

                udtB.intJAN_Flag = 0
                ' The resolved tax class is copied into intSIRTAX as well.
                udtB.intSIRTAX = udtB.intTAXKUBN             ' 原価算出のため税区分が必要
                udtB.intLABELNO = 0
                udtB.intNDATE = 0                            ' 値下DATE

                udtB.lngJan_Old = 0                          ' 前回JAN
                udtB.decZKOSU_Old = 0                        ' 前回個数
                udtB.decZDKEI_Old = 0                        ' 前回原価計
                udtB.decZUKEI_Old = 0                        ' 前回売価計
                udtB.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                ' Rates use mudtKey.intDDATE, which the caller sets before expanding, so the
                ' components share the slip date.
                udtB.decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)
                udtB.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                udtB.decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)
                ' バラ内訳に保存
                mlstBara.Add(udtB)
            Else
                ' One component missing from the product master ends the loop with -1.
                intSETMFCount = -1
                Exit For
            End If

        Next

        Return intSETMFCount

    End Function


    ''' <summary>
    ''' 返品Mate2の１伝票分を（クラス：SITZ(1)にコピーして、DBの書込みを行う
    ''' </summary>
    ''' <returns>書込み成功 TRUE</returns>
    Public Function fnc返品Mate2_1伝票_Insert() As Boolean

        ' Writes the collected slip: the lists are copied into gobjSITZ, a slip number is assigned
        ' if needed, and the insert is tried up to three times. The result drives flag updates and
        ' logging, and all lists are cleared whatever the outcome.
        Dim blnRet As Boolean = False

        ' ReDim to Count gives indexes 0 to Count, and copying starts at index 1, so the arrays
        ' are 1-based with slot 0 empty; for 3 rows, Length is 4 and the Max fields become 3.
        ReDim gobjSITZ.mudtM(mlstM.Count)
        ReDim gobjSITZ.mudtMB(mlstBara.Count)
        mlstM.CopyTo(gobjSITZ.mudtM, 1)
        mlstBara.CopyTo(gobjSITZ.mudtMB, 1)

        ' A new slip number is drawn from the sequence when gintDataKeta is below 60 or when the
        ' CSV number is not above gint自動伝票番号.
        If (CInt(gintDataKeta) < 60 Or CInt(mudtKey.intDENP) <= gint自動伝票番号) Then
            ' 伝票番号取得(999)
            gobjCommDB.pfcGetSirtzSEQ_999()
            mudtKey.intDENP = gobjCommDB.mintSirtzSEQ_999

        End If

        ' The key is copied after the slip number is settled so the written key carries the final
        ' number.
        gobjSITZ.mudtKey = mudtKey

        With gobjSITZ
            .mintKaisya = gintNowKaisya
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjSITZ.mudtM.Length - 1
            .mintMB_udt_Max = gobjSITZ.mudtMB.Length - 1
        End With

        ' gintPackType = 1 sets intDENPR to 1 on the slip header.
        If gintPackType = 1 Then
            gobjSITZ.mudtT.intDENPR = 1
        End If

        Dim i As Integer

        ' Up to three attempts, with a 5-second pause after each of the first two failures and
        ' none after the third. On exit, i holds the number of attempts made.
        For i = 1 To 3

            blnRet = gobjSITZ.FncSITZ_Insert_Syori()

            If blnRet = True Or i = 3 Then
                Exit For
            End If

            ''DB書込み失敗時、5秒毎にリトライ
            Threading.Thread.Sleep(5000)

        Next

        ' On success the accepted source records are flagged; on failure the detail row count is
        ' added to the failed-write counter.
        If blnRet = True Then
            '書込み成功の場合
            fncReWriteFlg_C(mlstRecNum)
        Else
            '書込み失敗件数の更新
            gint書込失敗件数 += gobjSITZ.mintM_udt_Max
        End If

        ' Logs the result, the attempt count and the detail and component counts.
        Write_Log("返品Mate2Insert", "返品Mate2Insert Ret=" & blnRet.ToString() & "  リトライ回数=" & i.ToString() & "  明細件数=" & gobjSITZ.mintM_udt_Max.ToString() & "  バラ件数=" & gobjSITZ.mintMB_udt_Max.ToString())
        ' Clearing runs after logging and on failure too, so a failed slip is not carried into the
        ' next one.
        subClearT()
        subClear返品Mate2()

        Return blnRet
    End Function

#Region "仕入のT処理"

    ''' <summary>
    ''' Tに仕入額の合計を記憶する(仕入委託)
    ''' </summary>
    Private Sub subAdd仕入合計(udtM As clsSITZ.ClsSITZ.Data_M _
                           , udtSYOHN As clsSYOHN.mclsSYOHN.Data _
                           , intTAXCOMP As Integer _
                           , intTAXKUBN As Integer)

        ' Adds one detail row into the running slip header totals, then recomputes the tax amount
        ' from all rows so far, so after the last row the header holds slip totals.
        Dim decSubTotal As Decimal = 0

        With gobjSITZ

            ' The header staff code follows the latest row.
            .mudtT.lngTANTO = udtM.lngTANTO

            .mudtT.decTKOSU = .mudtT.decTKOSU + udtM.decKOSU  ' 個数計
            .mudtT.decTDKEI = .mudtT.decTDKEI + udtM.decDKEI  ' 原価計
            .mudtT.decTDKEIS = .mudtT.decTDKEIS + udtM.decDKEIS ' 原価計(税込)
            .mudtT.decTDKEIN = .mudtT.decTDKEIN + udtM.decDKEIN ' 原価計(含)
            .mudtT.decTUKEI = .mudtT.decTUKEI + udtM.decUKEI ' 売価計
            .mudtT.decTUKEIS = .mudtT.decTUKEIS + udtM.decUKEIS ' 売価計(税込)
            .mudtT.decTUKEIN = .mudtT.decTUKEIN + udtM.decUKEIN ' 売価計(含)
            ' The tax class read here is the product's value after the department and
            ' total-display replacements in the caller. Only class 0 rows go into the per-rate
            ' slots used for the tax calculation.
            Select Case udtSYOHN.mintSIRTAX
                Case 0 ' 課税
                    .mudtT.decSZEI_TAISYO_D = .mudtT.decSZEI_TAISYO_D + udtM.decDKEI
                    .mudtT.decSZEI_TAISYO_U = .mudtT.decSZEI_TAISYO_U + udtM.decUKEI

                    SetPriceAtTaxRate(udtM, mudtRatePrice)

                Case 1 ' 内税
                    .mudtT.decUZEI_TAISYO_D = .mudtT.decUZEI_TAISYO_D + udtM.decDKEI
                    .mudtT.decUZEI_TAISYO_U = .mudtT.decUZEI_TAISYO_U + udtM.decUKEI

                Case 2 ' 非課税
                    .mudtT.decHZEI_TAISYO_D = .mudtT.decHZEI_TAISYO_D + udtM.decDKEI
                    .mudtT.decHZEI_TAISYO_U = .mudtT.decHZEI_TAISYO_U + udtM.decUKEI

            End Select

            ' 共通関数化して税額計算
            decSubTotal = Get合計税込額(mudtRatePrice, intTAXCOMP)

            ' Discount and shipping are reset to 0 on every call.
            .mudtT.decNEBIKI = 0
            .mudtT.decSORYO = 0
            ' When the supplier's tax class is 1, the tax amount is the recomputed total across
            ' all rate slots minus the class 0 cost base. For any other value it is 0.
            If intTAXKUBN = 1 Then
                .mudtT.decTAXKIN = decSubTotal - .mudtT.decSZEI_TAISYO_D
            Else
                .mudtT.decTAXKIN = CType(0, Decimal)
            End If

            ' The consignment flag follows the latest row.
            .mudtT.intITAK = CInt(udtM.intITAK)
            .mudtT.decSKEI = 0
            .mudtT.lngTEGATA = 0
            .mudtT.intTEDATE = 0
            .mudtT.decTESURYO = 0
            .mudtT.lngZAN = 0

            .mudtT.strMEMO = ""

            'DB項目ではないので
            .mudtT.decTKKEI = .mudtT.decTDKEI
            ' The K fields mirror the current totals, and the tax field copies the computed tax
            ' amount.
            .mudtT.decTKKEIS = .mudtT.decTDKEIS
            .mudtT.decTKKEIN = .mudtT.decTDKEIN
            .mudtT.decSZEI_TAISYO_K = .mudtT.decSZEI_TAISYO_D

            .mudtT.decTPKEIN = 0
            .mudtT.decTAXKKIN = .mudtT.decTAXKIN
        End With

        Return
    End Sub

#End Region

    ''' <summary>
    ''' List及び変数をClear
    ''' </summary>
    Public Sub subClear返品Mate2()

        '初期化
        If Not IsNothing(mlstM) Then
            ' Lists are emptied rather than replaced, so the module-level instances are reused for
            ' the next slip.
            mlstM.Clear()
        End If
        If Not IsNothing(mlstBara) Then
            mlstBara.Clear()
        End If

        If Not IsNothing(mlstRecNum) Then
            mlstRecNum.Clear()
        End If

        ' Zeroes every rate slot so the next slip's tax calculation starts from nothing.
        For i As Integer = 0 To UBound(mudtRatePrice)
            mudtRatePrice(i).decTaxRate = 0
            mudtRatePrice(i).decPrice = 0
        Next

    End Sub


End Module
