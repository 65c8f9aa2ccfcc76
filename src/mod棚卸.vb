' Collects inventory count rows for one slip in module-level lists, then writes them as a single
' slip. fncAdd棚卸明細 turns each input row and its item record into a detail line, and expands set
' items into component lines through fncAdd棚卸バラ. It also queues the row's record number.
' fnc棚卸_1伝票_Insert copies the lists into gobjTNATZ, attempts the insert up to three times and
' rewrites the queued records' flags only on success. subClear棚卸 then empties the lists, so one
' slip's rows must be added and inserted before the next slip starts.
Imports clsCOMMON

Module mod棚卸


    ''' <summary>
    ''' Slip key. Every added row overwrites it, so the insert uses the store and slip ID of the
    ''' last row added.
    ''' </summary>
    Private mudtKey As clsTNAT.ClsTNAT.Data_Key
    ''' <summary>
    ''' Detail lines for the current slip. They are copied into gobjTNATZ.mudtM from index 1.
    ''' </summary>
    Private mlstM As New List(Of clsTNAT.ClsTNAT.Data_M)
    ''' <summary>
    ''' Component lines expanded from set items. Each one carries the intLine and intGYO of its
    ''' parent detail.
    ''' </summary>
    Private mlstBara As New List(Of clsTNAT.ClsTNAT.Data_M)
    ''' <summary>
    ''' glngNowRecNum of each accepted row, including zero-quantity rows. The list is passed to
    ''' fncReWriteFlg_C after a successful insert.
    ''' </summary>
    Private mlstRecNum As New List(Of Long)

    ''' <summary>
    ''' 棚卸明細1行をセット
    ''' </summary>
    ''' <param name="strRowData"></param>
    ''' <param name="udtSYOHN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncAdd棚卸明細(strRowData() As String, _
                                        udtSYOHN As clsSYOHN.mclsSYOHN.Data, _
                                        int行番号 As Integer, _
                                        intJAN_Flag As Integer, _
                                        intErrField As Integer) As Integer

        ' Returns 0 for an ordinary item. For a set item that expands, it returns the component
        ' count. If expansion fails, it returns 0 and the line is demoted to intMKUBN 0. Because
        ' of this, the result is never negative.
        Dim udtM As New clsTNAT.ClsTNAT.Data_M
        Dim intRet As Integer
        Dim lngRecCount As Integer = 0
        Dim int区分 As Integer = 1
        Dim dec販売単価 As Decimal = 0
        Dim dec仕入単価 As Decimal = 0

        ' Columns 11 and 12 are optional unit prices. Text that is not numeric leaves 0, so the
        ' item master prices are kept.
        If IsNumeric(strRowData(11)) Then
            dec仕入単価 = CDec(strRowData(11))
        End If

        If IsNumeric(strRowData(12)) Then
            dec販売単価 = CDec(strRowData(12))
        End If

        '● キー情報セット
        mudtKey.intKAISYA = gintNowKaisya           '会社CD
        ' The text columns convert implicitly to the integer key fields, so non-numeric store or
        ' slip text throws here.
        mudtKey.intTENPO = strRowData(1)            '店舗
        mudtKey.intHTNO = strRowData(2)             '伝票ID
        mudtKey.intDENP = 0                         '伝票NO
        mudtKey.intKUBN = int区分                   '区分

        '● NOTE1 = 担当者
        gobjTNATZ.mlngTANTO = strRowData(8)
        ' These header fields on gobjTNATZ are also overwritten by every row.
        gobjTNATZ.mintTNMTNO = strRowData(2)

        With udtM
            ' The number is 1-based to match the array copy at index 1. Zero-quantity rows are
            ' never added, so the numbers stay contiguous.
            .intLine = mlstM.Count + 1
            .intMKUBN = udtSYOHN.mintSETKUB     '※通常商品固定
            .intGYO = int行番号
            .intBGYO = 0
            .intSDATE = gintPC処理日

            ' A 6-character value is used as is. A 4-character value gets "00" appended, so "0930"
            ' becomes 93000. Any other length leaves intSTIME unset.
            If strRowData(7).Length = 6 Then
                .intSTIME = CInt(strRowData(7))
            ElseIf strRowData(7).Length = 4 Then
                .intSTIME = CInt(strRowData(7) & "00")
            End If

            .intTANA = CInt(strRowData(3))
            .lngTANTO = CLng(strRowData(8))
            .intSIIRE = udtSYOHN.mintSIIRE
            .intMAKER = udtSYOHN.mintMAKER
            .intBUMON = udtSYOHN.mintBUMON
            .lngJAN = udtSYOHN.mlngCD
            .intITAK = udtSYOHN.mintITAK
            .intTAXKUBN = udtSYOHN.mintSIRTAX
            .decKOSU = CDec(strRowData(5))
            .decDKIN = udtSYOHN.mdecDKIN
            .decDKINS = udtSYOHN.mdecDKINS
            .decUKIN = udtSYOHN.mdecUKIN
            .decUKINS = udtSYOHN.mdecUKINS

            '設定単価がある場合は設定単価を優先
            If 0 < dec仕入単価 Then
                If 2 = udtSYOHN.mintSIRTAX Then
                    .decDKIN = dec仕入単価
                    .decDKINS = dec仕入単価
                Else
                    .decDKIN = dec仕入単価
                    .decDKINS = fncGet税込額(.decDKIN, gint端数処理, udtSYOHN,
                                              TaxNo.D, gintPC処理日)
                End If
            End If

            ' For an item whose intSIRTAX is not 2, a supplied selling price is read as
            ' tax-inclusive and the exclusive price is derived from it. When column 14 is "0", the
            ' price is read as tax-exclusive instead, so 1100 becomes intUKIN 1100 and the
            ' inclusive price is recomputed from it.
            If 0 < dec販売単価 Then
                If 2 = udtSYOHN.mintSIRTAX Then
                    .decUKIN = dec販売単価
                    .decUKINS = dec販売単価
                Else
                    .decUKINS = dec販売単価
                    .decUKIN = fncGet税抜額(.decUKINS, gint端数処理, udtSYOHN,
                                             TaxNo.No1, gintPC処理日)

                    If "0" = Trim(strRowData(14)) Then
                        .decUKIN = dec販売単価
                        .decUKINS = fncGet税込額(.decUKIN, gint端数処理, udtSYOHN,
                                                  TaxNo.No1, gintPC処理日)
                    End If

                End If
            End If


            ' Each amount is unit price times quantity, rounded to 0 decimals by the cost or
            ' selling rounding mode. For example, 120.5 × 3 = 361.5 is rounded by gintRound棚卸_原価.
            .decDKEI = fncRound(.decDKIN * .decKOSU, 0, gintRound棚卸_原価)
            .decDKEIS = fncRound(.decDKINS * .decKOSU, 0, gintRound棚卸_原価)
            .decUKEI = fncRound(.decUKIN * .decKOSU, 0, gintRound棚卸_売価)
            .decUKEIS = fncRound(.decUKINS * .decKOSU, 0, gintRound棚卸_売価)

            .intSKUBN = 1
            .intTNAERR = intErrField

            .strHINBAN = udtSYOHN.mstrHINBAN
            .intCOLONO = udtSYOHN.mintCOLONO
            .intSIZENO = udtSYOHN.mintSIZENO
            .intKISETU = udtSYOHN.mintKISETU

            .intKIKAKCD1 = udtSYOHN.mintKIKAKCD1
            .intKIKAKCD2 = udtSYOHN.mintKIKAKCD2
            .intKIKAKCD3 = udtSYOHN.mintKIKAKCD3
            .intKIKAKCD4 = udtSYOHN.mintKIKAKCD4
            .intKIKAKCD5 = udtSYOHN.mintKIKAKCD5
            .intKIKAKCD6 = udtSYOHN.mintKIKAKCD6

            .intHINKUBN1 = udtSYOHN.mintHINKUBN1
            .intHINKUBN2 = udtSYOHN.mintHINKUBN2
            .intGENKA = udtSYOHN.mintGENKA
            .intPRES = udtSYOHN.mintPRES
            .intJAN_Flag = intJAN_Flag
            .strNAME = udtSYOHN.mstrNM

            ' The name comes either from the item's own text or from the gdtbCOLOR lookup by
            ' number, and the lookup result is cut to 10 bytes. The size name below follows the
            ' same rule.
            If gblnColorNameType Then
                .strCOLONAME = udtSYOHN.mstrCOLOR
            Else
                .strCOLONAME = fncGetNM_MyTable(gdtbCOLOR, udtSYOHN.mintCOLONO)
                .strCOLONAME = fncTrimByteSize(.strCOLONAME, 10)
            End If

            If gblnSizeNameType Then
                .strSIZENAME = udtSYOHN.mstrSSIZE
            Else
                .strSIZENAME = fncGetNM_MyTable(gdtbSIZE, udtSYOHN.mintSIZENO)
                .strSIZENAME = fncTrimByteSize(.strSIZENAME, 10)
            End If

            .intSIRTAX = udtSYOHN.mintSIRTAX
            .intSSDATE = udtSYOHN.mintSSDATE
            .intESDATE = udtSYOHN.mintESDATE
            .intHINBAN_N = udtSYOHN.mintHINBAN_N
            .intCOLOR_N = udtSYOHN.mintCOLOR_N

            .intTAXNO = udtSYOHN.EffectiveTaxNo1
            .decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, gintPC処理日)
            .intTAXNO_D = udtSYOHN.EffectiveTaxNoD
            .decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, gintPC処理日)

        End With

        '** セット商品ならバラに書き込む
        If udtSYOHN.mintSETKUB = 1 AndAlso udtM.intTNAERR = 0 AndAlso udtM.decKOSU <> 0 Then

            ' Only error-free set items with a non-zero quantity are expanded. If expansion
            ' returns 0 or less, the row is kept as a plain item with intMKUBN 0.
            intRet = fncAdd棚卸バラ(udtM, udtSYOHN)
            If intRet <= 0 Then
                udtM.intMKUBN = 0
                intRet = 0
            End If

        End If

        If 0 <= intRet Or gblnErrOK Then
            ' A zero-quantity row is not stored as a detail, but its record number is still queued
            ' so its flag is rewritten.
            If udtM.decKOSU <> 0 Then
                mlstM.Add(udtM)
            End If
            mlstRecNum.Add(glngNowRecNum)
        End If

        Return intRet

    End Function


    ''' <summary>
    ''' 棚卸バラ追加
    ''' </summary>
    ''' <param name="udtM"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fncAdd棚卸バラ(udtM As clsTNAT.ClsTNAT.Data_M, _
                                     udtSYOHN As clsSYOHN.mclsSYOHN.Data) As Integer

        ' Stays False throughout, so a failed component lookup always ends the expansion.
        Dim blnOne As Boolean = False
        Dim blnRec As Boolean
        Dim intCnt As Integer = 0
        Dim udtB As New clsTNAT.ClsTNAT.Data_M
        Dim intRowCnt As Integer = 0


        ' Reads the set master by the parent's company, store and JAN. The store is forced to 0
        ' when gintSyohnTenpoLock is 1.
        With gobjSETMF
            .mintKaisya = udtSYOHN.mintKAISYA
            .mintTenpo = udtSYOHN.mintTENPO
            .mlngCd = udtSYOHN.mlngCD
            If gintSyohnTenpoLock = 1 Then
                .mintTenpo = 0
            End If
        End With

        ' Gets the component count. A count of 0 or less goes straight back to the caller, which
        ' then demotes the parent line.
        intRowCnt = gobjSETMF.fncGetAll()
        If intRowCnt <= 0 Then
            Return intRowCnt
        End If

        ' Components sit at indexes 1 to intRowCnt of mudtSETMF.
        For intCnt = 1 To intRowCnt

            ' Cleared first so values from the previous component do not carry into this one. If
            ' the lookup fails, -1 is returned and no line is built for the component.
            gobjSYOHN.sub商品_Clear_All()
            With gobjSYOHN.mudtSYOHN(0)

                ' The component item is looked up under the parent's store, even when the set
                ' master was read with store 0.
                .mintKAISYA = gintNowKaisya
                .mintTENPO = udtSYOHN.mintTENPO
                .mlngCD = gobjSETMF.mudtSETMF(intCnt).mlngJAN
                blnRec = gobjSYOHN.fnc商品_get()

            End With

            If (blnRec = True) Or (blnOne = True) Then

                With udtB
                    ' A component shares the parent's intLine and intGYO. intBGYO, taken from the
                    ' set master row, tells components apart.
                    .intLine = udtM.intLine
                    .intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
                    .intGYO = udtM.intGYO
                    .intBGYO = gobjSETMF.mudtSETMF(intCnt).mintGYO
                    .intSDATE = udtM.intSDATE
                    .intSTIME = udtM.intSTIME
                    .intTANA = udtM.intTANA
                    .lngTANTO = udtM.lngTANTO
                    .intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
                    .intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
                    .intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON
                    .lngJAN = gobjSETMF.mudtSETMF(intCnt).mlngJAN
                    .intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
                    .intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
                    ' The per-set quantity is multiplied by the parent quantity, so 2 per set × 3
                    ' sets gives 6.
                    .decKOSU = gobjSETMF.mudtSETMF(intCnt).mdecKOSU * udtM.decKOSU
                    ' Prices come from the set master row, not from the component's item master.
                    .decDKIN = gobjSETMF.mudtSETMF(intCnt).mdecDKIN
                    .decDKINS = gobjSETMF.mudtSETMF(intCnt).mdecDKINS
                    .decUKIN = gobjSETMF.mudtSETMF(intCnt).mdecUKIN
                    .decUKINS = gobjSETMF.mudtSETMF(intCnt).mdecUKINS
                    .decDKEI = fncRound(.decDKIN * .decKOSU, 0, gintRound棚卸_原価)
                    .decDKEIS = fncRound(.decDKINS * .decKOSU, 0, gintRound棚卸_原価)
                    .decUKEI = fncRound(.decUKIN * .decKOSU, 0, gintRound棚卸_売価)
                    .decUKEIS = fncRound(.decUKINS * .decKOSU, 0, gintRound棚卸_売価)
                    .intSKUBN = 1
                    .intTNAERR = 0

                    ' Tax class 9 is replaced by the department's intSIRTAX when the department is
                    ' found. intSIRTAX further down still keeps the item's own value.
                    If .intTAXKUBN = 9 Then
                        gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
                        gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                        gobjBumon.mudtBUMON(0).mintCD = .intBUMON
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
                    .intJAN_Flag = 0
                    .strNAME = gobjSYOHN.mudtSYOHN(0).mstrNM

                    If gblnColorNameType Then
                        .strCOLONAME = gobjSYOHN.mudtSYOHN(0).mstrCOLOR
                    Else
                        .strCOLONAME = fncGetNM_MyTable(gdtbCOLOR, gobjSYOHN.mudtSYOHN(0).mintCOLONO)
                        .strCOLONAME = fncTrimByteSize(.strCOLONAME, 10)
                    End If

                    If gblnSizeNameType Then
                        .strSIZENAME = gobjSYOHN.mudtSYOHN(0).mstrSSIZE
                    Else
                        .strSIZENAME = fncGetNM_MyTable(gdtbSIZE, gobjSYOHN.mudtSYOHN(0).mintSIZENO)
                        .strSIZENAME = fncTrimByteSize(.strSIZENAME, 10)
                    End If

                    .intSIRTAX = gobjSYOHN.mudtSYOHN(0).mintSIRTAX

                    .intSSDATE = gobjSYOHN.mudtSYOHN(0).mintSSDATE
                    .intESDATE = gobjSYOHN.mudtSYOHN(0).mintESDATE
                    .intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
                    .intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N

                    .intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                    .decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), gintPC処理日)
                    .intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                    .decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), gintPC処理日)


                End With

                ' Components added before a failed lookup stay in mlstBara.
                mlstBara.Add(udtB)
            Else
                fncAdd棚卸バラ = -1
                Exit Function
            End If

        Next

        ' The caller receives the component count, which is positive here.
        Return intRowCnt

    End Function


    Public Function fnc棚卸_1伝票_Insert() As Boolean

        fnc棚卸_1伝票_Insert = False

        ' ReDim n creates n+1 elements. Index 0 stays empty, and the Max values below equal the
        ' list counts.
        ReDim gobjTNATZ.mudtM(mlstM.Count)
        ReDim gobjTNATZ.mudtMB(mlstBara.Count)

        mlstM.CopyTo(gobjTNATZ.mudtM, 1)
        mlstBara.CopyTo(gobjTNATZ.mudtMB, 1)

        gobjTNATZ.mudtKey = mudtKey

        With gobjTNATZ
            .mintKaisya = gintNowKaisya       '会社CD
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjTNATZ.mudtM.Length - 1
            .mintMB_udt_Max = gobjTNATZ.mudtMB.Length - 1
        End With

        Dim i As Integer
        ' Makes at most three attempts, with a 5-second pause between them and none after the
        ' last. Exit For stops i at the attempt count that is logged.
        For i = 1 To 3
            fnc棚卸_1伝票_Insert = gobjTNATZ.FncTNATZ_Insert_Syori()
            If fnc棚卸_1伝票_Insert = True Or i = 3 Then
                Exit For

            End If

            Threading.Thread.Sleep(5000)

        Next

        If fnc棚卸_1伝票_Insert = True Then
            ' Flags are rewritten only for a successful slip. On failure, the detail count,
            ' excluding components, is added to gint書込失敗件数.
            fncReWriteFlg_C(mlstRecNum)
        Else
            gint書込失敗件数 = gint書込失敗件数 + gobjTNATZ.mintM_udt_Max
        End If

        Write_Log("棚卸Insert", "棚卸Insert Ret=" & fnc棚卸_1伝票_Insert.ToString & _
                                "  リトライ回数=" & i.ToString & _
                                "  明細件数=" & gobjTNATZ.mintM_udt_Max.ToString & _
                                "  バラ件数=" & gobjTNATZ.mintMB_udt_Max.ToString)

        ' The lists are cleared whether or not the insert succeeded, so failed rows are not
        ' retried from here.
        subClear棚卸()

    End Function


    ''' <summary>
    ''' Empties all three lists so the next slip starts with no lines or record numbers.
    ''' </summary>
    Public Sub subClear棚卸()
        If Not (mlstM Is Nothing) Then
            mlstM.Clear()
        End If

        If Not (mlstBara Is Nothing) Then
            mlstBara.Clear()
        End If

        If Not (mlstRecNum Is Nothing) Then
            mlstRecNum.Clear()
        End If
    End Sub


End Module
