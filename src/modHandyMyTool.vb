'2012.11.28
Imports System.Text
Imports System.Drawing.Printing
Imports clsSYOHN
Module modHandyMyTool
    '税込
    '2013.11.17  追加
    '入力：
    '     税抜額
    '     int端数処理：共通処理 端数処理クラスの引数の値  0：四捨五入,1：切上,2：切捨
    '     商品マスターデータクラス引数付き
    '      enmTaxNo 1.2.D(枝)
    '出力：税込額

    Public Function fncGet税込額(ByVal dec税抜額 As Decimal, ByVal int端数処理 As Integer _
                                , ByVal udtSyohn As mclsSYOHN.Data, ByVal enmTaxNo As TaxNo _
                                , ByVal intDate As Integer) As Decimal
        Dim intTaxCD As Integer
        Dim objTaxInfo As clsTAXMF.TaxInfo '20220919Add
        fncGet税込額 = 0
        ' intTaxCD starts at 1, so an enmTaxNo value outside No1, No2 and D looks up tax code 1.
        ' The result stays 0 unless the rate lookup succeeds.
        intTaxCD = 1

        ' Picks which of the product's effective tax numbers to use, by the slot the caller asks
        ' for.
        Select Case enmTaxNo
            Case TaxNo.No1
                intTaxCD = udtSyohn.EffectiveTaxNo1
            Case TaxNo.No2
                intTaxCD = udtSyohn.EffectiveTaxNo2
            Case TaxNo.D
                intTaxCD = udtSyohn.EffectiveTaxNoD
        End Select

        ' The rate is looked up by both tax code and intDate. Nothing sends control to the error
        ' branch, where the function returns 0.
        objTaxInfo = gobjTaxmf.GetTaxInfo(intTaxCD, intDate) '20220919Upd
        If objTaxInfo IsNot Nothing Then
            fncGet税込額 = gobj共通TAX.GetPriceWithTax(dec税抜額, objTaxInfo.RITU, 0, int端数処理) 'Upd 20220919 '0 は 取り敢えず内税扱い
        Else
            Dim strErrMsg As String = "▲税率の取得失敗。 税ｺｰﾄﾞ = " & intTaxCD.ToString
            ' When gblnAuto is True the message box is skipped, so an unattended run is not
            ' stopped by a dialog. The log entry is written either way.
            If gblnAuto = False Then
                MessageBox.Show(strErrMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Write_Log("fncGet税込額", strErrMsg)
        End If
    End Function
    '2013.11.17  追加
    '入力：
    '     税込額
    '     int端数処理：共通処理 端数処理クラスの引数の値  0：四捨五入,1：切上,2：切捨
    '     商品マスターデータクラス引数付き
    '      enmTaxNo 1.2.D(枝)
    '出力：税抜額
    Public Function fncGet税抜額(ByVal dec税込額 As Decimal, ByVal int端数処理 As Integer _
                                , ByVal udtSyohn As mclsSYOHN.Data, ByVal enmTaxNo As TaxNo _
                                , ByVal intDate As Integer) As Decimal
        Dim intTaxCD As Integer
        Dim objTaxInfo As clsTAXMF.TaxInfo '20220919Add
        fncGet税抜額 = 0
        ' Mirrors fncGet税込額 step by step, and only the final conversion differs. A change to
        ' tax-code selection or error handling must be made in both functions.
        intTaxCD = 1

        Select Case enmTaxNo
            Case TaxNo.No1
                intTaxCD = udtSyohn.EffectiveTaxNo1
            Case TaxNo.No2
                intTaxCD = udtSyohn.EffectiveTaxNo2
            Case TaxNo.D
                intTaxCD = udtSyohn.EffectiveTaxNoD
        End Select

        objTaxInfo = gobjTaxmf.GetTaxInfo(intTaxCD, intDate) '20220919Upd
        If objTaxInfo IsNot Nothing Then
            fncGet税抜額 = gobj共通TAX.GetPriceWithoutTax(dec税込額, objTaxInfo.RITU, 0, int端数処理) 'Upd 20220919  '0 は 取り敢えず内税扱い
        Else
            Dim strErrMsg As String = "▲税率の取得失敗。 税ｺｰﾄﾞ = " & intTaxCD.ToString
            If gblnAuto = False Then
                MessageBox.Show(strErrMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Write_Log("fncGet税抜額", strErrMsg)
        End If
    End Function

    '2012.07.25
    Public Function fncCheckPrinter(ByVal strMyPrinter As String) As String
        ' Stays "" when no installed printer is the default, so that is the last fallback result.
        Dim strCheckPrinter As String = ""
        Dim bln予定機器対象番号機では以前存在していた As Boolean = False
        Dim objPs As New PrinterSettings
        ' Priority order: strMyPrinter if it is installed, else gstrIniプリンター if it is installed,
        ' else the default printer, else "".
        For Each strPrinter As String In PrinterSettings.InstalledPrinters
            objPs.PrinterName = strPrinter

            If objPs.IsDefaultPrinter Then
                strCheckPrinter = strPrinter
            End If
            If strPrinter = gstrIniプリンター Then
                bln予定機器対象番号機では以前存在していた = True
            End If
            ' Returns as soon as the requested printer is found, so the flags gathered for later
            ' printers in the list are never needed.
            If strPrinter = strMyPrinter Then
                Return strMyPrinter
            End If
        Next
        If bln予定機器対象番号機では以前存在していた Then
            Return gstrIniプリンター
        End If

        Return strCheckPrinter
    End Function

    '2012.07.03 戻り値がフォームのプロパティになったため "Nothing" ではなく"" を入れる
    'データが入っていなかったり使えない場合 ０を返す
    Public Function fncCheckNothing(ByVal objValue As Object) As String
        Dim stralue As String = ""
        ' Nothing is reported as "0", never as "" or "Nothing".
        If objValue Is Nothing Then
            Return "0"
        End If
        ' Strips thousands separators and backslashes, e.g. "\1,234" becomes "1234".
        stralue = Replace(objValue.ToString, ",", "")
        stralue = Replace(stralue, "\", "")
        fncCheckNothing = stralue
    End Function
    Public Function fncCheck_CInt(ByVal strValue As String) As Integer
        Dim strWork As String
        ' A blank or whitespace-only string gives 0 instead of a conversion error.
        If Trim(strValue) = "" Then Return 0
        ' Removing , / and : lets "1,234" give 1234, "12/31" give 1231 and "10:30" give 1030. Any
        ' other non-numeric text makes CInt throw.
        strWork = Replace(strValue, ",", "")
        strWork = Replace(strWork, "/", "")
        strWork = Replace(strWork, ":", "")
        Return CInt(strWork)
    End Function
    Public Function fncCheck_CLng(ByVal strValue As String) As Long

        Dim strWork As String
        If Trim(strValue) = "" Then Return 0
        ' Same stripping as fncCheck_CInt, but converted with CLng for values beyond the Integer
        ' range.
        strWork = Replace(strValue, ",", "")
        strWork = Replace(strWork, "/", "")
        strWork = Replace(strWork, ":", "")
        Return CLng(strWork)

    End Function

    Public Function fncPadRightByte(ByVal strSorce As String, ByVal intWidth As Integer) As String
        Dim intSorceByteSize As Integer
        Dim strDist As String
        strDist = strSorce
        ' Width is measured in Shift_JIS bytes, so a double-byte character counts 2. For "ｱあ" (3
        ' bytes) and intWidth 5, two spaces are added.
        intSorceByteSize = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strSorce)
        ' A string already at or beyond intWidth bytes is returned unchanged, never truncated.
        If intWidth > intSorceByteSize Then
            strDist = strSorce & Space(intWidth - intSorceByteSize)
        End If
        Return strDist
    End Function
    Public Function fncTrimByteSize(ByVal strSorce As String, ByVal intWidth As Integer) As String
        Dim strDist As String
        Dim intByteSize As Integer
        Dim ii As Integer
        strDist = "" & strSorce
        If strSorce Is Nothing Then
            Return ""
        End If
        ' Drops characters from the end until the prefix fits, e.g. "あいう" (6 bytes) with intWidth
        ' 5 gives "あい". An empty string skips the loop and returns "". If not even one character
        ' fits, the loop ends on ii = 1 and that first character is returned.
        For ii = strSorce.Length To 1 Step -1
            strDist = strSorce.Substring(0, ii)

            intByteSize = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strDist)
            If intByteSize <= intWidth Then
                Exit For
            End If
        Next
        Return strDist
    End Function
    '2014.05.12 文字列中に２バイト文字があればｔｒｕｅ 'SQL ｲﾝｼﾞｪｸｼｮﾝ対策
    Public Function fncCheck_2ByteStr(ByVal strStr As String) As Boolean
        Dim intSorceByte As Integer = Encoding.GetEncoding("Shift_JIS").GetByteCount(strStr)
        ' Half-width katakana are single-byte in Shift_JIS, so they alone do not make this return
        ' True.
        If strStr.Length = intSorceByte Then   'ﾊﾞｲﾄ数が文字数と一致なら 2ﾊﾞｲﾄ文字無し
            Return False
        End If
        Return True
    End Function
    '2012.11.22 2桁 or 4桁 or 6桁 or 7桁の日付入力
    Public Function fcCheckDate(ByVal strValue As String) As String

        ' Slashes are removed first, so "12/31" is handled as the four-digit "1231".
        Dim strDateValue As String = strValue.Replace("/", "")
        Dim strToDay As String = Format(Now, "yyyyMMdd")
        Dim intDate As Integer
        If strDateValue = "" Then Return Format(Now, "yyyy/MM/dd")
        ' Missing leading digits come from today's yyyyMMdd. "5" becomes current yyyyMM followed
        ' by 05, and "1231" becomes the current year followed by 1231. A length above 8 leaves
        ' intDate at 0, which fails IsDate, so "" is returned.
        Select Case Len(strDateValue)
            Case 1, 2
                intDate = CInt(strToDay.Substring(0, 6)) * 100 + CInt(strDateValue)
            Case 3, 4
                intDate = CInt(strToDay.Substring(0, 4)) * 10000 + CInt(strDateValue)
            Case 5, 6
                intDate = CInt(strToDay.Substring(0, 2)) * 1000000 + CInt(strDateValue)
            Case 7
                intDate = CInt(strToDay.Substring(0, 1)) * 10000000 + CInt(strDateValue)
            Case 8
                intDate = CInt(strDateValue)
        End Select
        ' IsDate rejects impossible results such as month 13, and "" is returned for them.
        If IsDate(Format(intDate, "####/##/##")) Then
            Return Format(intDate, "####/##/##")
        Else
            Return ""
        End If
    End Function

    Public Function fncRound(ByVal decValue As Decimal, ByVal intDigit As Integer, ByVal intType As Integer) As Decimal
        ' gobj共通4Out5in is a shared object: inputs must be set before sub4Out5In runs, and the
        ' output is read back from the same object.
        With gobj共通4Out5in
            .mdecInData = decValue
            .mintInType = intType
            .mintInKETA = intDigit
            .sub4Out5In()
        End With
        Return gobj共通4Out5in.mdecOutData
    End Function

End Module
