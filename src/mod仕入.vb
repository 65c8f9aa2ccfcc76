' Builds one purchase slip from imported handy-terminal rows, then writes it through gobjSITZ.
' Callers pass each row to fncAdd仕入明細, which looks up the supplier, chain account and department
' through the shared global objects. It then maps the row into the slip key, a detail line,
' set-component lines and running totals. fnc仕入_1伝票_Insert copies the gathered lists into
' gobjSITZ, inserts them with retries, flags the source records on success and resets all module
' state. Because the key, lists, totals and rate buckets are module-level, rows for one slip must
' be added in sequence before a single insert call.
Option Strict On
Option Explicit On

Imports System.Threading
Imports FrmHandyGARTERA.modFrmHandy

Module mod仕入

    ''' <summary>
    ''' Slip key rewritten by every added row, so the insert uses the key from the last row added.
    ''' </summary>
    Private mudtKey As clsSITZ.ClsSITZ.Data_Key

    '明細Dataセット用
    Private mlstM As New List(Of clsSITZ.ClsSITZ.Data_M)
    ''' <summary>
    ''' Component lines of set products. fncAdd仕入バラ fills it, and on insert it is copied into
    ''' gobjSITZ.mudtMB from index 1.
    ''' </summary>
    Private mlstBara As New List(Of clsSITZ.ClsSITZ.Data_M)

    '合計Dataセット用
    Private mlstT As New List(Of clsSITZ.ClsSITZ.Data_T)

    '更新用レコード番号
    Private mlstRecNum As New List(Of Long)

    ''' <summary>
    ''' Five per-tax-rate buckets, indexes 0 to 4. Each taxable line goes through SetPriceAtTaxRate,
    ''' Get合計税込額 reads them, and subClear仕入 zeroes them.
    ''' </summary>
    Private mudtRatePrice(4) As RatePrice

    ''' <summary>
    ''' Adds one row to the current slip. A return of 0 means no problem. -2, -3 and -4 mean a
    ''' lookup failed while errors are not tolerated, and the row is then dropped. -11 to -14 mark a
    ''' tolerated failure: the line is kept with intERR 99999999 and stays out of the totals.
    ''' </summary>
    Public Function fncAdd仕入明細(ByVal strRowData() As String _
                             , ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data _
                             , ByVal intErrField As Integer) As Integer

        '付属品情報取得
        Dim str1LineData As String = fncMake1Line(strRowData)

        '************************
        '仕入 Key＆Data Mapping
        '************************
        '明細Data
        Dim udtM As clsSITZ.ClsSITZ.Data_M
        udtM = New clsSITZ.ClsSITZ.Data_M

        ' Despite its comment, this variable is filled from field 9 and used as the supplier code
        ' in lookups and in the key.
        Dim intZSNK As Integer = 0 'ｾｯﾄ区分 '0:単品 / 1:ｾｯﾄ商品
        Dim intRCD As Integer = 1 'レコード区分(0:仕入 / 1:振向 / 11:返品)
        Dim intResult As Integer = 0
        Dim intSVAN As Integer = 0
        Dim mdblTAXCOMP As Integer = 0
        Dim mdblTAXKUBN As Integer = 0
        Dim intZEIKBN As Integer = 0 '税区分
        Dim intBUMON As Integer 'BMN:部門
        Dim intHAHOU As Integer 'ﾊﾝ法

        Dim intSireEq As Integer = 0

        Dim decDTanka As Decimal = 0
        Dim decUTanka As Decimal = 0

        If IsNumeric(strRowData(11)) = True Then
            decDTanka = CDec(strRowData(11))
        End If
        If IsNumeric(strRowData(12)) = True Then
            decUTanka = CDec(strRowData(12))
        End If

        ' A first field of "23" switches the record kind from the default 1 to 11.
        If strRowData(0) = "23" Then intRCD = 11

        If Not String.IsNullOrWhiteSpace(strRowData(10)) Then intSVAN = CInt(strRowData(10)) '帳合先

        If Not String.IsNullOrWhiteSpace(strRowData(9)) Then intZSNK = CInt(strRowData(9)) '仕入先

        '帳合先の判定
        If intZSNK <> intSVAN Then
            ' The chain lookup only validates the code. Its result is overwritten by the supplier
            ' lookup below, so later reads of mudtSIIRE(0) refer to the supplier.
            If intSVAN = 0 Then
                '帳合先指定なし
            Else
                'gobjSIIREの再呼出し
                ReDim gobjSIIRE.mudtSIIRE(0)
                gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
                gobjSIIRE.mudtSIIRE(0).mintCD = intSVAN

                Dim ret As Boolean = gobjSIIRE.fnc仕入先_get()

                If ret = False Then
                    If gblnErrOK = True Then
                        intSireEq = -14
                    Else
                        ' Hard failure returns before anything is added to the lists or totals.
                        Return -4
                    End If
                End If
            End If
        End If

        '仕入先のTAXCOMPを取得
        ReDim gobjSIIRE.mudtSIIRE(0)
        gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintNowKaisya
        gobjSIIRE.mudtSIIRE(0).mintCD = intZSNK

        ' This lookup's result feeds the tax rounding mode, the tax type, the 総額 switch and the
        ' ハン法 value used further down.
        Dim retSire As Boolean = gobjSIIRE.fnc仕入先_get()

        If retSire = False Then
            If gblnErrOK = True Then
                intSireEq = -12
            Else
                Return -2
            End If
        Else
            mdblTAXCOMP = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP
            mdblTAXKUBN = gobjSIIRE.mudtSIIRE(0).mintTAXKUBN
            ' With chain type 1, the chain code from field 10 is replaced by the supplier master's
            ' chain code.
            If gint帳合先Type = 1 Then intSVAN = gobjSIIRE.mudtSIIRE(0).mintCYOUAI
        End If

        ' Tax class 9 means the purchase tax class comes from the product's department master.
        If udtSYOHN.mintSIRTAX = 9 Then
            ReDim gobjBumon.mudtBUMON(0)
            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = udtSYOHN.mintBUMON

            Dim retBumon As Boolean = gobjBumon.fnc部門_get()

            If retBumon = False Then
                If gblnErrOK = True Then
                    intSireEq = -13
                Else
                    Return -3
                End If
            End If

            ' Runs even after a tolerated lookup failure, copying whatever the department entry
            ' then holds.
            udtSYOHN.mintSIRTAX = gobjBumon.mudtBUMON(0).mintSIRTAX

        End If

        ' A supplier with 総額 = 1 forces the product to tax-inclusive (1) unless it is non-taxable
        ' (2).
        If gobjSIIRE.mudtSIIRE(0).mintSOUGAKU = 1 And udtSYOHN.mintSIRTAX <> 2 Then udtSYOHN.mintSIRTAX = 1

        'KEY部
        mudtKey.intS_DATE = gintPC処理日
        mudtKey.intTENPO = CInt(strRowData(1))
        mudtKey.intKUBN = intRCD
        mudtKey.intSIIRE = intZSNK
        ' Field 6 is prefixed with "20" to form the slip date, so a six-digit field becomes an
        ' eight-digit integer.
        mudtKey.intDDATE = CInt("20" & strRowData(6))
        ' If field 15 starts with six characters that parse as a positive number, those six
        ' characters replace field 6 as the date source.
        If Len(strRowData(15)) >= 6 Then
            Dim strDENP As String = strRowData(15).Substring(0, 6)
            If fncCheck_CInt(strDENP) > 0 Then mudtKey.intDDATE = CInt("20" & strDENP)
        End If

        mudtKey.intDENP = CInt(strRowData(3))
        mudtKey.intCYOUAI = intSVAN
        '旧KEY部
        gobjSITZ.mlngTANTO = CLng(strRowData(8))
        gobjSITZ.mintTNMTNO = CInt(strRowData(2))

        '明細部
        udtM.intLine = mlstM.Count + 1
        udtM.intMKUBN = udtSYOHN.mintSETKUB
        udtM.intBGYO = 0
        udtM.lngTANTO = gobjSITZ.mlngTANTO
        udtM.intMAKER = udtSYOHN.mintMAKER
        udtM.intBUMON = udtSYOHN.mintBUMON
        udtM.lngJAN = udtSYOHN.mlngCD
        udtM.intTOKUBAI = 0
        udtM.intHAHOU = gobjSIIRE.mudtSIIRE(0).mintHAHOU
        udtM.intITAK = udtSYOHN.mintITAK
        udtM.intTAXKUBN = udtSYOHN.mintSIRTAX '(0:課税 / 1:内税 / 2:非課税) 
        udtM.decKOSU = CDec(strRowData(5))

        udtM.decDKIN = udtSYOHN.mdecDKIN
        udtM.decDKINS = udtSYOHN.mdecDKINS '<--対象Jan_Pの原単価
        udtM.decUKIN = udtSYOHN.mdecUKIN '<--対象Jan_Pの売上単価
        udtM.decUKINS = udtSYOHN.mdecUKINS

        ' Unit prices from fields 11 and 12 override the master prices only when they are
        ' positive. Zero or non-numeric values keep the product master's prices.
        If udtM.intTAXKUBN = 2 Then
            '非課税(税別・税込同一価格)
            If 0 < decDTanka Then udtM.decDKINS = decDTanka : udtM.decDKIN = decDTanka
            If 0 < decUTanka Then udtM.decUKINS = decUTanka : udtM.decUKIN = decUTanka
        Else
            '課税
            If 0 < decDTanka Then
                '原価単価
                udtM.decDKIN = decDTanka
                ' For taxable items the imported cost price is tax-exclusive, and the inclusive
                ' price is derived at the slip date's rate.
                udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If
            If 0 < decUTanka Then
                '売上単価
                udtM.decUKINS = decUTanka
                ' By default the imported selling price counts as tax-inclusive and the exclusive
                ' price is derived. When field 14 is "0", the two are swapped in the lines below.
                udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intDDATE)
                If Trim(strRowData(14)) = "0" Then
                    udtM.decUKIN = decUTanka
                    udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intDDATE)
                End If
            End If

        End If

        ' Each line amount is unit price times quantity passed through fncRound with the purchase
        ' cost or selling rounding setting. For example, 123.4 × 3 = 370.2 before rounding.
        udtM.decDKEI = fncRound(udtM.decDKIN * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decDKEIS = fncRound(udtM.decDKINS * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decUKEI = fncRound(udtM.decUKIN * udtM.decKOSU, 0, gintRound仕入_売価)
        udtM.decUKEIS = fncRound(udtM.decUKINS * udtM.decKOSU, 0, gintRound仕入_売価)

        udtM.intZKOSIN = 0

        ' The N columns carry the tax-inclusive figures only for 内税 (1). For 外税 and 非課税 they copy
        ' the exclusive figures.
        If udtM.intTAXKUBN = 1 Then
            '内税
            udtM.decDKINN = udtM.decDKINS
            udtM.decUKINN = udtM.decUKINS
            udtM.decDKEIN = udtM.decDKEIS
            udtM.decUKEIN = udtM.decUKEIS
        Else
            '外税・非課税
            udtM.decDKINN = udtM.decDKIN
            udtM.decUKINN = udtM.decUKIN
            udtM.decDKEIN = udtM.decDKEI
            udtM.decUKEIN = udtM.decUKEI
        End If

        udtM.intchkDelete = 0

        ' A field error from the caller, or any tolerated lookup failure, marks the line with
        ' intERR 99999999.
        If intErrField = 0 And intSireEq = 0 Then
            udtM.intERR = 0
        Else
            udtM.intERR = 99999999
        End If
        udtM.intGENKA = udtSYOHN.mintGENKA
        udtM.decTEIKA = udtSYOHN.mdecTEIKA
        '原単価****************
        If fncCheck_CLng(strRowData(16)) > 0 Then
            ' CInt rounds a fractional cost to the nearest integer, with halves going to even.
            udtM.intGENKA = CInt(udtM.decDKIN)
            If gint定価Tax = 0 Then
                udtM.decTEIKA = udtM.decUKINS
            Else
                udtM.decTEIKA = udtM.decUKIN
            End If
        End If

        '*** <-- 商品定価追加項目　ここから --> ***
        If gblnQFLA = True Then
            udtM.intCOLOR_N = 1                                         '色ｺｰﾄﾞ/色名称(0:色ｺｰﾄﾞ / 1:色名称)
            udtM.strNAME = udtSYOHN.mstrNM                              '商品略名/Size属性名称
            udtM.decWDKIN = udtSYOHN.mdecIRISUU                         '入数
            If udtSYOHN.mintTANI > 0 Then
                udtM.strSIZENAME = fncGetNM_MyTable(gdtbTANI, udtSYOHN.mintTANI)  '同梱計上単位
            Else
                udtM.strSIZENAME = ""
            End If
            udtM.intHINBAN_Flag = 0                                     '品番ON/OFFフラグ(0:品番OFF / 1:品番ON)
        End If

        '内消費税科目NO----------------------------
        udtM.intTAXNO = udtSYOHN.EffectiveTaxNo1
        udtM.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, mudtKey.intDDATE)
        udtM.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
        udtM.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, mudtKey.intDDATE)

        'バラ情報の付加
        If udtSYOHN.mintSETKUB = 1 AndAlso udtM.intERR = 0 AndAlso udtM.decKOSU <> 0 Then
            intResult = fncAdd仕入バラ(udtM, udtSYOHN)
            ' A negative result means the set master read failed or a component product was
            ' missing.
            If intResult < 0 Then
                '足らない時はセット商品バラがないものとして扱う
                udtM.intERR = 99999999
                intSireEq = -11
            ElseIf intResult = 0 Then
                ' A set with no registered components is stored as a single item.
                udtM.intMKUBN = 0
            End If
        End If

        ' The row is kept when expansion did not fail, or when errors are tolerated. Its record
        ' number is recorded even for zero quantity, so that source record is still flagged after
        ' a successful insert.
        If 0 <= intResult Or gblnErrOK = True Then

            If udtM.decKOSU <> 0 Then mlstM.Add(udtM)  '数量=0は追加しない
            mlstRecNum.Add(glngNowRecNum)
        End If

        '-------------------------------
        '合計情報の付加
        If udtM.intERR = 0 And udtM.decKOSU <> 0 Then
            subAdd仕入合計(udtM, udtSYOHN, mdblTAXCOMP, mdblTAXKUBN)
        End If

        Return intSireEq

    End Function

    ''' <summary>
    ''' Reads the set master for the parent product and appends one component line per registered
    ''' component to mlstBara. It returns the component count, the set master's result when that is
    ''' 0 or below, or -1 when a component is not found in the product master.
    ''' </summary>
    Private Function fncAdd仕入バラ(ByVal udtM As clsSITZ.ClsSITZ.Data_M _
                            , ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data) As Integer

        Dim udtB As clsSITZ.ClsSITZ.Data_M
        udtB = New clsSITZ.ClsSITZ.Data_M

        Dim intNum As Integer = 0

        Dim lngCode As Long
        Dim intCD As Integer = 0

        Dim RetSETMF As Integer
        Dim blnRetSYOHN As Boolean
        Dim BaraRed As Boolean = False

        '******************************
        '明細情報 Key＆Data Mapping
        '******************************

        'SETMF検索キー部セット
        With gobjSETMF
            .mintKaisya = udtSYOHN.mintKAISYA  '<--対象Jan_Pの会社
            .mintTenpo = udtSYOHN.mintTENPO    '<--対象Jan_Pの店番
            .mlngCd = udtSYOHN.mlngCD          '<--対象Jan_Pのjan
            ' With the store lock setting at 1, the set master is searched under store 0 instead
            ' of the product's store.
            If gintSyohnTenpoLock = 1 Then
                .mintTenpo = 0
            End If
        End With

        'setmfでセットされているバラ商品の読込(jan送paljan)FD
        RetSETMF = gobjSETMF.fncGetAll()

        '当該"jan_p"に登録されている"set"がある場合
        If RetSETMF <= 0 Then
            Return RetSETMF
        Else

            ' The set master's entries are read from index 1 up to the returned count.
            For intNum = 1 To RetSETMF

                'バラサイドのｸﾗｽｲﾝｽﾀﾝｽの初期化(商品情報)
                gobjSYOHN.sub商品_Clear_All()
                With gobjSYOHN.mudtSYOHN(0)
                    .mintKAISYA = gintNowKaisya
                    .mintTENPO = udtSYOHN.mintTENPO
                    .mlngCD = gobjSETMF.mudtSETMF(intNum).mlngJAN
                End With

                'setmfでセットされているバラ商品を持っているjanのデータを読込()FD
                blnRetSYOHN = gobjSYOHN.fnc商品_get()
                ' A failed product lookup aborts with -1. Lines appended for earlier components in
                ' this loop stay in mlstBara.
                If blnRetSYOHN = True Or BaraRed = True Then

                    'バラサイドの商品情報のセット
                    udtB.intLine = udtM.intLine
                    udtB.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
                    udtB.intBGYO = gobjSETMF.mudtSETMF(intNum).mintGYO
                    udtB.lngTANTO = udtM.lngTANTO   '(無ければ0ベース)
                    udtB.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
                    udtB.intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON
                    udtB.lngJAN = gobjSETMF.mudtSETMF(intNum).mlngJAN
                    udtB.intTOKUBAI = 0
                    udtB.intHAHOU = udtM.intHAHOU
                    udtB.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK

                    udtB.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX         '(0:課税 / 1:内税 / 2:非課税) 
                    ' Component quantity is the per-set quantity times the detail quantity. For
                    ' example, 2 per set × 3 sets gives 6.
                    udtB.decKOSU = gobjSETMF.mudtSETMF(intNum).mdecKOSU * udtM.decKOSU
                    ' Component prices come from the set master, not the component's product
                    ' record.
                    udtB.decDKIN = gobjSETMF.mudtSETMF(intNum).mdecDKIN
                    udtB.decDKINS = gobjSETMF.mudtSETMF(intNum).mdecDKINS '<--対象Jan_Pの原単価
                    udtB.decUKIN = gobjSETMF.mudtSETMF(intNum).mdecUKIN '<--対象Jan_Pの売上単価
                    udtB.decUKINS = gobjSETMF.mudtSETMF(intNum).mdecUKINS

                    udtB.decDKEI = fncRound(udtB.decDKIN * udtB.decKOSU, 0, gintRound仕入_原価)
                    udtB.decDKEIS = fncRound(udtB.decDKINS * udtB.decKOSU, 0, gintRound仕入_原価)
                    udtB.decUKEI = fncRound(udtB.decUKIN * udtB.decKOSU, 0, gintRound仕入_売価)
                    udtB.decUKEIS = fncRound(udtB.decUKINS * udtB.decKOSU, 0, gintRound仕入_売価)

                    udtB.intZKOSIN = 0

                    ' The inclusive or exclusive choice for the N columns follows the parent
                    ' product's tax class, not the component's.
                    If udtSYOHN.mintSIRTAX = 1 Then
                        '内税
                        udtB.decDKINN = udtB.decDKINS
                        udtB.decUKINN = udtB.decUKINS
                        udtB.decDKEIN = udtB.decDKEIS
                        udtB.decUKEIN = udtB.decUKEIS
                    Else
                        udtB.decDKINN = udtB.decDKIN
                        udtB.decUKINN = udtB.decUKIN
                        udtB.decDKEIN = udtB.decDKEI
                        udtB.decUKEIN = udtB.decUKEI
                    End If

                    udtB.intchkDelete = 0

                    '伝票のタックスコードが部門ｶｳﾝﾄの場合
                    If udtB.intTAXKUBN = 9 Then
                        '部門マスタから取得(レスポンス向上のため必要な項目を取得)
                        '仕入税区分を参照する
                        ReDim gobjBumon.mudtBUMON(0)
                        With gobjBumon.mudtBUMON(0)
                            .mintKAISYA = gintNowKaisya
                            .mintCD = udtB.intBUMON
                        End With
                        If gobjBumon.fnc部門_get = True Then
                            udtB.intTAXKUBN = gobjBumon.mudtBUMON(0).mintSIRTAX
                        End If

                    End If

                    '内消費税科目NO----------------------------
                    udtB.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                    udtB.decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)
                    udtB.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                    udtB.decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)

                    mlstBara.Add(udtB)

                Else
                    Return -1

                End If

            Next

        End If

        Return RetSETMF

    End Function

    ''' <summary>
    ''' Moves the gathered detail and component lines into gobjSITZ, inserts the slip, and flags the
    ''' source records on success. It clears the totals and lists whether the insert succeeds or
    ''' fails.
    ''' </summary>
    Public Function fnc仕入_1伝票_Insert() As Boolean

        Dim ret As Boolean = False

        ' ReDim to Count gives Count + 1 elements. Index 0 is left unused and the lines are copied
        ' from index 1, so each Max value equals the number of lines.
        ReDim gobjSITZ.mudtM(mlstM.Count)
        ReDim gobjSITZ.mudtMB(mlstBara.Count)

        mlstM.CopyTo(gobjSITZ.mudtM, 1)
        mlstBara.CopyTo(gobjSITZ.mudtMB, 1)

        gobjSITZ.mudtKey = mudtKey
        Dim i As Integer
        With gobjSITZ
            .mintKaisya = gintNowKaisya
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjSITZ.mudtM.Length - 1
            .mintMB_udt_Max = gobjSITZ.mudtMB.Length - 1
        End With

        ' Tries up to three times, waiting 5 seconds between attempts. After the loop i holds the
        ' attempt that ended it, which the log reports.
        For i = 1 To 3
            ret = gobjSITZ.FncSITZ_Insert_Syori()

            If ret = True Or i = 3 Then
                Exit For
            End If

            Thread.Sleep(5000)
        Next

        ' On failure the detail count is added to the global failure counter, and the records are
        ' not flagged.
        If ret = True Then
            '更新成功したレコードはフラグを立てる
            fncReWriteFlg_C(mlstRecNum)
        Else
            '失敗件数を加算
            gint書込失敗件数 += gobjSITZ.mintM_udt_Max
        End If

        Write_Log("仕入Insert", "仕入Insert Ret=" & ret.ToString & "  リトライ回数=" & i.ToString & _
                                              "  明細件数=" & gobjSITZ.mintM_udt_Max.ToString & _
                                              "  バラ件数=" & gobjSITZ.mintMB_udt_Max.ToString)

        '一応クリア
        Call subClearT()
        ' mudtKey is not reset here. It is overwritten by the next slip's first row.
        Call subClear仕入()

        Return ret

    End Function

    ''' <summary>
    ''' Adds one detail line into the running slip totals in gobjSITZ.mudtT. Amounts are split by
    ''' the product's purchase tax class, and the consumption tax is recomputed from the per-rate
    ''' buckets on every call. After the last line, the tax reflects the whole slip.
    ''' </summary>
    Private Sub subAdd仕入合計(ByVal udtM As clsSITZ.ClsSITZ.Data_M _
                            , ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data _
                            , ByVal intTAXCOMP As Integer _
                            , ByVal intTAXKUBN As Integer)


        Dim decSZEI_TAISYO_K As Decimal = 0

        With gobjSITZ.mudtT

            .lngTANTO = udtM.lngTANTO

            .decTKOSU = .decTKOSU + udtM.decKOSU
            .decTDKEI = .decTDKEI + udtM.decDKEI
            .decTDKEIS = .decTDKEIS + udtM.decDKEIS
            .decTDKEIN = .decTDKEIN + udtM.decDKEIN
            .decTUKEI = .decTUKEI + udtM.decUKEI
            .decTUKEIS = .decTUKEIS + udtM.decUKEIS
            .decTUKEIN = .decTUKEIN + udtM.decUKEIN

            Select Case udtSYOHN.mintSIRTAX
                Case 0 '課税

                    .decSZEI_TAISYO_D += udtM.decDKEI
                    .decSZEI_TAISYO_U += udtM.decUKEI                       '課税売上額(外税)

                    ' Only taxable (0) lines feed the per-rate buckets used for the tax-inclusive
                    ' total.
                    Call SetPriceAtTaxRate(udtM, mudtRatePrice)

                Case 1 '内税

                    .decUZEI_TAISYO_D += udtM.decDKEI
                    .decUZEI_TAISYO_U += udtM.decUKEI                       '課税売上額(内税)

                Case 2 '非課税

                    .decHZEI_TAISYO_D += udtM.decDKEI
                    .decHZEI_TAISYO_U += udtM.decUKEI                       '非課税額
            End Select

            ' The supplier's tax rounding setting is passed along when converting the accumulated
            ' buckets into a tax-inclusive total.
            decSZEI_TAISYO_K = Get合計税込額(mudtRatePrice, intTAXCOMP)

            .decNEBIKI = 0                                                  '値引
            .decSORYO = 0                                                   '送料
            ' When the supplier's tax type is 1, tax is the inclusive total minus the taxable cost
            ' base. For example, a 1100 total against a 1000 base gives 100. Any other type leaves
            ' the tax at 0.
            If intTAXKUBN = 1 Then
                .decTAXKIN = decSZEI_TAISYO_K - .decSZEI_TAISYO_D           '消費税額(内税)
            Else
                .decTAXKIN = 0                                              '消費税額(外税)：表示なし
            End If

            .intITAK = udtM.intITAK
            .decSKEI = 0                                                    '請求計
            .lngTEGATA = 0                                                  '手形・預り額
            .intTEDATE = 0                                                  '手形期日
            .decTESURYO = 0                                                 '手形・手数料
            .lngZAN = 0                                                     '残金
            .strMEMO = ""                                                   'メモ
            .decTKKEI = .decTDKEI                                           '消費税集計原価合計額
            .decTKKEIS = .decTDKEIS                                         '消費税集計原価合計額(税込)
            .decTKKEIN = .decTDKEIN                                         '消費税集計原価合計額(内税)
            ' Overwrites the computed inclusive total with the exclusive taxable cost base. The
            ' local value is used only to derive the tax.
            .decSZEI_TAISYO_K = .decSZEI_TAISYO_D                           '課税対象額(消集計外税)
            .decTPKEIN = 0                                                  '仕入値引額(内税)
            .decTAXKKIN = .decTAXKIN                                        '消費税額(消集計内税)

        End With

    End Sub

    ''' <summary>
    ''' Resets the slip totals. It must run before the first row of a new slip, because subAdd仕入合計
    ''' only adds to these fields.
    ''' </summary>
    Public Sub subClearT()

        With gobjSITZ.mudtT
            .intGYO = 0                                 '行
            .lngTANTO = 0                               '担当者
            .decTKOSU = 0                               '数量計
            .decTDKEI = 0                               '原価計
            .decTDKEIS = 0                              '原価計(税込)
            .decTDKEIN = 0                              '原価計(内税)
            .decTUKEI = 0                               '売価計
            .decTUKEIS = 0                              '売価計(税込)
            .decTUKEIN = 0                              '売価計(内税)

            .decSZEI_TAISYO_D = 0                       '課税対象額(外税)(原価)
            .decSZEI_TAISYO_U = 0                       '課税対象額(外税)(売価)

            .decUZEI_TAISYO_D = 0                       '課税対象額(内税)(原価)
            .decUZEI_TAISYO_U = 0                       '課税対象額(内税)(売価)

            .decHZEI_TAISYO_D = 0                       '非課税額(原価)
            .decHZEI_TAISYO_U = 0                       '非課税額(売価)

            .decNEBIKI = 0                              '値引
            .decSORYO = 0                               '送料
            .decTAXKIN = 0                              '消費税額
            .intITAK = 0                                '委託
            .decSKEI = 0                                '請求計
            .lngTEGATA = 0                              '手形・預り額
            .intTEDATE = 0                              '手形期日
            .decTESURYO = 0                             '手形・手数料
            .lngZAN = 0                                 '残金
            .strMEMO = " "                              'メモ

        End With

    End Sub

    ''' <summary>
    ''' Empties the detail, component and record-number lists and zeroes every rate bucket, so the
    ''' next slip starts from nothing.
    ''' </summary>
    Public Sub subClear仕入()

        '取込明細データ
        If mlstM IsNot Nothing Then mlstM.Clear()

        'バラ明細データ
        If mlstBara IsNot Nothing Then mlstBara.Clear()

        'レコード番号
        If mlstRecNum IsNot Nothing Then mlstRecNum.Clear()

        For i As Integer = 0 To mudtRatePrice.Length - 1
            mudtRatePrice(i).decTaxRate = 0
            mudtRatePrice(i).decPrice = 0
        Next

    End Sub

End Module
