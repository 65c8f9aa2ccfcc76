' Two modules turn handheld-terminal data into database rows. mod入出荷 collects receiving/shipping
' rows in module-level lists through fncAdd入出荷, and then writes them as one slip through
' fnc入出荷_1伝票_Insert, which retries and clears the lists; callers must add a slip's rows before
' calling the insert. mod前捌 reads one fixed-width file line by line. Each "60" detail line goes
' into a shared list, and each "61" total line builds a header from that list and writes the slip
' through gobjHold. The file is then passed to subMoveToBackDir with a flag telling whether an
' error occurred.
Imports System.Text
Imports System.IO

Module mod入出荷

    '********************************************************************************
    ' * 処理名　   : 入出荷データをワークに追加する
    ' * メソッド名 : fncAdd入出荷
    ' * 機能説明　 : 読込んだ入出荷データをDBの項目に合わせ、ＤＢの構造体にセットする
    ' *
    ' * 返り値　　 : integer   結果    0 ⇒ 正常 , 0以外 ⇒ 異常
    ' *
    ' * 機能　　　 :
    ' * 備考　　　 :
    ' **********************************************************************************
    Private mudtKey As clsHTTZM.Data_Key
    ''' <summary>
    ''' Rows waiting for the next insert; only rows with a non-zero quantity are kept here.
    ''' </summary>
    Private mlstM As List(Of clsHTTZM.Data_M) = New List(Of clsHTTZM.Data_M)
    ''' <summary>
    ''' Record numbers of every row passed to fncAdd入出荷, including rows whose quantity is zero.
    ''' After a successful insert they go to fncReWriteFlg_C, so zero-quantity rows are flagged
    ''' along with the rest.
    ''' </summary>
    Private mlstRecNum As List(Of Long) = New List(Of Long)
    Public Function fncAdd入出荷(ByVal strRowData() As String) As Integer

        Dim i As Integer

        Dim str1Line As String
        Dim M As New clsHTTZM.Data_M

        str1Line = fncMake1Line(strRowData)

        fncAdd入出荷 = 0
        ' Row type 1 is the default; only a first field of exactly "82" makes it 2, and any other
        ' code counts as 1.
        i = 1  '入荷

        '伝票区分（入荷：１　出荷：２）
        If strRowData(0) = "82" Then i = 2

        ' The shared key is overwritten on every call, so the insert uses the store from the last
        ' row added; all rows of one slip are expected to share it.
        With mudtKey
            .intKAISYA = gintIni会社
            .intTENPO = CInt(strRowData(1))
            .intS_DATE = gintPC処理日
        End With

        With M
            .intGYO = 0
            .intKUBN = i      '入荷：１　出荷：２　ロス：３
            .intGYO = 0
            .intDENP = strRowData(3)
            .lngJAN = strRowData(4)
            .decKOSU = strRowData(5)
            .intKOSI = 0
            .intHTNO = strRowData(2)

        End With

        ' Zero-quantity rows are dropped from the insert list, but their record number is still
        ' added below.
        If M.decKOSU <> 0 Then mlstM.Add(M)

        mlstRecNum.Add(glngNowRecNum)    '2014.11.05 add

        Exit Function

    End Function

    '********************************************************************************
    ' * 処理名　   : ワークから入出荷データを１伝票づつ取出しDBへ書込む処理
    ' * メソッド名 : fnc入出荷_1伝票_Insert
    ' * 機能説明　 : クラスによるテーブルインサート処理を呼出す
    ' *
    ' * 返り値　　 : boolean   結果    True ⇒ 正常 , False ⇒ 異常
    ' *
    ' * 機能　　　 :
    ' * 備考　　　 :
    ' **********************************************************************************
    Public Function fnc入出荷_1伝票_Insert() As Boolean

        Dim blnRet As Boolean
        Dim i As Integer
        Dim dbHold As New clsHTTZM(gobjCommDB)
        Dim strField As String = "入荷"

        dbHold.glstData = mlstM
        dbHold.gudtKey = mudtKey

        '入出荷データInsert処理（デッドロック等でリトライアウトあり）
        For i = 1 To 3
            ' Up to three attempts with a 5 second pause between them. Because the loop always
            ' leaves through Exit For, i ends as the number of the last attempt (1 to 3), which is
            ' what the log reports as the retry count.
            blnRet = dbHold.Insert()
            If blnRet = True Or i = 3 Then Exit For
            System.Threading.Thread.Sleep(5000)   '5秒待って
        Next
        'Insert実行が成功した場合、ＤＢ書込済に更新,2014.11.05 add
        If blnRet = True Then
            ' Record numbers are handed on only when the insert succeeded. On failure the row
            ' count is added to gint書込失敗件数 instead and the rows are still cleared below, so they
            ' are not retried by a later call.
            Call fncReWriteFlg_C(mlstRecNum)
        Else
            gint書込失敗件数 = gint書込失敗件数 + dbHold.glstData.Count
        End If

        ' The log label stays "入荷" unless the first row is type 2; an empty list gives "入出荷".
        If mlstM.Count > 0 Then
            If mlstM(0).intKUBN = 2 Then strField = "出荷"
        Else
            strField = "入出荷"
        End If
        Write_Log("入出荷Insert", strField & "Insert Ret=" & blnRet.ToString & "  リトライ回数=" & i.ToString & _
                                  "  明細件数=" & dbHold.glstData.Count.ToString)

        '印刷クラスワーク用コレクションのクリア
        Call subClear入出荷()

        dbHold = Nothing

        fnc入出荷_1伝票_Insert = blnRet

    End Function

    '********************************************************************************
    ' * 処理名　   : 入出荷データの内容をクリアする
    ' * メソッド名 : subClear入出荷
    ' * 機能説明　 : 印刷クラスのデータ保留フォルダに格納されている、ワーク用コレクションの
    ' * 　　　　　　 クリア処理を呼び出す
    ' *
    ' * 返り値　　 :
    ' * 機能　　　 :
    ' * 備考　　　 :
    ' **********************************************************************************
    Public Sub subClear入出荷()

        '印刷クラスのワーク用コレクションクリア処理
        If mlstM IsNot Nothing Then
            mlstM.Clear()
        End If
        If mlstRecNum IsNot Nothing Then
            mlstRecNum.Clear()
        End If

    End Sub

End Module

Module mod前捌

    Private mlstM As List(Of clsHold.Data_M) = New List(Of clsHold.Data_M)
    Private mlstBara As List(Of clsHold.Data_M) = New List(Of clsHold.Data_M)
    '*******************************************************************
    ' *
    ' * メソッド名　　 : Syori_前捌
    ' * 機能　　　　　 : 指定された１ファイルを売上ﾃﾞｰﾀに変換する
    ' *
    ' * 返り値　　　　 :
    ' * 機能　　　　　 :
    ' * 備考　　　　　 : 
    ' *******************************************************************
    Public Sub Syori_前捌(ByVal strFileName As String)

        Dim strErrMsg As String = ""
        Dim str1Line As String = ""
        Dim strDENP As String = ""
        Dim blnMesage As Boolean = False
        Dim fiHTZWK As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(strFileName)
        Dim strSjisName As String = fiHTZWK.Directory.Name + "\" + fiHTZWK.Name
        Dim strRecType As String = ""
        Dim intDataSize As Integer = 0

        '----------------------------------------<<<<
        frmHandy.lblResultMsg.Text = "ハンディー前捌データ処理開始・・・" & vbCrLf & strFileName
        ' Both lists are cleared first, because details left over from the previous file are still
        ' held in them.
        mlstM.Clear()
        mlstBara.Clear()

        Try
            ' FileShare.None makes the open fail while another process holds the file. The catch
            ' below tells this case apart and leaves the file where it is.
            Dim fs As System.IO.Stream = IO.File.Open(strFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)

            Using sr As IO.StreamReader = New IO.StreamReader(fs, System.Text.Encoding.Default)
                While (sr.Peek() <> -1)
                    '１行読込
                    str1Line = sr.ReadLine
                    'バイト数のチェック
                    intDataSize = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(str1Line)
                    ' Every line must have exactly C_URI_KETA bytes when counted as Shift_JIS,
                    ' although the line was read with Encoding.Default. A line of any other length
                    ' stops the whole file with an error message.
                    If intDataSize <> C_URI_KETA Then
                        'エラーならバッチのMsgボックスで表示
                        strErrMsg = "■異常前捌ﾃﾞｰﾀ、1行の桁数不正 桁数=" + intDataSize.ToString
                        Exit While
                    End If

                    ' Only types "60" and "61" are handled; lines with any other two-character
                    ' prefix are read and skipped.
                    strRecType = str1Line.Substring(0, 2)

                    If strRecType = "60" Then
                        '６０行－－－前捌明細行
                        strErrMsg = Set前捌明細(str1Line, mlstM)
                        If strErrMsg <> "" Then
                            Exit While
                        End If
                    End If

                    If strRecType = "61" Then
                        '６１行－－－前捌合計行
                        Dim udtT As New clsHold.Data_T
                        ' Only a total whose column 103 is "1" is written. Any other value drops
                        ' the slip's details, so the next slip starts empty.
                        If str1Line.Substring(103, 1) = "1" Then
                            'メイン 前捌
                            strErrMsg = Set前捌合計(str1Line, mlstM, udtT)
                            If strErrMsg = "" Then
                                ' A return value of 1 counts as success. Only then are the lists
                                ' cleared for the next slip; any other value stops the file with
                                ' an error.
                                If gobjHold.Insert(mlstM, udtT) = 1 Then
                                    mlstM.Clear()
                                    mlstBara.Clear()
                                    Write_Log("Syori_前捌HT", "○書込  ﾌｧｲﾙ名=" + strSjisName)
                                Else
                                    strErrMsg = "DB Insert失敗"
                                    Exit While
                                End If
                            Else
                                Exit While
                            End If
                        Else
                            mlstM.Clear()
                            mlstBara.Clear()
                        End If
                    End If
                End While
            End Using

            ' With no error the file is moved with the error flag False and the method returns.
            ' Details that came after the last total line are never written.
            If strErrMsg = "" Then
                Call subMoveToBackDir(strFileName, False)
                Exit Sub
            End If

            'if エラーなら
            '端末管理へ通知
            gobjHandy.gudtData.strMemo = strErrMsg
            ' The error text and a FAILURE result are recorded on gobjHandy before the file is
            ' moved with the error flag True.
            gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FAILURE
            mlstM.Clear()
            mlstBara.Clear()
            strErrMsg = strErrMsg + "  ﾌｧｲﾙ名=" + strSjisName
            Write_Log("Syori_前捌HT", strErrMsg)
            frmHandy.lblResultMsg.Text = strErrMsg
            Call subMoveToBackDir(strFileName, True)

        Catch objExcept As Exception

            strErrMsg = $"■前捌処理 異常、異常内容={objExcept.Message}  ﾌｧｲﾙ名={strSjisName}"
            Write_Log("Syori_前捌HT", strErrMsg)
            frmHandy.lblResultMsg.Text = strErrMsg
            ' When the message contains the in-use text, the file is neither moved nor marked, so
            ' it stays in place for a later run. Any other exception moves it as an error and
            ' records FILE_ERR.
            If objExcept.Message.IndexOf("別のプロセスで使用されているため") < 0 Then
                Call subMoveToBackDir(strFileName, True)
                gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FILE_ERR
                gobjHandy.gudtData.strMemo = objExcept.Message
            End If
        End Try

    End Sub
    '********************************************************************************
    ' * 処理名　   : 前捌明細行を保留明細ワークに追加する
    ' * メソッド名 : Set前捌明細
    ' * 機能説明　 :
    ' *
    ' * 返り値　　 : string   結果    "" ⇒ 正常 , "" 以外 ⇒ 異常内容
    ' *
    ' * 機能　　　 :
    ' * 備考　　　 :
    ' **********************************************************************************
    Private Function Set前捌明細(ByVal str1Line As String, ByVal mlstM As List(Of clsHold.Data_M)) As String

        Dim strErrMsg As String = ""
        Dim decKOSU As Decimal
        Dim intURKIN As Integer
        Dim intNEWARRIBIKI As Integer
        Dim decSAISYO_KOSU_TANKA As Decimal
        Dim decIRI_SU As Decimal
        Dim decSAISYO_KOSU As Decimal
        Dim intHEASFLAG As Integer

        Try

            ' Sales amount, discount and quantity come from fixed columns. The implicit
            ' conversions throw on non-numeric text, and the catch turns that into the returned
            ' error message.
            intURKIN = str1Line.Substring(55, 9)
            intNEWARRIBIKI = str1Line.Substring(78, 9)
            decKOSU = str1Line.Substring(50, 5)
            decSAISYO_KOSU_TANKA = 0
            decIRI_SU = 0
            decSAISYO_KOSU = 0
            Dim M As New clsHold.Data_M
            intHEASFLAG = 0

            ' Amounts are divided by the quantity. For example, sales 900, discount 90 and
            ' quantity 3 give 300 per unit and 30 discount per unit after fncRound, so
            ' decSAISYO_KOSU_TANKA becomes 300 - 30 = 270; the value computed on the first line is
            ' replaced. With quantity zero all three stay 0.
            If decKOSU <> 0 Then
                decSAISYO_KOSU_TANKA = (intURKIN - intNEWARRIBIKI) / decKOSU
                decIRI_SU = intNEWARRIBIKI / decKOSU
                decSAISYO_KOSU = intURKIN / decKOSU

                decIRI_SU = CInt(fncRound(decIRI_SU, 0, 1))
                decSAISYO_KOSU_TANKA = decSAISYO_KOSU - decIRI_SU

            End If

            With M
                .udtKey.intKAISYA = gintNowKaisya
                ' The six-digit date field gets "20" put in front of it to make an eight-digit
                ' value.
                .udtKey.intS_DATE = "20" & str1Line.Substring(66, 6)   '売上日
                .udtKey.intTENPO = CInt(str1Line.Substring(2, 4))      '店舗
                .udtKey.intREGNO = CInt(str1Line.Substring(6, 3))      'ﾚｼﾞ番号
                .udtKey.intDENP = CInt(str1Line.Substring(9, 4))       '伝票番号
                ' Every detail of a slip must carry the same slip number as the first detail in
                ' the list. A mismatch returns an error and the row is not added.
                If mlstM.Count > 0 Then
                    Dim WK_M As clsHold.Data_M = mlstM(0)
                    If .udtKey.intDENP <> WK_M.udtKey.intDENP Then
                        Return "伝票番号が前行と異なる DENP=" & .udtKey.intDENP.ToString
                    End If
                End If
                .intGYO = CInt(str1Line.Substring(13, 4))        '行番号
                .lngKYAKU = str1Line.Substring(30, 13)           '客数１
                .intHANBI = str1Line.Substring(72, 5)            '販売員
                .lngTANTO = 0                                    '担当者
                .intUDATE = "20" & str1Line.Substring(66, 6)     '売上日
                .intUTIME = str1Line.Substring(87, 6)            '売上時刻
                .intKYKSO = CInt(str1Line.Substring(43, 3))      '客層
                .lngJAN = CLng(str1Line.Substring(17, 13))       'JANｺｰﾄﾞ
                .intBUMON = CInt(str1Line.Substring(46, 4))      '部門

                'マスターから引き当てる部分---------------------------------
                gobjSYOHN.sub商品_Clear_All()
                If .lngJAN > 0 Then
                    gobjSYOHN.mudtSYOHN(0).mintKAISYA = gintNowKaisya
                    gobjSYOHN.mudtSYOHN(0).mintTENPO = .udtKey.intTENPO
                    gobjSYOHN.mudtSYOHN(0).mlngCD = .lngJAN
                    ' A failed lookup, or a product with a non-zero delete date, rejects the line.
                    If gobjSYOHN.fnc商品_get() = False OrElse gobjSYOHN.mudtSYOHN(0).mintDELDATE <> 0 Then
                        Return "商品ﾏｽﾀｰ取得 失敗 JAN=" & .lngJAN.ToString
                    End If
                End If
                ' A fresh one-entry department buffer is created. A failed department lookup is
                ' not treated as an error, and the name and group are then taken from that fresh
                ' entry.
                gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
                If .intBUMON > 0 Then
                    gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                    gobjBumon.mudtBUMON(0).mintCD = .intBUMON
                    If gobjBumon.fnc部門_get() = False Then
                    End If
                End If
                ' Concatenating with "" yields an empty string when the master name is Nothing.
                .strSYOHN_NM = "" & gobjSYOHN.mudtSYOHN(0).mstrNM
                .strBUMON_NM = "" & gobjBumon.mudtBUMON(0).mstrNM
                .intBUNRI = gobjBumon.mudtBUMON(0).mintGRUP

                .intTAX_KUBN = Val(str1Line.Substring(96, 1))    '課税区分
                .intTAX_RITU = CInt(str1Line.Substring(64, 2))   '税率
                .intTAX_HASU = CInt(str1Line.Substring(104, 1))  '税端数
                ' The file's rounding code is mapped to two values. File 1 gives stored 2 and tax
                ' flag 0, file 2 gives stored 0 and flag 1, and file 3 gives stored 1 and flag 2.
                ' Any other code is treated like 2.
                Select Case .intTAX_HASU
                    Case 1  '1 切捨
                        .intTAX_HASU = 2
                        intHEASFLAG = 0
                    Case 2  '2 四捨五入
                        .intTAX_HASU = 0
                        intHEASFLAG = 1
                    Case 3  '3 切上
                        .intTAX_HASU = 1
                        intHEASFLAG = 2
                    Case Else
                        .intTAX_HASU = 0
                        intHEASFLAG = 1
                End Select

                .decUKIN = gobjSYOHN.mudtSYOHN(0).mdecUKIN '売単価（税抜き）
                .decUKINS = gobjSYOHN.mudtSYOHN(0).mdecUKINS '売単価（税込み）
                ' All three amounts start as the per-unit sales amount. Tax type 1 treats that
                ' amount as tax-included and derives the tax-excluded one, and type 0 does the
                ' reverse. Any other type leaves both equal, so the tax amount is 0.
                .decURKIN_N = decSAISYO_KOSU
                .decURKIN = decSAISYO_KOSU
                .decURKINS = decSAISYO_KOSU

                If .intTAX_KUBN = 1 Then  '課税区分：前税時
                    .decURKIN = gobj共通TAX.GetPriceWithoutTax(.decURKINS, CDec(.intTAX_RITU), 0, intHEASFLAG)
                ElseIf .intTAX_KUBN = 0 Then  '課税区分：後税  ★ ★ ★ ★
                    .decURKINS = gobj共通TAX.GetPriceWithTax(.decURKIN, CDec(.intTAX_RITU), 0, intHEASFLAG)
                End If
                .intTAX_KIN = CInt(.decURKINS - .decURKIN)
                .intNEBIKI_HASU = CInt(str1Line.Substring(105, 1))  '値引端数
                ' The discount rounding code is mapped the same way as the tax rounding code,
                ' without a flag.
                Select Case .intNEBIKI_HASU
                    Case 1  '1 切捨
                        .intNEBIKI_HASU = 2
                    Case 2  '2 四捨五入
                        .intNEBIKI_HASU = 0
                    Case 3  '3 切上
                        .intNEBIKI_HASU = 1
                    Case Else
                        .intNEBIKI_HASU = 0
                End Select

                .intWARI_RITU = CInt(str1Line.Substring(101, 3))
                ' A non-zero discount rate in the line routes the amount into the 割引 fields;
                ' otherwise it goes into the 値引 fields. In both cases the record field gets the
                ' negated total discount.
                If .intWARI_RITU <> 0 Then  '割引均等分の時　値引き額に2を全額入れ、他は０
                    .intNEBI_KIN = 0                  '値引額
                    .intWARIBI_KIN = decIRI_SU                  '割引額
                    .intNEBIKI = 0                  '値引      ・レコード時マイナス符号付加
                    .intWARIBIKI = -1 * intNEWARRIBIKI         '割引      ・レコード時マイナス符号付加
                Else
                    .intNEBI_KIN = decIRI_SU                    '値引額
                    .intWARIBI_KIN = 0                  '割引額
                    .intNEBIKI = -1 * intNEWARRIBIKI        '値引      ・レコード時マイナス符号付加
                    .intWARIBIKI = 0                  '割引      ・レコード時マイナス符号付加
                End If
                .intNEWARIBI_KIN = decIRI_SU                    '新値引額  （＝値引額）
                .intURKIN1 = decSAISYO_KOSU_TANKA                      '売上金額（税抜き、値引き後）
                .decKOSU = str1Line.Substring(50, 5) '個数
                .intURKEI1 = intURKIN                    '売上計（税込み、値引き後）
                .intNEWARIBIKI_N = intNEWARRIBIKI           '新値引き額
                .intNEWARIBIKI = intNEWARRIBIKI           '新値引き額
                .intNEWARIBIKIS = intNEWARRIBIKI           '新値引き額

                ' The discount is split into tax-included and tax-excluded parts with the same tax
                ' rules before all three values are negated. With the example above, sales 900 and
                ' discount 90 give intURKEI2 = 900 + (-90) = 810.
                If .intTAX_KUBN = 1 Then  '課税区分：前税時
                    .intNEWARIBIKI = gobj共通TAX.GetPriceWithoutTax(.intNEWARIBIKIS, CDec(.intTAX_RITU), 0, intHEASFLAG)
                ElseIf .intTAX_KUBN = 0 Then  '課税区分：後税  ★ ★ ★ ★
                    .intNEWARIBIKIS = gobj共通TAX.GetPriceWithTax(.intNEWARIBIKI, CDec(.intTAX_RITU), 0, intHEASFLAG)
                End If

                .intNEWARIBIKI_N = .intNEWARIBIKI_N * -1
                .intNEWARIBIKI = .intNEWARIBIKI * -1
                .intNEWARIBIKIS = .intNEWARIBIKIS * -1
                .intURKEI2 = .intURKEI1 + .intNEWARIBIKI_N       '売上計２（前行の額自体に明細値引を行った後の額）
                .intURKEI = .intURKEI2   '売上計  
                .intURKEIS = .intURKEI2   '売上計  

                .intTAX = 0
                ' The net sales total is split by tax type again, and intTAX is the difference
                ' between the two parts.
                If .intTAX_KUBN = 1 Then  '課税区分：前税時
                    .intURKEI = gobj共通TAX.GetPriceWithoutTax(.intURKEIS, CDec(.intTAX_RITU), 0, intHEASFLAG)
                ElseIf .intTAX_KUBN = 0 Then  '課税区分：後税  ★ ★ ★ ★
                    .intURKEIS = gobj共通TAX.GetPriceWithTax(.intURKEI, CDec(.intTAX_RITU), 0, intHEASFLAG)
                End If
                .intTAX = .intURKEIS - .intURKEI

                .intBIHEN_FLG = 0
                .intSYOHN_UKIN = 0                              '消費税額
                .intSYOHN_UKINS = 0                              '消費税額 

                .intTOKUBAI = CInt(Val(str1Line.Substring(97, 4)))  '特売ｺｰﾄﾞ
                .intMIX = gobjSYOHN.mudtSYOHN(0).mintMIX
                .strMIX_NM = ""
                If .intMIX > 0 Then
                    .strMIX_NM = GetMixNM(.udtKey.intTENPO, .intMIX)
                End If

                '通常データ部
                .decDKIN = If(.intTAX_KUBN = 1, gobjSYOHN.mudtSYOHN(0).mdecDKINS, gobjSYOHN.mudtSYOHN(0).mdecDKIN)         '売買単価（税込み）
                .intDKEI = fncRound(.decDKIN * .decKOSU, 0, gint端数処理)
                .intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
                .strHINBAN = "" & gobjSYOHN.mudtSYOHN(0).mstrHINBAN
                .intSETDATE = Today.ToString("yyyyMMdd")
                .dteSET_DATE = Today
                .dteHEN_DATE = Today
                .intTNMTNO = gintIni端末
                .strPGMID = gstrPGMID

                ' With gint売上軽減Type 1 the tax code and switch flag come from the line; otherwise
                ' the product's effective tax number is used and the flag is 0.
                If gint売上軽減Type = 1 Then
                    .intTAXNO = Val(str1Line.Substring(93, 2))              '税ｺｰﾄﾞ
                    .intTAXSWITCHFLAG = str1Line.Substring(95, 1)             '課税ｸﾞﾙｰﾌﾟｺｰﾄﾞより取得
                Else
                    .intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                    .intTAXSWITCHFLAG = 0
                End If
                .decTAXRATE = CDec(.intTAX_RITU)
                .intTAXNO_D = CDec(gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD)
                .decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), .udtKey.intS_DATE)

                ' The row is added only after every conversion and lookup above has succeeded.
                mlstM.Add(M)
            End With

        Catch ex As Exception
            strErrMsg = ex.Message
        End Try

        Return strErrMsg

    End Function
    '********************************************************************************
    ' * 処理名　   : 前捌合計行を保留ヘッダにセットする
    ' * メソッド名 : Set前捌合計
    ' * 機能説明　 :
    ' *
    ' * 返り値　　 : string   結果    "" ⇒ 正常 , "" 以外 ⇒ 異常内容
    ' *
    ' * 機能　　　 :
    ' * 備考　　　 :
    ' **********************************************************************************
    Private Function Set前捌合計(ByVal str1Line As String, ByVal lstM As List(Of clsHold.Data_M), ByRef udtT As clsHold.Data_T) _
        As String

        Dim strErrMsg As String = ""
        Dim strHOLDCD As String = ""
        Dim decTotal_Kosu As Decimal = 0
        Dim intTAX_RITU As Integer = 0

        Try

            'ワークの明細数量を集計、及び税率最大を取得（切り捨て時のため）
            Dim M As New clsHold.Data_M
            ' Quantities are summed, and the highest tax rate among the details becomes the header
            ' rate.
            For Each M In lstM
                decTotal_Kosu = decTotal_Kosu + M.decKOSU
                If intTAX_RITU < M.intTAX_RITU Then intTAX_RITU = M.intTAX_RITU
            Next

            With udtT
                .udtKey.intKAISYA = gintNowKaisya
                .udtKey.intS_DATE = "20" & str1Line.Substring(60, 6)  '売上日
                .udtKey.intTENPO = CInt(str1Line.Substring(2, 4))     '店舗
                .udtKey.intREGNO = CInt(str1Line.Substring(6, 3))     'ﾚｼﾞ番号
                .udtKey.intDENP = CInt(str1Line.Substring(9, 4))     '伝票番号
                ' The hold code joins seven characters from column 113, the store (4), the
                ' register (3), a "0" and the slip number (4) into 19 digits. Text that is not
                ' numeric, or that exceeds the Long range, throws in CLng and comes back as the
                ' error message.
                strHOLDCD = str1Line.Substring(113, 7) + str1Line.Substring(2, 4) + str1Line.Substring(6, 3) + "0" + str1Line.Substring(9, 4)
                .udtKey.lngHOLDCD = CLng(strHOLDCD)                   '保留Cd
                .intKUBN = 0   '種類
                .lngKYAKU = CLng(str1Line.Substring(87, 13))           '客数１
                .intHANBI = str1Line.Substring(72, 5)            '販売員
                .lngTANTO = 0                                    '担当者
                .intUDATE = .udtKey.intS_DATE                    '売上日
                .intUTIME = str1Line.Substring(66, 6)           '売上時刻
                .intKYKSO = CInt(str1Line.Substring(100, 3))     '客層
                .intTAX_HOW = 0    '課税方式--------      2016.04.05 0固定にする
                .intTAX_RITU = intTAX_RITU   '税率
                .intTOTAL_GYO = lstM.Count    'レコード件数（明細数）
                .intTOTAL_KOSU = CInt(decTotal_Kosu)   '商品件数
                ' The total adds a nine-digit field and an eight-digit field from the total line.
                .intTOTAL_URKEI = CInt(str1Line.Substring(33, 9)) + CInt(str1Line.Substring(104, 8))     '売上計
                .dteSEISAN_DATE = Today
                .intSEISAN_SDATE = 0
                .intSEISAN_REGNO = 0
                .intSEISAN_DENP = 0
                .strDEL_TNMT = ""

                .intSETDATE = Today.ToString("yyyyMMdd")
                .dteSET_DATE = Today
                .dteHEN_DATE = Today
                .intTNMTNO = gintIni端末
                .strPGMID = gstrPGMID

                ' These checks use the module list, which is the list the caller passes in as
                ' lstM. An empty list or a slip number that differs from the first detail returns
                ' an error, and the caller then skips the insert.
                If mlstM.Count = 0 Then
                    strErrMsg = "■異常前捌ﾃﾞｰﾀ、明細行なし  合計行 DENP=" & .udtKey.intDENP.ToString
                Else
                    If .udtKey.intDENP <> mlstM(0).udtKey.intDENP Then
                        strErrMsg = "■異常前捌ﾃﾞｰﾀ、明細伝票番号と合計伝票番号の不一致 DENP=" & .udtKey.intDENP.ToString
                    End If
                End If
            End With

        Catch ex As Exception
            strErrMsg = ex.Message
        End Try

        Return strErrMsg

    End Function
    '********************************************************************************
    ' * 処理名　   : MIX名称を取得する
    ' * メソッド名 : GetMixNM
    ' * 機能説明　 :
    ' *
    ' * 返り値　　 : string   MIX名称
    ' *
    ' * 機能　　　 :
    ' * 備考　　　 :
    ' **********************************************************************************
    Private Function GetMixNM(ByVal intTENPO As Integer, ByVal intCD As Integer) As String
        '------------------------------------------------------------<<<<
        Dim strRet As String = ""
        Dim strSQL As String = ""
        Dim objCmd As Common.DbCommand = Nothing
        Dim objRead As Common.DbDataReader = Nothing

        ' The same query is built with the NULL function for each database setting: 0 and 1 use
        ' nvl, 2 uses ISNULL and 3 uses COALESCE. Any other setting leaves the SQL empty, the
        ' command fails, and the error is logged.
        Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
            Case 0, 1
                strSQL = strSQL & " select nvl(NM, ' ') as NM from MIXMT"
                strSQL = strSQL & " where KAISYA = " & gintNowKaisya
                strSQL = strSQL & "   and TENPO = " & intTENPO
                strSQL = strSQL & "   and CD = " & intCD
            Case 2
                strSQL = strSQL & " select ISNULL(NM, ' ') as NM from MIXMT"
                strSQL = strSQL & " where KAISYA = " & gintNowKaisya
                strSQL = strSQL & "   and TENPO = " & intTENPO
                strSQL = strSQL & "   and CD = " & intCD
            Case 3
                strSQL = strSQL & " select COALESCE(NM, ' ') as NM from MIXMT"
                strSQL = strSQL & " where KAISYA = " & gintNowKaisya
                strSQL = strSQL & "   and TENPO = " & intTENPO
                strSQL = strSQL & "   and CD = " & intCD
        End Select

        Try

            objCmd = gobjCommDB.CommConnection.CreateCommand()

            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.CommConnection
            End With

            ' Only the first column of the first row is used. No row, or any exception, leaves the
            ' result as "".
            objRead = objCmd.ExecuteReader()

            With objRead
                If .Read Then
                    strRet = .Item(0).ToString
                End If
            End With

        Catch ex As Exception

            Write_Log("GetMixNM", "■SqlRead Failure" & "  SQL = " & strSQL & "  " & ex.Message)

        End Try
        '------------------------------------------------------------>>>>
        If Not objRead Is Nothing Then
            objRead.Close()
            objRead.Dispose()
        End If

        objCmd.Dispose()


        Return strRet

    End Function

End Module
