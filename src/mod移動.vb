' Collects stock-transfer detail rows from incoming records and writes them as one slip. Each call
' to fncAdd移動明細 builds the slip key in mudtKey from the row, overwriting the previous call's key.
' It then builds one detail record from row columns and product master data. For set items,
' fncAdd移動バラ expands the components into mlstBara. fnc移動_1伝票_Insert copies the lists into
' gobjIDOTZ, tries the insert up to three times, marks the source records as written on success,
' and then clears every list, so callers add all rows of one slip and then insert before starting
' the next slip.
Option Explicit On

Imports MyLib
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.Strings

Module mod移動
	''' <summary>
	''' Rebuilt on every add. The insert sends whatever the last row left here, including an intATEN
	''' that may have been replaced with 900.
	''' </summary>
	Private mudtKey As clsIDOT.ClsIDOT.Data_Key
	''' <summary>
	''' Detail rows in add order. A row's intLine is this list's count plus one, so rows with zero
	''' quantity, which are never added, take no line number.
	''' </summary>
	Private mlstM As New List(Of clsIDOT.ClsIDOT.Data_M) ' 移動データ
	''' <summary>
	''' Component rows of expanded set items. Each keeps its parent's intLine and intGYO.
	''' </summary>
	Private mlstBara As New List(Of clsIDOT.ClsIDOT.Data_M) ' 移動データ
	''' <summary>
	''' Passed to fncReWriteFlg_C after a successful insert. Zero-quantity rows still add their
	''' record number here although they are not stored in mlstM.
	''' </summary>
	Private mlstRecNum As New List(Of Long) '追加したレコード番号
	''' <summary>
	''' 移動明細を追加する
	''' </summary>
	''' <param name="strRowData"></param>
	''' <param name="udtSYOHN"></param>
	''' <param name="int行番号"></param>
	''' <param name="intErrField"></param>
	Public Function fncAdd移動明細(ByVal strRowData() As String, ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data, _
								ByVal int行番号 As Integer, ByVal intErrField As Integer) As Integer
		' Result is 0 for a plain row, or fncAdd移動バラ's value for a set item: the component count,
		' 0 when there are none, or -1 when a component is missing from the product master.
		Dim int結果 As Integer
		Dim strITEM As String = fncMake1Line(strRowData)
		Dim udtM As New clsIDOT.ClsIDOT.Data_M

		int結果 = 0
		Dim intFRKUBN As Integer = 0
		Dim int種別コード As Integer = 1

		Dim int調整数 As Integer = 0
		Dim int日付ゼロフラグ As Integer = 0
		Dim int場所コード As Integer = 0
		Dim int移動店コード As Integer = 0
		Dim int区分 As Integer = 0
		Dim int行エラー As Integer = 0
		Dim dec行転送単価 As Decimal = 0
		Dim dec行転送金額 As Decimal = 0

		' Columns 11 and 12 optionally override unit cost and unit price. A non-numeric value
		' leaves zero, which means no override.
		If IsNumeric(strRowData(11)) = True Then
			dec行転送単価 = CDec(strRowData(11))
		End If
		If IsNumeric(strRowData(12)) = True Then
			dec行転送金額 = CDec(strRowData(12))
		End If

		' Column 3 packs two four-digit codes. For example, "00120034" gives transfer store 12 and
		' place 34. A value shorter than eight characters makes Substring throw.
		int移動店コード = CInt(strRowData(3).Substring(0, 4))
		int場所コード = CInt(strRowData(3).Substring(4, 4))
		If strRowData(0) = "40" Then
			int区分 = 1
		Else
			int区分 = 1
		End If

		'キー情報の作成
		With mudtKey
			.intKAISYA = gintNowKaisya
			.intS_DATE = gintPC処理日      '発注コードをKEY情報から消した2005/05/26
			.intTENPO = int移動店コード
			.intATEN = int場所コード
			.intKUBN = int区分
			' "20" is prepended as text before conversion, so a six-digit value becomes an
			' eight-digit integer.
			.intDDATE = CInt("20" & strRowData(6))
			.intDENP = 0
			' These two values go straight onto the shared gobjIDOTZ rather than into the key, so
			' the last row of the slip decides them.
			gobjIDOTZ.mlngTANTO = CLng(strRowData(8))
			gobjIDOTZ.mintTNMTNO = CInt(strRowData(2))
		End With

		' Line numbers start at 1 and follow rows actually kept in mlstM.
		udtM.intLine = mlstM.Count() + 1
		udtM.intMKUBN = udtSYOHN.mintSETKUB
		udtM.intGYO = int行番号
		udtM.intBGYO = 0
		udtM.lngTANTO = CLng(strRowData(8))
		udtM.intSIIRE = udtSYOHN.mintSIIRE
		udtM.intMAKER = udtSYOHN.mintMAKER
		udtM.intBUMON = udtSYOHN.mintBUMON
		udtM.intABUMON = udtSYOHN.mintBUMON
		udtM.lngJAN = udtSYOHN.mlngCD
		udtM.intITAK = udtSYOHN.mintITAK
		udtM.intTAXKUBN = udtSYOHN.mintSIRTAX
		udtM.decKOSU = CDec(strRowData(5))
		udtM.decDKIN = udtSYOHN.mdecDKIN
		udtM.decDKINS = udtSYOHN.mdecDKINS
		udtM.decUKIN = udtSYOHN.mdecUKIN
		udtM.decUKINS = udtSYOHN.mdecUKINS

		'原価が転送されてきた場合(個々のため移動明細のみ)
		If 0 < dec行転送単価 Then
			If (udtM.intTAXKUBN = 2) Then   ' 外税商品の場合
				udtM.decDKIN = dec行転送単価
				udtM.decDKINS = dec行転送単価
			Else
				udtM.decDKIN = dec行転送単価
				udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, gintPC処理日)
			End If

		End If
		'売価が転送されてきた場合(個々のため移動明細のみ)
		If 0 < dec行転送金額 Then
			If (udtM.intTAXKUBN = 2) Then   ' 外税商品の場合
				udtM.decUKIN = dec行転送金額
				udtM.decUKINS = dec行転送金額
			Else
				udtM.decUKINS = dec行転送金額
				udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, gintPC処理日)

				If Trim(strRowData(14)) = "0" Then
					udtM.decUKIN = dec行転送金額
					udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, gintPC処理日)
				End If

			End If
		End If

		'端数処理は、ここをとおる
		udtM.decDKEI = fncRound(udtM.decDKIN * udtM.decKOSU, 0, gintRound移動_原価)
		udtM.decDKEIS = fncRound(udtM.decDKINS * udtM.decKOSU, 0, gintRound移動_原価)
		udtM.decUKEI = fncRound(udtM.decUKIN * udtM.decKOSU, 0, gintRound移動_売価)
		udtM.decUKEIS = fncRound(udtM.decUKINS * udtM.decKOSU, 0, gintRound移動_売価)
		udtM.intFRKUBN = intFRKUBN
		udtM.intSKUBN = int種別コード
		udtM.strMEMO = ""
		udtM.intZKOSIN = int調整数
		udtM.intNDATE = int日付ゼロフラグ

		udtM.strHINBAN = udtSYOHN.mstrHINBAN
		udtM.intCOLONO = udtSYOHN.mintCOLONO
		udtM.intSIZENO = udtSYOHN.mintSIZENO
		udtM.intKISETU = udtSYOHN.mintKISETU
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
		udtM.decTEIKA = udtSYOHN.mdecTEIKA

		'原価が転送されてきた場合(個々のため移動明細のみ)
		If 0 < fncCheck_CLng(strRowData(16)) Then
			udtM.intGENKA = udtM.decDKIN
			If gint定価Tax = 0 Then
				udtM.decTEIKA = udtM.decUKINS
			Else
				udtM.decTEIKA = udtM.decUKIN
			End If
		End If

		udtM.strNAME = udtSYOHN.mstrNM
		' Names come either from the product master text or from the code tables. Table names are
		' cut to 10 bytes.
		If gblnColorNameType = True Then
			udtM.strCOLONAME = udtSYOHN.mstrCOLOR
		Else
			udtM.strCOLONAME = fncGetNM_MyTable(gdtbCOLOR, udtSYOHN.mintCOLONO)
			udtM.strCOLONAME = fncTrimByteSize(udtM.strCOLONAME, 10)
		End If
		If gblnSizeNameType = True Then
			udtM.strSIZENAME = udtSYOHN.mstrSSIZE
		Else
			udtM.strSIZENAME = fncGetNM_MyTable(gdtbSIZE, udtSYOHN.mintSIZENO)
			udtM.strSIZENAME = fncTrimByteSize(udtM.strSIZENAME, 10)
		End If
		udtM.intSIRTAX = udtSYOHN.mintSIRTAX
		gobjBumon.mintKaisya = gintNowKaisya
		gobjBumon.mintCd = udtSYOHN.mintBUMON
		' Department and maker name lookups fall back to a single space when the code is not
		' found.
		If gobjBumon.fncBumon_Check() = True Then
			udtM.strBUMONNM = gobjBumon.mstrBumon_Name
		Else
			udtM.strBUMONNM = " "
		End If
		udtM.strKISETUNM = fncGetNM_MyTable(gdtb季節, udtM.intKISETU)
		gobjMaker.mintKaisya = gintNowKaisya
		gobjMaker.mintCd = udtSYOHN.mintMAKER
		If gobjMaker.fncMaker_Check() = True Then
			udtM.strHINKUBNNM = gobjMaker.mstrMaker_Name
		Else
			udtM.strHINKUBNNM = " "
		End If

		udtM.intHINBAN_N = udtSYOHN.mintHINBAN_N
		udtM.intCOLOR_N = udtSYOHN.mintCOLOR_N
		'20080611 UPDATE START ******************************
		If 0 < gint払い除外店舗 And gint払い除外店舗 <> int場所コード Then
			mudtKey.intATEN = 900
			udtM.intHINBAN_N = int場所コード
		End If
		'20080611 UPDATE END   ******************************************************

		udtM.intJAN_Out_Flag = 0
		'移動元にJANがない場合
		udtM.intJAN_In_Flag = 0
		' Flag 2 is set only when the JAN is unknown at the place store and no earlier row in
		' mlstM has it. Because the search sees only rows already added, only the first of
		' duplicate rows gets the flag.
		If 0 < udtM.lngJAN And intErrField = 0 Then
			gobjSYOHN.mintKaisya = gintNowKaisya
			gobjSYOHN.mintTenpo = int場所コード
			gobjSYOHN.mlngCd = udtM.lngJAN
			If gobjSYOHN.fncSyohn_Check = False Then
				If fncCheckSameJAN(udtM.lngJAN) = False Then
					'移動元にJANがないため、移動先にもなく同一JANの行もない
					udtM.intJAN_In_Flag = 2
				End If
			End If
		End If

		' Any field error gives intERR 99999999. That blocks set expansion below.
		If intErrField = 0 And int行エラー = 0 Then
			udtM.intERR = 0
		Else
			udtM.intERR = 99999999
		End If

		udtM.intTAXNO = udtSYOHN.EffectiveTaxNo1
		udtM.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, gintPC処理日)
		udtM.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
		udtM.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, gintPC処理日)

		'バラの取得&作成
		If udtSYOHN.mintSETKUB = 1 AndAlso udtM.intERR = 0 AndAlso udtM.decKOSU <> 0 Then
			int結果 = fncAdd移動バラ(udtM, udtSYOHN, int場所コード)
			If int結果 = 0 Then
				udtM.intMKUBN = 0
			End If
		End If

		' A failed expansion (-1) drops the row unless gblnErrOK is set. A kept row always records
		' its source record number, even when zero quantity keeps it out of mlstM.
		If 0 <= int結果 Or gblnErrOK Then
			If udtM.decKOSU <> 0 Then
				mlstM.Add(udtM)
			End If
			mlstRecNum.Add(glngNowRecNum)
		End If

		Return int結果

	End Function
	''' <summary>
	''' 移動明細バラを追加する
	''' </summary>
	''' <param name="udtM">移動の親となる明細</param>
	''' <param name="udtSYOHN">商品マスタ情報</param>
	''' <param name="int入庫店">入庫店</param>
	Private Function fncAdd移動バラ(ByVal udtM As clsIDOT.ClsIDOT.Data_M, ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data, ByVal int入庫店 As Integer) As Integer
		Dim udtBara As New clsIDOT.ClsIDOT.Data_M
		Dim int件数 As Integer = 0
		Dim blnRet As Boolean
		Dim int禁止フラグ As Integer
		Dim int重複フラグ As Integer
		Dim blnFirst As Boolean = False

		' The set master is read with the product's company, store and code. The store becomes 0
		' when gintSyohnTenpoLock is 1.
		gobjSETMF.mintKaisya = udtSYOHN.mintKAISYA
		gobjSETMF.mintTenpo = udtSYOHN.mintTENPO
		gobjSETMF.mlngCd = udtSYOHN.mlngCD
		If gintSyohnTenpoLock = 1 Then
			gobjSETMF.mintTenpo = 0
		End If

		' fncGetAll returns the component count and fills gobjSETMF.mudtSETMF at indices 1 to that
		' count.
		int件数 = gobjSETMF.fncGetAll
		Dim s As Integer
		' Zero or negative counts go back to the caller unchanged, and nothing is added.
		If int件数 <= 0 Then
			Return int件数
		End If

		For s = 1 To int件数
			int禁止フラグ = 0
			int重複フラグ = 0

			' The component is looked up at the slip's destination (mudtKey.intATEN). If it is
			' missing or deleted there, and no earlier component has the same JAN, its in-flag
			' becomes 2.
			If udtM.intERR <> 99999999 Then '移動元にJANがあったら
				gobjSYOHN.sub商品_Clear_All()
				gobjSYOHN.mudtSYOHN(0).mintKAISYA = gintNowKaisya
				gobjSYOHN.mudtSYOHN(0).mintTENPO = mudtKey.intATEN
				gobjSYOHN.mudtSYOHN(0).mlngCD = gobjSETMF.mudtSETMF(s).mlngJAN
				If Not (gobjSYOHN.fnc商品_get AndAlso gobjSYOHN.mudtSYOHN(0).mintDELDATE = 0) Then
					' 行ＪＡＮが他の行ＪＡＮと同一だったら
					If fncCheckSameJAN_Bara(gobjSYOHN.mudtSYOHN(0).mlngCD, mlstBara) = False Then
						'移動元にJANがないため、移動先にもなく同一JANの行もない
						int重複フラグ = 2
					End If
				End If

			End If

			' A second lookup at the set product's own store supplies the component's master data.
			' It overwrites the shared gobjSYOHN buffer filled by the check above.
			gobjSYOHN.sub商品_Clear_All()
			gobjSYOHN.mudtSYOHN(0).mintKAISYA = gintNowKaisya
			gobjSYOHN.mudtSYOHN(0).mintTENPO = udtSYOHN.mintTENPO
			gobjSYOHN.mudtSYOHN(0).mlngCD = gobjSETMF.mudtSETMF(s).mlngJAN
			blnRet = gobjSYOHN.fnc商品_get

			' The loop stops with -1 at the first component not found.
			If blnRet = True Or blnFirst = True Then
				udtBara.intLine = udtM.intLine
				udtBara.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
				udtBara.intGYO = udtM.intGYO
				udtBara.intBGYO = gobjSETMF.mudtSETMF(s).mintGYO
				udtBara.lngTANTO = udtM.lngTANTO
				udtBara.intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
				udtBara.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
				udtBara.intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON
				udtBara.intABUMON = udtBara.intBUMON
				udtBara.lngJAN = gobjSETMF.mudtSETMF(s).mlngJAN
				udtBara.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
				udtBara.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
				' Quantity is per-set quantity times parent quantity. For example, 2 per set × 3
				' sets gives 6. Unit prices come from the set master, not the product master.
				udtBara.decKOSU = CDec(gobjSETMF.mudtSETMF(s).mdecKOSU * udtM.decKOSU)
				udtBara.decDKIN = CDec(gobjSETMF.mudtSETMF(s).mdecDKIN)
				udtBara.decDKINS = CDec(gobjSETMF.mudtSETMF(s).mdecDKINS)
				udtBara.decUKIN = CDec(gobjSETMF.mudtSETMF(s).mdecUKIN)
				udtBara.decUKINS = CDec(gobjSETMF.mudtSETMF(s).mdecUKINS)

				udtBara.decDKEI = fncRound(udtBara.decDKIN * udtBara.decKOSU, 0, gintRound移動_原価)
				udtBara.decDKEIS = fncRound(udtBara.decDKINS * udtBara.decKOSU, 0, gintRound移動_原価)
				udtBara.decUKEI = fncRound(udtBara.decUKIN * udtBara.decKOSU, 0, gintRound移動_売価)
				udtBara.decUKEIS = fncRound(udtBara.decUKINS * udtBara.decKOSU, 0, gintRound移動_売価)

				udtBara.intFRKUBN = udtM.intFRKUBN
				udtBara.intSKUBN = udtM.intSKUBN
				udtBara.strMEMO = udtM.strMEMO
				udtBara.intZKOSIN = udtM.intZKOSIN
				udtBara.intNDATE = udtM.intNDATE

				'非課税仕入には"9"が入っている場合
				If udtBara.intTAXKUBN = 9 Then
					'部門マスタより取得する
					ReDim gobjBumon.mudtBUMON(0)
					gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
					gobjBumon.mudtBUMON(0).mintCD = udtBara.intBUMON
					If gobjBumon.fnc部門_get = True Then
						udtBara.intTAXKUBN = gobjBumon.mudtBUMON(0).mintSIRTAX
					End If
				End If

				udtBara.strHINBAN = gobjSYOHN.mudtSYOHN(0).mstrHINBAN
				udtBara.intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO
				udtBara.intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO
				udtBara.intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU
				udtBara.intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1
				udtBara.intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2
				udtBara.intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3
				udtBara.intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4
				udtBara.intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5
				udtBara.intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6
				udtBara.intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1
				udtBara.intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2
				udtBara.intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA
				udtBara.intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES
				udtBara.decTEIKA = gobjSYOHN.mudtSYOHN(0).mdecTEIKA
				udtBara.strNAME = gobjSYOHN.mudtSYOHN(0).mstrNM
				If gblnColorNameType = True Then
					udtBara.strCOLONAME = gobjSYOHN.mudtSYOHN(0).mstrCOLOR
				Else
					udtBara.strCOLONAME = fncGetNM_MyTable(gdtbCOLOR, gobjSYOHN.mudtSYOHN(0).mintCOLONO)
					udtBara.strCOLONAME = fncTrimByteSize(udtBara.strCOLONAME, 10)
				End If
				If gblnSizeNameType = True Then
					udtBara.strSIZENAME = gobjSYOHN.mudtSYOHN(0).mstrSSIZE
				Else
					udtBara.strSIZENAME = fncGetNM_MyTable(gdtbSIZE, gobjSYOHN.mudtSYOHN(0).mintSIZENO)
					udtBara.strSIZENAME = fncTrimByteSize(udtBara.strSIZENAME, 10)
				End If
				udtBara.intSIRTAX = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
				udtBara.intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
				udtBara.intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N
				' Same exclusion-store condition as the parent row, so the component keeps the
				' parent's place code in intHINBAN_N.
				If 0 < gint払い除外店舗 And gint払い除外店舗 <> int入庫店 Then
					udtBara.intHINBAN_N = udtM.intHINBAN_N
				End If
				gobjBumon.mintKaisya = gintNowKaisya
				gobjBumon.mintCd = gobjSYOHN.mudtSYOHN(0).mintBUMON
				If gobjBumon.fncBumon_Check() = True Then
					udtBara.strBUMONNM = gobjBumon.mstrBumon_Name
				Else
					udtBara.strBUMONNM = " "
				End If
				udtBara.strKISETUNM = fncGetNM_MyTable(gdtb季節, udtBara.intKISETU)
				gobjMaker.mintKaisya = gintNowKaisya
				gobjMaker.mintCd = gobjSYOHN.mudtSYOHN(0).mintMAKER

				If gobjMaker.fncMaker_Check() = True Then
					udtBara.strHINKUBNNM = gobjMaker.mstrMaker_Name
				Else
					udtBara.strHINKUBNNM = " "
				End If
				udtBara.intJAN_Out_Flag = int禁止フラグ
				udtBara.intJAN_In_Flag = int重複フラグ

				' 2009/03/25　追加　税率マスタ対応
				' 税率番号を求める
				udtBara.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
				udtBara.decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), gintPC処理日)
				' 税率番号
				udtBara.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
				udtBara.decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), gintPC処理日)

				mlstBara.Add(udtBara)

			Else
				Return -1
			End If
		Next
		' A full expansion returns the component count, which is always positive here.
		Return int件数
	End Function

	''' <summary>
	''' 移動伝票を１レコード書き込み移動と移動バラのコレクションの初期化
	''' </summary>
	''' <returns>成否</returns>
	Public Function fnc移動_1伝票_Insert() As Boolean
		'移動バラのUDTを読込用UDTに移動 2005/08/11
		ReDim gobjIDOTZ.mudtM(mlstM.Count)
		ReDim gobjIDOTZ.mudtMB(mlstBara.Count)
		mlstM.CopyTo(gobjIDOTZ.mudtM, 1)
		mlstBara.CopyTo(gobjIDOTZ.mudtMB, 1)

		gobjIDOTZ.mudtKey = mudtKey

		Dim blnRet As Boolean
		Dim i As Integer

		With gobjIDOTZ
			.mintKaisya = gintNowKaisya
			.mstrPGMID = gstrPGMID
			.mintM_udt_Max = UBound(gobjIDOTZ.mudtM)
			.mintMB_udt_Max = UBound(gobjIDOTZ.mudtMB)
		End With

		' Up to three attempts, 5 seconds apart. Exit For leaves i at the attempt that ended the
		' loop, which the log reports.
		For i = 1 To 3
			blnRet = gobjIDOTZ.FncIdotz_Insert_Syori

			If blnRet = True Or i = 3 Then
				Exit For
			End If

			System.Threading.Thread.Sleep(5000)

		Next

		' On success the source records are marked written. On failure the detail count is added
		' to the failure counter.
		If blnRet = True Then
			'成功したら、書き込み済にする
			fncReWriteFlg_C(mlstRecNum)
		Else
			gint書込失敗件数 += gobjIDOTZ.mintM_udt_Max
		End If

		Write_Log("移動Insert", "移動Insert Ret=" & blnRet.ToString & "  リトライ回数=" & i.ToString & "  明細件数=" & gobjIDOTZ.mintM_udt_Max.ToString & "  バラ件数=" & gobjIDOTZ.mintMB_udt_Max.ToString)

		' The lists are cleared whatever the outcome, so a failed slip's rows are not carried into
		' the next slip.
		subClear移動()

		Return blnRet

	End Function
	''' <summary>
	''' 移動転送時に実行コードに同じJANがあるか
	''' </summary>
	''' <param name="lngJAN">検索するJAN</param>
	''' <returns>同じJANがあるか</returns>
	Private Function fncCheckSameJAN(ByVal lngJAN As Long) As Boolean
		' Linear search over rows already stored. The row being built is not in the list yet, so
		' it never matches itself.
		Dim i As Integer
		For i = 0 To mlstM.Count() - 1

			If lngJAN = mlstM.Item(i).lngJAN Then
				Return True
			End If
		Next

		Return False

	End Function
	''' <summary>
	''' 移動バラに移動転送時に実行コードに同じJANがあるか
	''' </summary>
	''' <param name="lngJAN">検索するJAN</param>
	''' <returns>同じJANがあるか</returns>
	Private Function fncCheckSameJAN_Bara(ByVal lngJAN As Long, ByVal lstBara As List(Of clsIDOT.ClsIDOT.Data_M)) As Boolean
		Dim j As clsIDOT.ClsIDOT.Data_M

		' Same search over the given component list. Components added earlier in the current
		' expansion are already in the list.
		For Each j In lstBara
			If lngJAN = j.lngJAN Then
				Return True
			End If
		Next

		Return False

	End Function
	''' <summary>
	''' 移動共通リストのクリア
	''' </summary>
	Public Sub subClear移動()

		' mudtKey is not reset here because the next add rebuilds it.
		If Not mlstM Is Nothing Then
			mlstM.Clear()
		End If
		If Not mlstBara Is Nothing Then
			mlstBara.Clear()
		End If
		If Not mlstRecNum Is Nothing Then
			mlstRecNum.Clear()
		End If

	End Sub

End Module
