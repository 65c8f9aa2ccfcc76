''' <summary>
''' Checks one parsed text row and writes it as a single order detail. fnc発注処理 looks up the
''' supplier, store-item and department masters through shared global objects and appends notes to
''' strErr for each failed check. It fills one detail record, tries the insert up to three times,
''' and then marks the source record as written. When the row has no numeric delivery date,
''' fncGet納品日 derives one from the supplier's weekly delivery cycle. The module-level record-number
''' list carries the current record number from the insert to the flag update and is cleared after
''' every call.
''' </summary>
Module mod発注
    ''' <summary>
    ''' Gets glngNowRecNum added just before the insert and is passed to fncReWriteFlg_C only on
    ''' success; it is cleared at the end of each call, so it never holds more than one record
    ''' number between calls.
    ''' </summary>
    Private mlstRecNum As New List(Of Long)
    ''' <summary>
    ''' 発注処理を行います。
    ''' </summary>
    ''' <param name="strRowData">読込テキストデータ</param>
    ''' <returns>処理結果(0：OK  -1:NG)</returns>
    Public Function fnc発注処理(ByVal strRowData() As String, ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data, ByRef strErr As String) As Integer
        Dim blnRtn As Boolean
        Dim decUkin As Decimal
        Dim decDkin As Decimal
        Dim decSuu As Decimal
        Dim intRetErr As Integer = -1

        Dim nouhin As Integer = 0            '納品日
        Dim lngJan As Long = CLng(strRowData(4))
        Dim intSiire As Integer = udtSYOHN.mintSIIRE '仕入先
        Dim intSIRTAX As Integer = udtSYOHN.mintSIRTAX　'消費税区分
        Dim intErrFlg As Integer = 0         'エラーフラグ
        Dim intTAXCOMP As Integer = 0 '消費税端数区分
        Const DateName As String = "fnc発注処理"

        '********************************************
        '原価・売価初期化
        '********************************************
        decUkin = 0
        decDkin = 0

        ' A non-numeric column 11 or 12 leaves the value at 0, and the price overrides further
        ' down run only for values above 0, so the master prices stay in place.
        If IsNumeric(strRowData(11)) Then decUkin = CDec(strRowData(11))
        If IsNumeric(strRowData(12)) Then decDkin = CDec(strRowData(12))
        ' The supplier in column 9 is used only for rows with at least 86 digits and a positive
        ' value; otherwise the item master's supplier is kept.
        If gintDataKeta >= 86 Then
            If 0 < Val(strRowData(9)) Then intSiire = CInt(strRowData(9))
        End If

        '********************************************
        '仕入先情報取得
        '********************************************
        gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
        gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
        gobjSIIRE.mudtSIIRE(0).mintCD = intSiire
        blnRtn = gobjSIIRE.fnc仕入先_get()

        ' strErr is ByRef, so the caller sees every note; any note sets the error flag to 1, but
        ' the row is still inserted.
        If blnRtn = False Then
            strErr &= "　／仕入先未登録"
        Else
            intTAXCOMP = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP
        End If

        If gobjSIIRE.mudtSIIRE(0).mintHAKUBN = 1 Then
            strErr &= "　／発注外仕入先"
        End If

        ' A numeric column 3 is taken as yyMMdd, and adding 20000000 turns it into a yyyyMMdd
        ' value in the 2000s; if the supplier lookup failed, nouhin stays 0.
        If IsNumeric(strRowData(3)) Then
            nouhin = CInt(strRowData(3)) + 20000000
        Else
            If blnRtn = True Then
                nouhin = fncGet納品日(gobjSIIRE.mudtSIIRE(0))
            End If
        End If

        '********************************************
        '商品マスタ情報取得(チェック用)
        '********************************************
        gobjSYOHN_H.mudtSYOHN_H = New clsSYOHN_H.mclsSYOHN_H.Data(0) {}
        gobjSYOHN_H.mudtSYOHN_H(0).mintKAISYA = gintNowKaisya
        gobjSYOHN_H.mudtSYOHN_H(0).mintTENPO = CInt(strRowData(1))
        gobjSYOHN_H.mudtSYOHN_H(0).mlngCD = udtSYOHN.mlngCD
        blnRtn = gobjSYOHN_H.fnc発注商品_get()


        ' And evaluates both sides, but the note is added only when the item was found and its
        ' order-date flag is 1.
        If blnRtn = True And gobjSYOHN_H.mudtSYOHN_H(0).mintHATDATE = 1 Then
            strErr &= "　／発注日相違"
        End If

        '********************************************
        '部門マスタ検索
        '********************************************
        gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
        gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
        gobjBumon.mudtBUMON(0).mintCD = udtSYOHN.mintBUMON
        blnRtn = gobjBumon.fnc部門_get()

        If blnRtn = False Then
            strErr &= "　／部門未登録"
        End If

        '発注数取得
        decSuu = CDec(strRowData(5))

        '発注数上下限チェック
        If gblnCheck発注範囲 = True Then
            ' The check is skipped when both bounds are 0. For example, with min 6, max 60 and
            ' quantity 3, the test 3 < 6 is true, so the row is flagged.
            If (decSuu < udtSYOHN.mintHMINSUU Or decSuu > udtSYOHN.mintHMAXSUU) AndAlso (udtSYOHN.mintHMINSUU <> 0 Or udtSYOHN.mintHMAXSUU <> 0) Then
                strErr &= "　／発注数が範囲外"
            End If
        End If

        'チェック：発注単位エラー
        If gblnCheck最小発注数 = True Then
            ' The quantity must be a multiple of the minimum: with min 6, quantity 14 gives 14 Mod
            ' 6 = 2 and is flagged; a min of 0 skips the Mod.
            If udtSYOHN.mintHMINSUU <> 0 AndAlso decSuu Mod udtSYOHN.mintHMINSUU <> 0 Then
                strErr &= "　／発注単位エラー"
            End If
        End If

        'エラーフラグ判定
        If strErr <> "" Then intErrFlg = 1

        '発注Insert
        gobjHACF.mudtM = New clsHACF.mclsHACF.Data_M(1) {}
        ' The array has upper bound 1 and only element 1 is filled, matching the detail count of 1
        ' set on gobjHACF below.
        With gobjHACF.mudtM(1)                                                                              'HACF(発注ファイル)
            .intKAISYA = gintNowKaisya                                                                          '会社コード
            .intTENPO = CInt(strRowData(1))                                                          '店コード
            .intSDATE = gintPC処理日                                                                          '処理日(PC)
            .intNDATE = nouhin                                                                                '納品日
            ' Column 6 holds a two-digit-year date, and the "20" prefix makes it yyyyMMdd.
            .intHDATE = CInt("20" & strRowData(6))                                                        '発注予定日
            .lngJAN = CLng(strRowData(4))                                                             'JANCODE
            .strJANNM = udtSYOHN.mstrNM                                                 '商品名
            .intBUNRI = gobjBumon.mudtBUMON(0).mintGRUP                                                 '分類
            .intBUMON = udtSYOHN.mintBUMON                                                          '部門
            .intSIIRE = intSiire                                               '仕入先
            .strSIIRENM = gobjSIIRE.mudtSIIRE(0).mstrNM                                     '仕入先名
            .lngTANTO = CLng(strRowData(8))                                                  '担当者
            .intKUBN = 0                                                   '発注区分(0:通常区分 1:特記事項あり)
            .intHAHOU = gobjSIIRE.mudtSIIRE(0).mintHAHOU                                     '配送方法(1:店直,2:区配,3:客注,9:発注外,0:その他)
            .intIKUBN = udtSYOHN.mintITAK                                             'Iテナント区分(0:対象外 1:対象 2:消化)
            .intTAXKUBN = udtSYOHN.mintSIRTAX                                                  '消費税区分(1:内税 2:外税)
            .intERFLAG = intErrFlg                                                                '更新エラー区分(0:正常 1:更新エラー)

            ' These start from the master prices; the column 11 and column 12 overrides below
            ' replace them only when they are positive.
            .decUKIN = udtSYOHN.mdecUKIN
            .decDKIN = udtSYOHN.mdecDKIN

            ' The column 11 value goes into DKIN. For tax class 2 its S value is the same amount;
            ' for any other class, fncGet税込額 computes the S value from it.
            If 0 < decUkin Then
                If .intTAXKUBN = 2 Then
                    .decDKIN = decUkin
                    udtSYOHN.mdecDKINS = decUkin
                Else
                    .decDKIN = decUkin
                    udtSYOHN.mdecDKINS = fncGet税込額(.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, gintPC処理日)
                End If
            End If

            ' For a tax class other than 2, column 12 is first treated as tax-included and the
            ' base is derived with fncGet税抜額. If column 14 is "0", it is treated as the base
            ' instead, and the tax-included value is computed with fncGet税込額.
            If 0 < decDkin Then
                If .intTAXKUBN = 2 Then
                    .decUKIN = decDkin
                    udtSYOHN.mdecUKINS = decDkin
                Else
                    .decUKINS = decDkin
                    .decUKIN = fncGet税抜額(.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, gintPC処理日)
                    udtSYOHN.mdecUKINS = .decUKINS
                    If Trim(strRowData(14)) = "0" Then
                        .decUKIN = decDkin
                        .decUKINS = fncGet税込額(.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, gintPC処理日)
                        udtSYOHN.mdecUKINS = .decUKINS
                    End If
                End If
            End If

            ' These read the S values back from udtSYOHN, so they carry either the override
            ' results set above or the master values when there was no override.
            .decUKINS = udtSYOHN.mdecUKINS
            .decDKINS = udtSYOHN.mdecDKINS

            ' A quantity of 0 makes the retry loop skip the insert but still count it as success.
            .decKOSU = CDec(strRowData(5))
            .intKOSI = 0                                                                              '固定消費税率
            .strMEMO1 = " "                                                                            'メモ１(備考)
            .strMEMO2 = " "                                                                                 'メモ２(備考)
            .intHTNO = CInt(strRowData(2))                                                            '今回取引番号
            .intTNMTNO = CInt(strRowData(2))                                                          '取引番号
            .strPGMID = gstrPGMID
        End With
        With gobjHACF
            .mintM_udt_Max = 1                                                                          '明細件数
            .mintKaisya = gintNowKaisya                                                                          '会社コード
            .mlngTANTO = CLng(strRowData(8))                                                  '担当者
            .mintTNMTNO = CInt(strRowData(2))                                                                '取引番号
            .mstrPGMID = gstrPGMID
        End With

        mlstRecNum.Add(glngNowRecNum)


        'True:書込成功　False:書込失敗
        Dim blnSyori As Boolean
        Dim i As Integer

        ' Makes up to three insert attempts with a 5-second pause between them; after a break, i
        ' holds the number of the last attempt and is written to the log.
        For i = 1 To 3
            'データがない場合スキップ
            If gobjHACF.mudtM(1).decKOSU = 0 Then
                blnSyori = True
                Exit For
            End If

            '発注Insert
            blnSyori = gobjHACF.FncHACFL_Insert_Syori()

            '成功または3回目ならばexit
            If blnSyori = True Or i = 3 Then Exit For

            Threading.Thread.Sleep(5000)
        Next

        ' On success the record is flagged as written and 0 is returned. On failure the shared
        ' failure counter is incremented and -1 is returned.
        If blnSyori = True Then
            '書込済みフラグ更新
            fncReWriteFlg_C(mlstRecNum)
            intRetErr = 0
        Else
            gint書込失敗件数 += 1
        End If

        If mlstRecNum IsNot Nothing Then
            mlstRecNum.Clear()
        End If
        Write_Log(DateName, "発注Insert Ret=" & blnSyori.ToString & "  リトライ回数=" & i.ToString & "  明細件数=1")

        Return intRetErr

    End Function

    ''' <summary>
    ''' Returns the next delivery day as a yyyyMMdd integer, starting from tomorrow, or 0 when none
    ''' of the seven cycle values is positive.
    ''' </summary>
    Public Function fncGet納品日(udtSIIRE As clsSIIRE.mclsSIIRE.Data) As Integer

        Dim intTOWDAY As Integer
        Dim intCycle(6) As Integer
        Dim datNohin As New Date
        Dim decRtn As Integer

        'まず今日の曜日を特定
        intTOWDAY = DateTime.Today.AddDays(1).DayOfWeek   '※数値

        '仕入先マスタかサイクル日数
        intCycle(0) = udtSIIRE.mintNCYCLE1  '日
        intCycle(1) = udtSIIRE.mintNCYCLE2  '月
        intCycle(2) = udtSIIRE.mintNCYCLE3
        intCycle(3) = udtSIIRE.mintNCYCLE4
        intCycle(4) = udtSIIRE.mintNCYCLE5
        intCycle(5) = udtSIIRE.mintNCYCLE6
        intCycle(6) = udtSIIRE.mintNCYCLE7  '土

        ' Scans from tomorrow's weekday index (Sunday = 0) to Saturday. For example, if today is
        ' Tuesday, tomorrow's index is 3; if cycle(4) is positive, the date is today + (4 - 3 + 1)
        ' = Thursday.
        For i = intTOWDAY To 6

            If intCycle(i) > 0 Then
                datNohin = Today.AddDays(i - intTOWDAY + 1)
                Exit For
            End If

        Next

        ' An unset Date equals Date.MinValue and means nothing was found, so the scan wraps to the
        ' days before tomorrow's index. With index 3 and Monday (i = 1), the offset is 7 - 3 + 1 +
        ' 1 = 6 days, which lands on next Monday.
        If datNohin.Equals(Date.MinValue) Then
            If intTOWDAY > 0 Then   '月曜日以降

                For i = 0 To intTOWDAY - 1

                    If intCycle(i) > 0 Then
                        datNohin = Today.AddDays(7 - intTOWDAY + i + 1)
                        Exit For
                    End If
                Next
            End If
        End If

        '納品日返し
        If Not datNohin.Equals(Date.MinValue) Then
            ' When no date was found, decRtn keeps its default of 0.
            decRtn = CInt(Format(datNohin, "yyyyMMdd"))
        End If

        Return decRtn

    End Function
End Module
