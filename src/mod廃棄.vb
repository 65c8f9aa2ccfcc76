' Collects disposal detail rows from split input records and writes them as one movement slip
' through gobjIDOTZ. Callers first call fncAdd廃棄明細 once per input row, then fnc廃棄_1伝票_Insert once
' per slip. fncAdd廃棄明細 builds one detail row from the row's columns and the product master record.
' For set products, fncAdd廃棄バラ adds one row per component. The insert step copies the three module
' lists into gobjIDOTZ, retries the insert, marks the source records, and then clears the lists
' for the next slip.
Imports clsTENPO
Imports clsTAXMF.mclsTAXMF
Imports clsSETMF.mclsSETMF
Imports clsBUMON
Imports clsBUMON.mclsBUMON
Imports clsSITZ
Imports clsHINBAN
Imports clsSYOHN

Module mod廃棄

    ''' <summary>
    ''' Slip key shared by all rows of the slip; every fncAdd廃棄明細 call overwrites it, so the insert
    ''' uses the key built from the last row added.
    ''' </summary>
    Private mudtKey As clsIDOT.ClsIDOT.Data_Key
    ''' <summary>
    ''' Detail rows of the current slip in the order they were accepted; copied from index 1 into
    ''' gobjIDOTZ.mudtM at insert time.
    ''' </summary>
    Private mlstM As New List(Of clsIDOT.ClsIDOT.Data_M)
    ''' <summary>
    ''' Component rows of set products; each carries its parent's intLine and intGYO so it can be
    ''' tied back to the detail row.
    ''' </summary>
    Private mlstBara As New List(Of clsIDOT.ClsIDOT.Data_M)

    ''' <summary>
    ''' glngNowRecNum of every accepted input row, including zero-quantity rows that never enter
    ''' mlstM; handed to fncReWriteFlg_C only after a successful insert.
    ''' </summary>
    Private mlstRecNum As New List(Of Long)

    ''' <summary>
    ''' Returns 0 for a single item (or a set with no components), the component count for an
    ''' expanded set, or a negative value when the set lookup fails. The row and its record number
    ''' are kept when the result is 0 or more, or when gblnErrOK allows errors.
    ''' </summary>
    Public Function fncAdd廃棄明細(ByVal strRowData() As String, ByVal udtSYOHN As mclsSYOHN.Data, ByVal int行番号 As Integer, ByVal intErrField As Integer) As Integer
        ' 　関数     : fncAdd廃棄明細 
        ' 　機能     : 廃棄クティを明細に出力する
        Dim dec売上金額 As Decimal
        Dim dec原価金額 As Decimal
        Dim int_RET As Integer
        Dim udtA As New clsIDOT.ClsIDOT.Data_M
        Dim int出力Ok As Integer
        Dim I As Integer
        Dim intIF As Integer
        Dim intB区分 As Integer
        Dim isERR As Integer
        Dim int新ＰＯＳ日付 As Integer

        int_RET = 0
        int新ＰＯＳ日付 = 11
        intIF = 1
        intB区分 = 1
        I = 0
        isERR = 0
        int出力Ok = 0

        ' Column 11 holds the cost amount and column 12 the sales amount; CDec throws on text that
        ' is not numeric.
        dec原価金額 = CDec(strRowData(11))
        dec売上金額 = CDec(strRowData(12))

        '尤もらしい伝票№を作る
        mudtKey.intKAISYA = gintNowKaisya
        mudtKey.intS_DATE = gintPC処理日
        ' Column 1 is converted implicitly to an integer and used as both the store and the
        ' partner store.
        mudtKey.intTENPO = strRowData(1)
        mudtKey.intATEN = strRowData(1)
        mudtKey.intKUBN = int新ＰＯＳ日付
        ' Column 6 gets "20" prefixed before conversion to an integer date.
        mudtKey.intDDATE = CInt("20" & strRowData(6))
        mudtKey.intDENP = 0

        gobjIDOTZ.mlngTANTO = CLng(strRowData(8))
        gobjIDOTZ.mintTNMTNO = CInt(strRowData(2))

        ' Numbered from the current count, so a row that is later dropped does not use up a line
        ' number.
        udtA.intLine = mlstM.Count + 1
        udtA.intMKUBN = udtSYOHN.mintSETKUB
        udtA.intGYO = int行番号
        udtA.intBGYO = 0
        udtA.lngTANTO = CLng(strRowData(8))   '担当
        udtA.intSIIRE = udtSYOHN.mintSIIRE
        udtA.intMAKER = udtSYOHN.mintMAKER
        udtA.intBUMON = udtSYOHN.mintBUMON
        udtA.intABUMON = udtSYOHN.mintBUMON
        udtA.lngJAN = udtSYOHN.mlngCD
        udtA.intITAK = udtSYOHN.mintITAK
        udtA.intTAXKUBN = udtSYOHN.mintSIRTAX
        udtA.decKOSU = CDec(strRowData(5))   '個数

        udtA.decDKIN = udtSYOHN.mdecDKIN
        udtA.decDKINS = udtSYOHN.mdecDKINS
        udtA.decUKIN = udtSYOHN.mdecUKIN
        udtA.decUKINS = udtSYOHN.mdecUKINS

        ' Only a positive amount replaces the master unit cost; zero or negative keeps the price
        ' from udtSYOHN. With tax category 2, the tax-excluded and tax-included fields get the
        ' same value.
        If 0 < dec原価金額 Then
            If udtA.intTAXKUBN = 2 Then
                udtA.decDKIN = dec原価金額
                udtA.decDKINS = dec原価金額
            Else
                udtA.decDKIN = dec原価金額
                udtA.decDKINS = fncGet税込額(udtA.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, gintPC処理日)
            End If
        End If

        ' By default the sales amount is treated as tax-included and the tax-excluded price is
        ' derived from it. When column 14 is "0", it is treated as tax-excluded and the
        ' tax-included price is derived instead.
        If 0 < dec売上金額 Then
            If udtA.intTAXKUBN = 2 Then
                udtA.decUKIN = dec売上金額
                udtA.decUKINS = dec売上金額
            Else
                udtA.decUKINS = dec売上金額
                udtA.decUKIN = fncGet税抜額(udtA.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, gintPC処理日)
                If Trim(strRowData(14)) = "0" Then
                    udtA.decUKIN = dec売上金額
                    udtA.decUKINS = fncGet税込額(udtA.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, gintPC処理日)
                End If
            End If
        End If

        ' Line totals are unit price times quantity, rounded to 0 decimals by the mode in
        ' gintRound移動_原価 or gintRound移動_売価. For example, 120.5 × 3 = 361.5 before rounding.
        udtA.decDKEI = fncRound(udtA.decDKIN * udtA.decKOSU, 0, gintRound移動_原価)
        udtA.decDKEIS = fncRound(udtA.decDKINS * udtA.decKOSU, 0, gintRound移動_原価)
        udtA.decUKEI = fncRound(udtA.decUKIN * udtA.decKOSU, 0, gintRound移動_売価)
        udtA.decUKEIS = fncRound(udtA.decUKINS * udtA.decKOSU, 0, gintRound移動_売価)

        udtA.intFRKUBN = intIF
        udtA.intSKUBN = intB区分
        udtA.strMEMO = ""
        udtA.intZKOSIN = I
        udtA.intNDATE = isERR

        udtA.strHINBAN = udtSYOHN.mstrHINBAN
        udtA.intCOLONO = udtSYOHN.mintCOLONO
        udtA.intSIZENO = udtSYOHN.mintSIZENO
        udtA.intKISETU = udtSYOHN.mintKISETU
        udtA.intKIKAKCD1 = udtSYOHN.mintKIKAKCD1
        udtA.intKIKAKCD2 = udtSYOHN.mintKIKAKCD2
        udtA.intKIKAKCD3 = udtSYOHN.mintKIKAKCD3
        udtA.intKIKAKCD4 = udtSYOHN.mintKIKAKCD4
        udtA.intKIKAKCD5 = udtSYOHN.mintKIKAKCD5
        udtA.intKIKAKCD6 = udtSYOHN.mintKIKAKCD6
        udtA.intHINKUBN1 = udtSYOHN.mintHINKUBN1
        udtA.intHINKUBN2 = udtSYOHN.mintHINKUBN2
        udtA.intGENKA = udtSYOHN.mintGENKA
        udtA.intPRES = udtSYOHN.mintPRES
        udtA.decTEIKA = udtSYOHN.mdecTEIKA

        ' A positive column 16 makes this row's prices the cost and list price. gint定価Tax = 0
        ' takes the tax-included sales price as the list price.
        If 0 < fncCheck_CLng(strRowData(16)) Then
            udtA.intGENKA = udtA.decDKIN
            If gint定価Tax = 0 Then
                udtA.decTEIKA = udtA.decUKINS
            Else
                udtA.decTEIKA = udtA.decUKIN
            End If
        End If


        udtA.strNAME = udtSYOHN.mstrNM
        If gblnColorNameType Then
            udtA.strCOLONAME = udtSYOHN.mstrCOLOR
        Else
            udtA.strCOLONAME = fncGetNM_MyTable(gdtbCOLOR, udtSYOHN.mintCOLONO)
            udtA.strCOLONAME = fncTrimByteSize(udtA.strCOLONAME, 10)
        End If
        If gblnSizeNameType Then
            udtA.strSIZENAME = udtSYOHN.mstrSSIZE
        Else
            udtA.strSIZENAME = fncGetNM_MyTable(gdtbSIZE, gobjSYOHN.mudtSYOHN(0).mintSIZENO)
            udtA.strSIZENAME = fncTrimByteSize(udtA.strSIZENAME, 10)
        End If

        udtA.intSIRTAX = udtSYOHN.mintSIRTAX
        udtA.intHINBAN_N = udtSYOHN.mintHINBAN_N
        udtA.intCOLOR_N = udtSYOHN.mintCOLOR_N
        udtA.intJAN_Out_Flag = 0
        udtA.intJAN_In_Flag = 0

        ' int出力Ok stays 0 in this method, so intErrField alone decides between 0 and the error
        ' marker 99999999.
        If (intErrField = 0) And (int出力Ok = 0) Then
            udtA.intERR = 0
        Else
            udtA.intERR = 99999999
        End If

        udtA.intTAXNO = udtSYOHN.EffectiveTaxNo1
        udtA.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, gintPC処理日)
        udtA.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
        udtA.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, gintPC処理日)


        'セットのバラ追加
        If udtSYOHN.mintSETKUB = 1 AndAlso udtA.intERR = 0 AndAlso udtA.decKOSU <> 0 Then
            int_RET = fncAdd廃棄バラ(udtA, udtSYOHN)
            If int_RET = 0 Then
                'セットであるのにバラがない場合は単品として処理する
                udtA.intMKUBN = 0
            End If
        End If


        ' Non-set rows reach this point with int_RET still 0, so they are always kept. A zero
        ' quantity skips the detail row but still records the source record.
        If 0 <= int_RET Or gblnErrOK Then
            If udtA.decKOSU <> 0 Then
                mlstM.Add(udtA)
            End If
            mlstRecNum.Add(glngNowRecNum)
        End If

        Return int_RET
    End Function

    ''' <summary>
    ''' Appends one mlstBara row per component in the set master. It returns the component count,
    ''' the non-positive result of fncGetAll unchanged, or -1 when a component product is not found.
    ''' </summary>
    Private Function fncAdd廃棄バラ(ByVal udtM As clsIDOT.ClsIDOT.Data_M, ByVal udtSYOHN As mclsSYOHN.Data) As Integer
        Dim flg_First As Boolean = False
        Dim isKEY As Boolean
        Dim intLoop As Integer
        Dim int_RET As Integer
        Dim udtA As New clsIDOT.ClsIDOT.Data_M

        intLoop = 0

        With gobjSETMF
            .mintKaisya = udtSYOHN.mintKAISYA
            .mintTenpo = udtSYOHN.mintTENPO
            .mlngCd = udtSYOHN.mlngCD
            ' With the store lock setting, the set master is read under store 0 instead of the
            ' product's store.
            If gintSyohnTenpoLock = 1 Then .mintTenpo = 0
        End With
        int_RET = gobjSETMF.fncGetAll

        If int_RET <= 0 Then Return int_RET

        ' Set master results are 1-based, from 1 to the returned count.
        For intLoop = 1 To int_RET
            gobjSYOHN.sub商品_Clear_All()
            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintNowKaisya
                .mintTENPO = udtSYOHN.mintTENPO
                .mlngCD = gobjSETMF.mudtSETMF(intLoop).mlngJAN
            End With

            isKEY = gobjSYOHN.fnc商品_get
            ' flg_First is never set to True here, so only components found in the product master
            ' are added; the first missing one ends the loop with -1.
            If isKEY Or flg_First Then
                With udtA
                    .intLine = udtM.intLine
                    .intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
                    .intGYO = udtM.intGYO
                    .intBGYO = gobjSETMF.mudtSETMF(intLoop).mintGYO
                    .lngTANTO = udtM.lngTANTO   '担当
                    .intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
                    .intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
                    .intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON
                    .intABUMON = .intBUMON
                    .lngJAN = gobjSETMF.mudtSETMF(intLoop).mlngJAN
                    .intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
                    .intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
                    ' Component quantity is the per-set quantity times the parent quantity, for
                    ' example 2 per set × 3 sets = 6.
                    .decKOSU = gobjSETMF.mudtSETMF(intLoop).mdecKOSU * udtM.decKOSU

                    ' Component unit prices come from the set master, not from the component's
                    ' product record or the parent row.
                    .decDKIN = gobjSETMF.mudtSETMF(intLoop).mdecDKIN
                    .decDKINS = gobjSETMF.mudtSETMF(intLoop).mdecDKINS
                    .decUKIN = gobjSETMF.mudtSETMF(intLoop).mdecUKIN
                    .decUKINS = gobjSETMF.mudtSETMF(intLoop).mdecUKINS

                    .decDKEI = fncRound(.decDKIN * .decKOSU, 0, gintRound移動_原価)
                    .decDKEIS = fncRound(.decDKINS * .decKOSU, 0, gintRound移動_原価)
                    .decUKEI = fncRound(.decUKIN * .decKOSU, 0, gintRound移動_売価)
                    .decUKEIS = fncRound(.decUKINS * .decKOSU, 0, gintRound移動_売価)

                    .intFRKUBN = udtM.intFRKUBN
                    .intSKUBN = udtM.intSKUBN
                    .strMEMO = udtM.strMEMO
                    .intZKOSIN = udtM.intZKOSIN
                    .intNDATE = udtM.intNDATE

                    ' Tax category 9 is resolved from the component's department. If the
                    ' department is not found, the value stays 9.
                    If .intTAXKUBN = 9 Then
                        gobjBumon.mudtBUMON = New mclsBUMON.Data() {New mclsBUMON.Data()}
                        gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                        gobjBumon.mudtBUMON(0).mintCD = udtA.intBUMON
                        If gobjBumon.fnc部門_get() Then
                            .intTAXKUBN = gobjBumon.mudtBUMON(0).mintSIRTAX
                        End If
                    End If


                    .strHINBAN = gobjSYOHN.mudtSYOHN(0).mstrHINBAN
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
                    .strNAME = gobjSYOHN.mudtSYOHN(0).mstrNM
                    If gblnColorNameType Then
                        .strCOLONAME = gobjSYOHN.mudtSYOHN(0).mstrCOLOR
                    Else
                        .strCOLONAME = fncGetNM_MyTable(gdtbCOLOR, gobjSYOHN.mudtSYOHN(0).mintCOLONO)
                        .strCOLONAME = fncTrimByteSize(udtA.strCOLONAME, 10)
                    End If
                    If gblnSizeNameType Then
                        .strSIZENAME = gobjSYOHN.mudtSYOHN(0).mstrSSIZE
                    Else
                        .strSIZENAME = fncGetNM_MyTable(gdtbSIZE, gobjSYOHN.mudtSYOHN(0).mintSIZENO)
                        .strSIZENAME = fncTrimByteSize(udtA.strSIZENAME, 10)
                    End If


                    .intSIRTAX = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
                    .intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
                    .intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N
                    gobjBumon.mintKaisya = gintNowKaisya
                    gobjBumon.mintCd = gobjSYOHN.mudtSYOHN(0).mintBUMON
                    ' Department and maker names fall back to a single space when the lookup
                    ' fails.
                    If gobjBumon.fncBumon_Check Then
                        .strBUMONNM = gobjBumon.mstrBumon_Name
                    Else
                        .strBUMONNM = " "
                    End If
                    .strKISETUNM = fncGetNM_MyTable(gdtb季節, udtA.intKISETU)
                    gobjMaker.mintKaisya = gintNowKaisya
                    gobjMaker.mintCd = gobjSYOHN.mudtSYOHN(0).mintMAKER
                    If gobjMaker.fncMaker_Check Then
                        .strHINKUBNNM = gobjMaker.mstrMaker_Name
                    Else
                        .strHINKUBNNM = " "
                    End If

                    .intJAN_Out_Flag = 0
                    .intJAN_In_Flag = 0
                    .intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                    .decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), gintPC処理日)
                    .intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                    .decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), gintPC処理日)

                End With

                mlstBara.Add(udtA)

            Else
                Return -1
            End If
        Next

        Return int_RET

    End Function

    ''' <summary>
    ''' Returns True when the slip insert succeeded within three attempts; the lists are cleared
    ''' either way.
    ''' </summary>
    Public Function fnc廃棄_1伝票_Insert() As Boolean

        ' Upper bounds equal the list counts and copying starts at index 1, so index 0 stays
        ' default. For example, 3 detail rows give length 4 and a max of 3.
        ReDim gobjIDOTZ.mudtM(mlstM.Count)
        ReDim gobjIDOTZ.mudtMB(mlstBara.Count)
        mlstM.CopyTo(gobjIDOTZ.mudtM, 1)
        mlstBara.CopyTo(gobjIDOTZ.mudtMB, 1)

        gobjIDOTZ.mudtKey = mudtKey

        With gobjIDOTZ

            .mintKaisya = gintNowKaisya
            .mstrPGMID = gstrPGMID

            .mintM_udt_Max = CInt(gobjIDOTZ.mudtM.Length - 1)
            .mintMB_udt_Max = CInt(gobjIDOTZ.mudtMB.Length - 1)

        End With

        Dim blnRet As Boolean
        Dim i As Integer

        ' Up to three attempts with a 5-second pause between them; no pause after the last
        ' attempt.
        For i = 1 To 3
            blnRet = gobjIDOTZ.FncIdotz_Insert_Syori()
            If blnRet = True Or i = 3 Then
                Exit For
            End If
            Threading.Thread.Sleep(5000)

        Next

        ' Source records are flagged only on success. On failure, the number of detail rows is
        ' added to the failure count.
        If blnRet = True Then
            Call fncReWriteFlg_C(mlstRecNum)
        Else
            gint書込失敗件数 += gobjIDOTZ.mintM_udt_Max
        End If

        ' Exit For leaves i at the attempt that ended the loop; for example, success on the second
        ' try logs 2, and three failures log 3.
        Write_Log("廃棄Insert", "廃棄Insert Ret=" & CStr(blnRet) & _
            "  リトライ回数=" & i.ToString & _
            "  明細件数=" & gobjIDOTZ.mintM_udt_Max.ToString & _
            "  バラ件数=" & gobjIDOTZ.mintMB_udt_Max.ToString)

        ' Cleared even after a failed insert, so those rows are not carried into the next slip.
        subClear廃棄()
        Return blnRet

    End Function

    ''' <summary>
    ''' Linear scan of the current slip's detail rows for a matching JAN code; set components in
    ''' mlstBara are not checked.
    ''' </summary>
    Private Function fncCheckSameJAN(ByVal lngJAN As Long) As Boolean

        Dim intLoop As Integer

        For intLoop = 0 To mlstM.Count - 1

            If lngJAN = mlstM.Item(intLoop).lngJAN Then
                Return True
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Empties the detail, component and record-number lists so the next slip starts fresh.
    ''' </summary>
    Public Sub subClear廃棄()

        If mlstM IsNot Nothing Then mlstM.Clear()
        If mlstBara IsNot Nothing Then mlstBara.Clear()
        If mlstRecNum IsNot Nothing Then mlstRecNum.Clear()

    End Sub


End Module
