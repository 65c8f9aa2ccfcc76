' Reads a fixed-width handheld sales file line by line and turns each record into a string field
' array. Detail rows collect in mlstM, loose-item rows in mlstBara and total rows in mlstT until a
' slip is closed, and then all three are passed to fncCheckExistsInsert. Syori_UriageHT dispatches
' on the two-character record type: detail records go through fncSetFieldMeisai, total records
' through a field builder chosen by a status byte, and settlement records 71 to 73 through
' subSetFieldGoukei_準備回収最終. When a slip's closing total arrives, subSetFieldGoukei_0 spreads the
' subtotal discount over that slip's detail rows with subReSetMeisai, then evens out rounding
' against header amounts with subReSetMeisaiURKEI. Afterwards the file is moved to a backup
' folder, with .dat changed to .err when a line has the wrong length or processing throws for a
' reason other than a sharing violation.
Imports clsHACF.ClsCommon
Imports System.Text

Module mod売上HT

    ''' <summary>
    ''' Detail rows of the slip being built. They are cleared at the start of each file and before
    ''' each settlement record, and subReSetMeisai and subReSetMeisaiURKEI read and rewrite them in
    ''' place.
    ''' </summary>
    Dim mlstM As List(Of clsURTZ.ClsURTZ.Data_M) = New List(Of clsURTZ.ClsURTZ.Data_M)
    ''' <summary>
    ''' Loose-item rows added by fncAdd売上バラ for detail rows whose intMKUBN is 1 and whose quantity
    ''' is non-zero.
    ''' </summary>
    Dim mlstBara As List(Of clsURTZ.ClsURTZ.Data_M) = New List(Of clsURTZ.ClsURTZ.Data_M)
    ''' <summary>
    ''' Total rows for the current slip. subSetFieldGoukei_0 also scans this list for intDKUBN 101
    ''' rows and takes their amounts.
    ''' </summary>
    Dim mlstT As List(Of clsURTZ.ClsURTZ.Data_T) = New List(Of clsURTZ.ClsURTZ.Data_T)


    ''' <summary>
    ''' ハンディー売上データを処理して列項目配列を作成する
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <remarks></remarks>
    Public Sub Syori_UriageHT(ByVal strFileName As String)

        ' Shared by every line of the file. The total builders fill indexes 0 to 25 and the detail
        ' builder goes up to 34, so any index a builder does not set keeps the value from the
        ' previous line.
        Dim strFields(34) As String
        Dim strLine As String = "", lngByteCount As Integer = 0, lngLineCount As Integer = 0
        ' True while a slip has detail or total lines pending. It is used to detect a slip number
        ' change that arrives without a closing total.
        Dim bln合計 As Boolean = False
        ' strTempDenpyo is the slip number of the open slip. decTotalURKES holds a subtotal
        ' discount captured from a status-0 total line until the closing total uses it.
        Dim strTempDenpyo As String = "", decTotalURKES As Decimal = 0, decTotalSkeianbn As Decimal = 0
        Dim intNebanNo As Integer = 0

        Dim fi As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(strFileName)
        ' Parent folder plus file name; it is used only in log and status messages.
        Dim strBaseName = fi.Directory.Name & "\" & fi.Name
        Dim strMsg As String = ""
        Dim decSumURKES As Decimal = 0, strSyubetu As String = ""
        Dim strMK As String = "0", strCCD As String = ""
        Dim result As Integer = 0
        Dim NowDate As Integer = Today.ToString("yyyyMMdd")


        frmHandy.lblResultMsg.Text = "ハンディー売上データ処理開始・・・" & vbCrLf & strFileName

        ' The lists are module level, so any leftovers from a previous file are discarded here.
        mlstM.Clear()
        mlstBara.Clear()
        mlstT.Clear()

        Try
            ' FileShare.None makes the open fail if another process holds the file. That failure
            ' lands in the Catch below, where the case is recognized by its message text.
            Using sr As New IO.StreamReader(IO.File.Open(strFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None), Encoding.Default)

                Do While sr.Peek <> -1
                    strLine = sr.ReadLine
                    ' The layout is fixed in Shift_JIS bytes. C_URI_KETA plus gintOfsetTanto is
                    ' the expected line length, and the same gintOfsetTanto shifts many field
                    ' positions below.
                    lngByteCount = Encoding.GetEncoding("Shift_JIS").GetByteCount(strLine)
                    If lngByteCount <> C_URI_KETA + gintOfsetTanto Then
                        strMsg = "■異常売上ﾃﾞｰﾀ。１行の桁数が不正、  桁数=" & lngByteCount.ToString & "  ﾌｧｲﾙ名=" & strBaseName
                        Write_Log("Syori_UriageHT", strMsg)
                        frmHandy.lblResultMsg.Text = strMsg
                        ' The reader is closed first because it still holds the file exclusively.
                        ' Exit Sub then also skips the counter totals and the final flush that
                        ' follow the Try.
                        sr.Close()
                        Call subMoveToBackDir(strFileName, True)

                        gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FILE_ERR
                        gobjHandy.gudtData.strMemo = "1行の桁数不正"

                        Exit Sub
                    End If

                    strSyubetu = strLine.Substring(0, 2)
                    ' Settlement records 71, 72 and 73 stand alone. The detail and loose lists are
                    ' emptied so fncCheckExistsInsert receives only total rows, and the slip state
                    ' is reset afterwards.
                    If strSyubetu = "71" Or strSyubetu = "72" Or strSyubetu = "73" Then    '売上合計(T)
                        gint対象件数_売上 += 1

                        Call subSetFieldGoukei_準備回収最終(strLine, strFields) '合計行
                        Call subSetGoukeiData(strFields, mlstT, True)

                        '.Unit, CCD にて、同じ id_oyatg、id_kotus が存在すればDELETEする
                        mlstM.Clear()
                        mlstBara.Clear()
                        Call fncCheckExistsInsert(strBaseName, mlstM, mlstBara, mlstT)

                        bln合計 = False
                        decTotalURKES = 0
                        decSumURKES = 0
                        strMK = "0"
                    End If

                    If strSyubetu = C_URIAGE_MEISAI Then        '売上明細 
                        gint対象件数_売上 += 1

                        Call fncSetFieldMeisai(strLine, strFields)

                        ' A new slip number arrived while the previous slip still has no closing
                        ' total. The pending slip is flushed as it is and the file result is
                        ' marked FAILURE, but reading continues.
                        If bln合計 AndAlso strTempDenpyo <> strFields(7) Then
                            strMsg = "■異常売上ﾃﾞｰﾀ。合計行なしで異なる伝票番号の明細行となる、  伝票番号=" & strTempDenpyo & "  ﾌｧｲﾙ名=" & strBaseName
                            Write_Log("Syori_UriageHT", strMsg)
                            frmHandy.lblResultMsg.Text = strMsg
                            gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FAILURE
                            gobjHandy.gudtData.strMemo = "合計行なしで異なる伝票番号"

                            Call fncCheckExistsInsert(strBaseName, mlstM, mlstBara, mlstT)
                        End If
                        strTempDenpyo = strFields(7)
                        bln合計 = True
                        ' After a successful fncSetMeisaiData the code treats the last element of
                        ' mlstM as the row just parsed.
                        If fncSetMeisaiData(strFields, mlstM) Then
                            '売上バラーテーブルセット
                            If mlstM(mlstM.Count - 1).intMKUBN = 1 And mlstM(mlstM.Count - 1).decKOSU <> 0 Then
                                result = fncAdd売上バラ(mlstM(mlstM.Count - 1), mlstBara, strFields(2))
                                ' A negative result from fncAdd売上バラ only logs the problem and
                                ' marks FAILURE; processing of the line goes on.
                                If result < 0 Then
                                    strMsg = "■異常売上ﾃﾞｰﾀ。バラ商品情報 無し。　" & " JAN=" & strFields(12) & "  部門番号=" & strFields(10) & "  伝票番号=" & strTempDenpyo & "  ﾌｧｲﾙ名=" & strBaseName
                                    Write_Log("Syori_UriageHT", strMsg)
                                    frmHandy.lblResultMsg.Text = strMsg
                                    gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FAILURE
                                    gobjHandy.gudtData.strMemo = "バラ商品情報 無し"
                                End If
                            End If
                        Else
                            strMsg = "■異常売上ﾃﾞｰﾀ。商品ｺｰﾄﾞ 又は 部門ｺｰﾄﾞ 無し。　" & " JAN=" & strFields(12) & "  部門番号=" & strFields(10) & "  伝票番号=" & strTempDenpyo & "  ﾌｧｲﾙ名=" & strBaseName
                            Write_Log("Syori_UriageHT", strMsg)
                            frmHandy.lblResultMsg.Text = strMsg
                            gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FAILURE
                            gobjHandy.gudtData.strMemo = "商品/部門 ｺｰﾄﾞ無し"
                        End If

                        ' Any detail line discards a subtotal discount captured from an earlier
                        ' status-0 total line. That capture therefore only survives when the
                        ' closing total comes next.
                        decTotalURKES = 0
                        decSumURKES = 0
                        strMK = "0"
                    End If      '60 From

                    If strSyubetu = C_URIAGE_GOUKEI Then        '売上合計 
                        ' Total lines carry the slip number at the same position (offset 9, length
                        ' 4) as detail lines. A mismatch means the open slip never got its own
                        ' closing total, so it is flushed before this one starts.
                        If bln合計 AndAlso strTempDenpyo <> strLine.Substring(9, 4) Then
                            strMsg = "■異常売上ﾃﾞｰﾀ。異なる伝票番号の合計行となる、  伝票番号=" & strTempDenpyo & "  ﾌｧｲﾙ名=" & strBaseName
                            Write_Log("Syori_UriageHT", strMsg)
                            frmHandy.lblResultMsg.Text = strMsg
                            gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FAILURE
                            gobjHandy.gudtData.strMemo = "明細と合計 伝票番号不一致"
                            '.Unit, CCD にて、同じ id_oyatg、id_kotus が存在すればDELETEする
                            Call fncCheckExistsInsert(strBaseName, mlstM, mlstBara, mlstT)

                            decTotalURKES = 0
                            decSumURKES = 0
                            strMK = "0"
                        End If
                        strTempDenpyo = strLine.Substring(9, 4)
                        bln合計 = True

                        ' The amount is at offset 78 and the status byte at 103, both shifted by
                        ' gintOfsetTanto. The string is converted to Decimal implicitly, so a
                        ' non-numeric field throws and ends the file in the Catch.
                        decSumURKES = strLine.Substring(78 + gintOfsetTanto, 9)
                        Dim strSK = strLine.Substring(103 + gintOfsetTanto, 1)
                        ' A status-0 line with a positive amount, when no discount is held yet, is
                        ' kept as the slip's subtotal discount. strMK records the discount kind
                        ' from the byte at 77: 9 gives 1, 8 gives 6, anything else leaves 0. A
                        ' second status-0 line, or one with a zero or negative amount, falls to
                        ' the last Else.
                        If 0 < decSumURKES And decTotalURKES = 0 And strSK = "0" Then
                            decTotalURKES = decSumURKES
                            If strLine.Substring(77 + gintOfsetTanto, 1) = "9" Then '合計で返金あり
                                strMK = "1"
                            ElseIf strLine.Substring(77 + gintOfsetTanto, 1) = "8" Then '合計で値引あり
                                strMK = "6"
                            End If
                        ElseIf strSK = "1" Then      '小計値引額
                            ' Status 1 is the slip's closing total. Rows are added in order: the
                            ' closing row, an optional refund row, then the summary row from
                            ' subSetFieldGoukei_0, which also rewrites the slip's detail rows
                            ' before they are flushed.
                            decTotalSkeianbn = fncSetFieldGoukei_Last(strLine, strFields)    '合計行
                            Call subSetGoukeiData(strFields, mlstT, True)
                            '返金分の情報を追加する
                            If decTotalSkeianbn <> 0 And strLine.Substring(77 + gintOfsetTanto, 1) <> "1" Then
                                subSetFieldGoukei_返金(strLine, strFields)
                                Call subSetGoukeiData(strFields, mlstT, False)
                            End If

                            subSetFieldGoukei_0(strLine, strFields, mlstM, decTotalURKES, strMK)    '合計行

                            Call subSetGoukeiData(strFields, mlstT, False)

                            'CCD 追加
                            If gobjURTZ.mudtKey.lngCCD = 0 AndAlso CLng(strFields(5)) > 0 Then
                                With gobjURTZ
                                    .mudtKey.lngCCD = CLng(strFields(5))
                                    If gobjKmf.fncGetByCCD(.mudtKey.lngCCD) Then
                                        .mudtKey.lngKYAKU = gobjKmf.mudtKMF(0).mlngCD
                                    Else
                                        .mudtKey.lngKYAKU = .mudtKey.lngCCD
                                        'DBにマスタデータ、無ければ追加
                                        Call Make_Kyaku(gobjURTZ.mudtKey, gobjURTZ.mudtT(0))
                                    End If
                                End With
                            End If

                            '.Unit, CCD にて、同じ id_oyatg、id_kotus が存在すればDELETEする
                            result = fncCheckExistsInsert(strBaseName, mlstM, mlstBara, mlstT)

                            ' State is reset after the flush so the next line starts a new slip.
                            bln合計 = False
                            decTotalURKES = 0
                            decSumURKES = 0
                            strMK = "0"
                        ElseIf strSK = "2" Then     '101レコードはGOUKEI(T)に更新
                            ' Status 2 lines go to SetGoukei_101Rec together with mlstT instead of
                            ' through a field builder. subSetFieldGoukei_0 later sums the 101 rows
                            ' found in that list.
                            SetGoukei_101Rec(strLine, mlstT)

                        Else
                            ' Any other status becomes a plain total row. This includes status-0
                            ' lines that were not taken as a subtotal discount.
                            subSetFieldGoukei_T(strLine, strFields)    '合計行
                            Call subSetGoukeiData(strFields, mlstT, False)
                        End If
                    End If      '61 From

                Loop

            End Using

            '正常完了時、ユーザー共有に移動する。
            Call subMoveToBackDir(strFileName)

        Catch ex As Exception
            ' Any exception, such as a failed open or a bad numeric field, ends reading of the
            ' file. Rows already parsed stay in the lists and are still flushed after the Try.
            strMsg = "■売上処理 異常。  ﾌｧｲﾙ名=" & strBaseName & "  異常内容=" & ex.Message
            Write_Log("Syori_UriageHT", strMsg)
            frmHandy.lblResultMsg.Text = strMsg
            '「別のプロセスで使用されているため」エラーでは、移動しない。
            If ex.Message.IndexOf("別のプロセスで使用されているため") < 0 Then
                ' The file is moved as .err and FILE_ERR is set only when the message is not the
                ' sharing-violation text. A locked file stays where it is, and the result is left
                ' unchanged.
                Call subMoveToBackDir(strFileName, True)

                gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FILE_ERR
                gobjHandy.gudtData.strMemo = ex.Message
            End If
        End Try

        ' Per-file invalid and failed-write counters are added to the running sums. These lines
        ' are skipped when the length check exits early.
        gintSum内容不正件数_売上 += gint内容不正件数_売上
        gintSum書込失敗件数_売上 += gint書込失敗件数_売上

        'リスト残データ有ればUri_Kinに書込む
        If mlstM.Count > 0 Or mlstT.Count > 0 Then
            ' Flushes the rows of a slip left without a closing total, or rows left behind by an
            ' exception.
            Call fncCheckExistsInsert(strBaseName, mlstM, mlstBara, mlstT)
        End If

        'ハンディー管理テーブル（TBHD）ステータス変更（1=OK）
        If gobjHandy.gudtData.intRESULT = clsHandy_History.Result.NON Then gobjHandy.gudtData.intRESULT = clsHandy_History.Result.SUCCESS

    End Sub

    ''' <summary>
    ''' Parses a detail line into strFields. The amount at offset 55 is the value before discount,
    ''' the amount at 78 plus offset is the value after discount, and offset 50 holds the quantity.
    ''' The result is that discount when the tax class in strFields(15) is 2; otherwise it is the
    ''' Decimal default, 0.
    ''' </summary>
    Function fncSetFieldMeisai(ByVal str1Line As String, strFields() As String) As Decimal
        Dim decURKEN As Decimal = CDec(str1Line.Substring(55, 9))
        Dim decURKES As Decimal = CDec(str1Line.Substring(78 + gintOfsetTanto, 9))
        Dim decSuryo As Decimal = CDec(str1Line.Substring(50, 5))
        Dim decNebikiKin As Decimal = 0
        Dim strTax As Integer = CInt(str1Line.Substring(46, 4))
        Dim decCase As Decimal = 0, decTanka As Decimal = 0, decTankaS As Decimal = 0


        ' Per-unit values are computed only for a non-zero quantity; with a quantity of 0 they
        ' stay 0. Example: amounts 1000 and 900 with quantity 5 give a per-unit discount of 20 and
        ' a unit price of 200, and strFields(19) and (20) start as 100.
        If decSuryo <> 0 Then
            decNebikiKin = (decURKEN - decURKES) / decSuryo     '単価値引額
            decTanka = decURKEN / decSuryo
            decTankaS = decURKEN / decSuryo
        End If

        strFields(0) = str1Line.Substring(0, 2)                 '区分
        strFields(1) = "20" & str1Line.Substring(66, 6)         '処理日
        strFields(2) = str1Line.Substring(2, 4)                 '店舗番号 
        strFields(3) = str1Line.Substring(6, 3)                 '部門番号
        strFields(4) = "1"                                      '処理区分(初期値)
        strFields(5) = str1Line.Substring(30, 13)               '商品コード
        strFields(6) = "20" & str1Line.Substring(66, 6)         '売上処理日付
        strFields(7) = str1Line.Substring(9, 4)                 '伝票番号
        strFields(8) = str1Line.Substring(13, 4)                '伝票枝番
        strFields(9) = str1Line.Substring(72, 5 + gintOfsetTanto) 'シリアル番号
        strFields(10) = strTax.ToString
        strFields(11) = "1"                                     '生鮮区分(初期値)
        strFields(12) = str1Line.Substring(17, 13)              'JAN
        ' Reduced-rate fields come from the line only for the layout of 122 bytes or longer with
        ' gint売上軽減Type 1. Otherwise fixed defaults are used.
        If C_URI_KETA >= 122 And gint売上軽減Type = 1 Then
            '軽減税率対応
            strFields(32) = str1Line.Substring(93 + gintOfsetTanto, 2)    '軽減税率
            strFields(34) = str1Line.Substring(95 + gintOfsetTanto, 1)    '軽減税率種目
        Else
            strFields(32) = "01"    '軽減税率 0
            strFields(34) = "0"     '軽減税率種目(初期のまま)
        End If
        strFields(33) = str1Line.Substring(64, 2)               '消費税率
        Dim dectax As Integer = CInt(strFields(33))
        strFields(14) = "0"    '列(S)国産区分
        ' Tax class is 2 when the rate is 00 and 1 otherwise. Only the 122-byte layout overwrites
        ' it, via Val of the byte at 96. That is the only way the class can become 0 and reach the
        ' second tax branch below.
        strFields(15) = IIf(str1Line.Substring(64, 2) = "00", "2", "1").ToString    '税区分(課率対外区分)
        If C_URI_KETA = 122 Then  'デリカ用
            strFields(15) = Val(str1Line.Substring(96, 1)).ToString    'デリカメモリー区分　1=軽減、2=非課税
            strFields(14) = str1Line.Substring(97 + gintOfsetTanto, 4)    '国産区分
        End If
        strFields(16) = str1Line.Substring(50, 5)               '数量
        ' Int rounds toward negative infinity, so a per-unit discount of 20.4 gives 20 and -2.5
        ' gives -3.
        strFields(17) = Int(decNebikiKin).ToString              '売上数量(NEBK)
        strFields(18) = Int(decNebikiKin).ToString              '売上数量(NEBKS)
        strFields(19) = (decURKEN - decURKES).ToString          '売上税抜未計算
        strFields(20) = (decURKEN - decURKES).ToString          '値引額(税込)
        ' A zero discounted amount forces discount kind 0, whatever the byte at 77 says.
        If decURKES = 0 Then
            strFields(21) = "0"
        Else
            strFields(21) = str1Line.Substring(77 + gintOfsetTanto, 1)   '値引区分
        End If
        strFields(22) = str1Line.Substring(78 + gintOfsetTanto, 9)   '売上金額(税込)
        strFields(23) = str1Line.Substring(78 + gintOfsetTanto, 9)   '売計額出力(税込)
        strFields(24) = "0"    '万引(税込)
        ' Kind 3 copies the sale amount into strFields(25); every other kind leaves 0 there.
        If strFields(21) = "3" Then
            strFields(25) = strFields(23)      '万引額解析表示用(税込)
        Else
            strFields(25) = "0"    '万引額解析表示用(税込)
        End If
        strFields(26) = str1Line.Substring(43, 3)    '値引国産区分
        strFields(27) = str1Line.Substring(87 + gintOfsetTanto, 6)    '実値(W)
        ' Class 1 converts the discount, the per-unit discount and the unit price to tax-exclusive
        ' values using the rate from offset 64. Class 0 converts them to tax-inclusive values
        ' instead. Class 2 leaves strFields(30) and (31) untouched, so they keep whatever the
        ' previous line put there.
        If strFields(15) = "1" Then     '課税
            Dim decURKEN2 = gobj共通TAX.GetPriceWithoutTax(decURKEN - decURKES, dectax, 0, gint端数処理)
            strFields(19) = decURKEN2.ToString
            strFields(17) = gobj共通TAX.GetPriceWithoutTax(decNebikiKin, dectax, 0, gint端数処理).ToString      '売上数量(NEBK)
            strFields(30) = gobj共通TAX.GetPriceWithoutTax(decTanka, dectax, 0, gint端数処理).ToString
            strFields(31) = decTanka.ToString
        ElseIf strFields(15) = "0" Then     '非課税
            Dim decURKES2 = gobj共通TAX.GetPriceWithTax(decURKEN - decURKES, dectax, 0, gint端数処理)
            strFields(20) = decURKES2.ToString
            strFields(18) = gobj共通TAX.GetPriceWithTax(decNebikiKin, dectax, 0, gint端数処理).ToString      '売上数量(NEBKS)
            strFields(31) = gobj共通TAX.GetPriceWithTax(decTankaS, dectax, 0, gint端数処理).ToString
            strFields(30) = decTankaS.ToString
        End If
        If strFields(15) = "2" Then
            fncSetFieldMeisai = (decURKEN - decURKES)
        End If
    End Function

    ''' <summary>
    ''' Each row except the last gets a floored proportional share of the discount, and the last row
    ''' gets whatever remains, so the shares always add up to the discount exactly. Example: a
    ''' discount of 100 over a pre-discount total of 1000, with rows of 333, 333 and 334, gives
    ''' shares of 33, 33 and 34.
    ''' </summary>
    Sub subReSetMeisai(ByVal dec小計値引前_合計額 As Decimal, ByVal dec小計値引額 As Decimal)
        '該当レコード全てへの小計値引額を按分後の残額加算は
        'mlstM
        '按分後の小計値引額 = Int(小計値引額 * 明細単位の売り上げ額(decURKES) ／ 小計値引前合計額)
        '残額加算（端数）= 小計値引額 - すでに按分済の小計値引額

        Dim dec按分済の小計値引額 As Decimal = 0, dec按分後の小計値引額 As Decimal

        '今回値引き分を按分後、端数を最後の明細に加算 '
        For i As Integer = 0 To mlstM.Count - 1
            Dim md As clsURTZ.ClsURTZ.Data_M = mlstM(i)
            With md

                If i < mlstM.Count - 1 Then
                    '按分後の小計値引額 = Int(小計値引額 * 明細単位の売り上げ額 ／ 小計値引前合計額)
                    If dec小計値引前_合計額 <> 0 Then
                        ' Tax-inclusive rows are weighted by decURKES and all other rows by
                        ' decURKEN, both against the same total. A zero total gives every row but
                        ' the last a share of 0, so the last row takes the whole discount.
                        dec按分後の小計値引額 = Int(dec小計値引額 * .decURKES / dec小計値引前_合計額)
                        If .intTAXKUBN <> 1 Then        '内税以外
                            dec按分後の小計値引額 = Int(dec小計値引額 * .decURKEN / dec小計値引前_合計額)
                        End If
                    Else
                        dec按分後の小計値引額 = 0
                    End If
                    '按分済の小計値引額
                    dec按分済の小計値引額 += dec按分後の小計値引額
                Else        '最後の明細
                    '残額加算（端数）
                    dec按分後の小計値引額 = dec小計値引額 - dec按分済の小計値引額
                End If

                ' Rows that had no discount kind get kind 6; existing kinds are kept.
                If .intNKUBN = 0 Then
                    .intNKUBN = 6
                End If
                ' Tax kind 1 subtracts the share from the tax-inclusive amount and derives the
                ' tax-exclusive one from it. Kind 0 does the reverse. Any other kind treats both
                ' amounts as equal. With a tax conversion, the other side's discount is rebuilt as
                ' list amount minus sale amount.
                If .intTAXKUBN = 1 Then     '内税
                    .decNEBKS += dec按分後の小計値引額
                    .decURKES -= dec按分後の小計値引額
                    '消費税改正対応
                    .decURKEN = gobj共通TAX.GetPriceWithoutTax(.decURKES, .decTAXRATE, 0, gint端数処理)
                    .decNEBK = .decUKEI - .decURKEN
                ElseIf .intTAXKUBN = 0 Then '外税
                    .decNEBK += dec按分後の小計値引額
                    .decURKEN -= dec按分後の小計値引額
                    '消費税改正対応
                    .decURKES = gobj共通TAX.GetPriceWithTax(.decURKEN, .decTAXRATE, 0, gint端数処理)
                    .decNEBKS = .decUKEIS - .decURKES
                Else
                    .decNEBK += dec按分後の小計値引額
                    .decURKEN -= dec按分後の小計値引額
                    .decURKES = .decURKEN
                    .decNEBKS = .decNEBK
                End If
                ' A zero tax-inclusive discount clears the tax-exclusive discount as well.
                If .decNEBKS = 0 Then
                    .decNEBK = 0
                End If

                ' Unit prices are floored from the new amounts. A zero quantity gives 0 instead of
                ' dividing.
                If .decKOSU <> 0 Then
                    .decURKINS = Int(.decURKES / .decKOSU)
                    .decURKIN = Int(.decURKEN / .decKOSU)
                Else
                    .decURKINS = 0
                    .decURKIN = 0
                End If
                .decSKEIANBN = dec按分後の小計値引額
            End With
            ' The row is copied out, changed and stored back. Storing it back keeps the change
            ' when Data_M is a value type.
            mlstM(i) = md
        Next
    End Sub


    ''' <summary>
    ''' Makes the slip's detail rows agree with header amounts by moving single units between rows.
    ''' The tax-inclusive pass compares strFields(23) with the sum of decURKES minus decURKEN over
    ''' tax kind 1 rows, then adjusts decURKEN by 1 per row until the difference is 0. The
    ''' tax-exclusive pass does the same for tax kind 0 rows against strFields(22), adjusting
    ''' decURKES.
    ''' </summary>
    Sub subReSetMeisaiURKEI(ByVal strFields() As String)
        If mlstM.Count = 0 Then Exit Sub

        Dim dec明細内税額合計 As Decimal = 0, decURKEN() As Decimal, intIndex() As Integer
        Dim int按分単位数 As Integer = 0

        Dim decUTAX As Decimal = CDec(strFields(20))
        Dim decSKEI As Decimal = CDec(strFields(23))
        Dim decNEBK As Decimal = CDec(strFields(19))    'NEBK
        Dim decNEBKS As Decimal = CDec(strFields(22))   'NEBKS

        '<<内税計額の按分>>
        '内税額計算
        dec明細内税額合計 = 0
        ' decURKEN and intIndex are parallel arrays. Rows of other tax kinds keep value 0 and
        ' index -1, so the adjust loop skips them.
        ReDim decURKEN(mlstM.Count - 1), intIndex(mlstM.Count - 1)

        For i As Integer = 0 To mlstM.Count - 1
            Dim md As clsURTZ.ClsURTZ.Data_M = mlstM(i)
            With md
                If .intTAXKUBN = 1 Then
                    dec明細内税額合計 += (.decURKES - .decURKEN)
                    decURKEN(i) = .decURKEN
                    'Index保管     
                    intIndex(i) = i
                Else
                    'Indexに-1設定
                    intIndex(i) = -1
                End If
            End With
            mlstM(i) = md
        Next

        '配列にて少ない順Sort
        Array.Sort(decURKEN, intIndex)

        '按分残
        int按分単位数 = CInt(decSKEI - dec明細内税額合計)
        Do While int按分単位数 <> 0
            Dim bln按分対象 As Boolean = False
            For i As Integer = intIndex.Length - 1 To 0 Step -1

                ' Exit Do leaves both loops as soon as the difference is used up.
                If int按分単位数 = 0 Then Exit Do
                'Indexより、MBUFのIndex取得
                Dim index As Integer = intIndex(i)
                If index < 0 Then Continue For
                Dim md As clsURTZ.ClsURTZ.Data_M = mlstM(index)
                With md
                    If .intTAXKUBN = 1 Then
                        bln按分対象 = True
                        If int按分単位数 > 0 Then
                            .decURKEN -= 1
                            int按分単位数 -= 1
                        Else
                            .decURKEN += 1
                            int按分単位数 += 1
                        End If
                        .decNEBK = .decUKEI - .decURKEN
                        mlstM(index) = md

                    End If
                End With
            Next i
            ' Stops when no tax kind 1 row exists; without this, a non-zero difference would loop
            ' forever.
            If Not bln按分対象 Then Exit Do
        Loop

        '外税についても同様の処理
        If decNEBK <> 0 Then
            '外税額計算
            ReDim decURKEN(mlstM.Count - 1), intIndex(mlstM.Count - 1)
            ' strFields(19) is still 0 from subSetFieldGoukei_0 unless the 122-byte layout or a
            ' 101 total row applies, and when it is 0 this pass is skipped. Here the sort key is
            ' decURKES, and a positive difference raises decURKES.
            dec明細内税額合計 = 0
            intIndex(0) = -1
            For i As Integer = 0 To mlstM.Count - 1
                With mlstM(i)
                    If .intTAXKUBN = 0 Then
                        dec明細内税額合計 += (.decURKES - .decURKEN)
                        decURKEN(i) = .decURKES
                        'Index保管     
                        intIndex(i) = i
                    Else
                        'Indexに-1設定
                        intIndex(i) = -1
                    End If
                End With
            Next

            '配列にて少ない順Sort
            Array.Sort(decURKEN, intIndex)

            '按分残
            int按分単位数 = CInt(decNEBKS - dec明細内税額合計)
            Do While int按分単位数 <> 0
                Dim bln按分対象 As Boolean = False
                For i As Integer = intIndex.Length - 1 To 0 Step -1

                    If int按分単位数 = 0 Then Exit Do

                    'Indexより、MBUFのIndex取得
                    Dim index As Integer = intIndex(i)
                    If index < 0 Then Continue For
                    Dim md As clsURTZ.ClsURTZ.Data_M = mlstM(index)
                    With md
                        If .intTAXKUBN = 0 Then
                            bln按分対象 = True
                            If int按分単位数 > 0 Then
                                .decURKES += 1
                                int按分単位数 -= 1
                            Else
                                .decURKES -= 1
                                int按分単位数 += 1
                            End If
                            .decNEBKS = .decUKEIS - .decURKES
                            mlstM(index) = md
                        End If
                    End With
                Next i
                ' Same guard as the first pass: if no tax kind 0 row exists, the loop ends.
                If Not bln按分対象 Then Exit Do
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Builds a plain total row. The amount at offset 42 goes to strFields(13), the info-kind byte
    ''' at 77 goes to strFields(12), and all summary amounts are 0. Only the CCD position is shifted
    ''' by gintOfsetTanto.
    ''' </summary>
    Sub subSetFieldGoukei_T(ByVal str1Line As String, strFields() As String)
        strFields(0) = str1Line.Substring(0, 2)                 '区分
        strFields(1) = "20" & str1Line.Substring(60, 6)        '処理日
        strFields(2) = str1Line.Substring(2, 4)                 '店舗番号 
        strFields(3) = str1Line.Substring(6, 3)                 '部門番号
        strFields(4) = "1"                                '処理区分(初期値)
        strFields(5) = str1Line.Substring(87 + gintOfsetTanto, 13)    'CCD
        strFields(6) = "20" & str1Line.Substring(60, 6)           '売上処理日付
        strFields(7) = str1Line.Substring(9, 4)                 '伝票番号
        strFields(8) = str1Line.Substring(13, 4)                '伝票枝番
        strFields(9) = str1Line.Substring(72, 5)    'シリアル番号
        strFields(10) = str1Line.Substring(100, 3)               '生鮮区分()
        strFields(11) = str1Line.Substring(66, 6)               '年月分
        strFields(12) = str1Line.Substring(77, 1)               '付加情報区分
        strFields(13) = str1Line.Substring(42, 9)   '設定金額        1以外
        strFields(14) = "0"    '品名印字有無フラグ                   0
        strFields(15) = "0"             '消費税率                         
        strFields(16) = "0"    '値引区分
        strFields(17) = "0"    '値引額     
        strFields(18) = "0"    '合計 売上額(税込)   
        strFields(19) = "0"    '合計 内税額
        strFields(20) = "0"    '合計 非課税
        strFields(21) = "0"    '合計 売上額(税抜)
        strFields(22) = "0"    'NEBK
        strFields(23) = "0"    'NEBKM
        strFields(24) = "0"    '値引額(税込)
        strFields(25) = "0"    '万引額解析表示用(税込)
    End Sub

    ''' <summary>
    ''' Builds the closing total row. When the info kind at 77 is 1, the subtotal discount at 51 is
    ''' taken out of the amount at 42 and kept in strFields(14); for example, 1000 and 100 give 900
    ''' and 100. Otherwise the amount is kept whole and strFields(14) is 0. The discount is returned
    ''' in both cases for the caller's refund check.
    ''' </summary>
    Function fncSetFieldGoukei_Last(ByVal str1Line As String, strFields() As String) As Decimal

        Dim decURKEN As Decimal = CDec(str1Line.Substring(42, 9))
        Dim decSumSkeianbn As Decimal = CDec(str1Line.Substring(51, 9))

        strFields(0) = str1Line.Substring(0, 2)                 '区分
        strFields(1) = "20" & str1Line.Substring(60, 6)         '処理日
        strFields(2) = str1Line.Substring(2, 4)                 '店舗番号 
        strFields(3) = str1Line.Substring(6, 3)                 '部門番号
        strFields(4) = "1"                                      '処理区分
        strFields(5) = str1Line.Substring(87 + gintOfsetTanto, 13)  'CCD
        strFields(6) = "20" & str1Line.Substring(60, 6)         '売上処理日付
        strFields(7) = str1Line.Substring(9, 4)                 '伝票番号
        strFields(8) = str1Line.Substring(13, 4)                '伝票枝番
        strFields(9) = str1Line.Substring(72, 5)    'シリアル番号
        strFields(10) = str1Line.Substring(100, 3)               '生鮮区分()
        strFields(11) = str1Line.Substring(66, 6)               '年月分
        strFields(12) = str1Line.Substring(77, 1)               '付加情報区分

        If strFields(12) = "1" Then
            strFields(13) = (decURKEN - decSumSkeianbn).ToString        '設定金額        1以外
            strFields(14) = decSumSkeianbn.ToString      '小計値引額      1のとき
        Else
            strFields(13) = decURKEN.ToString       '設定金額
            strFields(14) = "0"                      '小計値引額   
        End If

        strFields(15) = "0"                       '消費税率(0)                          
        strFields(16) = "0"                      '値引区分
        strFields(17) = "0"                       '値引額     
        strFields(18) = "0"                       '合計 売上額(税込)   
        strFields(19) = "0"                       '合計 内税額
        strFields(20) = "0"                       '合計 非課税
        strFields(21) = "0"                       '合計 売上額(税抜)
        strFields(22) = "0"                       'NEBK
        strFields(23) = "0"                       'NEBKM
        strFields(24) = "0"                       '値引額(税込)
        strFields(25) = "0"                       '万引額解析表示用(税込)

        Return decSumSkeianbn
    End Function

    'TBKH
    Sub subSetFieldGoukei_返金(ByVal str1Line As String, strFields() As String)

        ' Refund row for the closing total. The info kind is fixed at 1, and strFields(13) gets
        ' the negated subtotal discount from offset 51, so 100 becomes -100.
        Dim decURKEN As Decimal = CDec(str1Line.Substring(42, 9))
        Dim decSumSkeianbn As Decimal = CDec(str1Line.Substring(51, 9))

        strFields(0) = str1Line.Substring(0, 2)                 '区分
        strFields(1) = "20" & str1Line.Substring(60, 6)        '処理日
        strFields(2) = str1Line.Substring(2, 4)                 '店舗番号 
        strFields(3) = str1Line.Substring(6, 3)                 '部門番号
        strFields(4) = "1"                                '処理区分(初期値)
        strFields(5) = str1Line.Substring(87 + gintOfsetTanto, 13)  '無
        strFields(6) = "20" & str1Line.Substring(60, 6)           '売上処理日付
        strFields(7) = str1Line.Substring(9, 4)                 '伝票番号
        strFields(8) = str1Line.Substring(13, 4)                '伝票枝番
        strFields(9) = str1Line.Substring(72, 5)               'シリアル番号
        strFields(10) = str1Line.Substring(100, 3)               '軽減区分
        strFields(11) = str1Line.Substring(66, 6)               'IFの年月分
        strFields(12) = "1"              '付加情報区分   
        strFields(13) = (-decSumSkeianbn).ToString        '設定金額        1以外
        strFields(14) = "0"                      '小計値引額      1のとき
        strFields(15) = "0"                      '消費税率(0)                          
        strFields(16) = "0"                           '値引区分
        strFields(17) = "0"                           '値引額     
        strFields(18) = "0"                           '合計 売上額(税込)   
        strFields(19) = "0"                           '合計 内税額
        strFields(20) = "0"                           '合計 非課税
        strFields(21) = "0"                           '合計 売上額(税抜)
        strFields(22) = "0"                           'NEBK
        strFields(23) = "0"                           'NEBKM
        strFields(24) = "0"                           '値引額(税込)
        strFields(25) = "0"                           '万引額解析表示用(税込)
    End Sub

    ''' <summary>
    ''' Summary row for the slip. The tax-inclusive amount is the total at 33 minus the subtotal
    ''' discount. The discount is also scaled to the amount at 17 and floored, and that amount minus
    ''' the scaled discount is the tax-exclusive amount. Example: total 1080, amount 1000 and
    ''' discount 108 give 972 inclusive, a scaled discount of 100, 900 exclusive, and 72 in
    ''' strFields(21).
    ''' </summary>
    Sub subSetFieldGoukei_0(ByVal str1Line As String, strFields() As String, lstM As List(Of clsURTZ.ClsURTZ.Data_M), dec小計値引額 As Decimal, str小計値引区分 As String)

        Dim dec合計金額 As Decimal = CDec(str1Line.Substring(33, 9))
        Dim dec設定金額 As Decimal = CDec(str1Line.Substring(17, 9))
        Dim dec消費税込額 As Decimal = dec合計金額 - dec小計値引額
        Dim dec小計値引額2 As Decimal = 0
        Dim dekNEBK As Decimal   'NEBK
        ' Both values must be non-zero; otherwise the scaled discount stays 0 and no division
        ' happens.
        If dec小計値引額 <> 0 AndAlso dec合計金額 <> 0 Then
            dec小計値引額2 = Int(dec小計値引額 * dec設定金額 / dec合計金額)
        End If
        Dim dec消費税抜額 As Decimal = dec設定金額 - dec小計値引額2
        dekNEBK = dec消費税込額 - dec消費税抜額

        strFields(0) = str1Line.Substring(0, 2)                 '区分
        strFields(1) = "20" & str1Line.Substring(60, 6)        '処理日
        strFields(2) = str1Line.Substring(2, 4)                 '店舗番号 
        strFields(3) = str1Line.Substring(6, 3)                 '部門番号
        strFields(4) = "1"                                '処理区分(初期値)
        strFields(5) = str1Line.Substring(87 + gintOfsetTanto, 13)    'CCD
        strFields(6) = "20" & str1Line.Substring(60, 6)           '売上処理日付
        strFields(7) = str1Line.Substring(9, 4)                 '伝票番号
        strFields(8) = str1Line.Substring(13, 4)                '伝票枝番
        strFields(9) = str1Line.Substring(72, 5 + gintOfsetTanto)    'シリアル番号
        strFields(10) = str1Line.Substring(100 + gintOfsetTanto, 3)               '軽減区分
        strFields(11) = str1Line.Substring(66, 6)               'IFの年月分
        strFields(12) = "0"          '付加情報区分   
        strFields(13) = "1"
        strFields(14) = fncGetTotalKosu(lstM)
        strFields(15) = dec消費税込額.ToString
        ' Computed before subReSetMeisai folds the discount into each row's decNEBKS, which is why
        ' the discount is added to the row sum separately here.
        strFields(16) = fncGetTotal明細値引(lstM, dec小計値引額)
        strFields(17) = str小計値引区分
        strFields(18) = (-dec小計値引額).ToString
        strFields(19) = "0"
        strFields(20) = dec消費税抜額.ToString
        strFields(21) = (dec消費税込額 - dec消費税抜額).ToString
        strFields(22) = "0"
        strFields(23) = str1Line.Substring(26, 7)
        strFields(24) = "0"                             '値引額(税込)
        strFields(25) = "0"                    '万引額解析表示用(税込)

        ' Apportioning runs only for a non-zero discount. It must come before the rounding pass at
        ' the end, which adjusts the amounts it leaves.
        If dec小計値引額 <> 0 Then
            subReSetMeisai(dec合計金額, dec小計値引額)
        End If

        ' For the 122-byte layout, the reduced-rate amount at 104 is added to the inclusive total.
        ' strFields(19) to (21) take the per-tax-kind sums of the detail rows after apportioning.
        If C_URI_KETA = 122 Then  'デリカ用
            'デリカのみ　Bytes位置:104からの8バイト
            Dim dec軽減対象金額 = CDec(str1Line.Substring(104, 8))
            strFields(15) = (dec消費税込額 + dec軽減対象金額).ToString
            strFields(22) = dec軽減対象金額.ToString

            '小計データに設定
            Dim dec対象額_101Rec() As Decimal = Get対象額FromMeisai(lstM)
            strFields(19) = dec対象額_101Rec(0).ToString

            strFields(20) = dec対象額_101Rec(1).ToString
            strFields(21) = dec対象額_101Rec(2).ToString
        End If
        '合計レコードに101レコードの値をセット
        Dim ec101_DMSI As Decimal = 0, ec101_Taish As Decimal = 0   'DMSI = decDATA3, Taish = decDATA4
        Dim ec101_Hikii As Decimal = 0, ec101_MakiI As Decimal = 0, ec101_Hikig As Decimal = 0
        Dim bln101_Exists As Boolean = False
        ' Every 101 row in mlstT is summed. If any exists, its sums replace strFields(19) to (23),
        ' overriding the values set above. subReSetMeisaiURKEI then reads strFields(19), (22) and
        ' (23) as its targets.
        For Each r As clsURTZ.ClsURTZ.Data_T In mlstT
            If r.intDKUBN = 101 Then
                bln101_Exists = True
                ec101_DMSI += r.DecDATA3
                ec101_Taish += r.DecDATA4
                ec101_Hikii += r.DecDATA7
                ec101_MakiI += r.DecDATA5
                ec101_Hikig += r.DecDATA6
            End If
        Next
        If bln101_Exists Then
            strFields(19) = ec101_DMSI.ToString
            strFields(20) = ec101_Taish.ToString
            strFields(21) = ec101_Hikii.ToString

            strFields(22) = ec101_MakiI.ToString
            strFields(23) = ec101_Hikig.ToString
        End If

        subReSetMeisaiURKEI(strFields)

    End Sub

    ''' <summary>
    ''' Sums decKOSU over the rows; an empty list gives "0".
    ''' </summary>
    Function fncGetTotalKosu(ByVal lstM As List(Of clsURTZ.ClsURTZ.Data_M)) As String
        Dim dec数量合計 As Decimal = 0
        For Each r As clsURTZ.ClsURTZ.Data_M In lstM
            dec数量合計 += r.decKOSU
        Next
        Return dec数量合計.ToString     '数量 
    End Function

    ''' <summary>
    ''' Returns the negated sum of the rows' decNEBKS plus the subtotal discount. For example, row
    ''' values 20 and 30 with a discount of 100 give "-150".
    ''' </summary>
    Function fncGetTotal明細値引(ByVal lstM As List(Of clsURTZ.ClsURTZ.Data_M), ByVal dec小計値引額 As Decimal) As String
        Dim dec明細値引合計 As Decimal = 0
        For Each r As clsURTZ.ClsURTZ.Data_M In lstM
            dec明細値引合計 += r.decNEBKS
        Next
        dec明細値引合計 += dec小計値引額
        Return (-dec明細値引合計).ToString
    End Function

    ''' <summary>
    ''' Builds a settlement row for records 71 to 73. The info kind is fixed at 25. The amount at 33
    ''' goes to strFields(13) for 71 and to strFields(14) for 72 and 73, and the value at 42 goes to
    ''' strFields(25).
    ''' </summary>
    Sub subSetFieldGoukei_準備回収最終(ByVal str1Line As String, strFields() As String)
        strFields(0) = str1Line.Substring(0, 2)                 '区分
        strFields(1) = "20" & str1Line.Substring(60, 6)         '処理日
        strFields(2) = str1Line.Substring(2, 4)                 '店舗番号 
        strFields(3) = str1Line.Substring(6, 3)                 '部門番号
        strFields(4) = "1"                                '処理区分(初期値)
        strFields(5) = str1Line.Substring(87 + gintOfsetTanto, 13)    'CCD
        strFields(6) = "20" & str1Line.Substring(60, 6)           '売上処理日付
        strFields(7) = str1Line.Substring(9, 4)                 '伝票番号
        strFields(8) = str1Line.Substring(13, 4)                '伝票枝番
        strFields(9) = str1Line.Substring(72, 5 + gintOfsetTanto)    'シリアル番号
        strFields(10) = str1Line.Substring(100 + gintOfsetTanto, 3)               '軽減区分
        strFields(11) = str1Line.Substring(66, 6)               '年月分
        strFields(12) = "25"          '付加情報区分   

        If strFields(0) = "71" Then
            strFields(13) = str1Line.Substring(33, 9)   '設定金額        1以外
            strFields(14) = "0"
        Else
            strFields(13) = "0"
            strFields(14) = str1Line.Substring(33, 9)
        End If

        strFields(15) = "0"    '消費税率(0)                          
        strFields(16) = "0"
        strFields(17) = "0"    '値引額     
        strFields(18) = "0"    '合計 売上額(税込)   
        strFields(19) = "0"    '合計 内税額
        strFields(20) = "0"    '合計 非課税
        strFields(21) = "0"    '合計 売上額(税抜)
        strFields(22) = "0"    'NEBK
        strFields(23) = "0"    'NEBKM
        strFields(24) = "0"    '値引額(税込)
        strFields(25) = str1Line.Substring(42, 9)    '万引額解析表示用(税込)
    End Sub

    ''' <summary>
    ''' Moves the file into the backup folder beside it, creating the folder first if needed. An
    ''' existing file with the same name is overwritten. With blnErr set, .dat in the destination
    ''' path becomes .err.
    ''' </summary>
    Sub subMoveToBackDir(ByVal strFileName As String, Optional ByVal blnErr As Boolean = False)
        Dim fi As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(strFileName)
        Dim strBakDir As String = fi.DirectoryName & C_DIR_BACK

        If My.Computer.FileSystem.DirectoryExists(strBakDir) = False Then My.Computer.FileSystem.CreateDirectory(strBakDir)

        Dim strDestName As String = strBakDir & "\" & fi.Name
        If blnErr Then strDestName = strDestName.Replace(".dat", ".err")
        My.Computer.FileSystem.MoveFile(strFileName, strDestName, True)
    End Sub

    ''' <summary>
    ''' Sums detail amounts by tax kind: kinds 0 and 2 use decURKEN, kind 1 uses decURKES, and other
    ''' kinds are ignored. The fourth slot is always 0, and an empty list gives all zeros.
    ''' </summary>
    Private Function Get対象額FromMeisai(ByVal lstM As List(Of clsURTZ.ClsURTZ.Data_M)) As Decimal()
        Dim dec対象額(3) As Decimal

        dec対象額(0) = 0
        dec対象額(1) = 0
        dec対象額(2) = 0
        dec対象額(3) = 0

        For Each md As clsURTZ.ClsURTZ.Data_M In lstM
            If md.intTAXKUBN = 0 Then
                dec対象額(0) += md.decURKEN
            ElseIf md.intTAXKUBN = 1 Then
                dec対象額(1) += md.decURKES
            ElseIf md.intTAXKUBN = 2 Then
                dec対象額(2) += md.decURKEN
            End If
        Next

        Return dec対象額

    End Function


End Module
