''' <summary>
''' Turns a handheld-terminal CSV file into transactions written through gobjHold.Insert.
''' Syori_前捌_CSV reads the file line by line and sends each category "60" line to Set前捌明細_CSV, which
''' prices it against the product and department masters and appends it to the shared list mlstM.
''' When the transaction number changes, and again at end of file, Set前捌合計_CSV builds the header
''' from that list and the group is inserted. The detail builder must run before the totaller
''' because it leaves the tax rounding mode in mintMateTaxHasu for the totaller to reuse. On success
''' the file is moved with False; on a data or insert error it is moved with True and a failure is
''' recorded on gobjHandy.gudtData.
''' </summary>
Module mod前捌_CSV
    ''' <summary>
    ''' Column positions in a split line, where each member's ordinal is its field index (区分 = 0
    ''' through 提携先会員 = 26). The caller requires indexes 0 to 24; the last two are optional and are
    ''' read by literal index 25 and 26.
    ''' </summary>
    Private Enum CSVFldNum
        区分
        店番
        号機
        取引No
        明細No
        商品
        顧客
        客層
        部門
        数量
        売価
        税率
        日付
        担当
        値引種別
        値引額
        時刻
        税No
        税切替
        税区分
        特売No
        割引率
        税端数
        値引端数
        商品名
        提携先会社
        提携先会員
    End Enum
    ''' <summary>
    ''' Rounding-mode code that each detail line overwrites, so the last line of a transaction
    ''' decides how Set前捌合計_CSV rounds the grouped tax.
    ''' </summary>
    Private mintMateTaxHasu As Integer
    ''' <summary>
    ''' Detail records of the transaction being gathered. It is emptied at start, after each
    ''' successful insert and on error, so one call never carries lines into the next.
    ''' </summary>
    Private mlstM As New List(Of clsHold.Data_M)
    Private mlstBara As New List(Of clsHold.Data_M)

    '**************************************************************************************************
    ' 機能：
    '   前捌きデータ処理
    ' 引数：
    '   ARG1 - HTから送られてきたファイル
    '**************************************************************************************************
    Public Sub Syori_前捌_CSV(strFileName As String)
        Dim strHeader As String = ""
        Dim strBody As String = ""
        Dim blnSakujyo As Boolean = False
        Dim FileData As System.IO.FileInfo
        FileData = My.Computer.FileSystem.GetFileInfo(strFileName)
        ' Parent folder plus file name, used only in log and screen messages.
        Dim strFILE_NM As String = FileData.Directory.Name & "\" & FileData.Name
        Dim strCSVBuff() As String
        Dim strERR_MSG As String = ""
        Dim strDENP_NO As String = ""

        frmHandy.lblResultMsg.Text = "ハンディー前捌データ処理開始・・・" & vbCrLf & strFileName
        mlstM.Clear()
        mlstBara.Clear()

        Try

            ' The file is opened exclusively, so a file held by another process throws here and is
            ' handled in the Catch's in-use branch.
            Dim fs As System.IO.Stream = System.IO.File.Open(strFileName, IO.FileMode.Open,
                                          IO.FileAccess.Read, IO.FileShare.None)
            Using sr As New System.IO.StreamReader(fs, System.Text.Encoding.Default)
                Do While sr.Peek() <> -1       'ファイル内容をすべて読み込むまでループ
                    Dim theData As String = sr.ReadLine  '読み込み
                    ' A plain comma split with no quote handling, so field values cannot contain
                    ' commas.
                    strCSVBuff = theData.Split(","c)
                    ' A short line aborts the rest of the file, but transactions already inserted
                    ' earlier in this call stay in the database.
                    If strCSVBuff.Length < 25 Then
                        strERR_MSG = "■異常前捌ﾃﾞｰﾀ、1行の項目数不正 項目数=" & strCSVBuff.Length.ToString
                        GoTo exit_proc

                    End If
                    ' Lines must arrive grouped by transaction number, compared as strings. For
                    ' example, with lines A/60, A/60, B/10, B/60, reading B/10 flushes the two A
                    ' details. A number that reappears later starts a separate transaction.
                    If mlstM.Count > 0 AndAlso strDENP_NO <> strCSVBuff(CSVFldNum.取引No) Then
                        '新しい伝票、前の伝票をTBLに書く
                        Dim dataT As New clsHold.Data_T
                        strERR_MSG = Set前捌合計_CSV(mlstM, dataT)
                        If strERR_MSG = "" Then
                            ' Only a return value of 1 counts as a successful insert; any other
                            ' value stops the file.
                            If gobjHold.Insert(mlstM, dataT) = 1 Then
                                Write_Log("Syori_前捌HT", "○書込  ﾌｧｲﾙ名=" & strFILE_NM)
                            Else
                                strERR_MSG = "DB Insert失敗"
                                GoTo exit_proc
                            End If
                        Else
                            GoTo exit_proc
                        End If
                        mlstM.Clear()
                        mlstBara.Clear()
                    End If

                    ' The tracked number is updated for every line, including categories other
                    ' than "60", so those lines still mark transaction boundaries while adding no
                    ' detail.
                    strDENP_NO = strCSVBuff(CSVFldNum.取引No)
                    strBody = strCSVBuff(CSVFldNum.区分)
                    If strBody = "60" Then
                        '広告お買上げ情報
                        strERR_MSG = Set前捌明細_CSV(strCSVBuff, mlstM)
                        If strERR_MSG <> "" Then
                            GoTo exit_proc
                        End If
                    End If

                Loop
            End Using
            '最後の伝票
            If mlstM.Count > 0 Then
                ' Same flush as inside the loop, needed because the last group has no following
                ' line to trigger it.
                Dim dataT As New clsHold.Data_T
                strERR_MSG = Set前捌合計_CSV(mlstM, dataT)
                If strERR_MSG = "" Then
                    If gobjHold.Insert(mlstM, dataT) = 1 Then
                        mlstM.Clear()
                        mlstBara.Clear()
                        Write_Log("Syori_前捌HT", "○書込  ﾌｧｲﾙ名=" & strFILE_NM)
                    Else
                        strERR_MSG = "DB Insert失敗"
                        GoTo exit_proc
                    End If
                Else
                    GoTo exit_proc
                End If
            End If
            ' Reached only when every group was inserted; the False argument separates this move
            ' from the error moves.
            subMoveToBackDir(strFileName, False)

            ' Keeps the success path from falling into the error block below.
            Exit Sub


' Target of every GoTo for bad data or a failed insert; the Catch below handles thrown exceptions
' instead.
exit_proc:
            '異常終了 HT：dataR.intRESULT=2  memo=エラーメッセージ　転送バックアップ行く
            gobjHandy.gudtData.strMemo = strERR_MSG
            gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FAILURE
            mlstM.Clear()
            mlstBara.Clear()
            ' The file name is appended after the memo is stored, so the memo holds only the bare
            ' message.
            strERR_MSG = strERR_MSG & "  ﾌｧｲﾙ名=" & strFILE_NM
            Write_Log("Syori_前捌HT", strERR_MSG)
            frmHandy.lblResultMsg.Text = strERR_MSG
            subMoveToBackDir(strFileName, True)
        Catch ex As Exception
            strERR_MSG = String.Format("■前捌処理 異常、異常内容={0}  ﾌｧｲﾙ名={1}", ex.Message, strFILE_NM)
            Write_Log("Syori_前捌HT", strERR_MSG)
            frmHandy.lblResultMsg.Text = strERR_MSG

            ' Relies on the localized text of the file-in-use exception. In that case the file
            ' stays where it is and the result fields are left unchanged; for any other exception
            ' the file is moved and FILE_ERR is recorded.
            If ex.Message.IndexOf("別のプロセスで使用されているため") < 0 Then
                '別のプロセスで使われてなければバックアップDir移動
                subMoveToBackDir(strFileName, True)
                gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FILE_ERR
                gobjHandy.gudtData.strMemo = ex.Message
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Builds one detail line. Line amounts are unit amounts times the quantity. Example: 売価 198,
    ''' 値引額 20, 数量 3, 割引率 10 with truncation give line total 594, discounts 60 + 57 = 117,
    ''' unit price 159 and net line total 477. Returns "" on success, else a message; a conversion
    ''' failure returns the exception message.
    ''' </summary>
    Private Function Set前捌明細_CSV(strItem() As String, ByVal mlstM As List(Of clsHold.Data_M)) As String
        Dim udtM As clsHold.Data_M
        Dim dblURKAZU As Decimal
        Dim dblTANKA As Decimal
        Dim intNEBIKI_HASU As Integer
        Dim intURKEI As Integer
        Dim intNEWARIBIKI As Integer
        Dim dblNEBIKI_KIN As Decimal
        Dim dblWARIBI_KIN As Decimal
        Dim intWARIBI_KIN As Integer
        Dim intWARIBIKI As Integer



        Set前捌明細_CSV = ""
        Try
            intURKEI = 0
            intNEWARIBIKI = 0


            ' Quantity may be fractional, and every line total below is unit amount times this
            ' value.
            dblURKAZU = CType(strItem(CSVFldNum.数量), Decimal)
            dblWARIBI_KIN = 0
            dblNEBIKI_KIN = 0
            dblTANKA = 0
            udtM = New clsHold.Data_M
            intNEBIKI_HASU = 0

            ' Price and value discount pass through CInt, so fractional text is rounded to an
            ' integer before any arithmetic.
            dblTANKA = CInt(strItem(CSVFldNum.売価))
            dblNEBIKI_KIN = CInt(strItem(CSVFldNum.値引額))
            ' Per-unit price after the value discount; the percentage discount is taken off later
            ' to give the net unit price.
            dblWARIBI_KIN = dblTANKA - dblNEBIKI_KIN
            intURKEI = CInt(dblTANKA * dblURKAZU)
            intNEWARIBIKI = CInt(dblNEBIKI_KIN * dblURKAZU)

            With udtM
                .udtKey.intKAISYA = gintNowKaisya
                .udtKey.intS_DATE = CInt(strItem(CSVFldNum.日付))
                .udtKey.intTENPO = CInt(strItem(CSVFldNum.店番))
                .udtKey.intREGNO = CInt(strItem(CSVFldNum.号機))
                .udtKey.intDENP = CInt(strItem(CSVFldNum.取引No))

                ' Rejects a line whose number differs from the transaction already held, rather
                ' than mixing two transactions in one list.
                If mlstM.Count > 0 Then
                    If mlstM(0).udtKey.intDENP <> .udtKey.intDENP Then
                        Return "伝票番号が前行と異なる DENP=" & .udtKey.intDENP.ToString
                    End If
                End If

                .intGYO = CInt(strItem(CSVFldNum.明細No))
                .lngKYAKU = CLng(strItem(CSVFldNum.顧客))
                .intHANBI = CInt(strItem(CSVFldNum.担当))
                .lngTANTO = 0
                .intUDATE = .udtKey.intS_DATE
                .intUTIME = CInt(strItem(CSVFldNum.時刻))
                .intKYKSO = MyLib.Tool.TrimCInt(strItem(CSVFldNum.客層), "/: ,")
                .lngJAN = CLng(strItem(CSVFldNum.商品)) 'JANが入ってくる
                .intBUMON = CInt(strItem(CSVFldNum.部門))

                '商品マスター取得()
                gobjSYOHN.sub商品_Clear_All()
                If .lngJAN > 0 Then
                    gobjSYOHN.mudtSYOHN(0).mintKAISYA = gintNowKaisya
                    gobjSYOHN.mudtSYOHN(0).mintTENPO = .udtKey.intTENPO
                    gobjSYOHN.mudtSYOHN(0).mlngCD = .lngJAN   'JANセット
                    If Not gobjSYOHN.fnc商品_get() OrElse gobjSYOHN.mudtSYOHN(0).mintDELDATE <> 0 Then
                        Return "商品ﾏｽﾀｰ取得 失敗 JAN=" & .lngJAN.ToString
                    End If
                End If
                '部門マスター取得
                gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
                If .intBUMON > 0 Then
                    gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                    gobjBumon.mudtBUMON(0).mintCD = .intBUMON
                    If Not gobjBumon.fnc部門_get Then
                    End If
                End If
                ' Concatenating with "" turns a Nothing name into an empty string.
                .strSYOHN_NM = "" & gobjSYOHN.mudtSYOHN(0).mstrNM
                .strBUMON_NM = "" & gobjBumon.mudtBUMON(0).mstrNM
                .intBUNRI = gobjBumon.mudtBUMON(0).mintGRUP

                .intTAX_KUBN = MyLib.Tool.TrimCInt(strItem(CSVFldNum.税区分), "/: ,")
                .intTAX_RITU = MyLib.Tool.TrimCInt(strItem(CSVFldNum.税率), "/: ,")
                .intTAX_HASU = MyLib.Tool.TrimCInt(strItem(CSVFldNum.税端数), "/: ,")
                ' The code passed to the tax calls is not the input code: 1 maps to 2, 2 maps to
                ' 0, and anything else maps to 1, with the stored field reset to 0.
                Select Case .intTAX_HASU
                    Case 1       'KA	四捨五入	0.9999見合	Math.Round
                        intNEBIKI_HASU = 2
                    Case 2       'KA	切捨て	-0.0001見合	Math.Truncate
                        intNEBIKI_HASU = 0

                    Case Else       'KA	切上げ	+0.0001見合	Math.Ceiling
                        .intTAX_HASU = 0
                        intNEBIKI_HASU = 1

                End Select
                mintMateTaxHasu = intNEBIKI_HASU
                .decUKIN = gobjSYOHN.mudtSYOHN(0).mdecUKIN
                .decUKINS = gobjSYOHN.mudtSYOHN(0).mdecUKINS
                .decURKIN_N = dblTANKA
                .decURKIN = dblTANKA
                .decURKINS = dblTANKA
                ' For tax division 1 the sale price is taken as the tax-included amount and the
                ' pre-tax amount is derived; for 0 it is taken as pre-tax and the included amount
                ' is derived. Any other value keeps both equal, so the tax is 0.
                If .intTAX_KUBN = 1 Then    '外税
                    .decURKIN = gobj共通TAX.GetPriceWithoutTax(.decURKINS, CDec(.intTAX_RITU), 0, intNEBIKI_HASU)
                ElseIf .intTAX_KUBN = 0 Then    '内税
                    .decURKINS = gobj共通TAX.GetPriceWithTax(.decURKIN, CDec(.intTAX_RITU), 0, intNEBIKI_HASU)
                End If
                .intTAX_KIN = CInt(.decURKINS - .decURKIN)
                'Vは 行毎で伝票計にする

                .intNEBIKI_HASU = MyLib.Tool.TrimCInt(strItem(CSVFldNum.値引端数), "/: ,")
                .intWARI_RITU = CType(strItem(CSVFldNum.割引率), Integer)
                ' The percentage is applied to the undiscounted unit price, not to the price after
                ' the value discount: 198 × 10 / 100 = 19.8.
                Dim decWaribikiKING As Decimal = (dblTANKA * .intWARI_RITU) / 100
                ' With 19.8, code 1 gives 20 and code 2 gives 19. The default Math.Round uses
                ' banker's rounding, so 12.5 becomes 12.
                Select Case .intNEBIKI_HASU
                    Case 1       'KA	切上げ	+0.0001見合 
                        decWaribikiKING = Math.Ceiling(decWaribikiKING)
                    Case 2       'KA	切捨て	-0.0001見合 
                        decWaribikiKING = Math.Truncate(decWaribikiKING)
                    Case Else       'KA	四捨五入	0.9999見合
                        decWaribikiKING = Math.Round(decWaribikiKING)
                End Select
                ' Rounding happens per unit before multiplying: 19 × 3 = 57, not 19.8 × 3 = 59.4.
                Dim intWARIBIKI_SUB As Integer = CInt(decWaribikiKING * dblURKAZU) '行毎の割引額


                ' Per-unit discounts are stored as positive values and line discounts as negative
                ' values.
                .intWARIBI_KIN = CInt(decWaribikiKING)
                .intWARIBIKI = -1 * intWARIBIKI_SUB
                .intNEBI_KIN = CInt(dblNEBIKI_KIN)
                .intNEBIKI = -1 * intNEWARIBIKI
                .intNEWARIBI_KIN = .intWARIBI_KIN + .intNEBI_KIN

                ' The running discount becomes the whole line discount as a positive number, for
                ' example 60 + 57 = 117.
                intNEWARIBIKI = intNEWARIBIKI + intWARIBIKI_SUB 'この時点で行値引額を割引額に加算
                dblWARIBI_KIN = dblWARIBI_KIN - decWaribikiKING

                .intURKIN1 = CInt(dblWARIBI_KIN)

                .decKOSU = CType(strItem(CSVFldNum.数量), Decimal)

                .intURKEI1 = intURKEI 'VはDを使う
                .intNEWARIBIKI_N = intNEWARIBIKI
                .intNEWARIBIKI = intNEWARIBIKI
                .intNEWARIBIKIS = intNEWARIBIKI
                ' The combined discount gets the same pre-tax and tax-included split as the price,
                ' before the signs are flipped below.
                If .intTAX_KUBN = 1 Then
                    .intNEWARIBIKI = CInt(gobj共通TAX.GetPriceWithoutTax(.intNEWARIBIKIS, CDec(.intTAX_RITU), 0, intNEBIKI_HASU))
                ElseIf .intTAX_KUBN = 0 Then
                    .intNEWARIBIKIS = CInt(gobj共通TAX.GetPriceWithTax(.intNEWARIBIKI, CDec(.intTAX_RITU), 0, intNEBIKI_HASU))
                End If
                '割引額をマイナス計算のため全て逆転させる。

                .intNEWARIBIKI_N = .intNEWARIBIKI_N * -1
                .intNEWARIBIKI = .intNEWARIBIKI * -1
                .intNEWARIBIKIS = .intNEWARIBIKIS * -1

                ' Net line total is the gross total plus the negative discount, for example 594 +
                ' (−117) = 477.
                .intURKEI2 = .intURKEI1 + .intNEWARIBIKI_N
                .intURKEI = .intURKEI2
                .intURKEIS = .intURKEI2
                .intTAX = 0
                If .intTAX_KUBN = 1 Then
                    .intURKEI = CInt(gobj共通TAX.GetPriceWithoutTax(.intURKEIS, CDec(.intTAX_RITU), 0, intNEBIKI_HASU))
                ElseIf .intTAX_KUBN = 0 Then
                    .intURKEIS = CInt(gobj共通TAX.GetPriceWithTax(.intURKEI, CDec(.intTAX_RITU), 0, intNEBIKI_HASU))
                End If
                ' Line tax is the difference between the tax-included and pre-tax net totals; it
                ' is 0 for divisions other than 0 and 1.
                .intTAX = .intURKEIS - .intURKEI

                .intBIHEN_FLG = 0
                .intSYOHN_UKIN = 0
                .intSYOHN_UKINS = 0
                .intTOKUBAI = MyLib.Tool.TrimCInt(strItem(CSVFldNum.特売No), "/: ,")
                .intMIX = gobjSYOHN.mudtSYOHN(0).mintMIX
                .strMIX_NM = ""
                If .intMIX > 0 Then
                    .strMIX_NM = GetMixNM(.udtKey.intTENPO, .intMIX)
                End If
                ' Cost uses the product's tax-included cost for division 1 and the plain cost
                ' otherwise, rounded by the global rounding setting.
                .decDKIN = If(.intTAX_KUBN = 1, gobjSYOHN.mudtSYOHN(0).mdecDKINS, gobjSYOHN.mudtSYOHN(0).mdecDKIN)
                .intDKEI = CInt(fncRound(.decDKIN * .decKOSU, 0, gint端数処理))
                .intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
                .strHINBAN = "" & gobjSYOHN.mudtSYOHN(0).mstrHINBAN
                .intSETDATE = CInt(Today.ToString("yyyyMMdd"))
                .dteSET_DATE = Today
                .dteHEN_DATE = Today
                .intTNMTNO = gintIni端末
                .strPGMID = gstrPGMID
                ' The tax number and switch flag come from the file only when gint売上軽減Type is 1;
                ' otherwise they come from the product master with the flag forced to 0.
                If gint売上軽減Type = 1 Then
                    .intTAXNO = MyLib.Tool.TrimCInt(strItem(CSVFldNum.税No), "/: ,")
                    .intTAXSWITCHFLAG = CInt(strItem(CSVFldNum.税切替))
                Else
                    .intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                    .intTAXSWITCHFLAG = 0
                End If
                .decTAXRATE = .intTAX_RITU
                .intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                .decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), .udtKey.intS_DATE)
                .strTEIKEICD = "0"
                .strTEIKEIKINCD = "0"
                ' The optional partner columns default to "0". A negative or blank value is reset
                ' to "0", while non-numeric text makes Val return 0 and is kept unchanged.
                If strItem.Length > 25 Then
                    .strTEIKEICD = Trim(strItem(25))
                    If Val(.strTEIKEICD) < 0 Or .strTEIKEICD = "" Then
                        .strTEIKEICD = "0"
                    End If
                End If

                If strItem.Length > 26 Then
                    .strTEIKEIKINCD = Trim(strItem(26))
                    If Val(.strTEIKEIKINCD) < 0 Or .strTEIKEIKINCD = "" Then
                        .strTEIKEIKINCD = "0"
                    End If
                End If
                ' A line is appended only after every field is set; any exception above leaves the
                ' list untouched and returns its message.
                mlstM.Add(udtM)

            End With
        Catch ex As Exception
            Set前捌明細_CSV = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Builds the transaction header from the gathered details and returns "" on success or a
    ''' message otherwise. Only division 0 lines get their tax computed here, on per-rate sums
    ''' rather than per line.
    ''' </summary>
    Private Function Set前捌合計_CSV(lstM As List(Of clsHold.Data_M), ByRef udtT As clsHold.Data_T) As String

        Dim dblKOSU As Decimal
        Dim intURKEI As Integer
        Dim intTAX_RITU As Integer
        Dim dblTAXSUM As Decimal
        ' Parallel arrays indexed by rate slot, holding the rate, the summed base and the tax for
        ' that rate.
        Dim karizei() As Decimal = {0, 0, 0, 0, 0, 0}
        Dim hontaika() As Decimal = {0, 0, 0, 0, 0, 0}
        Dim ritu() As Decimal = {-1, -1, -1, -1, -1, -1}
        Dim HolBi_CD As String = ""

        Set前捌合計_CSV = ""
        dblKOSU = 0
        intURKEI = 0
        intTAX_RITU = 0
        dblTAXSUM = 0

        Try
            For Each itm As clsHold.Data_M In lstM
                dblKOSU = dblKOSU + itm.decKOSU
                If itm.intTAX_KUBN = 0 Then
                    '内税
                    intURKEI = intURKEI + itm.intURKEI
                    ' At most six distinct rates are grouped, -1 marking a free slot, so rate 0 keeps
                    ' its own; a line whose rate finds no slot adds no tax.
                    For i = 0 To ritu.Length - 1
                        If ritu(i) = -1 Or ritu(i) = CDec(itm.intTAX_RITU) Then
                            ritu(i) = CDec(itm.intTAX_RITU)
                            hontaika(i) += CDec(itm.intURKEI)
                            Exit For
                        End If
                    Next
                Else
                    ' Lines with any division other than 0 add their tax-included net total
                    ' directly and take no part in the rate grouping.
                    intURKEI = intURKEI + itm.intURKEIS
                End If
                ' The header records the highest rate found among the lines.
                If intTAX_RITU < itm.intTAX_RITU Then
                    intTAX_RITU = itm.intTAX_RITU
                End If
            Next
            Dim karikinSUB As Decimal

            ' Tax for each rate is the tax-included amount of the summed base minus that base, so
            ' rounding applies once per rate. Slots with rate 0 and unused slots (-1) are skipped.
            For i = 0 To ritu.Length - 1
                If ritu(i) > 0 Then
                    karikinSUB = gobj共通TAX.GetPriceWithTax(hontaika(i), ritu(i), 0, mintMateTaxHasu)
                    karizei(i) = karikinSUB - hontaika(i)
                    dblTAXSUM += karizei(i)
                End If
            Next

            With udtT
                .udtKey.intKAISYA = gintNowKaisya
                ' Every key field, customer, time and partner code comes from the first detail
                ' line.
                .udtKey.intS_DATE = lstM(0).udtKey.intS_DATE
                .udtKey.intTENPO = lstM(0).udtKey.intTENPO
                .udtKey.intREGNO = lstM(0).udtKey.intREGNO
                .udtKey.intDENP = lstM(0).udtKey.intDENP
                ' The hold code has a fixed prefix, the store padded to 4 digits, the register
                ' padded to 3, a "0" and the transaction number padded to 4. For store 12,
                ' register 3 and transaction 45 this gives "0030000001200300045", which CLng turns
                ' into 30000001200300045. PadLeft never shortens, so wider values lengthen the
                ' code.
                HolBi_CD = "0030000" & .udtKey.intTENPO.ToString.PadLeft(4, "0"c) & .udtKey.intREGNO.ToString.PadLeft(3, "0"c) & "0" & .udtKey.intDENP.ToString.PadLeft(4, "0"c)   'V 有り得ない数字を入れておく
                .udtKey.lngHOLDCD = CLng(HolBi_CD)
                .intKUBN = 0
                .lngKYAKU = lstM(0).lngKYAKU
                .intHANBI = lstM(0).intHANBI
                .lngTANTO = 0
                .intUDATE = .udtKey.intS_DATE
                .intUTIME = lstM(0).intUTIME
                .intKYKSO = lstM(0).intKYKSO
                .intTAX_HOW = 0
                .intTAX_RITU = intTAX_RITU
                .intTOTAL_GYO = lstM.Count
                .intTOTAL_KOSU = CInt(dblKOSU)
                ' Header total is the summed line amounts plus the grouped tax of the division 0
                ' lines.
                .intTOTAL_URKEI = intURKEI + CInt(dblTAXSUM)
                .dteSEISAN_DATE = Today
                .intSEISAN_SDATE = 0
                .intSEISAN_REGNO = 0
                .intSEISAN_DENP = 0
                .strDEL_TNMT = ""
                .intSETDATE = CInt(Today.ToString("yyyyMMdd"))
                .dteSET_DATE = Today
                .dteHEN_DATE = Today
                .intTNMTNO = gintIni端末
                .strPGMID = gstrPGMID
                .strTEIKEICD = lstM(0).strTEIKEICD
                .strTEIKEIKINCD = lstM(0).strTEIKEIKINCD
            End With

            ' An empty list already throws at the first lstM(0) read above, and that case returns
            ' the exception message through the Catch.
            If mlstM.Count = 0 Then
                Return "■異常前捌ﾃﾞｰﾀ、明細行なし  合計行 DENP=" & udtT.udtKey.intDENP.ToString
            End If
            If udtT.udtKey.intDENP <> mlstM(0).udtKey.intDENP Then
                Return "■異常前捌ﾃﾞｰﾀ、明細伝票番号と合計伝票番号の不一致 DENP=" & udtT.udtKey.intDENP.ToString
            End If

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns the MIXMT name for the store and code, with a null name read as a single space. No
    ''' row, a query error or a database setting not listed returns "".
    ''' </summary>
    Private Function GetMixNM(intTENPO As Integer, intCD As Integer) As String
        Dim drc As System.Data.Common.DbDataReader = Nothing
        Dim cmd As System.Data.Common.DbCommand = Nothing
        Dim strSQL As String = ""
        GetMixNM = ""
        Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
            Case clsCommDB.DBSetting.Oracle, clsCommDB.DBSetting.OracleManaged
                strSQL &= " select nvl(NM, ' ') as NM from MIXMT"
                strSQL &= " where KAISYA = " & gintNowKaisya
                strSQL &= "   and TENPO = " & intTENPO
                strSQL &= "   and CD = " & intCD

            Case clsCommDB.DBSetting.SQLServer
                strSQL &= " select ISNULL(NM, ' ') as NM from MIXMT"
                strSQL &= " where KAISYA = " & gintNowKaisya
                strSQL &= "   and TENPO = " & intTENPO
                strSQL &= "   and CD = " & intCD

            Case clsCommDB.DBSetting.PostgreSQL
                strSQL &= " select COALESCE(NM, ' ') as NM from MIXMT"
                strSQL &= " where KAISYA = " & gintNowKaisya
                strSQL &= "   and TENPO = " & intTENPO
                strSQL &= "   and CD = " & intCD

        End Select

        Try
            cmd = gobjCommDB.CommConnection.CreateCommand
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.CommConnection
            End With
            '------------------------------------------------------------------------------
            'Readデータセット
            '------------------------------------------------------------------------------
            drc = cmd.ExecuteReader()

            With drc
                ' Only the first column of the first row is used.
                If .Read Then
                    GetMixNM = .Item(0).ToString
                End If
            End With

        Catch ex As Exception
            '------------------------------------------------------------------------------
            'Readエラーログ
            '------------------------------------------------------------------------------
            Write_Log("GetMixNM", "■SqlRead Failure  SQL = " & strSQL & "  " & ex.Message)
        End Try
        '------------------------------------------------------------------------------
        'Read終了
        '------------------------------------------------------------------------------
        If drc IsNot Nothing Then
            drc.Close()
            drc.Dispose()
        End If
        cmd.Dispose()
    End Function
End Module
