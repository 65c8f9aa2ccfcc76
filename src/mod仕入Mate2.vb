Module mod仕入Mate2
    ''' <summary>
    ''' Slip key shared by all lines and rewritten by every added row; its date also selects the tax
    ''' rates for component lines.
    ''' </summary>
    Private mudtKey As clsSITZ.ClsSITZ.Data_Key                                     '伝票キー情報
    ''' <summary>
    ''' Detail lines of the current slip. A line takes intLine = Count + 1 when it is built, so
    ''' numbering starts at 1; zero-quantity lines are not added and so use no number.
    ''' </summary>
    Private mlstM As New List(Of clsSITZ.ClsSITZ.Data_M)                            '明細配列
    ''' <summary>
    ''' Component lines of set products; each one carries the intLine of its parent detail line.
    ''' </summary>
    Private mlstBara As New List(Of clsSITZ.ClsSITZ.Data_M)
    '                                                   'バラ配列
    Private mlstT As New List(Of clsSITZ.ClsSITZ.Data_T)
    ''' <summary>
    ''' Source record numbers of every accepted row, including zero-quantity rows, passed to
    ''' fncReWriteFlg_C after a successful insert.
    ''' </summary>
    Private mlstRecNum As New List(Of Long) 'レコードNO配列
    ''' <summary>
    ''' Five slots (indices 0 to 4) of per-tax-rate sums, filled by SetPriceAtTaxRate for class 0
    ''' lines and zeroed only by subClear仕入Mate2.
    ''' </summary>
    Private mudtRatePrice() As RatePrice = New RatePrice(4) {}
    '================================================================================
    '   機能：商品Ｍａｔｅヘッダー読込み処理
    ' 引数１：string
    ' 引数２：SYOHNクラス
    ' 戻り値：INTEGER
    '================================================================================
    Public Function fncAdd仕入明細Mate2商品ﾏｽﾀ(ByVal strRowData() As String, ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data, ByVal intErrField As Integer) As Integer


        Dim blnRet As Boolean
        Dim strLINE As String = fncMake1Line(strRowData)
        Dim udtM As New clsSITZ.ClsSITZ.Data_M	 '更新データ
        Dim intBumon As Integer = 0
        Dim intCYOUAI As Integer = 0
        Dim intCHK As Integer = 0
        Dim lng As Integer = 0
        Dim intHABA As Integer = 10
        Dim strNM As String
        Dim intCental As Integer = 0
        Dim intjyutyu As Integer = 1
        Dim intTAXCOMP As Integer = 0
        Dim intTAXKUBN As Integer = 0
        Dim err As Integer = 0 'もう一つのエラーの場合は99999


        Dim ZTanka As Decimal = 0
        Dim ZGaka As Decimal = 0
        ' Fields 11 and 12 override the cost and selling unit prices only when they are numeric
        ' and above zero; blank or non-numeric text leaves 0, which means no override.
        If IsNumeric(strRowData(11)) Then ZTanka = CDec(strRowData(11))
        If IsNumeric(strRowData(12)) Then ZGaka = CDec(strRowData(12))
        
        ' Kind "23" gives key class 11; any other kind gives 1.
        If strRowData(0) = "23" Then intjyutyu = 11 'jyutyu
        
        Dim int帳合 As Integer = 0
        Dim int仕入先 As Integer
        
        ' Blank 帳合 or supplier (仕入先) fields count as code 0; non-blank text must convert with
        ' CInt.
        If (Not String.IsNullOrWhiteSpace(strRowData(10))) Then int帳合 = CInt(strRowData(10))
        
        int仕入先 = 0
        If (Not String.IsNullOrWhiteSpace(strRowData(9))) Then int仕入先 = CInt(strRowData(9))
        
        ' The 帳合 code is looked up only when it is non-zero and differs from the supplier. The
        ' supplier lookup below then replaces the record read here, so this call only checks that
        ' the code exists.
        If int仕入先 <> int帳合 Then
            If int帳合 <> 0 Then  '仲卸しのみデータの処理
                gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
                gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
                gobjSIIRE.mudtSIIRE(0).mintCD = int帳合
                blnRet = gobjSIIRE.fnc仕入先_get()
                If blnRet = False Then
                    ' With gblnErrOK the failure becomes -14 and processing continues; a later
                    ' failure can still replace that code.
                    If gblnErrOK = True Then
                        err = -14
                    Else
                        Return -4
                    End If
                End If
            End If
        End If
        
        ' The supplier record read here stays in gobjSIIRE and supplies intHAHOU and the
        ' mintSOUGAKU test below.
        gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
        gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
        gobjSIIRE.mudtSIIRE(0).mintCD = int仕入先
        blnRet = gobjSIIRE.fnc仕入先_get()
        If blnRet = False Then
            If gblnErrOK = True Then
                err = -12
            Else
                Return -2
            End If
        Else
            intTAXCOMP = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP
            intTAXKUBN = gobjSIIRE.mudtSIIRE(0).mintTAXKUBN
            ' When gint帳合先Type is 1, the 帳合 code from the row is replaced by the supplier's own
            ' mintCYOUAI, even if the row carried a different code.
            If gint帳合先Type = 1 Then
                int帳合 = gobjSIIRE.mudtSIIRE(0).mintCYOUAI
            End If
        End If
        ' Product tax class 9 defers to the department. Its mintSIRTAX replaces
        ' udtSYOHN.mintSIRTAX, which every later tax step here and in fncAdd仕入バラ2 reads.
        If udtSYOHN.mintSIRTAX = 9 Then
            gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = udtSYOHN.mintBUMON
            blnRet = gobjBumon.fnc部門_get()
            If blnRet = False Then
                If gblnErrOK = True Then
                    err = -13
                Else
                    Return -3
                End If
            End If
            udtSYOHN.mintSIRTAX = gobjBumon.mudtBUMON(0).mintSIRTAX
        End If
        
        
        ' A supplier with mintSOUGAKU 1 forces any class other than 2 to class 1; for example,
        ' class 0 becomes 1 and class 2 stays 2.
        If ((gobjSIIRE.mudtSIIRE(0).mintSOUGAKU = 1) And (udtSYOHN.mintSIRTAX <> 2)) Then
            udtSYOHN.mintSIRTAX = 1
        End If
        
        ' The key is filled only after the lookups, so a hard-failure return leaves mudtKey and
        ' the lists untouched.
        mudtKey.intS_DATE = gintPC処理日
        mudtKey.intTENPO = CInt(strRowData(1))
        mudtKey.intKUBN = intjyutyu
        mudtKey.intSIIRE = int仕入先
        ' Field 6 holds a six-digit date without the century; prefixing "20" turns yymmdd into an
        ' eight-digit yyyymmdd integer.
        mudtKey.intDDATE = CInt("20" & strRowData(6))
        
        ' Field 15 replaces that date when its first six characters give a positive number through
        ' fncCheck_CInt. Shorter or non-numeric values keep the field 6 date.
        If Len(strRowData(15)) >= 6 Then
            Dim feelingDATA As String = strRowData(15).Substring(0, 6)
            If fncCheck_CInt(feelingDATA) > 0 Then
                mudtKey.intDDATE = CInt("20" & feelingDATA)
            End If
        End If
        

        mudtKey.intDENP = CInt(strRowData(3))
        mudtKey.intCYOUAI = int帳合
        ' mlngTANTO is held on gobjSITZ and copied into each line, so the header ends up with the
        ' value of the last totalled line.
        gobjSITZ.mlngTANTO = CLng(strRowData(8))
        gobjSITZ.mintTNMTNO = CInt(strRowData(2))

        
        ' Line numbers start at 1 to match the copy at index 1 made by fnc仕入Mate2_1伝票_Insert.
        udtM.intLine = mlstM.Count + 1
        udtM.intMKUBN = 0
        udtM.intGYO = 0
        udtM.intBGYO = 0
        udtM.lngTANTO = gobjSITZ.mlngTANTO
        udtM.intMAKER = udtSYOHN.mintMAKER
        udtM.intBUMON = udtSYOHN.mintBUMON
        udtM.lngJAN = udtSYOHN.mlngCD
        udtM.intTOKUBAI = 0
        udtM.intHAHOU = gobjSIIRE.mudtSIIRE(0).mintHAHOU
        udtM.intITAK = udtSYOHN.mintITAK
        udtM.intTAXKUBN = udtSYOHN.mintSIRTAX
        'strRowData(5)で綴まり額=0にしたから
        udtM.decKOSU = CDec(strRowData(5))
        udtM.decDKIN = udtSYOHN.mdecDKIN
        udtM.decDKINS = udtSYOHN.mdecDKINS
        udtM.decUKIN = udtSYOHN.mdecUKIN
        udtM.decUKINS = udtSYOHN.mdecUKINS
        
        ' Class 2 has no tax split, so an override fills both the tax-excluded and the
        ' tax-included fields with the same value.
        If udtM.intTAXKUBN = 2 Then
            If 0 < ZTanka Then
                udtM.decDKINS = ZTanka
                udtM.decDKIN = ZTanka
            End If
            If 0 < ZGaka  Then
                udtM.decUKINS = ZGaka
                udtM.decUKIN = ZGaka
            End If
        Else
            ' For the other classes, the cost override is taken as tax-excluded and its
            ' tax-included value is derived with the TaxNo.D rate at the slip date. The selling
            ' override is taken as tax-included and its excluded value is derived with TaxNo.No1.
            If 0 < ZTanka Then
                udtM.decDKIN = ZTanka
                udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If
            If 0 < ZGaka  Then
                udtM.decUKINS = ZGaka
                udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理,udtSYOHN, TaxNo.No1, mudtKey.intDDATE)
                ' Field 14 equal to "0" reverses this for the selling price: the override is
                ' treated as tax-excluded and the included value is derived.
                If Trim(strRowData(14)) = "0" Then
                    udtM.decUKIN = ZGaka
                    udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理,udtSYOHN, TaxNo.No1, mudtKey.intDDATE)
                End If
            End If
        End If
        

        ' Extended amounts are rounded to whole units, with separate modes for cost and selling
        ' prices. For example, a unit cost of 123.4 times 3 gives 370.2, which becomes 370 or 371
        ' according to gintRound仕入_原価.
        udtM.decDKEI = fncRound(udtM.decDKIN * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decDKEIS = fncRound(udtM.decDKINS * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decUKEI = fncRound(udtM.decUKIN * udtM.decKOSU, 0, gintRound仕入_売価)
        udtM.decUKEIS = fncRound(udtM.decUKINS * udtM.decKOSU, 0, gintRound仕入_売価)
        udtM.intZKOSIN = 0
        
        ' The N fields mirror the tax-included values for class 1 and the tax-excluded values for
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
        If intErrField = 0 And err = 0 Then
            udtM.intERR = 0
        Else
            udtM.intERR = 99999999
        End If
        udtM.strHINBAN = "" & udtSYOHN.mstrHINBAN
        udtM.intCOLONO = udtSYOHN.mintCOLONO
        udtM.intSIZENO = udtSYOHN.mintSIZENO
        udtM.intKISETU = udtSYOHN.mintKISETU

        udtM.decKKEIN = udtM.decDKEIN
        udtM.decPKEIN = 0
        udtM.decKKEI = udtM.decDKEI
        udtM.decKKEIS = udtM.decDKEIS

        udtM.intNDATE1 = 0
        udtM.intKIKAKCD1 = udtSYOHN.mintKIKAKCD1
        udtM.intKIKAKCD2 = udtSYOHN.mintKIKAKCD2
        udtM.intKIKAKCD3 = udtSYOHN.mintKIKAKCD3
        udtM.intKIKAKCD4 = udtSYOHN.mintKIKAKCD4
        udtM.intKIKAKCD5 = udtSYOHN.mintKIKAKCD5
        udtM.intKIKAKCD6 = udtSYOHN.mintKIKAKCD6
        udtM.intHINKUBN1 = udtSYOHN.mintHINKUBN1
        udtM.intHINKUBN2 = udtSYOHN.mintHINKUBN2
        udtM.intGENKA = udtSYOHN.mintGENKA
        udtM.intPRES = udtSYOHN.mintPRES
        udtM.intMGyo = 0

        ' Colour and size names come from the master record when the name-type flags are set;
        ' otherwise they come from the lookup tables, cut to 10 bytes by fncTrimByteSize.
        If gblnColorNameType = True Then
            udtM.strCOLONAME = "" & udtSYOHN.mstrCOLOR
        Else
            strNM = fncGetNM_MyTable(gdtbCOLOR, udtM.intCOLONO)
            udtM.strCOLONAME = fncTrimByteSize(strNM, intHABA)
        End If
        If gblnSizeNameType = True Then
            udtM.strSIZENAME = "" & udtSYOHN.mstrSSIZE
        Else
            strNM = fncGetNM_MyTable(gdtbSIZE, udtM.intSIZENO)
            udtM.strSIZENAME = fncTrimByteSize(strNM, intHABA)
        End If
        udtM.strHINKUBNNM = ""
        udtM.strKISETUNM = fncGetNM_MyTable(gdtb季節, udtM.intKISETU)
        udtM.strBUMONNM = ""
        udtM.decTAGKOSU = 0
        udtM.intTAG_Flag = 0
        udtM.intHINBAN_Flag = 0
        ' The 品番 lookup needs a non-zero maker and a non-blank 品番. Flag 1 (found) or 2 (not found)
        ' is set only on the first line with that 品番, because fncCheckSameHINBAN scans mlstM
        ' before this line is added.
        If udtM.intMAKER <> 0 And Trim(udtM.strHINBAN) <> "" Then
            gobjHinban.mintKAISYA = gintNowKaisya
            gobjHinban.mintMAKER = udtM.intMAKER
            gobjHinban.mstrHINBAN = "" & udtM.strHINBAN
            If gobjHinban.Fnc品番_Check = True Then
                udtM.strNAME = "" & gobjHinban.mstrHINBAN_NM
                If fncCheckSameHINBAN(udtM.strHINBAN) = False Then
                    udtM.intHINBAN_Flag = 1
                End If
            Else
                If fncCheckSameHINBAN(udtM.strHINBAN) = False Then
                    udtM.intHINBAN_Flag = 2
                End If
            End If
        End If
        udtM.intSIRTAX = udtM.intTAXKUBN
        udtM.intLABELNO = 0
        udtM.intNDATE = 0
        udtM.lngJan_Old = 0
        udtM.decZKOSU_Old = 0
        udtM.decZDKEI_Old = 0
        udtM.decZUKEI_Old = 0

        udtM.decTEIKA = udtSYOHN.mdecTEIKA
        ' A positive number in field 16 makes this line's prices define intGENKA and decTEIKA.
        ' intGENKA takes CInt of the cost price, which rounds halves to even, so 12.5 gives 12.
        ' decTEIKA takes the selling price with tax when gint定価Tax is 0 and without tax otherwise.
        If 0 < fncCheck_CLng(strRowData(16)) Then
            udtM.intGENKA = CInt(udtM.decDKIN)
            If gint定価Tax = 0 Then
                udtM.decTEIKA = udtM.decUKINS
            Else
                udtM.decTEIKA = udtM.decUKIN
            End If
        End If
        ' Tax numbers and rates are resolved for the slip date, so mudtKey.intDDATE must already
        ' be set here.
        udtM.intTAXNO = udtSYOHN.EffectiveTaxNo1
        udtM.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, mudtKey.intDDATE)
        udtM.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
        udtM.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, mudtKey.intDDATE)

        ' Set products (mintSETKUB 1) are expanded only for clean, non-zero lines. A negative
        ' result marks the line as an error and sets -11; a result of zero components leaves the
        ' parent as an ordinary line.
        If udtSYOHN.mintSETKUB = 1 AndAlso udtM.intERR = 0 AndAlso udtM.decKOSU <> 0 Then
            intCHK = fncAdd仕入バラ2(udtM, udtSYOHN)
            If intCHK < 0 Then
                udtM.intERR = 99999999
                err = -11
            End If
            If intCHK = 0 Then
                udtM.intMKUBN = 0
            End If
        End If
        ' When expansion failed and gblnErrOK is False, neither the line nor its record number is
        ' kept. Otherwise the record number is kept even for a zero-quantity line that is not
        ' stored.
        If 0 <= intCHK Or gblnErrOK = True Then
            If udtM.decKOSU <> 0 Then
                mlstM.Add(udtM)
            End If
            mlstRecNum.Add(glngNowRecNum)
        End If

        

        ' Totals use the product's tax class after the department and mintSOUGAKU adjustments,
        ' together with the supplier's mintTAXCOMP and mintTAXKUBN.
        If udtM.intERR = 0 And udtM.decKOSU <> 0 Then
            subAdd仕入合計Mate2(udtM, udtSYOHN.mintSIRTAX, intTAXCOMP, intTAXKUBN)
        End If

        Return err

    End Function

    '================================================================================
    '   機能：仕入へッダー読込み処理
    ' 引数１：string
    ' 引数２：HACYクラス
    ' 戻り値：INTEGER
    '================================================================================
    Public Function fncAdd仕入明細Mate2(ByVal strRowData() As String, ByVal objHACYU As clsHACY.ClsHACY, ByVal intErrField As Integer) As Integer
        Dim blnRet As Boolean
        Dim strLINE As String = fncMake1Line(strRowData)
        Dim udtHACY_M As clsHACY.ClsHACY.Data_M
        Dim udtM As New clsSITZ.ClsSITZ.Data_M	 '更新データ
        Dim intBumon As Integer = 0
        Dim intCYOUAI As Integer = 0
        Dim intCHK As Integer = 0
        Dim lng As Integer = 0
        Dim intHABA As Integer = 10
        Dim strNM As String
        Dim intCental As Integer = 0
        Dim intjyutyu As Integer = 1
        Dim intTAXCOMP As Integer = 0
        Dim intTAXKUBN As Integer = 0
        Dim err As Integer = 0 'もう一つのエラーの場合は99999
        ' Only index 1 of the order's detail array is read.
        udtHACY_M = objHACYU.mudtM(1)

        Dim ZTanka As Decimal = 0
        Dim ZGaka As Decimal = 0
        If IsNumeric(strRowData(11)) Then ZTanka = CDec(strRowData(11))
        If IsNumeric(strRowData(12)) Then ZGaka = CDec(strRowData(12))
        
        
        If strRowData(0) = "23" Then intjyutyu = 11 'jyutyu

        Dim int帳合 As Integer
        Dim int仕入先 As Integer

        ' Unlike the master path, fields 9 and 10 are converted without a blank check, so both
        ' must hold numbers.
        int帳合 = CInt(strRowData(10))
        int仕入先 = CInt(strRowData(9))
        

        If int仕入先 <> int帳合 Then
            If int帳合 <> 0 Then  '仲卸しのみデータの処理
                gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
                gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
                gobjSIIRE.mudtSIIRE(0).mintCD = int帳合
                blnRet = gobjSIIRE.fnc仕入先_get()
                If blnRet = False Then
                    If gblnErrOK = True Then
                        err = -14
                    Else
                        Return -4
                    End If
                End If
            End If
        End If

        ' No gint帳合先Type replacement happens here; the 帳合 code stays as given in field 10.
        gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
        gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
        gobjSIIRE.mudtSIIRE(0).mintCD = int仕入先
        blnRet = gobjSIIRE.fnc仕入先_get()
        If blnRet = False Then
            If gblnErrOK = True Then
                err = -12
            Else
                Return -2
            End If
        Else
            intTAXCOMP = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP
            intTAXKUBN = gobjSIIRE.mudtSIIRE(0).mintTAXKUBN
        End If

        ' An otherwise empty product record carries only the order line's tax numbers, so the tax
        ' conversions and rates below depend on those two values and the slip date.
        Dim udtSyohn As New clsSYOHN.mclsSYOHN.Data

        udtSyohn.EffectiveTaxNo1 = udtHACY_M.intTAXNO
        udtSyohn.EffectiveTaxNoD = udtHACY_M.intTAXNO_D

        mudtKey.intS_DATE = gintPC処理日
        mudtKey.intTENPO = CInt(strRowData(1))
        mudtKey.intKUBN = intjyutyu
        mudtKey.intSIIRE = int仕入先
        mudtKey.intDDATE = CInt("20" & strRowData(6))
        
        If Len(strRowData(15)) >= 6 Then
            Dim feelingDATA As String = strRowData(15).Substring(0, 6)
            If fncCheck_CInt(feelingDATA) > 0 Then
                mudtKey.intDDATE = CInt("20" & feelingDATA)
            End If
        End If
        
        mudtKey.intDENP = CInt(strRowData(3))
        mudtKey.intCYOUAI = int帳合
        gobjSITZ.mlngTANTO = CLng(strRowData(8))

        udtM.intLine = mlstM.Count + 1
        udtM.intMKUBN = 0
        udtM.intGYO = 0
        udtM.intBGYO = 0
        udtM.lngTANTO = gobjSITZ.mlngTANTO
        udtM.intMAKER = udtHACY_M.intMAKER
        udtM.intBUMON = udtHACY_M.intBUMON
        udtM.lngJAN = udtHACY_M.lngJAN
        udtM.intTOKUBAI = udtHACY_M.intTOKUBAI
        udtM.intHAHOU = udtHACY_M.intHAHOU
        udtM.intITAK = udtHACY_M.intITAK
        ' Prices, tax class and most attributes come from the order line rather than from the
        ' product master.
        udtM.intTAXKUBN = udtHACY_M.intTAXKUBN
        'strRowData(5)で綴まり額=0にしたから
        udtM.decKOSU = CDec(strRowData(5))
        udtM.decDKIN = udtHACY_M.decDKIN
        udtM.decDKINS = udtHACY_M.decDKINS
        udtM.decUKIN = udtHACY_M.decUKIN
        udtM.decUKINS = udtHACY_M.decUKINS

        If udtM.intTAXKUBN = 2 Then
            If 0 < ZTanka Then
                udtM.decDKINS = ZTanka
                udtM.decDKIN = ZTanka
            End If
            If 0 < ZGaka  Then
                udtM.decUKINS = ZGaka
                udtM.decUKIN = ZGaka
            End If
        Else
            ' Here the cost override is taken as tax-included and the excluded value is derived,
            ' the reverse of the master path. The selling override follows the same rule as there,
            ' including the field 14 switch.
            If 0 < ZTanka Then
                udtM.decDKINS = ZTanka
                udtM.decDKIN = fncGet税抜額(udtM.decDKINS, gint端数処理, udtSyohn, TaxNo.D, mudtKey.intDDATE)
            End If
            If 0 < ZGaka  Then
                udtM.decUKINS = ZGaka
                udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSyohn, TaxNo.No1, mudtKey.intDDATE)
                If Trim(strRowData(14)) = "0" Then
                    udtM.decUKIN = ZGaka
                    udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSyohn, TaxNo.No1, mudtKey.intDDATE)
                End If
            End If
        End If

        udtM.decDKEI = fncRound(udtM.decDKIN * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decDKEIS = fncRound(udtM.decDKINS * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decUKEI = fncRound(udtM.decUKIN * udtM.decKOSU, 0, gintRound仕入_売価)
        udtM.decUKEIS = fncRound(udtM.decUKINS * udtM.decKOSU, 0, gintRound仕入_売価)
        udtM.intZKOSIN = 0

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
        If intErrField = 0 And err = 0 Then
            udtM.intERR = 0
        Else
            udtM.intERR = 99999999
        End If
        ' These fields tie the receipt to the order key and order line. intHSIKosu is the quantity
        ' converted to an integer by CInt.
        udtM.intHSDate = objHACYU.mudtKey.intS_DATE
        udtM.intHTenpo = objHACYU.mudtKey.intTENPO
        udtM.intHSiire = objHACYU.mudtKey.intSIIRE
        udtM.intHDenp = objHACYU.mudtKey.intDENP
        udtM.intHGyo = udtHACY_M.intGYO
        udtM.intHSIDate = mudtKey.intS_DATE
        udtM.intHSIKosu = CInt(udtM.decKOSU)
        udtM.intHSIDenp = mudtKey.intDENP
        udtM.strHINBAN = "" & udtHACY_M.strHINBAN
        udtM.intCOLONO = udtHACY_M.intCOLONO
        udtM.intSIZENO = udtHACY_M.intSIZENO
        udtM.intKISETU = udtHACY_M.intKISETU

        udtM.decKKEIN = udtM.decDKEIN
        udtM.decPKEIN = 0
        udtM.decKKEI = udtM.decDKEI
        udtM.decKKEIS = udtM.decDKEIS

        ' The order line counts as fully received when the ordered quantity is at most this
        ' receipt plus the earlier received decSIKOSU. For example, 10 ordered, 6 received and 4
        ' now gives 10 <= 10, so the end date becomes this slip's processing date; 3 now gives 0.
        If udtHACY_M.decKOSU <= (udtM.intHSIKosu + CInt(udtHACY_M.decSIKOSU)) Then
            udtM.intHSIENDDate = udtM.intHSIDate
        Else
            udtM.intHSIENDDate = 0
        End If
        udtM.intNDATE1 = udtHACY_M.intNDATE1
        udtM.intKIKAKCD1 = udtHACY_M.intKIKAKCD1
        udtM.intKIKAKCD2 = udtHACY_M.intKIKAKCD2
        udtM.intKIKAKCD3 = udtHACY_M.intKIKAKCD3
        udtM.intKIKAKCD4 = udtHACY_M.intKIKAKCD4
        udtM.intKIKAKCD5 = udtHACY_M.intKIKAKCD5
        udtM.intKIKAKCD6 = udtHACY_M.intKIKAKCD6
        udtM.intHINKUBN1 = udtHACY_M.intHINKUBN1
        udtM.intHINKUBN2 = udtHACY_M.intHINKUBN2
        udtM.intGENKA = udtHACY_M.intGENKA
        udtM.intPRES = udtHACY_M.intPRES
        udtM.intMGyo = udtHACY_M.intMGYO

        If gblnColorNameType = True Then
            udtM.strCOLONAME = "" & udtHACY_M.strCOLONAME
        Else
            strNM = fncGetNM_MyTable(gdtbCOLOR, udtM.intCOLONO)
            udtM.strCOLONAME = fncTrimByteSize(strNM, intHABA)
        End If
        If gblnSizeNameType = True Then
            udtM.strSIZENAME = "" & udtHACY_M.strSIZENAME
        Else
            strNM = fncGetNM_MyTable(gdtbSIZE, udtM.intSIZENO)
            udtM.strSIZENAME = fncTrimByteSize(strNM, intHABA)
        End If
        udtM.strHINKUBNNM = ""
        udtM.strKISETUNM = fncGetNM_MyTable(gdtb季節, udtM.intKISETU)
        udtM.strBUMONNM = ""
        udtM.decTAGKOSU = 0
        udtM.intTAG_Flag = 0
        udtM.intHINBAN_Flag = 0
        ' gobjHinban is loaded before the test, which reads its 品番. Not binds looser than =, so
        ' this is the same maker and 品番 condition as in the master path.
        gobjHinban.mintKAISYA = gintNowKaisya
        gobjHinban.mintMAKER = udtM.intMAKER
        gobjHinban.mstrHINBAN = "" & udtM.strHINBAN
        If Not udtM.intMAKER = 0 And Not Trim(gobjHinban.mstrHINBAN) = "" Then
            If gobjHinban.Fnc品番_Check = True Then
                udtM.strNAME = "" & gobjHinban.mstrHINBAN_NM
                If fncCheckSameHINBAN(udtM.strHINBAN) = False Then
                    udtM.intHINBAN_Flag = 1
                End If
            Else
                If fncCheckSameHINBAN(udtM.strHINBAN) = False Then
                    udtM.intHINBAN_Flag = 2
                End If
            End If
        End If

        ' The JAN is checked against the product master for the slip's store. A missing JAN sets
        ' intJAN_Flag 2. A line with 品番 flag 2 takes the product name instead.
        gobjSYOHN.mintKaisya = gintNowKaisya
        gobjSYOHN.mintTenpo = CInt(mudtKey.intTENPO)
        gobjSYOHN.mlngCd = udtM.lngJAN
        If gobjSYOHN.fncSyohn_Check = True Then
            If udtM.intHINBAN_Flag = 2 Then
                udtM.strNAME = "" & gobjSYOHN.mstrSyohn_Name
            End If
        Else
            udtM.intJAN_Flag = 2
        End If


        
        udtM.intSIRTAX = udtM.intTAXKUBN
        udtM.intLABELNO = 0
        udtM.intNDATE = udtHACY_M.intNDATE
        udtM.lngJan_Old = 0
        udtM.decZKOSU_Old = 0
        udtM.decZDKEI_Old = 0
        udtM.decZUKEI_Old = 0
        udtM.intTAXNO = udtSyohn.EffectiveTaxNo1
        udtM.decTAXRATE = GetTaxRate(TaxNo.No1, udtSyohn, mudtKey.intDDATE)
        udtM.intTAXNO_D = udtSyohn.EffectiveTaxNoD
        udtM.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSyohn, mudtKey.intDDATE)

        ' intCHK never changes in this method, so a non-zero line is always stored and its record
        ' number always kept.
        If 0 <= intCHK Or gblnErrOK = True Then
            If udtM.decKOSU <> 0 Then
                mlstM.Add(udtM)
            End If
            mlstRecNum.Add(glngNowRecNum)
        End If

        ' The order line's own tax class, not a master value, chooses the totals bucket.
        If udtM.intERR = 0 And udtM.decKOSU <> 0 Then
            subAdd仕入合計Mate2(udtM, udtHACY_M.intTAXKUBN, intTAXCOMP, intTAXKUBN)
        End If

        Return err

    End Function

    '================================================================================
    '   機能：バラ読込み処理
    ' 引数１：INTEGER
    ' 引数２：string
    ' 戻り値：INTEGER
    '================================================================================
    Private Function fncAdd仕入バラ2(ByVal udtM As clsSITZ.ClsSITZ.Data_M, ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data) As Integer
        ' Expands a set product into component lines in mlstBara. Returns the component count, the
        ' non-positive result of fncGetAll, or -1 when a component is missing from the product
        ' master. Components added before a missing one remain in mlstBara.
        Dim blnSyohn As Boolean = False '商品マスターレコード有り
        Dim blnRet As Boolean
        Dim intUnLock As Integer = 0
        Dim intRecordCnt As Integer
        Dim i As Integer = 0
        Dim strMessage As String
        Dim udtMB As New clsSITZ.ClsSITZ.Data_M
        Dim strNM As String = ""
        Dim intHABA As Integer = 10

        With gobjSETMF
            .mintKaisya = udtSYOHN.mintKAISYA
            .mintTenpo = udtSYOHN.mintTENPO
            .mlngCd = udtSYOHN.mlngCD
            ' With gintSyohnTenpoLock 1, the set definition is read for store 0 instead of the
            ' product's store.
            If gintSyohnTenpoLock = 1 Then
                .mintTenpo = 0
            End If
        End With

        ' fncGetAll fills gobjSETMF.mudtSETMF and returns a count. A count of 0 or below is
        ' returned unchanged; the caller treats 0 as no expansion and a negative value as failure.
        intRecordCnt = gobjSETMF.fncGetAll
        If intRecordCnt <= 0 Then
            Return intRecordCnt
        End If
        For i = 1 To intRecordCnt
            gobjSYOHN.sub商品_Clear_All()
            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintNowKaisya
                .mintTENPO = udtSYOHN.mintTENPO
                .mlngCD = gobjSETMF.mudtSETMF(i).mlngJAN
            End With
            blnRet = gobjSYOHN.fnc商品_get()
            ' A component missing from the product master stops the loop with -1.
            If blnRet = True Or blnSyohn = True Then
                ' intLine copies the parent's line number, which ties each component to its detail
                ' line; intBGYO keeps the entry's own row number.
                udtMB.intLine = udtM.intLine
                udtMB.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
                udtMB.intBGYO = gobjSETMF.mudtSETMF(i).mintGYO
                udtMB.lngTANTO = udtM.lngTANTO
                udtMB.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
                udtMB.intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON
                udtMB.lngJAN = gobjSETMF.mudtSETMF(i).mlngJAN
                udtMB.intTOKUBAI = 0
                udtMB.intHAHOU = udtM.intHAHOU
                udtMB.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
                udtMB.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
                ' Component quantity is the per-set quantity times the parent quantity; 2 per set
                ' on a line of 3 sets gives 6.
                udtMB.decKOSU = gobjSETMF.mudtSETMF(i).mdecKOSU * udtM.decKOSU

                ' Unit prices come from the set definition, not from the component's product
                ' record.
                udtMB.decDKIN = gobjSETMF.mudtSETMF(i).mdecDKIN
                udtMB.decDKINS = gobjSETMF.mudtSETMF(i).mdecDKINS
                udtMB.decUKIN = gobjSETMF.mudtSETMF(i).mdecUKIN
                udtMB.decUKINS = gobjSETMF.mudtSETMF(i).mdecUKINS


                udtMB.decDKEI = fncRound(udtMB.decDKIN * udtMB.decKOSU, 0, gintRound仕入_原価)
                udtMB.decDKEIS = fncRound(udtMB.decDKINS * udtMB.decKOSU, 0, gintRound仕入_原価)
                udtMB.decUKEI = fncRound(udtMB.decUKIN * udtMB.decKOSU, 0, gintRound仕入_売価)
                udtMB.decUKEIS = fncRound(udtMB.decUKINS * udtMB.decKOSU, 0, gintRound仕入_売価)

                udtMB.intZKOSIN = 0
                ' The N fields follow the parent's tax class as adjusted by the caller, not the
                ' component's own class.
                If udtSYOHN.mintSIRTAX = 1 Then
                    udtMB.decDKINN = udtMB.decDKINS
                    udtMB.decUKINN = udtMB.decUKINS
                    udtMB.decDKEIN = udtMB.decDKEIS
                    udtMB.decUKEIN = udtMB.decUKEIS
                Else
                    udtMB.decDKINN = udtMB.decDKIN
                    udtMB.decUKINN = udtMB.decUKIN
                    udtMB.decDKEIN = udtMB.decDKEI
                    udtMB.decUKEIN = udtMB.decUKEI
                End If

                udtMB.intchkDelete = 0


                ' Component class 9 is resolved through its department; if that lookup fails, the
                ' class stays 9.
                If udtMB.intTAXKUBN = 9 Then
                    gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
                    gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                    gobjBumon.mudtBUMON(0).mintCD = udtMB.intBUMON
                    blnRet = gobjBumon.fnc部門_get()
                    If blnRet = True Then
                        udtMB.intTAXKUBN = gobjBumon.mudtBUMON(0).mintSIRTAX
                    End If
                End If

                udtMB.strHINBAN = "" & gobjSYOHN.mudtSYOHN(0).mstrHINBAN
                udtMB.intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO
                udtMB.intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO

                udtMB.intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU
                udtMB.decKKEIN = udtMB.decDKEIN
                udtMB.decPKEIN = 0
                udtMB.decKKEI = udtMB.decDKEI
                udtMB.decKKEIS = udtMB.decDKEIS

                udtMB.intNDATE1 = 0

                udtMB.intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1
                udtMB.intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2
                udtMB.intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3
                udtMB.intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4
                udtMB.intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5
                udtMB.intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6
                udtMB.intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1
                udtMB.intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2
                udtMB.intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA
                udtMB.intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES
                udtMB.intMGyo = 0


                If gblnColorNameType = True Then
                    udtMB.strCOLONAME = "" & gobjSYOHN.mudtSYOHN(0).mstrCOLOR
                Else
                    strNM = fncGetNM_MyTable(gdtbCOLOR, udtMB.intCOLONO)
                    udtMB.strCOLONAME = fncTrimByteSize(strNM, intHABA)
                End If
                If gblnSizeNameType = True Then
                    udtMB.strSIZENAME = "" & gobjSYOHN.mudtSYOHN(0).mstrSSIZE
                Else
                    strNM = fncGetNM_MyTable(gdtbSIZE, udtMB.intSIZENO)
                    udtMB.strSIZENAME = fncTrimByteSize(strNM, intHABA)
                End If
                udtMB.strHINKUBNNM = ""
                udtMB.strKISETUNM = fncGetNM_MyTable(gdtb季節, udtMB.intKISETU)
                udtMB.strBUMONNM = ""
                udtMB.decTAGKOSU = 0
                udtMB.intTAG_Flag = 0
                udtMB.intHINBAN_Flag = 0
                udtMB.strNAME = ""
                ' The name is taken from the 品番 lookup when found; no 品番 flag is set for
                ' components and the JAN flag stays 0.
                If udtMB.intMAKER <> 0 And Trim(udtMB.strHINBAN) <> "" Then
                    gobjHinban.mintKAISYA = gintNowKaisya
                    gobjHinban.mintMAKER = udtMB.intMAKER
                    gobjHinban.mstrHINBAN = "" & udtMB.strHINBAN
                    If gobjHinban.Fnc品番_Check = True Then
                        udtMB.strNAME = "" & gobjHinban.mstrHINBAN_NM
                    End If
                End If
                udtMB.intJAN_Flag = 0
                udtMB.intSIRTAX = udtMB.intTAXKUBN
                udtMB.intLABELNO = 0
                udtMB.intNDATE = 0
                udtMB.lngJan_Old = 0
                udtMB.decZKOSU_Old = 0
                udtMB.decZDKEI_Old = 0
                udtMB.decZUKEI_Old = 0

                udtMB.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                ' Rates use mudtKey.intDDATE, which the caller has already set from the row.
                udtMB.decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)
                udtMB.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                udtMB.decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)

                mlstBara.Add(udtMB)

            Else
                intRecordCnt = -1
                Exit For
            End If
        Next i

        Return intRecordCnt

    End Function

    '================================================================================
    '   機能：伝票Insert処理
    ' 戻り値：BOOLEAN
    '================================================================================
    Public Function fnc仕入Mate2_1伝票_Insert() As Boolean
        ' Writes the collected slip through gobjSITZ and then clears the module lists, whether or
        ' not the write succeeded.
        Dim bln As Boolean = False
        Dim i As Integer
        ' ReDim to the list count makes each array one longer than its list. Copying at index 1
        ' leaves slot 0 unused, so each Max equals its count; for example, 3 lines give length 4
        ' and max 3.
        ReDim gobjSITZ.mudtM(mlstM.Count)
        ReDim gobjSITZ.mudtMB(mlstBara.Count)

        mlstM.CopyTo(gobjSITZ.mudtM, 1)
        mlstBara.CopyTo(gobjSITZ.mudtMB, 1)
        gobjSITZ.mudtKey = mudtKey
        With gobjSITZ
            .mintKaisya = gintNowKaisya
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjSITZ.mudtM.Length - 1
            .mintMB_udt_Max = gobjSITZ.mudtMB.Length - 1
        End With
        ' Makes up to three attempts, with a five-second pause after each of the first two
        ' failures. After Exit For, i holds the number of attempts made, which is logged.
        For i = 1 To 3
            bln = gobjSITZ.FncSITZ_Insert_Syori()
            If bln = True Or i = 3 Then
                Exit For
            Else
                System.Threading.Thread.Sleep(5000)
            End If
        Next


        If bln = True Then

            ' Only on success are the source records flagged through their saved record numbers.
            fncReWriteFlg_C(mlstRecNum)

        Else
            ' On failure the detail line count is added to the failure counter; component lines
            ' are not counted.
            gint書込失敗件数 += gobjSITZ.mintM_udt_Max
        End If
        Write_Log("仕入Mate2Insert", "仕入Mate2Insert Ret=" & bln.ToString & "  リトライ回数=" & i.ToString & "  明細件数=" & gobjSITZ.mintM_udt_Max.ToString & "  バラ件数=" & gobjSITZ.mintMB_udt_Max.ToString)
        ' Clearing runs on both outcomes, so a failed slip cannot be written again from these
        ' lists.
        subClearT()
        subClear仕入Mate2()
        Return (bln)
    End Function

    '================================================================================
    '   機能：合計更新処理
    ' 引数１：クラス
    ' 戻り値：INTEGER
    '================================================================================
    Private Sub subAdd仕入合計Mate2(ByVal udtM As clsSITZ.ClsSITZ.Data_M, ByVal intSIRTAX As Integer, ByVal intTAXCOMP As Integer, ByVal intTAXKUBN As Integer)
        ' Adds one detail line to the running totals in gobjSITZ.mudtT. Tax is recomputed from the
        ' running sums on every call, so the header values are complete after the last line.
        Dim decNo1TotalGaku As Decimal
        decNo1TotalGaku = 0

        With gobjSITZ

            .mudtT.lngTANTO = udtM.lngTANTO

            .mudtT.decTKOSU = .mudtT.decTKOSU + udtM.decKOSU          '総個数
            .mudtT.decTDKEI = .mudtT.decTDKEI + udtM.decDKEI          '原価金額
            .mudtT.decTDKEIS = .mudtT.decTDKEIS + udtM.decDKEIS          '原価金額
            .mudtT.decTDKEIN = .mudtT.decTDKEIN + udtM.decDKEIN          '原価金額
            .mudtT.decTUKEI = .mudtT.decTUKEI + udtM.decUKEI           '売価金額
            .mudtT.decTUKEIS = .mudtT.decTUKEIS + udtM.decUKEIS           '売価金額
            .mudtT.decTUKEIN = .mudtT.decTUKEIN + udtM.decUKEIN           '売価金額

            ' Only classes 0, 1 and 2 add to a tax bucket, and class 0 also feeds the per-rate
            ' sums. Any other class reaches only the overall totals.
            Select Case intSIRTAX
                Case 0
                    .mudtT.decSZEI_TAISYO_D = .mudtT.decSZEI_TAISYO_D + udtM.decDKEI   '税込原価額
                    .mudtT.decSZEI_TAISYO_U = .mudtT.decSZEI_TAISYO_U + udtM.decUKEI   '税込売価額
                    SetPriceAtTaxRate(udtM, mudtRatePrice)
                Case 1
                    .mudtT.decUZEI_TAISYO_D = .mudtT.decUZEI_TAISYO_D + udtM.decDKEI   '内税原価額
                    .mudtT.decUZEI_TAISYO_U = .mudtT.decUZEI_TAISYO_U + udtM.decUKEI   '内税売価額
                Case 2
                    .mudtT.decHZEI_TAISYO_D = .mudtT.decHZEI_TAISYO_D + udtM.decDKEI   '非課税原価額
                    .mudtT.decHZEI_TAISYO_U = .mudtT.decHZEI_TAISYO_U + udtM.decUKEI   '非課税売価額
            End Select

            ' The per-rate sums are combined using the supplier's mintTAXCOMP. With supplier
            ' mintTAXKUBN 1, the tax is that total minus the class 0 cost base; for example, 1100
            ' minus 1000 gives 100. Otherwise the tax is 0.
            decNo1TotalGaku = Get合計税込額(mudtRatePrice, intTAXCOMP)

            .mudtT.decNEBIKI = 0
            .mudtT.decSORYO = 0
            If intTAXKUBN = 1 Then
                .mudtT.decTAXKIN = decNo1TotalGaku - .mudtT.decSZEI_TAISYO_D
            Else
                .mudtT.decTAXKIN = 0
            End If
            .mudtT.intITAK = udtM.intITAK

            .mudtT.decSKEI = 0
            .mudtT.lngTEGATA = 0
            .mudtT.intTEDATE = 0
            .mudtT.decTESURYO = 0
            .mudtT.lngZAN = 0
            .mudtT.strMEMO = ""

            ' The K totals mirror the cost totals, and the K tax base and tax copy the class 0
            ' cost base and the computed tax.
            .mudtT.decTKKEI = .mudtT.decTDKEI
            .mudtT.decTKKEIS = .mudtT.decTDKEIS
            .mudtT.decTKKEIN = .mudtT.decTDKEIN
            .mudtT.decSZEI_TAISYO_K = .mudtT.decSZEI_TAISYO_D
            .mudtT.decTPKEIN = 0
            .mudtT.decTAXKKIN = .mudtT.decTAXKIN
        End With
    End Sub
    ''' <summary>
    ''' Returns True when any line already in mlstM has exactly this 品番. Callers test before adding
    ''' the current line, so only the first line with a 品番 gets a flag.
    ''' </summary>
    Private Function fncCheckSameHINBAN(ByVal strHINBAN As String) As Boolean

        Dim i As Integer

        For i = 0 To mlstM.Count - 1
            If strHINBAN = mlstM(i).strHINBAN Then
                fncCheckSameHINBAN = True
                Exit Function
            End If
        Next
        fncCheckSameHINBAN = False
    End Function
    ''' <summary>
    ''' Empties the lists and the five per-rate slots for the next slip. mudtKey is not cleared
    ''' here; the next added row refills it.
    ''' </summary>
    Public Sub subClear仕入Mate2()
        If mlstM IsNot Nothing Then mlstM.Clear()
        If mlstBara IsNot Nothing Then mlstBara.Clear()
        
        If mlstRecNum IsNot Nothing Then mlstRecNum.Clear()
        For x As Integer = 0 To mudtRatePrice.Length - 1
            mudtRatePrice(x).decTaxRate = 0
            mudtRatePrice(x).decPrice = 0
        Next
    End Sub
End Module
