' Turns parsed sales-record fields into detail, set-component and total rows, and writes them as
' one sales slip through gobjURTZ. It also has helpers for cost rates, maker codes, customer
' creation and point updates. fncSetMeisaiData and fncAdd売上バラ append to caller-owned lists, as do
' subSetGoukeiData and SetGoukei_101Rec. subSetGoukeiData with blnKey True also fills
' gobjURTZ.mudtKey, which fncCheckExistsInsert needs before it copies the lists into gobjURTZ,
' checks for an existing slip, inserts it and clears the lists. Lookups go through shared global
' objects whose slot 0 each call overwrites, so values must be copied out before the next lookup.
Imports System.Data.Common
Imports clsCommDB.CommExtensions

Module mod売上共通

#Region "Ins 売上"
    '-----------------------------------------------------------------------------
    '　機能：単品明細クラスへ書込処理
    '　引数：ARGV
    '　戻値：
    '-----------------------------------------------------------------------------
    Public Function fncSetMeisaiData(ByVal strFields As String(), ByVal lstM As List(Of clsURTZ.ClsURTZ.Data_M)) As Boolean

        ' blnResult becomes the return value: the department lookup result for a department line,
        ' or the product lookup result for a JAN line; the row is appended to lstM in both cases.
        Dim blnResult As Boolean
        Dim blnName As Boolean
        ' udtM is filled from strFields and from gobjSYOHN slot 0, then appended to lstM, so each
        ' call adds exactly one row.
        Dim udtM As New clsURTZ.ClsURTZ.Data_M
        Dim lngJan As Long
        Dim strText As String
        Dim decGenkaritu As Decimal
        Dim intTaxIdx As Integer

        ' Field 12 is the JAN; 0 marks a department sale with no product code, which takes the
        ' department branch below. CLng throws on a non-numeric field.
        lngJan = CLng(strFields(12))
        strText = ""


        '最初に部門チェック（部門と商品が同じ内容のJANの場合、計算に使う）
        ReDim gobjBumon.mudtBUMON(0)

        ' Department line: a product record is built in gobjSYOHN slot 0 from the department
        ' master, so the shared copy code below can read it like a real product.
        If lngJan = 0 Then

            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = CInt(strFields(10))
            ' The department is read by company and the code in field 10; on failure blnResult is
            ' False and the row is still built from slot 0.
            blnResult = gobjBumon.fnc部門_get()
            If Not blnResult Then
                strText = strText & "　／部門未登録"
            End If

            '原価率取得
            decGenkaritu = gobjBumon.mudtBUMON(0).mdecGENKARITU
            ' A department rate of 0 is replaced only when the department exists; the replacement
            ' comes from Get原価率, which uses the last two months of sales for this department and
            ' the store in field 2.
            If decGenkaritu = 0 And blnResult Then
                decGenkaritu = Get原価率(gobjBumon.mudtBUMON(0).mintCD, strFields(2))
            End If

            ' Clearing first keeps values from an earlier product lookup out of this built record.
            Call gobjSYOHN.sub商品_Clear_All()

            With gobjSYOHN.mudtSYOHN(0)
                .mintBUMON = gobjBumon.mudtBUMON(0).mintCD
                .mintITAK = gobjBumon.mudtBUMON(0).mintIKUBN
                .mintURITAX = gobjBumon.mudtBUMON(0).mintURITAX
                .mintSIRTAX = gobjBumon.mudtBUMON(0).mintSIRTAX

                .EffectiveUriTax = gobjBumon.mudtBUMON(0).mintURITAX
                .EffectiveSirTax = gobjBumon.mudtBUMON(0).mintSIRTAX
                ' Tax number 1 comes from the record (field 32), not from the department, so for
                ' department lines both branches of the invoice block further down end with field
                ' 32.
                .EffectiveTaxNo1 = CInt(strFields(32))
                .EffectiveTaxNo2 = gobjBumon.mudtBUMON(0).EffectiveTaxNo2
                .EffectiveTaxNoD = gobjBumon.mudtBUMON(0).EffectiveTaxNoD

                ' Unit cost is the selling price in field 30 times the rate as a percentage,
                ' rounded to whole units with gint端数処理. Example: 1000 × 72.5 / 100 = 725.
                .mdecDKIN = CDec(strFields(30)) * decGenkaritu / 100
                .mdecDKIN = fncRound(.mdecDKIN, 0, gint端数処理)
                ' The tax-included cost is computed from the already rounded cost, using tax
                ' number D and the tax index in field 1, so rounding happens before tax is added.
                .mdecDKINS = fncGet税込額(.mdecDKIN, _
                                        gint端数処理, gobjSYOHN.mudtSYOHN(0), _
                                        TaxNo.D, CInt(strFields(1)))
                .mdecUKIN = CDec(strFields(30))
                .mdecUKINS = CDec(strFields(31))
                ' This check overwrites the tax-included cost computed just above, so it must stay
                ' after that calculation.
                If gobjBumon.mudtBUMON(0).mintSIRTAX = 2 Then
                    '仕入先：免税事業者の場合
                    .mdecDKINS = .mdecDKIN
                End If

            End With

        Else

            '次に商品チェック
            Call gobjSYOHN.sub商品_Clear_All()

            ' With the store-lock setting at 1, products are looked up under store 0 instead of
            ' the store in field 2.
            If gintSyohnTenpoLock = 1 Then
                gobjSYOHN.mudtSYOHN(0).mintTENPO = 0
            Else
                gobjSYOHN.mudtSYOHN(0).mintTENPO = CInt(strFields(2))
            End If

            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintNowKaisya
                .mlngCD = lngJan
            End With
            ' On a miss the record stays as sub商品_Clear_All left it, so the row is built from
            ' cleared product values and the function returns False.
            blnResult = gobjSYOHN.fnc商品_get()
            If Not blnResult Then
                strText = strText & "　／商品未登録"
            End If

        End If


        With udtM
            ' Line numbers are 1-based in list order, so the first row gets 1. fncAdd売上バラ copies
            ' this number to the set's component rows.
            .intLine = lstM.Count + 1
            ' For a department line, MKUBN and the other product fields below come from the built
            ' record, where only the department-derived fields were set after clearing.
            .intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
            .intGYO = CInt(strFields(8))
            .intBGYO = 0
            .lngTANTO = CLng(strFields(9))
            .intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
            .intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
            .intBUMON = CInt(strFields(10))

            '　２．仕入先は部門と同じ　Start　20220525

            If (gint仕入先は部門と同じ = 1 AndAlso lngJan = 0) And _
               (.intBUMON >= 7000 And .intBUMON <= 8999) Then
                ' When the setting is on, this is a department line and the department code is
                ' 7000–8999, the supplier is the department code itself. For example, department
                ' 7500 gives supplier 7500, while 6000 keeps the product's supplier.
                .intSIIRE = .intBUMON
            End If

            '　２．仕入先は部門と同じ　End　20220525
            .intKYKSU = CInt(strFields(11))
            ' The _Old fields are zero for a new row; DeleteOldDenp fills them from stored values
            ' before deleting an existing slip.
            .lngJan_Old = 0
            .decZKOSU_Old = 0
            .decZDKEI_Old = 0
            .decZUKEI_Old = 0
            .lngJAN = CLng(strFields(12))
            .intMIX = 0
            .intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
            .intTOKUBAI = CInt(strFields(14))
            .intTAXKUBN = CInt(strFields(15))
            .decKOSU = CDec(strFields(16))
            .decDKIN = gobjSYOHN.mudtSYOHN(0).mdecDKIN
            .decDKINS = gobjSYOHN.mudtSYOHN(0).mdecDKINS
            .decUKIN = gobjSYOHN.mudtSYOHN(0).mdecUKIN
            .decUKINS = gobjSYOHN.mudtSYOHN(0).mdecUKINS
            .decURKIN = CDec(strFields(17))
            .decURKINS = CDec(strFields(18))
            ' Extended amounts are the unit prices times the quantity in field 16, rounded to
            ' whole units: cost with gintRound売上_原価, price with gintRound売上_売価. Example: unit cost
            ' 725 × 3 = 2175.
            .decDKEI = fncRound(.decDKIN * .decKOSU, 0, gintRound売上_原価)
            .decDKEIS = fncRound(.decDKINS * .decKOSU, 0, gintRound売上_原価)
            .decUKEI = fncRound(.decUKIN * .decKOSU, 0, gintRound売上_売価)
            .decUKEIS = fncRound(.decUKINS * .decKOSU, 0, gintRound売上_売価)
            .decURKEN = CDec(strFields(19))
            .decURKES = CDec(strFields(20))

            'LPガス 特殊原価率
            If (gint特殊原価率 = 1) AndAlso (.lngJAN = 0) Then
                ' Both the cost and price totals become the actual tax-excluded sales amount in
                ' field 19, replacing the products just computed; this applies to department lines
                ' only.
                .decDKEI = .decURKEN
                .decUKEI = .decURKEN
            End If

            .intNKUBN = CInt(strFields(21))

            ' With gbln値引計算, the discount is read from field 22 and given the sign of the
            ' tax-included sales. Sales of 500 with -30 becomes 30, and a return of -500 with 30
            ' becomes -30; zero sales leaves the sign as read.
            If gbln値引計算 Then
                .decNEBK = CDec(strFields(22))
                If .decURKES > 0 And .decNEBK < 0 Then
                    .decNEBK = .decNEBK * -1
                ElseIf .decURKES < 0 And .decNEBK > 0 Then
                    .decNEBK = .decNEBK * -1
                End If
            ElseIf CDec(strFields(22)) = 0 Then
                ' Without gbln値引計算, field 22 only signals whether there is a discount: 0 gives 0,
                ' and any other value derives it below.
                .decNEBK = 0
            Else
                ' The derived discount is list total minus actual sales; for example 1000 − 900 =
                ' 100.
                .decNEBK = .decUKEI - .decURKEN
            End If
            ' The tax-included discount always comes from field 23 and follows the same sign rule,
            ' whatever gbln値引計算 is.
            .decNEBKS = CDec(strFields(23))
            If .decURKES > 0 And .decNEBKS < 0 Then
                .decNEBKS = .decNEBKS * -1
            ElseIf .decURKES < 0 And .decNEBKS > 0 Then
                .decNEBKS = .decNEBKS * -1
            End If
            .decSKEIANBN = CDec(strFields(24))
            .decMIXANBN = CDec(strFields(25))
            .decTAXANBN = 0
            .intKYKSO = CDec(strFields(26))
            .intKYKSO1 = CInt(strFields(26))
            .intUTIME = CInt(strFields(27))
            .intZKOSIN = 0
            ' Concatenating with "" turns a Nothing string from the master into an empty string.
            .strHINBAN = "" & gobjSYOHN.mudtSYOHN(0).mstrHINBAN
            .intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO
            .intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO
            .intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU
            .intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1
            .intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2
            .intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3
            .intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4
            .intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5
            .intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6
            .intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1
            .intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2
            .intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA
            .intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES
            .intJAN_Flag = 0
            .strNAME = "" & gobjSYOHN.mudtSYOHN(0).mstrNM

            ' Colour and size names are filled only when gintIniMATE is not 1; otherwise they keep
            ' the defaults of a new Data_M.
            If gintIniMATE <> 1 Then
                .strCOLONAME = ""
                ' 2020/09/08 staff Start 
                If gblnColorNameType Then
                    ' gblnColorNameType takes the name stored on the product. Otherwise the colour
                    ' number is looked up in the other-names master under main 8, and a miss
                    ' leaves an empty name.
                    .strCOLONAME = "" & gobjSYOHN.mudtSYOHN(0).mstrCOLOR
                Else
                    ' 2020/09/08 staff End

                    Call gobjSName.subその他名_Clear_All()
                    With gobjSName
                        .mintKaisya = gintNowKaisya
                        .mintMain = 8
                        .mlngSub = gobjSYOHN.mudtSYOHN(0).mintCOLONO
                    End With
                    blnName = gobjSName.fncSname_Check()
                    If blnName Then
                        .strCOLONAME = "" & gobjSName.mstrSname_Name
                    End If

                    ' 2020/09/08 staff Start 
                End If
                ' 2020/09/08 staff End

                ' 2020/09/08 staff Start 
                .strSIZENAME = ""
                If gblnSizeNameType Then
                    ' Sizes follow the same rule as colours, using the product's size text or
                    ' other-names main 6.
                    .strSIZENAME = "" & gobjSYOHN.mudtSYOHN(0).mstrSSIZE
                Else
                    ' 2020/09/08 staff End

                    Call gobjSName.subその他名_Clear_All()
                    With gobjSName
                        .mintKaisya = gintNowKaisya
                        .mintMain = 6
                        .mlngSub = gobjSYOHN.mudtSYOHN(0).mintSIZENO
                    End With
                    blnName = gobjSName.fncSname_Check()
                    If blnName Then
                        .strSIZENAME = "" & gobjSName.mstrSname_Name
                    End If

                    ' 2020/09/08 staff Start 
                End If
                ' 2020/09/08 staff End
            End If
            .intSIRTAX = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
            .intCLASS = gobjSYOHN.mudtSYOHN(0).mintCLASS
            .intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
            .intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N
            ' Field 33 carries the tax rate as sent. The D rate is recomputed from the product
            ' record with the tax index in field 1, so strFields needs at least 34 entries on
            ' every call.
            .decTAXRATE = CDec(strFields(33))
            .intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
            intTaxIdx = CInt(strFields(1))
            .decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), intTaxIdx)

            'LPガス インボイス登録番号
            If C_URI_KETA >= 122 And gint売上軽減Type = 1 Then
                'インボイス対応区分"1"
                .intTAXNO = CInt(strFields(32))
                ' This branch also reads field 34, so here the record needs 35 fields.
                .intTAXSWITCHFLAG = CInt(strFields(34))
            Else
                'インボイス登録番号
                .intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                ' Otherwise the tax number comes from the product record and the switch flag is 0;
                ' for department lines that number is the field 32 value set earlier.
                .intTAXSWITCHFLAG = 0
            End If
        End With

        ' The row is appended even when the lookup failed.
        lstM.Add(udtM)

        Return blnResult

    End Function

    '-----------------------------------------------------------------------------
    '　機能：単品明細バラクラスへ書込処理
    '　引数：
    '　戻値：
    '-----------------------------------------------------------------------------
    Public Function fncAdd売上バラ(ByVal udtM As clsURTZ.ClsURTZ.Data_M, ByRef lstBara As List(Of clsURTZ.ClsURTZ.Data_M), ByVal intTenpo As Integer) As Integer

        ' blnResult is reused for the product and name lookups. Only the product result, tested
        ' straight after its lookup, decides whether the loop continues.
        Dim blnResult As Boolean
        ' udtBara is created once and filled again for each component before it is added.
        Dim udtBara As New clsURTZ.ClsURTZ.Data_M
        Dim udtMBara As clsURTZ.ClsURTZ.Data_M
        Dim decSumUR As Decimal
        Dim decSumURS As Decimal
        Dim decSumZR As Decimal
        Dim decSumZRS As Decimal
        Dim decSabunZR As Decimal
        Dim decSabunZRS As Decimal
        ' decMAXBara and intMaxNO track the component row that takes the rounding remainders.
        Dim decMAXBara As Decimal
        Dim intMRRCnt As Integer
        Dim intBaraCnt As Integer
        Dim intMaxNO As Integer
        Dim intAddCnt As Integer
        Dim intSetCnt As Integer
        Dim i As Integer

        intBaraCnt = 0
        intSetCnt = 0
        decSumUR = 0
        decSumURS = 0
        ' intAddCnt marks where this set's rows start in lstBara, which may already hold rows from
        ' earlier sets; the distribution below only touches indexes from here on.
        intAddCnt = lstBara.Count
        ' The set master is keyed by company, store and the parent row's JAN.
        With gobjSETMF
            .mintKaisya = gintNowKaisya
            .mintTenpo = intTenpo
            .mlngCd = udtM.lngJAN

            ' 出荷店単位尊重区分=1：セットマスターの登録店を無視「＊」
            If gintSyohnTenpoLock = 1 Then
                ' Store 0 here applies only to the set master; the component product lookups below
                ' still use intTenpo.
                .mintTenpo = 0
            End If

        End With

        ' fncGetAll loads the components into mudtSETMF from index 1 and returns how many there
        ' are; a result of 0 or less is returned at once with nothing added.
        intMRRCnt = gobjSETMF.fncGetAll()
        If intMRRCnt <= 0 Then
            Return intMRRCnt
        End If

        For intBaraCnt = 1 To intMRRCnt


            Call gobjSYOHN.sub商品_Clear_All()
            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintNowKaisya
                .mintTENPO = intTenpo
                ' Each component's JAN from the set master is looked up in the product master for
                ' the given store.
                .mlngCD = gobjSETMF.mudtSETMF(intBaraCnt).mlngJAN
            End With

            ' セットマスターのレコード分ループ
            blnResult = gobjSYOHN.fnc商品_get()

            ' Only a component that is found produces a row; a missing one ends the loop.
            If blnResult Then

                With udtBara
                    ' Components share the parent's line number and take the set master's line as
                    ' BGYO. The parent has BGYO 0, so BGYO tells a component apart from its parent
                    ' and its siblings.
                    .intLine = udtM.intLine
                    .intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
                    .intBGYO = gobjSETMF.mudtSETMF(intBaraCnt).mintGYO
                    .lngTANTO = udtM.lngTANTO
                    .intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
                    .intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
                    .intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON
                    .intKYKSU = 1
                    .lngJAN = gobjSETMF.mudtSETMF(intBaraCnt).mlngJAN
                    .intMIX = 0
                    .intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
                    .intTOKUBAI = 0
                    .intTAXKUBN = gobjSYOHN.mudtSYOHN(0).EffectiveUriTax
                    ' Component quantity is the per-set quantity times the sets sold: 2 per set ×
                    ' 3 sets = 6.
                    .decKOSU = gobjSETMF.mudtSETMF(intBaraCnt).mdecKOSU * udtM.decKOSU
                    ' Unit prices come from the set master, not the product master. The actual
                    ' sale price starts equal to the list price until the set discount is spread
                    ' below.
                    .decDKIN = gobjSETMF.mudtSETMF(intBaraCnt).mdecDKIN
                    .decDKINS = gobjSETMF.mudtSETMF(intBaraCnt).mdecDKINS
                    .decUKIN = gobjSETMF.mudtSETMF(intBaraCnt).mdecUKIN
                    .decUKINS = gobjSETMF.mudtSETMF(intBaraCnt).mdecUKINS
                    .decURKIN = .decUKIN
                    .decURKINS = .decUKINS
                    .decDKEI = fncRound(.decDKIN * .decKOSU, 0, gintRound売上_原価)
                    .decDKEIS = fncRound(.decDKINS * .decKOSU, 0, gintRound売上_原価)
                    .decUKEI = fncRound(.decUKIN * .decKOSU, 0, gintRound売上_売価)
                    .decUKEIS = fncRound(.decUKINS * .decKOSU, 0, gintRound売上_売価)
                    ' Each rounded actual sales amount is added to the running totals that are
                    ' compared with the parent afterwards.
                    .decURKEN = fncRound(.decURKIN * .decKOSU, 0, gintRound売上_売価)
                    .decURKES = fncRound(.decURKINS * .decKOSU, 0, gintRound売上_売価)
                    decSumUR = decSumUR + .decURKEN
                    decSumURS = decSumURS + .decURKES
                    ' Discount and allocation fields start at 0; the loop after this one fills the
                    ' discount.
                    .intNKUBN = 0
                    .decNEBK = 0
                    .decNEBKS = 0
                    .decSKEIANBN = 0
                    .decMIXANBN = 0
                    .decTAXANBN = 0
                    .intKYKSO = 0
                    .intKYKSO1 = 0
                    .intUTIME = udtM.intUTIME
                    .intZKOSIN = 0
                    .intchkDelete = 0
                    .strHINBAN = "" & gobjSYOHN.mudtSYOHN(0).mstrHINBAN
                    .intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO
                    .intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO
                    .intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU
                    .intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1
                    .intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2
                    .intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3
                    .intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4
                    .intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5
                    .intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6
                    .intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1
                    .intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2
                    .intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA
                    .intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES
                    .intJAN_Flag = 0
                    .strNAME = "" & gobjSYOHN.mudtSYOHN(0).mstrNM
                    ' Tax class 9 is resolved to the department's sales tax class when the
                    ' department is found; otherwise it stays 9.
                    If (.intTAXKUBN = 9) Then

                        gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                        gobjBumon.mudtBUMON(0).mintCD = .intBUMON
                        'スーパーではサーバーテーブルのデータが優先
                        If gobjBumon.fnc部門_get() Then
                            .intTAXKUBN = gobjBumon.mudtBUMON(0).mintURITAX
                        End If
                    End If
                    If gintIniMATE <> 1 Then
                        .strCOLONAME = ""
                        ' 2020/09/08 staff Start 
                        If gblnColorNameType Then
                            .strCOLONAME = "" & gobjSYOHN.mudtSYOHN(0).mstrCOLOR
                        Else
                            ' 2020/09/08 staff End

                            Call gobjSName.subその他名_Clear_All()
                            With gobjSName
                                .mintKaisya = gintNowKaisya
                                .mintMain = 8
                                .mlngSub = gobjSYOHN.mudtSYOHN(0).mintCOLONO
                            End With
                            blnResult = gobjSName.fncSname_Check()
                            If blnResult Then
                                .strCOLONAME = "" & gobjSName.mstrSname_Name
                            End If

                            ' 2020/09/08 staff Start 
                        End If
                        ' 2020/09/08 staff End

                        ' 2020/09/08 staff Start 
                        .strSIZENAME = ""
                        If gblnSizeNameType Then
                            .strSIZENAME = "" & gobjSYOHN.mudtSYOHN(0).mstrSSIZE
                        Else
                            ' 2020/09/08 staff End

                            Call gobjSName.subその他名_Clear_All()
                            With gobjSName
                                .mintKaisya = gintNowKaisya
                                .mintMain = 6
                                .mlngSub = gobjSYOHN.mudtSYOHN(0).mintSIZENO
                            End With
                            blnResult = gobjSName.fncSname_Check()
                            If blnResult Then
                                .strSIZENAME = "" & gobjSName.mstrSname_Name
                            End If

                            ' 2020/09/08 staff Start 
                        End If
                        ' 2020/09/08 staff End

                    End If
                    .intSIRTAX = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
                    .intCLASS = gobjSYOHN.mudtSYOHN(0).mintCLASS
                    .intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
                    .intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N
                    ' The invoice tax number, rate and switch flag are taken from the parent,
                    ' while tax number D comes from the component's own product record.
                    .intTAXNO = udtM.intTAXNO
                    .decTAXRATE = udtM.decTAXRATE
                    .intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                    .intTAXSWITCHFLAG = udtM.intTAXSWITCHFLAG
                End With

                lstBara.Add(udtBara)

            Else
                ' 失敗にする
                intMRRCnt = -1
                ' On a missing component the return becomes -1, but rows already added for this
                ' set stay in lstBara and still go through the distribution below.
                Exit For

            End If
        Next

        ' 差額計算
        decSumZR = decSumUR - udtM.decURKEN
        ' Each difference is component sales minus parent sales, which is the discount the set
        ' gives. Example: components of 600 and 400 against a parent of 900 give 100.
        decSumZRS = decSumURS - udtM.decURKES

        decSabunZR = 0
        decSabunZRS = 0
        decMAXBara = 0
        ' The remainder row defaults to this set's first row.
        intMaxNO = intAddCnt
        For i = intAddCnt To lstBara.Count - 1
            udtMBara = lstBara(i)
            ' Each row's share is the difference weighted by its part of the component total, cut
            ' by Int. With components of 333, 333 and 334 and a difference of 100, the shares are
            ' 33, 33 and 33. Int rounds toward negative infinity, so a negative difference gives
            ' shares that go past it and leaves a positive remainder.
            If decSumZR <> 0 AndAlso decSumUR <> 0 Then
                udtMBara.decNEBK = Int(decSumZR * udtMBara.decURKEN / decSumUR)
                udtMBara.decURKEN = udtMBara.decURKEN - udtMBara.decNEBK
                ' NKUBN 1 marks a row that received part of the set discount.
                udtMBara.intNKUBN = 1
                decSabunZR = decSabunZR + udtMBara.decNEBK
            End If
            If decSumZRS <> 0 AndAlso decSumURS <> 0 Then
                udtMBara.decNEBKS = Int(decSumZRS * udtMBara.decURKES / decSumURS)
                udtMBara.decURKES = udtMBara.decURKES - udtMBara.decNEBKS
                udtMBara.intNKUBN = 1
                decSabunZRS = decSabunZRS + udtMBara.decNEBKS
            End If
            ' The adjusted row is written back at index i.
            lstBara(i) = udtMBara
            ' The remainder row is this set's first one with the strictly largest tax-included
            ' amount above 0, else its first row (a return). That same row takes both remainders.
            If decMAXBara < udtMBara.decURKES Then
                decMAXBara = udtMBara.decURKES
                intMaxNO = i
            End If
        Next
        ' 差額を値引額に加算する
        If decSabunZR <> decSumZR AndAlso lstBara.Count > intAddCnt Then
            ' The rounding remainder (difference minus the shares handed out) goes to the
            ' remainder row, so component sales add up exactly to the parent. In the example, 100
            ' − 99 = 1. If that row is the 334 one, it gets discount 34 and sales 300, and the
            ' three rows total 900.
            udtMBara = lstBara(intMaxNO)
            udtMBara.decNEBK = udtMBara.decNEBK + (decSumZR - decSabunZR)
            udtMBara.decURKEN = udtMBara.decURKEN - (decSumZR - decSabunZR)
            lstBara(intMaxNO) = udtMBara
        End If

        ' 差額を値引額に加算する
        If decSabunZRS <> decSumZRS AndAlso lstBara.Count > intAddCnt Then
            ' The tax-included remainder is settled the same way on the same row.
            udtMBara = lstBara(intMaxNO)
            udtMBara.decNEBKS = udtMBara.decNEBKS + (decSumZRS - decSabunZRS)
            udtMBara.decURKES = udtMBara.decURKES - (decSumZRS - decSabunZRS)
            lstBara(intMaxNO) = udtMBara
        End If

        ' Returns the component count on success, -1 if a component product was missing, or
        ' fncGetAll's own result when that was 0 or less.
        Return intMRRCnt

    End Function

    '-----------------------------------------------------------------------------
    '　機能：合計値データクラスへ書込処理（通常）
    '　引数：
    '　戻値：
    '-----------------------------------------------------------------------------
    Public Sub subSetGoukeiData(ByVal strFields As String(), ByVal lstT As List(Of clsURTZ.ClsURTZ.Data_T), Optional ByVal blnKey As Boolean = False)

        Dim udtT As New clsURTZ.ClsURTZ.Data_T

        With udtT
            ' Total rows are numbered from 0 in list order, unlike detail rows, which start at 1.
            .intGYO = lstT.Count
            ' Fields 9–25 map in order to lngTANTO, intKYKSO, intUTIME, intDKUBN and
            ' DecDATA1–DecDATA13, so the record needs at least 26 fields.
            .lngTANTO = CLng(strFields(9))
            .intKYKSO = CInt(strFields(10))
            .intUTIME = CInt(strFields(11))
            .intDKUBN = CInt(strFields(12))
            .DecDATA1 = CDec(strFields(13))
            .DecDATA2 = CDec(strFields(14))
            .DecDATA3 = CDec(strFields(15))
            .DecDATA4 = CDec(strFields(16))
            .DecDATA5 = CDec(strFields(17))
            .DecDATA6 = CDec(strFields(18))
            .DecDATA7 = CDec(strFields(19))
            .DecDATA8 = CDec(strFields(20))
            .DecDATA9 = CDec(strFields(21))
            .DecDATA10 = CDec(strFields(22))
            .DecDATA11 = CDec(strFields(23))
            .DecDATA12 = CDec(strFields(24))
            .DecDATA13 = CDec(strFields(25))
            ' The MEMO fields are a single space rather than empty.
            .strMEMO1 = " "
            .strMEMO2 = " "
        End With
        lstT.Add(udtT)

        ' Only a call with blnKey True sets the slip key, from fields 1–7; fncCheckExistsInsert
        ' relies on this key, so such a call must come before it.
        If blnKey Then

            With gobjURTZ
                .mudtKey.intS_DATE = CInt(strFields(1))
                .mudtKey.intTENPO = CInt(strFields(2))
                .mudtKey.intREGNO = CInt(strFields(3))
                .mudtKey.intKUBN = CInt(strFields(4))
                .mudtKey.lngCCD = CLng(strFields(5))

                ' 顧客
                gobjKmf.mintKaisya = gintNowKaisya
                ' A positive card code (CCD) is resolved to the internal customer code. If none
                ' matches, the card code doubles as the customer code and Make_Kyaku may register
                ' a placeholder customer. Zero or negative codes are copied as they are.
                If .mudtKey.lngCCD > 0 Then
                    If gobjKmf.fncGetByCCD(.mudtKey.lngCCD) Then
                        .mudtKey.lngKYAKU = gobjKmf.mudtKMF(0).mlngCD
                    Else
                        .mudtKey.lngKYAKU = .mudtKey.lngCCD
                        Make_Kyaku(gobjURTZ.mudtKey, udtT)
                    End If
                Else
                    .mudtKey.lngKYAKU = .mudtKey.lngCCD
                End If

                .mudtKey.intDDATE = CInt(strFields(6))
                .mudtKey.intDENP = CInt(strFields(7))

                ' 新元号対応
                If gblnUse売上PC処理日 Then
                    ' With gblnUse売上PC処理日, both the sales date and the slip date become the PC
                    ' processing date, overriding fields 1 and 6.
                    .mudtKey.intS_DATE = gintPC処理日
                    .mudtKey.intDDATE = gintPC処理日
                End If

            End With

        End If

    End Sub
    '-----------------------------------------------------------------------------
    '　機能：合計値データクラスへ書込処理（101レコード対応）
    '　引数：
    '　戻値：
    '-----------------------------------------------------------------------------
    Public Sub SetGoukei_101Rec(ByVal str1Line As String, ByVal lstT As List(Of clsURTZ.ClsURTZ.Data_T))

        ' The line is parsed by 0-based Substring offsets, and the furthest field ends at 112
        ' characters, so a shorter line throws ArgumentOutOfRangeException.
        Dim udtT As New clsURTZ.ClsURTZ.Data_T

        With udtT
            .intGYO = lstT.Count                            '行       
            .lngTANTO = CLng(str1Line.Substring(72, 5))
            .intKYKSO = CInt(str1Line.Substring(100, 3))
            .intUTIME = CInt(str1Line.Substring(66, 6))
            ' DKUBN is fixed at 101 for this layout; DATA8–DATA13 have no source in the line and
            ' are zeroed.
            .intDKUBN = 101
            .DecDATA1 = CDec(str1Line.Substring(85, 2))     '事由CD         
            .DecDATA2 = CDec(str1Line.Substring(110, 2))    'ポイントCD     
            .DecDATA3 = CDec(str1Line.Substring(42, 9))     '獲得ポイント
            .DecDATA4 = CDec(str1Line.Substring(33, 9))     '使用ポイント
            .DecDATA5 = CDec(str1Line.Substring(26, 7))     '単　　　価     
            .DecDATA6 = CDec(str1Line.Substring(17, 9))     '金　　　額
            .DecDATA7 = CDec(str1Line.Substring(51, 9))     '使用金額       
            .DecDATA8 = 0
            .DecDATA9 = 0
            .DecDATA10 = 0
            .DecDATA11 = 0
            .DecDATA12 = 0
            .DecDATA13 = 0
            .strMEMO1 = " "
            .strMEMO2 = " "
        End With
        lstT.Add(udtT)

    End Sub

    '-----------------------------------------------------------------------------
    '　機能：顧客作成
    '　引数：
    '　戻値：
    '-----------------------------------------------------------------------------
    Public Sub Make_Kyaku(ByVal udtKey As clsURTZ.ClsURTZ.Data_Key, ByVal udtT As clsURTZ.ClsURTZ.Data_T)

        '顧客作成する/しない環境設定
        '1=作成しない、2=区分が91・92の時は作成しない
        If gint顧客作成しない = 1 Then
        ElseIf gint顧客作成しない = 2 And (udtKey.intKUBN = 91 Or udtKey.intKUBN = 92) Then
        Else
            '顧客の作成
            With gobjKmf
                ' Setting 1 never creates a customer, setting 2 skips kinds 91 and 92, and any
                ' other value creates one. The new customer's code and card code are both the
                ' key's card code, with a placeholder name and kana, the key's store, and the
                ' sales date as join date.
                .sub顧客_Clear_All()
                With .mudtKMF(0)
                    .mintKAISYA = gintNowKaisya
                    .mlngCD = udtKey.lngCCD
                    .mlngCCD = udtKey.lngCCD
                    .mstrNM = "？？？？？？？？？？"
                    .mstrKANA = "??????????"
                    .mintTENPO = udtKey.intTENPO
                    .mintNYUKAI = udtKey.intS_DATE
                    .mintMARR = gintMARR
                    .mintTNMTNO = gintIni端末
                    .mstrPGMID = gstrPGMID
                End With
                ' fnc顧客_新規 inserts the record prepared in slot 0.
                Call .fnc顧客_新規()
            End With
        End If

    End Sub

#End Region

#Region "Ins 売上 """""
    ''' <summary>
    ''' Returns the detail row count after a successful insert, 0 when the slip already exists, and
    ''' -1 when the existence check, a point update or the insert fails.
    ''' </summary>
    Public Function fncCheckExistsInsert(ByVal strFileForLog As String, ByVal lstM As List(Of clsURTZ.ClsURTZ.Data_M), ByVal lstBara As List(Of clsURTZ.ClsURTZ.Data_M), ByVal lstT As List(Of clsURTZ.ClsURTZ.Data_T)) As Integer


        Dim strText As String
        Dim strLogAdd As String
        Dim blnKmf更新Flag As Boolean
        Dim blnResult As Boolean
        Dim blnHanbai As Boolean
        Dim blnReadOnly As Boolean
        Dim intCheck As Integer
        Dim ret As Integer

        Dim lng_Kyaku As Long
        Dim udtT As clsURTZ.ClsURTZ.Data_T

        strText = ""
        strLogAdd = ""
        blnResult = False
        ' ret stays -1 on every path that reaches neither a success nor the already-exists
        ' assignment.
        ret = -1
        blnKmf更新Flag = False
        blnReadOnly = False
        intCheck = -1

        ' Arrays are sized Count + 1 and filled from index 1, leaving slot 0 unused; with 3 detail
        ' rows the array has length 4 and mintM_udt_Max is 3.
        gobjURTZ.mudtM = New clsURTZ.ClsURTZ.Data_M(lstM.Count) {}          '0番スタート
        gobjURTZ.mudtMB = New clsURTZ.ClsURTZ.Data_M(lstBara.Count) {}      '0番スタート
        gobjURTZ.mudtT = New clsURTZ.ClsURTZ.Data_T(lstT.Count) {}          '0番スタート

        lstM.CopyTo(gobjURTZ.mudtM, 1)     '1番スタート
        lstBara.CopyTo(gobjURTZ.mudtMB, 1) '1番スタート
        lstT.CopyTo(gobjURTZ.mudtT, 1)     '1番スタート

        With gobjURTZ
            .mintTNMTNO = gintIni端末
            ' lngTANTO of the last total row becomes the slip's mlngTANTO.
            .mlngTANTO = gobjURTZ.mudtT(lstT.Count).lngTANTO
            .mintKaisya = gintNowKaisya
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjURTZ.mudtM.Length - 1          '0番スタート
            .mintMB_udt_Max = gobjURTZ.mudtMB.Length - 1        '0番スタート
            .mintT_udt_Max = gobjURTZ.mudtT.Length - 1          '0番スタート
            ' This is 0 because no stored rows were loaded; DeleteOldDenp sets it to the loaded
            ' row count instead.
            .mintM_Raed_Max = 0                                 '0番スタート
        End With

        '現在の売上があるか
        blnHanbai = False


        ' 20200122 顧客番号除く Start
        With gobjURTZ.mudtKey
            ' When gint顧客番号除く is 1, the duplicate check runs with customer 0, so a slip is found
            ' whatever its customer. The saved code is restored right after, so the insert uses
            ' the real one.
            lng_Kyaku = .lngKYAKU
            If gint顧客番号除く = 1 Then
                .lngKYAKU = 0
            End If
            intCheck = gobjURTZ.FncURTZ_Check(False)
            .lngKYAKU = lng_Kyaku
        End With
        ' 20200122 顧客番号除く End

        Select Case intCheck

            ' 0 means no matching slip was found, so points are applied and the slip is inserted.
            Case 0
                '　二重登録はないよう 2021-08-11 REM
                gobjURTZ.mblnKmfUpdate禁止 = True

                ' blnHanbai is always False here, so the total rows are always scanned.
                If blnHanbai Then
                Else
                    For Each udtT In lstT
                        ' Only the first total row of kind 28 is handled. DATA13 = 1 skips the
                        ' point update; any other value adds points to the customer and flags the
                        ' send file. Exit For stops after that row.
                        If udtT.intDKUBN = 28 Then
                            If udtT.DecDATA13 = 1 Then
                                '顧客更新
                                gobjURTZ.mblnKmfUpdate禁止 = True
                            Else
                                blnKmf更新Flag = True
                                ' A failed point update jumps to the log with ret -1 and blnResult
                                ' False, so the slip is not inserted and no send file is made.
                                If Update_KmfPoint(udtT, gobjURTZ.mudtKey) < 0 Then
                                    '顧客更新失敗
                                    blnResult = False
                                    strText = "■顧客ﾎﾟｲﾝﾄの更新 失敗。"
                                    strLogAdd = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString
                                    strLogAdd = strLogAdd & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString
                                    strLogAdd = strLogAdd & "    ﾌｧｲﾙ名=" & strFileForLog
                                    GoTo JUMP_END
                                End If
                            End If
                            Exit For
                        End If
                    Next

                End If

                ' A slip with no detail rows is inserted with blnReadOnly True.
                If lstM.Count = 0 Then '明細０行時
                    blnReadOnly = True
                End If

                blnResult = gobjURTZ.FncURTZ_Insert_Syori(blnReadOnly)
                If blnResult Then
                    If gblnWriteCsv Then
                        ' With gblnWriteCsv, the slip is also written to a CSV file for its sales
                        ' date, and the file is copied to gstrCsvCopyDirectry only if the write
                        ' succeeded.
                        Dim objUriFile As New clsUriFile(gobjURTZ.mudtKey.intS_DATE, gstrCsvCopyDirectry)
                        If objUriFile.Write(gobjURTZ.mudtKey) Then objUriFile.Copy()
                    End If
                    ret = lstM.Count
                    strText = "○売上 書込成功。"
                    ' mintM_udt_Max equals the detail count, so 0 marks a slip with no details.
                    If gobjURTZ.mintM_udt_Max = 0 Then
                        strText = "★明細ｾﾞﾛ書込成功。"
                    End If
                    strLogAdd = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString
                    strLogAdd = strLogAdd & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString
                    strLogAdd = strLogAdd & "    件数=" & ret.ToString & "(" & gobjURTZ.mintM_udt_Max.ToString & ")"
                    strLogAdd = strLogAdd & "    ﾌｧｲﾙ名=" & strFileForLog
                Else
                    strText = "■売上 書込失敗。"
                    strLogAdd = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString
                    strLogAdd = strLogAdd & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString
                    strLogAdd = strLogAdd & "    ﾌｧｲﾙ名=" & strFileForLog
                    ' A failed insert is recorded as FAILURE in the handy history; the
                    ' already-exists case below is not.
                    gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FAILURE
                End If
            ' A negative check result is a check failure, and ret stays -1.
            Case Is < 0
                strText = "■売上有無ﾁｪｯｸ 失敗。"
                strLogAdd = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString
                strLogAdd = strLogAdd & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString
                strLogAdd = strLogAdd & "    ﾌｧｲﾙ名=" & strFileForLog
                gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FAILURE
            Case Else
                ' Any positive result means the slip is already stored: nothing is written and 0
                ' is returned.
                ret = 0
                strText = "▲売上 既に存在。"
                strLogAdd = "    伝票番号=" & gobjURTZ.mudtKey.intDENP.ToString
                strLogAdd = strLogAdd & "    レジ番号=" & gobjURTZ.mudtKey.intREGNO.ToString
                strLogAdd = strLogAdd & "    ﾌｧｲﾙ名=" & strFileForLog
        End Select

' Every path, including the jump after a point failure, writes one log line and clears the lists.
JUMP_END:
        '書込LOG
        Write_Log("CheckExistsInsert", strText & strLogAdd)

        If blnResult And blnKmf更新Flag Then
            ' The send file is made only when points were updated and the insert succeeded; its
            ' result is not used here.
            fncMakeSKMF(gobjURTZ.mudtKey)
        End If

        '変数クリア
        lstM.Clear()
        ' The caller's lists are emptied on every path so the next slip starts empty; gobjURTZ
        ' keeps its own arrays.
        lstBara.Clear()
        lstT.Clear()


        Return ret

    End Function
    ''' <summary>
    ''' Builds an INSERT for one URTZT total row from the gobjURTZ key and lstT(0), with values in
    ''' the same order as the column list; GYO is always 1 and only the first total row is used.
    ''' </summary>
    Private Function fncMakeInsertSQL(ByVal lstT As List(Of clsURTZ.ClsURTZ.Data_T)) As String

        Dim strSQL As String

        strSQL = ""
        strSQL = strSQL & " INSERT   INTO  URTZT  ( "
        strSQL = strSQL & "  KAISYA  "
        strSQL = strSQL & " ,S_DATE  "
        strSQL = strSQL & " ,TENPO   "
        strSQL = strSQL & " ,REGNO   "
        strSQL = strSQL & " ,KUBN    "
        strSQL = strSQL & " ,KYAKU   "
        strSQL = strSQL & " ,CCD     "
        strSQL = strSQL & " ,DDATE   "
        strSQL = strSQL & " ,DENP    "
        strSQL = strSQL & " ,GYO     "
        strSQL = strSQL & " ,TANTO   "
        strSQL = strSQL & " ,KYKSO   "
        strSQL = strSQL & " ,UTIME   "
        strSQL = strSQL & " ,DKUBN   "
        strSQL = strSQL & " ,DATA1   "
        strSQL = strSQL & " ,DATA2   "
        strSQL = strSQL & " ,DATA3   "
        strSQL = strSQL & " ,DATA4   "
        strSQL = strSQL & " ,DATA5   "
        strSQL = strSQL & " ,DATA6   "
        strSQL = strSQL & " ,DATA7   "
        strSQL = strSQL & " ,DATA8   "
        strSQL = strSQL & " ,DATA9   "
        strSQL = strSQL & " ,DATA10  "
        strSQL = strSQL & " ,DATA11  "
        strSQL = strSQL & " ,DATA12  "
        strSQL = strSQL & " ,DATA13  "
        strSQL = strSQL & " ,MEMO1         "
        strSQL = strSQL & " ,MEMO2         "
        strSQL = strSQL & " ,SETDATE       "
        strSQL = strSQL & " ,HENDATE       "
        strSQL = strSQL & " ,DELDATE       "
        strSQL = strSQL & " ,KOSDATE       "
        strSQL = strSQL & " ,KOSTIME       "
        strSQL = strSQL & " ,TNMTNO        "
        strSQL = strSQL & " ,PGMID         "
        strSQL = strSQL & "     )  Values (  "

        With gobjURTZ

            ' Numbers are concatenated as literals; only the MEMO texts are quoted, with single
            ' quotes doubled.
            strSQL = strSQL & "   " & gintNowKaisya
            strSQL = strSQL & " , " & .mudtKey.intS_DATE.ToString()
            strSQL = strSQL & " , " & .mudtKey.intTENPO.ToString()
            strSQL = strSQL & " , " & .mudtKey.intREGNO.ToString()
            strSQL = strSQL & " , " & .mudtKey.intKUBN.ToString()
            strSQL = strSQL & " , " & .mudtKey.lngKYAKU.ToString()
            strSQL = strSQL & " , " & .mudtKey.lngCCD.ToString()
            strSQL = strSQL & " , " & .mudtKey.intDDATE.ToString()
            strSQL = strSQL & " , " & .mudtKey.intDENP.ToString()
            strSQL = strSQL & " , 1"
            With lstT(0)
                strSQL = strSQL & " , " & .lngTANTO.ToString()
                strSQL = strSQL & " , " & .intKYKSO.ToString()
                strSQL = strSQL & " , " & .intUTIME.ToString()
                strSQL = strSQL & " , " & .intDKUBN.ToString()
                strSQL = strSQL & " , " & .DecDATA1.ToString()
                strSQL = strSQL & " , " & .DecDATA2.ToString()
                strSQL = strSQL & " , " & .DecDATA3.ToString()
                strSQL = strSQL & " , " & .DecDATA4.ToString()
                strSQL = strSQL & " , " & .DecDATA5.ToString()
                strSQL = strSQL & " , " & .DecDATA6.ToString()
                strSQL = strSQL & " , " & .DecDATA7.ToString()
                strSQL = strSQL & " , " & .DecDATA8.ToString()
                strSQL = strSQL & " , " & .DecDATA9.ToString()
                strSQL = strSQL & " , " & .DecDATA10.ToString()
                strSQL = strSQL & " , " & .DecDATA11.ToString()
                strSQL = strSQL & " , " & .DecDATA12.ToString()
                strSQL = strSQL & " , " & .DecDATA13.ToString()
                strSQL = strSQL & " , '" & Replace(.strMEMO1, "'", "''") & "'"
                strSQL = strSQL & " , '" & Replace(.strMEMO2, "'", "''") & "'"
            End With
            ' SETDATE and KOSDATE are today as yyyyMMdd, HENDATE and DELDATE are 0, and KOSTIME is
            ' the current time as HHmmss.
            strSQL = strSQL & " , " & Format(Today, "yyyyMMdd")
            strSQL = strSQL & " , 0 "
            strSQL = strSQL & " , 0 "
            strSQL = strSQL & " , " & Format(Today, "yyyyMMdd")
            strSQL = strSQL & " , " & Format(Now, "HHmmss")
            strSQL = strSQL & " , " & gintIni端末.ToString()
            strSQL = strSQL & " , '" & gstrPGMID & "'"
        End With
        strSQL = strSQL & "     ) "


        Return strSQL

    End Function

    ''' <summary>
    ''' Runs the statement on the shared connection and returns the affected row count, or -1 after
    ''' logging the SQL if execution throws.
    ''' </summary>
    Private Function fncInsertT(ByVal strSQL As String) As Integer

        Dim dbcommand As DbCommand
        Dim intRet As Integer

        intRet = -1
        Try
            dbcommand = gobjCommDB.CommConnection.CreateCommand

            With dbcommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.CommConnection
            End With

            intRet = dbcommand.ExecuteNonQuery()

        Catch objEx As Exception
            gobjCommDB.psbログ出力ERR(gstrPGMID, strSQL, Nothing)
        End Try

        Return intRet

    End Function

#End Region

#Region "Utl"
    ''' <summary>
    ''' Extracts a maker number from a JAN by range; lower bounds are exclusive, and a code outside
    ''' every range gives 0.
    ''' </summary>
    Public Function GetMakerFromJan(ByVal lngJan As Long) As Integer

        Dim j_col As Integer
        Dim j_siz As Integer
        Dim intMaker As Integer

        intMaker = 0

        If lngJan > 49000000 And lngJan <= 49999999 Then
            ' 49000000 - 49999999 行列共に有り
            j_col = Int(lngJan / 100) Mod 490000
            intMaker = j_col
        ElseIf lngJan > 4900000000000 And lngJan <= 4999999999999 Then
            ' 4900000000000 - 4999999999999 行列共に有り
            j_siz = Int(lngJan / 1000000) Mod 4900000
            intMaker = j_siz
        ElseIf lngJan > 4500000000000 And lngJan <= 4559999999999 Then
            ' 4500000000000 - 4559999999999 行列共に無し
            j_siz = Int(lngJan / 1000000) Mod 4500000
            intMaker = j_siz
        ElseIf lngJan > 4560000000000 And lngJan <= 4599999999999 Then
            ' 4560000000000 - 4599999999999 行列共に無し（顧客？）
            j_col = Int(lngJan / 10000) Mod 450000000
            intMaker = j_col
        End If

        Return intMaker

    End Function


    ''' <summary>
    ''' Derives a cost rate in percent for one department and store from the last two months of
    ''' stored sales: the DKEI total divided by the UKEI total, times 100, rounded to 2 places.
    ''' </summary>
    Public Function Get原価率(ByVal intBumon As Integer, ByVal strTenpo As String) As Decimal
        '最新月を取得する
        Dim dbcommand As DbCommand
        Dim dbread As DbDataReader
        Dim strSQL As String
        Dim decHanbai As Decimal
        Dim decSiire As Decimal
        Dim decGenkaritu As Decimal
        Dim StrStartDate As String

        strSQL = ""

        decHanbai = 0
        decSiire = 0
        ' The default rate is returned when the UKEI total is 0, which includes the cases where no
        ' rows match or the query fails.
        decGenkaritu = gdec原価率初期値

        ' The window runs from two months before today up to today, both as yyyyMMdd numbers
        ' compared with S_DATE.
        StrStartDate = Today.AddMonths(-2).ToString("yyyyMMdd")


        'SQL文の作成
        Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
            ' The three cases differ only in the null function for the database type; all of them
            ' keep rows with KUBN 1, MKUBN 0, BGYO 0, TOKUBAI 0 and DELDATE 0.
            Case 0, 1
                strSQL = strSQL & " select"
                strSQL = strSQL & " NVL(SUM(DKEI), 0 ) as SUM_DEKI"
                strSQL = strSQL & ",NVL(SUM(UKEI), 0 ) as SUM_UEKI"
                strSQL = strSQL & " from SITZM"
                strSQL = strSQL & " where KAISYA = " & gintNowKaisya.ToString
                ' Val turns the store field into a number, so a non-numeric store becomes 0
                ' instead of throwing.
                strSQL = strSQL & "  and TENPO = " & Val(strTenpo).ToString()
                strSQL = strSQL & "  and BUMON = " & intBumon.ToString
                ' Staff 月をマイナス指定
                strSQL = strSQL & "  and S_DATE between " & StrStartDate & " and " & Format(Today, "yyyyMMdd")
                strSQL = strSQL & "  and KUBN = 1"
                strSQL = strSQL & "  and MKUBN = 0"
                strSQL = strSQL & "  and BGYO = 0"
                strSQL = strSQL & "  and TOKUBAI = 0"
                strSQL = strSQL & "  and DELDATE = 0"
            Case 2
                strSQL = strSQL & " select"
                strSQL = strSQL & " ISNULL(SUM(DKEI), 0 ) as SUM_DEKI"
                strSQL = strSQL & ",ISNULL(SUM(UKEI), 0 ) as SUM_UEKI"
                strSQL = strSQL & " from SITZM"
                strSQL = strSQL & " where KAISYA = " & gintNowKaisya.ToString
                strSQL = strSQL & "  and TENPO = " & Val(strTenpo).ToString()
                strSQL = strSQL & "  and BUMON = " & intBumon.ToString
                strSQL = strSQL & "  and S_DATE between " & StrStartDate & " and " & Format(Today, "yyyyMMdd")
                strSQL = strSQL & "  and KUBN = 1"
                strSQL = strSQL & "  and MKUBN = 0"
                strSQL = strSQL & "  and BGYO = 0"
                strSQL = strSQL & "  and TOKUBAI = 0"
                strSQL = strSQL & "  and DELDATE = 0"
            Case 3
                strSQL = strSQL & " select"
                strSQL = strSQL & " COALESCE(SUM(DKEI), 0 ) as SUM_DEKI"
                strSQL = strSQL & ",COALESCE(SUM(UKEI), 0 ) as SUM_UEKI"
                strSQL = strSQL & " from SITZM"
                strSQL = strSQL & " where KAISYA = " & gintNowKaisya.ToString
                strSQL = strSQL & "  and TENPO = " & Val(strTenpo).ToString()
                strSQL = strSQL & "  and BUMON = " & intBumon.ToString
                strSQL = strSQL & "  and S_DATE between " & StrStartDate & " and " & Format(Today, "yyyyMMdd")
                strSQL = strSQL & "  and KUBN = 1"
                strSQL = strSQL & "  and MKUBN = 0"
                strSQL = strSQL & "  and BGYO = 0"
                strSQL = strSQL & "  and TOKUBAI = 0"
                strSQL = strSQL & "  and DELDATE = 0"
        End Select

        'SQL発行
        dbcommand = Nothing
        dbread = Nothing
        Try
            If (dbcommand Is Nothing) Then dbcommand = gobjCommDB.CommConnection.CreateCommand

            With dbcommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.CommConnection
            End With

            dbread = dbcommand.ExecuteReader
            With dbread
                If .Read() Then
                    ' decHanbai receives the first column (the DKEI total) and decSiire the second
                    ' (the UKEI total).
                    decHanbai = CDec(.Item(0))
                    decSiire = CDec(.Item(1))
                End If
            End With

        Catch exp As Exception
            ' A failed read is logged and leaves both totals at 0.
            Write_Log("Get原価率", "■SqlRead Failure  SQL = " & strSQL & "  " & exp.Message)
        End Try
        If Not dbread Is Nothing Then
            dbread.Close()
            dbread.Dispose()
        End If
        dbcommand.Dispose()


        ' 原価率計算に振替指定フラグ（514）を加味するかどうか
        If gint原価率計算に振替を加味する = 1 Then
            ' Staff Str
            Dim udtTuple As Tuple(Of Decimal, Decimal)
            ' With the setting on, transfer totals from GetFurikaeUKEIDKEI are added: DKEI to
            ' decHanbai, UKEI to decSiire.
            udtTuple = GetFurikaeUKEIDKEI(intBumon, strTenpo)
            decHanbai = decHanbai + udtTuple.Item1
            decSiire = decSiire + udtTuple.Item2
        End If

        If decSiire <> 0 Then
            ' Example: DKEI 72,500 and UKEI 100,000 give 72.50. Adding transfers of 5,000 and
            ' 25,000 gives 77,500 / 125,000 × 100 = 62.00. A negative result becomes 0.
            decGenkaritu = fncRound(decHanbai / decSiire * 100, 2, 0)
            If (decGenkaritu < 0) Then
                decGenkaritu = 0
            End If
        End If

        Return decGenkaritu

    End Function

    ' Staff Str
    Private Function GetFurikaeUKEIDKEI(ByVal intBumon As Integer, ByVal strTenpo As String) As Tuple(Of Decimal, Decimal)

        ' Uses the same window and filters as Get原価率, but over the transfer table IDOTZ with kinds
        ' 11 and 12 and no TOKUBAI filter; COALESCE is used for every database type.
        Dim strStartDate As String = Today.AddMonths(-2).ToString("yyyyMMdd")
        Dim strSQL As String = String.Empty

        strSQL = strSQL & " select"
        strSQL = strSQL & " COALESCE(SUM(DKEI), 0 ) as SUM_DEKI"
        strSQL = strSQL & ",COALESCE(SUM(UKEI), 0 ) as SUM_UEKI"
        strSQL = strSQL & " from IDOTZ"
        strSQL = strSQL & " where KAISYA = " & gintNowKaisya.ToString
        strSQL = strSQL & "  and TENPO = " & Val(strTenpo).ToString()
        strSQL = strSQL & "  and BUMON = " & intBumon.ToString
        strSQL = strSQL & "  and S_DATE between " & strStartDate & " and " & Format(Today, "yyyyMMdd")
        strSQL = strSQL & "  and KUBN IN (11, 12)"
        strSQL = strSQL & "  and MKUBN = 0"
        strSQL = strSQL & "  and BGYO = 0"
        strSQL = strSQL & "  and DELDATE = 0"

        Dim decSUM_DEKI As Decimal = 0
        Dim decSUM_UEKI As Decimal = 0

        Try

            Using dbcommand As DbCommand = gobjCommDB.CommConnection.CreateCommand
                dbcommand.CommandType = CommandType.Text
                dbcommand.CommandText = strSQL

                Using dbread As DbDataReader = dbcommand.ExecuteReader
                    If dbread.Read Then
                        ' Item1 is the DKEI total and Item2 the UKEI total; both stay 0 when no
                        ' row is read or the query throws.
                        decSUM_DEKI = CType(dbread(0), Decimal)
                        decSUM_UEKI = CType(dbread(1), Decimal)
                    End If
                End Using

            End Using

        Catch objEx As Exception
            Write_Log("GetFurikaeUKEIDKEI", "■SqlRead Failure  SQL = " & strSQL & "  " & objEx.Message)
        End Try

        Return New Tuple(Of Decimal, Decimal)(decSUM_DEKI, decSUM_UEKI)
    End Function
    ' Staff End


    Public Function CheckCreateFlagSyohn() As Boolean
        ' Returns False only when the other-names record with main 999 and sub 43 exists and its
        ' VALUE1 converts to 1. Convert.ToInt32 rounds, so 1.4 also counts as 1.
        Dim blnCreate As Boolean

        blnCreate = True

        With gobjSName.mudtSNAME(0)
            .mintKAISYA = gintNowKaisya
            .mintMAIN = 999
            .mlngSUB = 43
        End With

        If gobjSName.fncその他名_get() And Convert.ToInt32(gobjSName.mudtSNAME(0).mdecVALUE1) = 1 Then
            blnCreate = False
        End If

        Return blnCreate

    End Function

    ''' <summary>
    ''' Passes customer lngKYAKU to the send-customer file routine with mode 1 and logs whether it
    ''' succeeded.
    ''' </summary>
    Private Function fncMakeSKMF(ByVal udtKey As clsURTZ.ClsURTZ.Data_Key) As Boolean
        Dim blnResult As Boolean

        With gobjKmf
            .mudtKMF(0).mintKAISYA = gintNowKaisya
            .mudtKMF(0).mlngCD = udtKey.lngKYAKU
            blnResult = .Fnc送信顧客ファイル処理(1)
            If blnResult Then
                Write_Log("fncMakeSKMF", "○SKMF Insert Success 顧客CD=" & udtKey.lngKYAKU.ToString)
            Else
                Write_Log("fncMakeSKMF", "■SKMF Insert Failure 顧客CD=" & udtKey.lngKYAKU.ToString)
            End If
        End With


        Return blnResult
    End Function

    ''' <summary>
    ''' Looks up the other-names record under main 57 whose name equals strMEM_STATE and returns its
    ''' SUB. It returns 0 if no row matches or the query fails; quotes in the name are doubled.
    ''' </summary>
    Private Function Get国籍Code(ByVal strMEM_STATE As String) As Integer
        Dim dbcommand As DbCommand
        Dim dbread As DbDataReader
        Dim intStateCd As Integer
        Dim strSQL As String

        intStateCd = 0
        strSQL = ""

        'SQL文の作成
        Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
            Case 0, 1
                strSQL = strSQL & " select nvl(SUB, 0) as MEN_STATE_CD from SNAME"
                strSQL = strSQL & " where KAISYA = " & gintNowKaisya.ToString
                strSQL = strSQL & "   and MAIN = 57"
                strSQL = strSQL & "   and NM = '" & Replace(strMEM_STATE, "'", "''") & "'"
            Case 2
                strSQL = strSQL & " select ISNULL(SUB, 0) as MEN_STATE_CD from SNAME"
                strSQL = strSQL & " where KAISYA = " & gintNowKaisya.ToString
                strSQL = strSQL & "   and MAIN = 57"
                strSQL = strSQL & "   and NM = '" & Replace(strMEM_STATE, "'", "''") & "'"
            Case 3
                strSQL = strSQL & " select COALESCE(SUB, 0) as MEN_STATE_CD from SNAME"
                strSQL = strSQL & " where KAISYA = " & gintNowKaisya.ToString
                strSQL = strSQL & "   and MAIN = 57"
                strSQL = strSQL & "   and NM = '" & Replace(strMEM_STATE, "'", "''") & "'"
        End Select

        'SQL発行

        ' 2017/02/16 Staff Str Ins
        dbcommand = Nothing
        dbread = Nothing
        ' 2017/02/16 Staff End Ins

        Try
            dbcommand = gobjCommDB.CommConnection.CreateCommand

            With dbcommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.CommConnection
            End With

            dbread = dbcommand.ExecuteReader

            With dbread
                If .Read() Then
                    intStateCd = CInt(.Item(0))
                End If
            End With

        Catch exp As Exception
            Write_Log("Get国籍Code", "■SqlRead Failure  SQL = " & strSQL & "  " & exp.Message)
        End Try

        ' 2017/02/16 Staff Str Ins
        If dbread Is Nothing = False Then
            dbread.Close()
            dbread.Dispose()
        End If
        ' 2017/02/16 Staff End Ins

        dbcommand.Dispose()

        Return intStateCd

    End Function

    ''' <summary>
    ''' Deletes a stored slip through a separate ClsURTZ that shares the open connection. It reads
    ''' the slip by key, copies current values into the _Old fields, sets the row counts, then calls
    ''' FncURTZ_Delete_Syori(True). Returns False if the slip cannot be read.
    ''' </summary>
    Private Function DeleteOldDenp(ByVal udtKey As clsURTZ.ClsURTZ.Data_Key) As Boolean
        Dim blnResult As Boolean
        Dim udtURTZ As New clsURTZ.ClsURTZ
        Dim intCount As Integer

        udtURTZ.SetCommConnection(gobjCommDB.CommConnection)         'インスタンス内で生成したインスタンスが開いているDBと同じになるよう設定する
        udtURTZ.mobjcommDB = gobjCommDB
        udtURTZ.mintKaisya = gintNowKaisya

        With udtURTZ
            .mudtKey.intS_DATE = udtKey.intS_DATE
            .mudtKey.intTENPO = udtKey.intTENPO
            .mudtKey.intREGNO = udtKey.intREGNO
            .mudtKey.intKUBN = udtKey.intKUBN
            .mudtKey.lngKYAKU = udtKey.lngKYAKU
            .mudtKey.intDDATE = udtKey.intDDATE
            .mudtKey.intDENP = udtKey.intDENP
        End With
        blnResult = udtURTZ.FncURTZ_DATA_Get()
        If Not blnResult Then
            GoTo JUMP_End
        End If

        ' Every loaded detail row, slot 0 included, gets its current JAN, quantity and totals
        ' copied to the _Old fields before deletion.
        For intCount = 0 To udtURTZ.mudtM.Length - 1
            With udtURTZ.mudtM(intCount)
                .lngJan_Old = .lngJAN
                .decZKOSU_Old = .decKOSU
                .decZDKEI_Old = .decDKEI
                .decZUKEI_Old = .decUKEI
            End With
        Next

        With udtURTZ
            .mintTNMTNO = gintIni端末
            .mintKaisya = gintNowKaisya
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = .mudtM.Length - 1
            .mintT_udt_Max = .mudtT.Length - 1
            ' mintM_Raed_Max equals the loaded count, marking every row as read from storage.
            .mintM_Raed_Max = .mintM_udt_Max
        End With
        blnResult = udtURTZ.FncURTZ_Delete_Syori(True)
JUMP_End:
        udtURTZ = Nothing
        Return blnResult
    End Function

    ''' <summary>
    ''' Adds DATA2 + DATA3 + DATA4 to the POINT of the customer matched by card code CCD and returns
    ''' fncExecuteNonQuery's result. The caller treats only a negative result as failure, so zero
    ''' matching customers is not an error.
    ''' </summary>
    Private Function Update_KmfPoint(ByVal udtT As clsURTZ.ClsURTZ.Data_T,
                            ByVal udtKey As clsURTZ.ClsURTZ.Data_Key) As Integer

        Dim decNewPoint As Decimal
        Dim intRec As Integer
        Dim strSQL As String

        strSQL = ""
        intRec = 0

        decNewPoint = udtT.DecDATA2 + udtT.DecDATA3 + udtT.DecDATA4


        strSQL = " update KMF set"
        ' A negative total already carries its minus sign, giving POINT = POINT -20; a positive
        ' total needs the explicit plus, as in POINT = POINT + 100.
        If decNewPoint < 0 Then
            strSQL = strSQL & "   POINT = POINT " & decNewPoint.ToString
        Else
            strSQL = strSQL & "   POINT = POINT + " & decNewPoint.ToString
        End If

        strSQL = strSQL & " ,HENDATE = " & Format(Today, "yyyyMMdd")
        strSQL = strSQL & " ,KOSDATE = " & Format(Today, "yyyyMMdd")
        strSQL = strSQL & " ,KOSTIME = " & Format(Now, "HHmmss")

        strSQL = strSQL & " where KAISYA = " & gintNowKaisya
        strSQL = strSQL & "  and CCD = " & udtKey.lngCCD

        intRec = fncExecuteNonQuery(strSQL)

        Return intRec

    End Function

#End Region

End Module
