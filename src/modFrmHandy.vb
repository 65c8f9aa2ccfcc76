' Loads the program's settings and database-backed configuration into public module variables and
' supplies small shared helpers for the rest of the program. fncStartMain runs first: it starts
' the common library object and copies each XML initial setting into a gintIni or gstrIni
' variable. fncInitDB must come next. It opens the connection, hands that connection and the
' common object to the master and transaction objects declared here, then reads the system master
' and a long series of keyed "other name" records into flags, limits and rounding settings. The
' remaining functions use the same connection and state for logging, raw SQL, department and JAN
' conversion, tax-rate lookup and per-rate totals.
Imports clsCommDB
Imports clsCommDB.CommExtensions
Imports clsHACF
Imports clsTNAT
Imports clsIDOT
Imports clsSITZ
Imports clsURTZ
Imports clsHACY
Imports clsTRTZ
Imports clsTENPO
Imports clsREGMF
Imports clsBUMON
Imports clsSYOHN
Imports clsSIIRE
Imports clsSETMF
Imports clsSYOHN_H
Imports clsTAXMF
Imports clsSYSTM
Imports clsHINBAN
Imports clsSNAME
Imports clsKMF
Imports clsKMFSUB
Imports clsMAKER

Imports System.IO
Imports System.Text
Module modFrmHandy


    '----------------------------------------------------------------------------------
    Public Const C_TORIOKI_MEISAI As String = "50"
    Public Const C_TORIOKI_GOUKEI As String = "51"
    Public Const C_URIAGE_MEISAI As String = "60"
    Public Const C_URIAGE_GOUKEI As String = "61"

    Public Const C_MAEUKE_MEISAI As String = "80"
    Public Const C_MAEUKE_GOUKEI As String = "81"


    ''' <summary>
    ''' Starts with a backslash, so appending it to a directory path by plain concatenation yields a
    ''' subdirectory.
    ''' </summary>
    Public Const C_DIR_BACK As String = "\Data_Bak"


    Public Const C_FILE_HT_ERR As String = "HtErr.dat"
    Public Const C_FILE_BAIHEN As String = "HtBaihen.dat"
    Public Const C_FILE_LABEL As String = "HtLabel.dat"

    ''' <summary>
    ''' Passed to gobjSYOHN as its program ID in fncInitDB.
    ''' </summary>
    Public gstrPGMID As String = "FrmHandy"

    '----------------------------------------------------------------------------------
    Public gobjCommDB As New mclsCommDB
#Region "クラス定義"
    ''' <summary>
    '''  パス変数
    ''' </summary>
    Public gobjHold As clsHold
    ''' <summary>
    ''' Both holders stay Nothing until fncInitDB builds them with the shared common object, so code
    ''' that runs earlier must not use them.
    ''' </summary>
    Public gobjHandy As clsHandy_History

#End Region
#Region "メンテ構造体"
    ''' <summary>
    ''' These objects are created empty here and can reach the database only after fncInitDB hands
    ''' them the connection and gobjCommDB.
    ''' </summary>
    Public gobjHACF As New mclsHACF
    Public gobjTNATZ As New clsTNAT.ClsTNAT
    Public gobjIDOTZ As New clsIDOT.ClsIDOT
    Public gobjSITZ As New clsSITZ.ClsSITZ
    Public gobjURTZ As New clsURTZ.ClsURTZ
    Public gobjHACY As New clsHACY.ClsHACY
    Public gobjTRTZ As New clsTRTZ.ClsTRTZ
    Public gobjTENPO As New mclsTENPO
    Public gobjRegMF As New mclsREGMF
    Public gobjBumon As New mclsBUMON
    Public gobjSYOHN As New mclsSYOHN
    Public gobjSIIRE As New mclsSIIRE
    Public gobjSETMF As New mclsSETMF
    Public gobjSYOHN_H As New mclsSYOHN_H
    Public gobjTaxmf As New mclsTAXMF
    Public gobjSystem As New mclsSYSTM
    Public gobjHinban As New mclsHINBAN
    Public gobjSName As New mclsSNAME
    Public gobjKmf As New mclsKMF
    Public gobjKmfSub As New mclsKMFSUB
    Public gobjMaker As New mclsMAKER
    Public gobj共通TAX As New cls共通.mclsTAX
    Public gobj共通JAN As New cls共通.mClsＪＡＮ管理
    Public gobj共通4Out5in As New cls共通.mcls4Out5in
    '------------------------------------------------
    Public gintIni会社 As Integer
    Public gintIni店舗 As Integer
    Public gstrIni名称 As String
    Public gintIni端末 As Integer
    Public gstrIni端末名称 As String
    Public glngIni担当者 As Long
    Public gintInt複数起動 As Integer
    Public gstrIniオラクル As String
    Public gstrIniCSV_READ_PATH As String
    Public gstrIniCSV_READ_PATHLast As String
    Public gintIniCSV_READ_Last As Integer
    Public gstrIniCSV_WRITE_PATH As String
    Public gstrIniCSV_WRITE_PATHLast As String
    Public gintIniCSV_WRITE_Last As Integer
    Public gstrIniEXCEL_PATH As String
    Public gstrIniPDF_PATH As String
    Public gstrIniLOG_PATH As String
    Public gstrIniLOG As String
    Public gintIni端末Level As Integer
    Public gintIni担当Level As Integer
    Public gintIniメンテMode As Integer
    Public gblnIni実行chk As Boolean
    Public gintIniSuperPassWord As Integer
    Public gintIniPrintNo As Integer
    Public gintIni検索 As Integer
    Public gintIni処理店舗 As Integer
    Public gintIni週開始曜日 As Integer
    Public gstrIniプリンター As String = ""
    Public gintIni合計検証 As Integer
    Public gintIni複数実行 As Integer
    Public gintIni履歴実行 As Integer
    Public gintIniMATE As Integer
    Public gintIni発仕分配 As Integer
    Public gintIni伝票変更Pass As Integer
    Public gintIni伝票削除Pass As Integer
    Public gintIni下代表示 As Integer

    '---- 1ページ最大行 ---- 
    Public C_URI_KETA As Integer = 113  '通常 122  2が113

    ''' <summary>
    ''' The defaults below are what the program keeps when fncInitDB's lookup for the matching key
    ''' fails. fncInitDB also resets many of them just before their lookup, so a second call does
    ''' not leave stale values.
    ''' </summary>
    Public gblnCheck発注範囲 As Boolean = False
    Public gint返品DDATE As Integer = 0
    Public gint自動伝票番号 As Integer = 0

    Public gblnCheck最小発注数 As Boolean = False
    Public gblnUse売上PC処理日 As Boolean = False

    Public gint払い除外店舗 As Integer = 0

    Public gintEOSCD As Integer
    Public gint売上軽減Type As Integer
    Public gintHandyHisrtory As Integer

    ''' <summary>端数処理設定区分 四捨五入（値：2)・切上げ（値：1)・切り捨て（値：0)</summary>
    Public gint端数処理 As Integer

    Public gintPC処理日 As Integer

    Public gintDataKeta As Integer

    Public gblnColorNameType As Boolean
    Public gblnSizeNameType As Boolean

    Public gblnWriteCsv As Boolean

    Public gintHT売価税種別 As Integer = 0

    Public gint2段Type As Integer = 0

    Public gint定価Tax As Integer = 0

    Public gint部門変換V1 As Integer = 0

    ''2016/5/15 v5.4
    Public gintPackType As Integer = 0

    '2017/01/27
    Public gint書籍部門 As Integer = 0
    Public gint雑誌部門 As Integer = 0


    ''2018/08/03
    Public gblnQFLA As Boolean = False


    ''2018/09/06 v5.11.1
    Public gintOfsetTanto As Integer = 0

    '2020/10/01 v5.29.0
    Public gint原価率端数 As Integer = 0

    '2021/10/18 v6.4.1
    Public gblnErrOK As Boolean = False

    '----
    Public gintMax仕入行番号 As Integer = 100
    ''' <summary>
    ''' The limit of 100 stays unless the system master gives a positive row count for the matching
    ''' kind of slip.
    ''' </summary>
    Public gintMax移動行番号 As Integer = 100
    Public gintMax棚卸行番号 As Integer = 100
    ''' <summary>
    ''' Copied into gobjSYOHN.mintSyohnTenpoLock right after it is read, so later changes here do
    ''' not reach that object.
    ''' </summary>
    Public gintSyohnTenpoLock As Integer = 0

    '----
    Public gblnUseHT処理日 As Boolean = False

    Public gblnMate2UseSyohn As Boolean = False

    ''' <summary>
    ''' Filled in cost and price pairs from keys 302 to 305, for 仕入, 移動, 売上 and 棚卸 in that order,
    ''' and 0 when a key is missing.
    ''' </summary>
    Public gintRound仕入_原価 As Integer = 0
    Public gintRound仕入_売価 As Integer = 0
    Public gintRound移動_原価 As Integer = 0
    Public gintRound移動_売価 As Integer = 0
    Public gintRound売上_原価 As Integer = 0
    Public gintRound売上_売価 As Integer = 0
    Public gintRound棚卸_原価 As Integer = 0
    Public gintRound棚卸_売価 As Integer = 0

    ''v5.31
    Public gbln値引計算 As Boolean = False
    Public gintMARR As Integer = 0
    ''' <summary>
    ''' Clamped to the range 0 to 100 after being read, so a stored 120 becomes 100 and -5 becomes
    ''' 0.
    ''' </summary>
    Public gdec原価率初期値 As Decimal = 50
    Public gint特殊原価率 As Integer = 0

    Public gint顧客作成しない As Integer = 0
    Public gint顧客番号除く As Integer = 0

    Public gint仕入先は部門と同じ As Integer = 0
    Public gint原価率計算に振替を加味する As Integer = 0
    Public gint帳合先Type As Integer = 0

    Public gint掛率処理 As Integer = 0
    Public gdec掛率 As Decimal = 0

    ''' <summary>
    ''' Replaced by the trimmed NM2 text of key 230 whenever that lookup succeeds, even when the
    ''' trimmed text is empty.
    ''' </summary>
    Public gstrCsvCopyDirectry As String = "C:\CSV"


    '---
    Public gblnAuto As Boolean = False
    ''' <summary>
    ''' Used as the company key for the system master and for most "other name" lookups in
    ''' fncInitDB. It remains 0 unless other code sets it before that call.
    ''' </summary>
    Public gintNowKaisya As Integer = 0

    ''' <summary>
    ''' Root of Write_Log's "\Log" folder. While it is empty, the combined path starts with "\Log"
    ''' and so points at the root of the current drive.
    ''' </summary>
    Public gstrDirHandy As String = ""
#End Region

    Public gstrExeName As String = ""

#Region "構造体"
    ''' <summary>
    ''' TaxNo 1-2D
    ''' </summary>
    Public Enum TaxNo As Integer
        No1 = 1
        No2 = 2
        ''' <summary>
        ''' Besides picking EffectiveTaxNoD, D makes GetTaxRate test EffectiveSirTax instead of
        ''' EffectiveUriTax.
        ''' </summary>
        D = 3
    End Enum
    ''' <summary>
    ''' One accumulated amount per tax rate; a rate and an amount of 0 mark an unused slot.
    ''' </summary>
    Public Structure RatePrice
        Public decTaxRate As Decimal
        Public decPrice As Decimal
    End Structure
#End Region
    ''' <summary>
    ''' Returns False only when the common library fails to start, after telling the user. Each
    ''' numeric or boolean XML setting is converted with CInt, CLng or CBool without a guard, so a
    ''' non-numeric value throws out of this function instead of returning False.
    ''' </summary>
    Public Function fncStartMain() As Boolean
        Dim strMsg As String = ""

        'Ver.016 
        '引数なしの初期化
        gobjCommDB.mstrPATH = Application.StartupPath
        ' The startup path is set first so that pfc共通開始 runs with it in place.
        If gobjCommDB.pfc共通開始(True) = False Then
            strMsg = "プログラム開始できませんでした。強制終了いたします。"
            MessageBox.Show(strMsg, "確認", _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        ' These copies must all finish before fncInitDB runs, because it reads gintIni会社 and
        ' gintIni端末.
        gintIni会社 = CInt(gobjCommDB.Xml初期設定.Xml会社)
        gintIni店舗 = CInt(gobjCommDB.Xml初期設定.Xml店舗)
        gstrIni名称 = gobjCommDB.Xml初期設定.Xml名称
        gintIni端末 = CInt(gobjCommDB.Xml初期設定.Xml端末)
        gstrIni端末名称 = gobjCommDB.Xml初期設定.Xml端末名称
        glngIni担当者 = CLng(gobjCommDB.Xml初期設定.Xml担当者)
        gintInt複数起動 = CInt(gobjCommDB.Xml初期設定.Xml複数起動)
        gstrIniオラクル = gobjCommDB.Xml初期設定.Xmlオラクル
        gstrIniCSV_READ_PATH = gobjCommDB.Xml初期設定.XmlCSV_READ_PATH
        gstrIniCSV_READ_PATHLast = gobjCommDB.Xml初期設定.XmlCSV_READ_PATHLast
        gintIniCSV_READ_Last = CInt(gobjCommDB.Xml初期設定.XmlCSV_READ_Last)
        gstrIniCSV_WRITE_PATH = gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATH
        gstrIniCSV_WRITE_PATHLast = gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATHLast
        gintIniCSV_WRITE_Last = CInt(gobjCommDB.Xml初期設定.XmlCSV_WRITE_Last)
        gstrIniEXCEL_PATH = gobjCommDB.Xml初期設定.XmlEXCEL_PATH
        gstrIniPDF_PATH = gobjCommDB.Xml初期設定.XmlPDF_PATH
        gstrIniLOG_PATH = gobjCommDB.Xml初期設定.XmlLOG_PATH
        gstrIniLOG = gobjCommDB.Xml初期設定.XmlLOG
        gintIni端末Level = CInt(gobjCommDB.Xml初期設定.Xml端末Level)
        gintIni担当Level = CInt(gobjCommDB.Xml初期設定.Xml担当Level)
        gintIniメンテMode = CInt(gobjCommDB.Xml初期設定.XmlメンテMode)
        gblnIni実行chk = CBool(gobjCommDB.Xml初期設定.Xml実行チェック)
        gintIniSuperPassWord = CInt(gobjCommDB.Xml初期設定.XmlSuperPassWord)
        gintIniPrintNo = CInt(gobjCommDB.Xml初期設定.XmlPrintNo)   '2016/03/12 Cint 追加
        gintIni検索 = CInt(gobjCommDB.Xml初期設定.Xml検索)
        gintIni処理店舗 = CInt(gobjCommDB.Xml初期設定.Xml処理店舗)
        gintIni週開始曜日 = CInt(gobjCommDB.Xml初期設定.Xml週開始曜日)
        gstrIniプリンター = gobjCommDB.Xml初期設定.Xmlプリンター
        gintIni合計検証 = CInt(gobjCommDB.Xml初期設定.Xml合計検証)
        gintIni複数実行 = CInt(gobjCommDB.Xml初期設定.Xml複数実行)
        gintIni履歴実行 = CInt(gobjCommDB.Xml初期設定.Xml履歴実行)
        gintIniMATE = CInt(gobjCommDB.Xml初期設定.XmlMATE)
        gintIni発仕分配 = CInt(gobjCommDB.Xml初期設定.Xml発仕分配)
        gintIni伝票変更Pass = CInt(gobjCommDB.Xml初期設定.Xml伝票変更Pass)
        gintIni伝票削除Pass = CInt(gobjCommDB.Xml初期設定.Xml伝票削除Pass)
        gintIni下代表示 = CInt(gobjCommDB.Xml初期設定.Xml下代表示)   '2016/03/12 Cint 追加
        '-----

        Return True
    End Function
    ''' <summary>
    ''' Returns an empty string on success, or a message on failure without showing it, so the
    ''' caller reports the problem and exits. The data objects below receive the same connection and
    ''' the same gobjCommDB, so they all work through one connection.
    ''' </summary>
    Public Function fncInitDB() As String
        Dim strMsg As String

        If gobjCommDB.pfcDBOpen = False Then
            strMsg = "データベースに接続できませんでした。強制終了いたします。"
            Return strMsg
        End If
        gobjCommDB.mblnMsgBox禁止 = True
        '-------------------------------------------------------------------------

        gobjHACF.SetCommConnection(gobjCommDB.CommConnection)
        gobjTNATZ.SetCommConnection(gobjCommDB.CommConnection)
        gobjIDOTZ.SetCommConnection(gobjCommDB.CommConnection)
        gobjSITZ.SetCommConnection(gobjCommDB.CommConnection)
        gobjURTZ.SetCommConnection(gobjCommDB.CommConnection)
        gobjHACY.SetCommConnection(gobjCommDB.CommConnection)
        gobjTRTZ.SetCommConnection(gobjCommDB.CommConnection)
        gobjRegMF.SetCommConnection(gobjCommDB.CommConnection)
        gobjTENPO.SetCommConnection(gobjCommDB.CommConnection)
        gobjBumon.SetCommConnection(gobjCommDB.CommConnection)
        gobjSYOHN.SetCommConnection(gobjCommDB.CommConnection)
        gobjSIIRE.SetCommConnection(gobjCommDB.CommConnection)
        gobjSETMF.SetCommConnection(gobjCommDB.CommConnection)
        gobjSYOHN_H.SetCommConnection(gobjCommDB.CommConnection)
        gobjTaxmf.SetCommConnection(gobjCommDB.CommConnection)
        gobjSystem.SetCommConnection(gobjCommDB.CommConnection)
        gobjHinban.SetCommConnection(gobjCommDB.CommConnection)
        gobjSName.SetCommConnection(gobjCommDB.CommConnection)
        gobjKmf.SetCommConnection(gobjCommDB.CommConnection)
        gobjMaker.SetCommConnection(gobjCommDB.CommConnection)

        gobjHACF.mobjcommDB = gobjCommDB
        gobjTNATZ.mobjcommDB = gobjCommDB
        gobjIDOTZ.mobjcommDB = gobjCommDB
        gobjSITZ.mobjcommDB = gobjCommDB
        gobjURTZ.mobjcommDB = gobjCommDB
        gobjHACY.mobjcommDB = gobjCommDB
        gobjTRTZ.mobjcommDB = gobjCommDB
        gobjRegMF.mobjcommDB = gobjCommDB
        gobjTENPO.mobjcommDB = gobjCommDB
        gobjBumon.mobjcommDB = gobjCommDB
        gobjSYOHN.mobjcommDB = gobjCommDB
        gobjSIIRE.mobjcommDB = gobjCommDB
        gobjSETMF.mobjcommDB = gobjCommDB
        gobjSYOHN_H.mobjcommDB = gobjCommDB
        gobjTaxmf.mobjcommDB = gobjCommDB
        gobjSystem.mobjcommDB = gobjCommDB
        gobjSName.mobjcommDB = gobjCommDB
        gobjHinban.mobjcommDB = gobjCommDB
        gobjKmf.mobjcommDB = gobjCommDB
        gobjKmfSub.mobjcommDB = gobjCommDB
        gobjMaker.mobjcommDB = gobjCommDB

        '-------------------------------------------------------------------------

        gobjHold = New clsHold(gobjCommDB)
        ' Both holders are built from the common object that was just opened.
        gobjHandy = New clsHandy_History(gobjCommDB)
        With gobjSYOHN
            ' Set from values loaded by fncStartMain; if that has not run yet, the terminal number
            ' passed here is 0.
            .mintSyohnPR_TNMTNO = gintIni端末
            .mstrSyohnPR_PGMID = gstrPGMID
        End With

        With gobjSystem
            ' Clearing first means the lookup runs with only the company key filled in.
            .subシステム_Clear_All()
            .mudtSYSTM(0).mintKAISYA = gintNowKaisya
            If .fncシステム_get = True Then
                gint端数処理 = .mudtSYSTM(0).mintHASU
                ' A zero or negative row count in the master is ignored and the default of 100
                ' kept. For example, SIDENGYO 0 leaves 100, while SIDENGYO 40 gives 40.
                If .mudtSYSTM(0).mintSIDENGYO > 0 Then gintMax仕入行番号 = .mudtSYSTM(0).mintSIDENGYO
                If .mudtSYSTM(0).mintIDDENGYO > 0 Then gintMax移動行番号 = .mudtSYSTM(0).mintIDDENGYO
                If .mudtSYSTM(0).mintTADENGYO > 0 Then gintMax棚卸行番号 = .mudtSYSTM(0).mintTADENGYO
            Else
                ' The message is returned so the caller aborts, and none of the configuration
                ' below is read.
                strMsg = "システムマスター情報の取得に失敗しました。強制終了します。"
                Return strMsg
            End If
        End With

        ' Each block below reuses slot 0 of mudtSNAME. It sets the company, main key 999 and a sub
        ' key, resets the target variable to its default, then overwrites it only if fncその他名_get
        ' succeeds. Because slot 0 is shared, each key must be fully set before its get.
        With gobjSName
            .subその他名_Clear_All()
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 40

            ' Reset before the lookup so a missing key means 0. CInt rounds a fractional VALUE1 to
            ' the nearest integer, with halves going to even.
            gintSyohnTenpoLock = 0

            If .fncその他名_get Then
                gintSyohnTenpoLock = CInt(.mudtSNAME(0).mdecVALUE1)
            End If
            
            gobjSYOHN.mintSyohnTenpoLock = gintSyohnTenpoLock
            
            '***********************************************************************
            '2014/09/12 メーカー品の色付き処理を追加
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 49

            gblnColorNameType = False

            ' And evaluates both operands, so VALUE1 is compared even after a failed get, when it
            ' still holds whatever the last lookup left. The result is still False then, because
            ' the get returned False.
            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnColorNameType = True
            End If

            '2014/09/12 メーカー品の色付き処理を追加
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 50

            gblnSizeNameType = False

            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnSizeNameType = True
            End If

            ' This key and several later ones use gintIni会社 from the XML settings rather than
            ' gintNowKaisya.
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 57

            gblnUseHT処理日 = False
            gblnUse売上PC処理日 = False

            ' VALUE1 and VALUE2 of the same record switch two independent flags.
            If .fncその他名_get Then
                '2014/01/008
                If 0 < .mudtSNAME(0).mdecVALUE1 Then
                    gblnUseHT処理日 = True
                End If
                If 0 < .mudtSNAME(0).mdecVALUE2 Then
                    gblnUse売上PC処理日 = True
                End If
            End If

            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 95

            gblnMate2UseSyohn = False

            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnMate2UseSyohn = True
            End If

            '-----------------------------------------------------
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            ' Keys 120 to 126 each turn one pack flag on when VALUE1 is positive. The flag stays
            ' False when its key is missing.
            .mudtSNAME(0).mlngSUB = 120   '==================== Pack発注 ====================

            gblnPack発注 = False

            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnPack発注 = True
            End If
            ''''---
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 121   '==================== Pack仕入 ====================

            gblnPack仕入 = False

            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnPack仕入 = True
            End If
            ''---
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 122   '==================== Pack棚卸 ====================

            gblnPack棚卸 = False

            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnPack棚卸 = True
            End If
            ''---
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 123   '==================== Pack売変 ====================

            gblnPack売変 = False

            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnPack売変 = True
            End If
            ''---
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 124   '==================== Pack返品 ====================

            gblnPack返品 = False
            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnPack返品 = True
            End If

            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 125   '==================== Pack移動 ====================

            gblnPack移動 = False

            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnPack移動 = True
            End If
            ''---
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 126   '==================== Pack廃棄 ====================

            gblnPack廃棄 = False

            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnPack廃棄 = True
            End If

            '------------------------------

            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 127    'Packタイプ

            ' Unlike the flags above, the raw VALUE1 is kept as a number.
            gintPackType = 0
            If .fncその他名_get Then
                gintPackType = CInt(.mudtSNAME(0).mdecVALUE1)
            End If
            ' Each of keys 302 to 305 fills a cost and a price rounding setting from VALUE1 and
            ' VALUE2, and both are reset to 0 first.
            gintRound仕入_原価 = 0
            gintRound仕入_売価 = 0
            '2014/01/10
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 302
            If .fncその他名_get Then
                gintRound仕入_原価 = CInt(.mudtSNAME(0).mdecVALUE1)
                gintRound仕入_売価 = CInt(.mudtSNAME(0).mdecVALUE2)
            End If
            gintRound移動_原価 = 0
            gintRound移動_売価 = 0
            '2014/01/10
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 303
            If .fncその他名_get Then
                gintRound移動_原価 = CInt(.mudtSNAME(0).mdecVALUE1)
                gintRound移動_売価 = CInt(.mudtSNAME(0).mdecVALUE2)
            End If
            gintRound売上_原価 = 0
            gintRound売上_売価 = 0
            '2014/01/10
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 304
            If .fncその他名_get Then
                gintRound売上_原価 = CInt(.mudtSNAME(0).mdecVALUE1)
                gintRound売上_売価 = CInt(.mudtSNAME(0).mdecVALUE2)
            End If
            gintRound棚卸_原価 = 0
            gintRound棚卸_売価 = 0
            '2014/01/10
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 305
            If .fncその他名_get Then
                gintRound棚卸_原価 = CInt(.mudtSNAME(0).mdecVALUE1)
                gintRound棚卸_売価 = CInt(.mudtSNAME(0).mdecVALUE2)
            End If
            
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 263
            ''2014/06/09
            gblnCheck発注範囲 = False
            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnCheck発注範囲 = True
            End If

            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 272
            gint返品DDATE = 0
            If .fncその他名_get Then
                gint返品DDATE = CInt(.mudtSNAME(0).mdecVALUE1)
            End If

            '伝票番号自動
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 281
            gint自動伝票番号 = 0
            If .fncその他名_get Then
                gint自動伝票番号 = CInt(.mudtSNAME(0).mdecVALUE1)
            End If

            '2014/07/02
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 320
            gblnCheck最小発注数 = False
            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gblnCheck最小発注数 = True
            End If
            ''2015/01/08
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 337
            gint払い除外店舗 = 0
            If .fncその他名_get Then
                gint払い除外店舗 = CInt(.mudtSNAME(0).mdecVALUE1)
            End If

            ' Reset to the base width before key 129 may widen it, so the result does not depend
            ' on an earlier run.
            C_URI_KETA = 113

            gint売上軽減Type = 0
            gintHandyHisrtory = 0
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 129
            If .fncその他名_get Then

                ' Any positive VALUE1 selects 122, and only exactly 2 also sets gint売上軽減Type. For
                ' example, VALUE1 1 gives 122 and 0, VALUE1 2 gives 122 and 1, and VALUE1 0 keeps
                ' 113 and 0.
                If CInt(.mudtSNAME(0).mdecVALUE1) > 0 Then
                    C_URI_KETA = 122
                    If CInt(.mudtSNAME(0).mdecVALUE1) = 2 Then
                        gint売上軽減Type = 1
                    End If
                End If

                ' AndAlso skips the table check unless VALUE2 is exactly 1, so the extra schema
                ' query runs only when the setting asks for it.
                If .mudtSNAME(0).mdecVALUE2 = 1 AndAlso CheckExistTable("HANDY_HISTORY") Then
                    gintHandyHisrtory = 1
                End If
            End If


            '2015/11/17 v5.31
            ''値引き 0:値引き計算しない(Default)　   0:以外　値引き計算を行う
            gbln値引計算 = False

            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 308
            If .fncその他名_get And 0 < .mudtSNAME(0).mdecVALUE1 Then
                gbln値引計算 = True
            End If

            '2015/11/17
            .subその他名_Clear_All()
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 190
            gintMARR = 0
            If .fncその他名_get Then
                ' Only values below 3 are accepted. A value of 3 or more leaves 0, while a
                ' negative VALUE1 passes this test and is kept.
                If CInt(.mudtSNAME(0).mdecVALUE1) < 3 Then
                    gintMARR = CInt(.mudtSNAME(0).mdecVALUE1)
                End If
            End If

            gdec原価率初期値 = 50
            gint特殊原価率 = 0

            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 282
            If .fncその他名_get Then
                gdec原価率初期値 = .mudtSNAME(0).mdecVALUE1
                gint特殊原価率 = CInt(.mudtSNAME(0).mdecVALUE2)
            End If

            ' The clamp also applies to the default, although 50 is already within range.
            If 100 < gdec原価率初期値 Then
                gdec原価率初期値 = 100
            End If

            If gdec原価率初期値 < 0 Then
                gdec原価率初期値 = 0
            End If


            ' The default is restored before the lookup, so a failed get falls back to it.
            gstrCsvCopyDirectry = "C:\CSV"

            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 230
            If .fncその他名_get Then
                gstrCsvCopyDirectry = .mudtSNAME(0).mstrNM2.Trim
            End If


            gintEOSCD = 0
            ' Same key setup as the other blocks, written with a nested With on slot 0.
            With .mudtSNAME(0)
                .mintKAISYA = gintNowKaisya
                .mintMAIN = 999
                .mlngSUB = 73
            End With
            If .fncその他名_get Then
                gintEOSCD = CInt(.mudtSNAME(0).mdecVALUE1)
            End If

            gblnWriteCsv = False

            With .mudtSNAME(0)
                .mintKAISYA = gintNowKaisya
                .mintMAIN = 999
                .mlngSUB = 291
            End With
            If .fncその他名_get Then
                ' Only a VALUE1 of exactly 1 turns CSV writing on; a value of 2 or more leaves it
                ' off.
                If CInt(.mudtSNAME(0).mdecVALUE1) = 1 Then
                    gblnWriteCsv = True
                End If
            End If

            '2018/10/02
            gint仕入先は部門と同じ = 0
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 371
            If .fncその他名_get Then
                gint仕入先は部門と同じ = CInt(.mudtSNAME(0).mdecVALUE1)
            End If
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 346
            gint2段Type = 0
            If .fncその他名_get Then
                gint2段Type = CInt(.mudtSNAME(0).mdecVALUE1)
            End If

            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 60
            gint定価Tax = 0
            If .fncその他名_get Then
                gint定価Tax = CInt(.mudtSNAME(0).mdecVALUE1)
            End If

            '2019/02/28
            gint原価率計算に振替を加味する = 0
            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 381
            If .fncその他名_get Then
                gint原価率計算に振替を加味する = CInt(.mudtSNAME(0).mdecVALUE1)
            End If

            .mudtSNAME(0).mintKAISYA = gintNowKaisya
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 351
            gint帳合先Type = 0
            If .fncその他名_get Then
                gint帳合先Type = CInt(.mudtSNAME(0).mdecVALUE1)
            End If

            '2017/01/27
            gint書籍部門 = 0
            gint雑誌部門 = 0
            ' One record supplies both department numbers, from VALUE1 and VALUE2.
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 396
            If .fncその他名_get Then
                gint書籍部門 = CInt(.mudtSNAME(0).mdecVALUE1)
                gint雑誌部門 = CInt(.mudtSNAME(0).mdecVALUE2)
            End If

        End With

        ' Reaching here means the system master was read; a missing optional key only leaves its
        ' default.
        Return ""
    End Function
    ''' <summary>
    ''' Returns True when the folder already exists or was created; any failure is logged and gives
    ''' False. strDir is ByRef but is never changed here.
    ''' </summary>
    Public Function CheckMakeDir(ByRef strDir As String) As Boolean
        CheckMakeDir = False
        Try
            If Not Directory.Exists(strDir) Then
                Call Directory.CreateDirectory(strDir)
            End If
            CheckMakeDir = True
        Catch ex As Exception
            ' Write_Log swallows its own errors, so a failure here never throws further.
            Write_Log("MakeDir", "■ Failure" & "  Dir = " & strDir)
        End Try
    End Function
#Region "Write_Log"
    ''' <summary>
    ''' Appends one line to a daily log. Any error, including a missing Log folder, is swallowed, so
    ''' logging never interrupts the caller.
    ''' </summary>
    Public Sub Write_Log( _
                          ByVal strFunction As String, _
                          ByVal strMessage As String _
                          )
        ' The assembly-based name is used only when gblnAuto is True.
        Dim strLOGFILE As String = My.Application.Info.AssemblyName & "." & "LOG"


        Try
            If gblnAuto = False Then
                strLOGFILE = "H0601MTA.LOG"
            End If
            ' The file name gets a date prefix, so a new file starts each day. For example, the
            ' non-auto log is yyyyMMdd_H0601MTA.LOG inside gstrDirHandy\Log.
            Dim strPath As String = System.IO.Path.Combine(gstrDirHandy & "\Log", Today.ToString("yyyyMMdd_") & strLOGFILE)

            ' The function name is left-aligned and padded to 16 characters, so messages line up
            ' after a fixed-width column.
            Dim strmsg As String = String.Format("{0:yyyy/MM/dd HH:mm:ss}  {1,-16}", Now, strFunction) & strMessage & vbCrLf
            ' True appends to the file, and Encoding.Default makes the bytes follow the platform's
            ' default encoding.
            My.Computer.FileSystem.WriteAllText(strPath, strmsg, True, System.Text.Encoding.Default)

        Catch ex As Exception
        End Try
    End Sub
#End Region


#Region "fncExecuteNonQuery"
    ''' <summary>
    ''' Runs a statement on the shared connection and returns the affected-row count, or -1 after
    ''' logging the SQL and the error. Finally disposes the command on both paths. The SQL text is
    ''' executed exactly as given.
    ''' </summary>
    Public Function fncExecuteNonQuery( _
                                    ByVal strSQL As String _
                                    ) As Integer

        ''  更新処理の実行

        Dim iDbComm As System.Data.Common.DbCommand = Nothing
        Dim lngRet As Integer = 0

        ' SqlCommand オブジェクトの生成
        Try
            iDbComm = gobjCommDB.CommConnection.CreateCommand()
            With iDbComm
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.CommConnection
            End With
            lngRet = iDbComm.ExecuteNonQuery()
        Catch ex As Exception
            Write_Log("ExecuteNonQuery", "■SqlExecute Failure" & "  SQL = " & strSQL & "  " & ex.Message)
            Return (-1)
        Finally
            If Not iDbComm Is Nothing Then iDbComm.Dispose()
        End Try

        Return lngRet

    End Function
#End Region
#Region "fncExecuteRead"
    ''' <summary>
    ''' Returns the first column of the first row as an Integer. It gives 0 when the query returns
    ''' no rows and -1 after logging when the query fails.
    ''' </summary>
    Public Function fncExecuteRead( _
                                ByVal strSQL As String _
                                ) As Integer

        ''  参照処理の実行
        Dim iDbComm As System.Data.Common.DbCommand = Nothing
        Dim iDbReader As System.Data.Common.DbDataReader = Nothing

        ' SqlCommand オブジェクトの生成
        Dim lngRet As Integer = 0
        Try
            iDbComm = gobjCommDB.CommConnection.CreateCommand()
            With iDbComm
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = gobjCommDB.CommConnection
            End With
            iDbReader = iDbComm.ExecuteReader()
            With iDbReader
                If .Read Then
                    ' CInt throws on DBNull or a non-numeric value, and the Catch turns that into
                    ' -1 as well. So a NULL result, such as SUM over no rows, also reads as -1.
                    lngRet = CInt(.Item(0))
                End If
            End With
        Catch ex As Exception
            lngRet = -1
            Write_Log("ExecuteRead", "■SqlRead Failure" & "  SQL = " & strSQL & "  " & ex.Message)

        End Try

        ' The reader is closed outside the Try, so it is released whether the read succeeded or
        ' not.
        If Not iDbReader Is Nothing Then
            iDbReader.Close()
            iDbReader.Dispose()
        End If

        iDbComm.Dispose()
        Return lngRet

    End Function
#End Region

#Region "Ver.009 追加 部門に変換"
    ''' <summary>
    ''' Parses the text with fncCheck_CInt. If a key-352 record exists for that number under
    ''' gintIni会社, its VALUE1 is returned instead; otherwise the parsed number comes back unchanged.
    ''' </summary>
    Public Function ConvertBumon(ByVal strBumon As String) As Integer
        Dim intRetBumon As Integer

        ''Ver.006
        '仕入先は最下４桁としているが、部門とするため変換する
        '----------------------------------------
        intRetBumon = fncCheck_CInt(strBumon)
        With gobjSName
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 352
            ' The parsed number itself is the sub key, so each source code maps through its own
            ' record.
            .mudtSNAME(0).mlngSUB = intRetBumon
            If .fncその他名_get = True Then
                intRetBumon = CInt(.mudtSNAME(0).mdecVALUE1)
            End If
        End With

        Return intRetBumon

    End Function
#End Region
#Region "Ver.013 追加 JAN変換"
    ''' <summary>
    ''' Keeps only a prefix of the code and zero-fills it to 12 digits, then lets the shared JAN
    ''' helper replace it when fncＪＡＮ_Chk_Add succeeds. strJan needs at least 7 characters even when
    ''' intJanParam is 20, because the 7-character Substring runs first and throws on shorter text.
    ''' </summary>
    Public Function ConvertJan(ByVal strJan As String, ByVal intJanParam As Integer) As Long
        Dim lngJan As Long

        ' Example: "4912345678904" gives 491234500000, and with intJanParam 20 the 6-character
        ' prefix gives 491234000000.
        lngJan = CLng(strJan.Substring(0, 7) & StrDup(5, "0"C))
        If intJanParam = 20 Then
            lngJan = CLng(strJan.Substring(0, 6) & StrDup(6, "0"C))
        End If

        gobj共通JAN.mlngInJAN = lngJan
        ' If the helper reports failure, the zero-filled value is returned as it is.
        If gobj共通JAN.fncＪＡＮ_Chk_Add Then
            lngJan = gobj共通JAN.mlngOutJAN
        End If

        Return lngJan
    End Function
#End Region

#Region "Ver.016 追加 GetTaxRate"
    ''' <summary>
    ''' Chooses the tax number by enmTaxNo and returns the rate from the tax master for the date. It
    ''' returns 0 when the tax kind is 2 or when no tax info exists for that number and date.
    ''' </summary>
    Public Function GetTaxRate(ByVal enmTaxNo As modFrmHandy.TaxNo, ByVal udtSyohn As clsSYOHN.mclsSYOHN.Data, ByVal intSDate As Integer) As Decimal
        GetTaxRate = 0
        Dim intTaxKbn As Integer = udtSyohn.EffectiveUriTax
        Dim intEffectiveTaxNo As Integer

        Select Case enmTaxNo
            Case TaxNo.No1
                intEffectiveTaxNo = udtSyohn.EffectiveTaxNo1
            Case TaxNo.No2
                intEffectiveTaxNo = udtSyohn.EffectiveTaxNo2
            Case TaxNo.D
                intEffectiveTaxNo = udtSyohn.EffectiveTaxNoD
                intTaxKbn = udtSyohn.EffectiveSirTax
        End Select

        ' Tax kind 2 skips the master entirely, so such products always report rate 0.
        If intTaxKbn <> 2 Then
            Dim udtTax As clsTAXMF.TaxInfo = gobjTaxmf.GetTaxInfo(intEffectiveTaxNo, intSDate)
            If Not udtTax Is Nothing Then
                GetTaxRate = udtTax.RITU
            End If
        End If
    End Function
    ''' <summary>
    ''' Adds the line's decDKEI into the first slot that is empty (both 0) or already holds the
    ''' line's rate. Slots fill in order, so each rate occupies one slot. The caller sizes the
    ''' array; once every slot holds another rate, the amount is not added anywhere.
    ''' </summary>
    Public Sub SetPriceAtTaxRate( _
        ByVal udtM As clsSITZ.ClsSITZ.Data_M, _
        ByRef udtRatePrice As modFrmHandy.RatePrice() _
        )
        Dim i As Integer
        For i = 0 To udtRatePrice.Length - 1
            ' Example with three empty slots: a line at rate 10 for 1000 fills slot 0 with (10,
            ' 1000), and a line at rate 8 for 500 fills slot 1. A later line at rate 10 for 200
            ' finds slot 0 by its rate and raises it to 1200. A zero-rate line for amount 0 leaves
            ' its slot looking empty.
            If (udtRatePrice(i).decTaxRate = 0 And udtRatePrice(i).decPrice = 0) Or _
               udtRatePrice(i).decTaxRate = udtM.decTAXRATE_D _
            Then
                udtRatePrice(i).decTaxRate = udtM.decTAXRATE_D
                udtRatePrice(i).decPrice += udtM.decDKEI
                Exit For
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Adds up each slot's amount after gobj共通TAX.GetPriceWithTax converts it with that slot's
    ''' rate, passing intTAXCOMP through unchanged. Slots with a negative rate are skipped.
    ''' </summary>
    Public Function Get合計税込額( _
            ByVal udtRatePrice As modFrmHandy.RatePrice(), _
            ByVal intTAXCOMP As Integer _
            ) As Decimal
        Get合計税込額 = 0
        Dim i As Integer
        For i = 0 To udtRatePrice.Length - 1
            ' A zero-rate slot adds its amount untaxed and an empty one adds nothing, so the sum
            ' less the taxable base is the tax.
            If udtRatePrice(i).decTaxRate >= 0 Then
                Get合計税込額 += gobj共通TAX.GetPriceWithTax(udtRatePrice(i).decPrice, udtRatePrice(i).decTaxRate, 0, intTAXCOMP)
            End If
        Next i
    End Function
#End Region
    ''' <summary>True when the connected database holds the table; unquoted names fold to lower case.</summary>
    Public Function CheckExistTable(ByVal strTableName As String) As Boolean
        ' Using disposes the command even when ExecuteScalar throws. Unlike the other SQL helpers,
        ' errors here are not caught and reach the caller.
        Using cmd As Common.DbCommand = gobjCommDB.CommConnection.CreateCommand()
            ' There is no schema condition, so a table of that name in any schema listed in
            ' information_schema counts.
            cmd.CommandText = "SELECT COUNT(*) FROM information_schema.tables WHERE table_name = @name"
            Dim prm As Common.DbParameter = cmd.CreateParameter()
            prm.ParameterName = "name"
            prm.Value = strTableName.ToLower()
            cmd.Parameters.Add(prm)
            Return CInt(cmd.ExecuteScalar()) > 0
        End Using
    End Function
#Region "テーブル構造体"
    ''' <summary>
    ''' Values are explicit and consecutive from 0 to 34, so each name stands for a fixed position.
    ''' </summary>
    Public Enum Field_M
        D_KUBN = 0
        S_DATE = 1
        TENPO = 2
        REGNO = 3
        KUBN = 4
        KYAKU = 5
        DDATE = 6
        DENP = 7
        GYO = 8
        TANTO = 9
        BUMON = 10
        KYKSU = 11
        JAN = 12
        MIX = 13
        TOKUBAI = 14
        TAXKUBN = 15
        KOSU = 16
        URKIN = 17
        URKINS = 18
        URKEI = 19
        URKEIS = 20
        NKUBN = 21
        NEBK = 22
        NEBKS = 23
        SKEIANBN = 24
        MIXANBN = 25
        KYKSO = 26
        UTIME = 27
        BGYO = 28
        MKUBN = 29
        UKIN = 30
        UKINS = 31
        TAXNO = 32
        TAXRATE = 33
        TAX_SWITCH = 34

    End Enum
    ''' <summary>
    ''' Explicit values run from 0 to 26. DATA1 to DATA13 occupy 13 to 25, and FLG_END is last at
    ''' 26.
    ''' </summary>
    Public Enum Field_G
        D_KUBN = 0
        S_DATE = 1
        TENPO = 2
        REGNO = 3
        KUBN = 4
        CCD = 5
        DDATE = 6
        DENP = 7
        GYO = 8
        TANTO = 9
        KYKSO = 10
        UTIME = 11
        DKUBN = 12

        DATA1 = 13
        DATA2 = 14
        DATA3 = 15
        DATA4 = 16
        DATA5 = 17
        DATA6 = 18
        DATA7 = 19
        DATA8 = 20
        DATA9 = 21
        DATA10 = 22
        DATA11 = 23
        DATA12 = 24
        DATA13 = 25
        FLG_END = 26
    End Enum
#End Region

    ''' <summary>
    ''' Only 区分 has an explicit value, and each later member is one more than the one before. So 商品
    ''' is 4, URITAX is 14 and 品名 is 17, and inserting a member shifts every member after it.
    ''' </summary>
    Public Enum HtFldNum

        区分 = 0
        店番
        号機
        汎用
        商品
        数量
        日付
        時刻
        担当
        仕入
        帳合
        原価
        売価
        部門FLG
        URITAX
        予備
        BarCode2
        品名

    End Enum

End Module
