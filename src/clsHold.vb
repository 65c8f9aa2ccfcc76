''' <summary>
''' Builds literal SQL INSERT and UPDATE statements for a header table HOLDTZT and a detail table
''' HOLDTZM and runs them on the connection held by a clsCommDB object. Insert writes one header row
''' and then its detail rows inside one transaction, first copying the header's HOLDCD into each
''' detail key, and commits only when every statement reports exactly one affected row.
''' Update_Status rewrites a few header columns with no transaction. All writes go through dbWrite,
''' which logs an exception and turns it into -2, and dbRead hands an open reader back to the
''' caller. The nested Data_T, Data_M and Key structures carry the column values, which the
''' statement builders read field by field in column order.
''' </summary>
Public Class clsHold
    ''' <summary>
    ''' Every command and transaction here uses mobjCommDB.CommConnection, so that connection must
    ''' already be open before Insert, Update_Status, dbWrite or dbRead is called; nothing in this
    ''' class opens or closes it.
    ''' </summary>
    Private mobjCommDB As clsCommDB.mclsCommDB

    ''' <summary>
    ''' Only keeps the reference; the caller keeps ownership of the connection object.
    ''' </summary>
    Public Sub New(ByVal objCommDB As clsCommDB.mclsCommDB)
        mobjCommDB = objCommDB
    End Sub

    ''' <summary>
    ''' Returns 1 when the header and every detail each affected one row, and otherwise the result
    ''' of the step that stopped it: 0 for no row affected, -2 when dbWrite caught an exception, or
    ''' any other row count. udtHoldT is passed ByRef but is not changed here, while lstHoldM items
    ''' are rewritten in place.
    ''' </summary>
    Public Function Insert(ByVal lstHoldM As List(Of Data_M), ByRef udtHoldT As Data_T) As Integer
        Dim intRtn As Integer = -1
        Dim dbTransaction As System.Data.Common.DbTransaction = Nothing

        ' BeginTransaction sits outside any Try, so a failure here, such as a closed connection,
        ' propagates to the caller and nothing is written.
        dbTransaction = mobjCommDB.CommConnection.BeginTransaction()

        '持置情報F　ヘッダ登録
        intRtn = Insert_HoldT(udtHoldT, dbTransaction)
        ' Detail rows are attempted only when the header insert affected exactly one row;
        ' otherwise control falls straight through to the rollback.
        If intRtn = 1 Then
            '持置情報F　明細登録
            Dim udtM As Data_M
            ' With an empty list the loop never runs, intRtn stays 1 from the header insert, and
            ' the header alone is committed.
            For intXh As Integer = 0 To lstHoldM.Count - 1
                udtM = lstHoldM.Item(intXh)
                ' Data_M is a structure, so Item returns a copy; the copy gets the header's
                ' number, e.g. a detail key HOLDCD of 0 becomes 1005 when the header key holds
                ' 1005.
                udtM.udtKey.lngHOLDCD = udtHoldT.udtKey.lngHOLDCD '持置番号を上書き
                ' Writing the copy back is what makes the new HOLDCD visible in the caller's list;
                ' without it only the local copy would change.
                lstHoldM.Item(intXh) = udtM
                intRtn = Insert_HoldM(udtM, dbTransaction)
                ' Stops at the first detail that did not affect exactly one row, so later details
                ' are never sent; items already rewritten above keep the new HOLDCD even though
                ' the rollback undoes their rows.
                If intRtn <> 1 Then
                    Exit For
                End If
            Next
        End If

        ' Commit and rollback both depend on intRtn alone, so any non-1 result from the header or
        ' a detail undoes the header row as well.
        If intRtn = 1 Then
            dbTransaction.Commit()
        Else
            dbTransaction.Rollback()
        End If

        Return intRtn
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil.
    ''' </summary>
    Private Function SqlStr(ByVal strValue As String) As String
        Return Replace(strValue, "'", "''")
    End Function

    ''' <summary>
    ''' Builds one INSERT for HOLDTZM from a detail structure and runs it inside the caller's
    ''' transaction, returning dbWrite's result. The column list and the VALUES list each hold 62
    ''' entries and are paired purely by position, so a column added or moved in one list must be
    ''' added or moved at the same place in the other.
    ''' </summary>
    Private Function Insert_HoldM(ByVal udtM As Data_M, ByVal dbTransaction As System.Data.Common.DbTransaction) As Integer
        Dim strSQL As New System.Text.StringBuilder
        Dim intResult As Integer = -1
        strSQL.AppendLine(" insert into HOLDTZM ( ")
        strSQL.AppendLine("  KAISYA ")
        strSQL.AppendLine(" ,S_DATE ")
        strSQL.AppendLine(" ,HOLDCD ")
        strSQL.AppendLine(" ,TENPO  ")
        strSQL.AppendLine(" ,REGNO  ")
        strSQL.AppendLine(" ,DENP   ")
        strSQL.AppendLine(" ,GYO")
        strSQL.AppendLine(" ,KYAKU")
        strSQL.AppendLine(" ,HANBI")
        strSQL.AppendLine(" ,TANTO")
        strSQL.AppendLine(" ,UDATE")
        strSQL.AppendLine(" ,UTIME")
        strSQL.AppendLine(" ,KYKSO")
        strSQL.AppendLine(" ,JAN")
        strSQL.AppendLine(" ,SYOHN_NM")
        strSQL.AppendLine(" ,BUMON")
        strSQL.AppendLine(" ,BUMON_NM")
        strSQL.AppendLine(" ,BUNRI")
        strSQL.AppendLine(" ,TAX_KUBN")
        strSQL.AppendLine(" ,TAX_RITU")
        strSQL.AppendLine(" ,TAX_HASU")
        strSQL.AppendLine(" ,UKIN")
        strSQL.AppendLine(" ,UKINS")
        strSQL.AppendLine(" ,URKIN_N")
        strSQL.AppendLine(" ,URKIN")
        strSQL.AppendLine(" ,URKINS")
        strSQL.AppendLine(" ,TAX_KIN")
        strSQL.AppendLine(" ,NEBIKI_HASU")
        strSQL.AppendLine(" ,NEBI_KIN")
        strSQL.AppendLine(" ,WARI_RITU")
        strSQL.AppendLine(" ,WARIBI_KIN")
        strSQL.AppendLine(" ,NEWARIBI_KIN")
        strSQL.AppendLine(" ,URKIN1")
        strSQL.AppendLine(" ,KOSU")
        strSQL.AppendLine(" ,URKEI1")
        strSQL.AppendLine(" ,NEBIKI")
        strSQL.AppendLine(" ,WARIBIKI")
        strSQL.AppendLine(" ,NEWARIBIKI_N")
        strSQL.AppendLine(" ,NEWARIBIKI")
        strSQL.AppendLine(" ,NEWARIBIKIS")
        strSQL.AppendLine(" ,URKEI2")
        strSQL.AppendLine(" ,URKEI")
        strSQL.AppendLine(" ,URKEIS")
        strSQL.AppendLine(" ,TAX")
        strSQL.AppendLine(" ,BIHEN_FLG")
        strSQL.AppendLine(" ,SYOHN_UKIN")
        strSQL.AppendLine(" ,SYOHN_UKINS")
        strSQL.AppendLine(" ,TOKUBAI")
        strSQL.AppendLine(" ,MIX")
        strSQL.AppendLine(" ,MIX_NM")
        strSQL.AppendLine(" ,DKIN")
        strSQL.AppendLine(" ,DKEI")
        strSQL.AppendLine(" ,SIIRE")
        strSQL.AppendLine(" ,HINBAN")
        strSQL.AppendLine(" ,SETDATE")
        strSQL.AppendLine(" ,TNMTNO")
        strSQL.AppendLine(" ,PGMID")
        strSQL.AppendLine(" ,TAXNO")
        strSQL.AppendLine(" ,TAXRATE")
        strSQL.AppendLine(" ,TAXNO_D")
        strSQL.AppendLine(" ,TAXRATE_D")
        strSQL.AppendLine(" ,TAXSWITCHFLAG")
        '[M070]↑↑↑
        strSQL.AppendLine(" ) VALUES ( ")
        ' Numeric fields are appended unquoted through VB string conversion; the four text fields
        ' (SYOHN_NM, BUMON_NM, MIX_NM, HINBAN) and PGMID are wrapped in quotes after SqlStr.
        strSQL.AppendLine("  " & udtM.udtKey.intKAISYA)
        strSQL.AppendLine(" ," & udtM.udtKey.intS_DATE)
        strSQL.AppendLine(" ," & udtM.udtKey.lngHOLDCD)
        strSQL.AppendLine(" ," & udtM.udtKey.intTENPO)
        strSQL.AppendLine(" ," & udtM.udtKey.intREGNO)
        strSQL.AppendLine(" ," & udtM.udtKey.intDENP)
        strSQL.AppendLine(" ," & udtM.intGYO)
        strSQL.AppendLine(" ," & udtM.lngKYAKU)
        strSQL.AppendLine(" ," & udtM.intHANBI)
        strSQL.AppendLine(" ," & udtM.lngTANTO)
        strSQL.AppendLine(" ," & udtM.intUDATE)
        strSQL.AppendLine(" ," & udtM.intUTIME)
        strSQL.AppendLine(" ," & udtM.intKYKSO)
        strSQL.AppendLine(" ," & udtM.lngJAN)
        strSQL.AppendLine(" ,'" & SqlStr(udtM.strSYOHN_NM) & "'")
        strSQL.AppendLine(" ," & udtM.intBUMON)
        strSQL.AppendLine(" ,'" & SqlStr(udtM.strBUMON_NM) & "'")
        strSQL.AppendLine(" ," & udtM.intBUNRI)
        strSQL.AppendLine(" ," & udtM.intTAX_KUBN)
        strSQL.AppendLine(" ," & udtM.intTAX_RITU)
        strSQL.AppendLine(" ," & udtM.intTAX_HASU)
        strSQL.AppendLine(" ," & udtM.decUKIN)
        strSQL.AppendLine(" ," & udtM.decUKINS)
        strSQL.AppendLine(" ," & udtM.decURKIN_N)
        strSQL.AppendLine(" ," & udtM.decURKIN)
        strSQL.AppendLine(" ," & udtM.decURKINS)
        strSQL.AppendLine(" ," & udtM.intTAX_KIN)
        strSQL.AppendLine(" ," & udtM.intNEBIKI_HASU)
        strSQL.AppendLine(" ," & udtM.intNEBI_KIN)
        strSQL.AppendLine(" ," & udtM.intWARI_RITU)
        strSQL.AppendLine(" ," & udtM.intWARIBI_KIN)
        strSQL.AppendLine(" ," & udtM.intNEWARIBI_KIN)
        strSQL.AppendLine(" ," & udtM.intURKIN1)
        strSQL.AppendLine(" ," & udtM.decKOSU)
        strSQL.AppendLine(" ," & udtM.intURKEI1)
        strSQL.AppendLine(" ," & udtM.intNEBIKI)
        strSQL.AppendLine(" ," & udtM.intWARIBIKI)
        strSQL.AppendLine(" ," & udtM.intNEWARIBIKI_N)
        strSQL.AppendLine(" ," & udtM.intNEWARIBIKI)
        strSQL.AppendLine(" ," & udtM.intNEWARIBIKIS)
        strSQL.AppendLine(" ," & udtM.intURKEI2)
        strSQL.AppendLine(" ," & udtM.intURKEI)
        strSQL.AppendLine(" ," & udtM.intURKEIS)
        strSQL.AppendLine(" ," & udtM.intTAX)
        strSQL.AppendLine(" ," & udtM.intBIHEN_FLG)
        strSQL.AppendLine(" ," & udtM.intSYOHN_UKIN)
        strSQL.AppendLine(" ," & udtM.intSYOHN_UKINS)
        strSQL.AppendLine(" ," & udtM.intTOKUBAI)
        strSQL.AppendLine(" ," & udtM.intMIX)
        strSQL.AppendLine(" ,'" & SqlStr(udtM.strMIX_NM) & "'")
        strSQL.AppendLine(" ," & udtM.decDKIN)
        strSQL.AppendLine(" ," & udtM.intDKEI)
        strSQL.AppendLine(" ," & udtM.intSIIRE)
        strSQL.AppendLine(" ,'" & SqlStr(udtM.strHINBAN) & "'")
        strSQL.AppendLine(" ," & udtM.intSETDATE)
        strSQL.AppendLine(" ," & udtM.intTNMTNO)
        strSQL.AppendLine(" ,'" & SqlStr(udtM.strPGMID) & "'")
        strSQL.AppendLine(" ," & udtM.intTAXNO)
        strSQL.AppendLine(" ," & udtM.decTAXRATE)
        strSQL.AppendLine(" ," & udtM.intTAXNO_D)
        strSQL.AppendLine(" ," & udtM.decTAXRATE_D)
        strSQL.AppendLine(" ," & udtM.intTAXSWITCHFLAG)
        '[M070]↑↑↑
        strSQL.AppendLine("  ) ")

        ' Passing the transaction enlists this command in Insert's transaction, so its row is kept
        ' or undone together with the header.
        intResult = dbWrite(strSQL.ToString(), dbTransaction)

        Return intResult
    End Function

    ''' <summary>
    ''' Builds one INSERT for HOLDTZT from a header structure and runs it inside the caller's
    ''' transaction, returning dbWrite's result. The 27 columns and 27 values are paired by
    ''' position. Data_T fields such as dteSEISAN_DATE, intSEISAN_KOSU, intSEISAN_URKEI,
    ''' dteDEL_DATE, dteSET_DATE and dteHEN_DATE are not written by this statement.
    ''' </summary>
    Private Function Insert_HoldT(ByVal udtT As Data_T, ByVal dbTransaction As System.Data.Common.DbTransaction) As Integer
        Dim strSQL As New System.Text.StringBuilder
        Dim intResult As Integer = -1

        strSQL.AppendLine(" insert into HOLDTZT ( ")
        strSQL.AppendLine("  KAISYA ")
        strSQL.AppendLine(" ,S_DATE ")
        strSQL.AppendLine(" ,HOLDCD ")
        strSQL.AppendLine(" ,TENPO  ")
        strSQL.AppendLine(" ,REGNO  ")
        strSQL.AppendLine(" ,DENP   ")
        strSQL.AppendLine(" ,KUBN      ")
        strSQL.AppendLine(" ,KYAKU     ")
        strSQL.AppendLine(" ,HANBI     ")
        strSQL.AppendLine(" ,TANTO     ")
        strSQL.AppendLine(" ,UDATE     ")
        strSQL.AppendLine(" ,UTIME     ")
        strSQL.AppendLine(" ,KYKSO     ")
        strSQL.AppendLine(" ,TAX_HOW   ")
        strSQL.AppendLine(" ,TAX_RITU  ")
        strSQL.AppendLine(" ,TOTAL_GYO ")
        strSQL.AppendLine(" ,TOTAL_KOSU")
        strSQL.AppendLine(" ,TOTAL_URKEI")
        strSQL.AppendLine(" ,SEISAN_SDATE")
        strSQL.AppendLine(" ,SEISAN_REGNO")
        strSQL.AppendLine(" ,SEISAN_DENP")
        strSQL.AppendLine(" ,DEL_TNMT  ")
        strSQL.AppendLine(" ,SETDATE   ")
        strSQL.AppendLine(" ,TNMTNO    ")
        strSQL.AppendLine(" ,PGMID     ")
        '[M091]↓↓↓
        strSQL.AppendLine(" ,TEIKEICD  ")
        strSQL.AppendLine(" ,TEIKEIKINCD")
        '[M091]↑↑↑
        strSQL.AppendLine(" ) VALUES ( ")
        strSQL.AppendLine("  " & udtT.udtKey.intKAISYA)
        strSQL.AppendLine(" ," & udtT.udtKey.intS_DATE)
        strSQL.AppendLine(" ," & udtT.udtKey.lngHOLDCD)
        strSQL.AppendLine(" ," & udtT.udtKey.intTENPO)
        strSQL.AppendLine(" ," & udtT.udtKey.intREGNO)
        strSQL.AppendLine(" ," & udtT.udtKey.intDENP)
        strSQL.AppendLine(" ," & udtT.intKUBN)
        strSQL.AppendLine(" ," & udtT.lngKYAKU)
        strSQL.AppendLine(" ," & udtT.intHANBI)
        strSQL.AppendLine(" ," & udtT.lngTANTO)
        strSQL.AppendLine(" ," & udtT.intUDATE)
        strSQL.AppendLine(" ," & udtT.intUTIME)
        strSQL.AppendLine(" ," & udtT.intKYKSO)
        strSQL.AppendLine(" ," & udtT.intTAX_HOW)
        strSQL.AppendLine(" ," & udtT.intTAX_RITU)
        strSQL.AppendLine(" ," & udtT.intTOTAL_GYO)
        strSQL.AppendLine(" ," & udtT.intTOTAL_KOSU)
        strSQL.AppendLine(" ," & udtT.intTOTAL_URKEI)
        strSQL.AppendLine(" ," & udtT.intSEISAN_SDATE)
        strSQL.AppendLine(" ," & udtT.intSEISAN_REGNO)
        strSQL.AppendLine(" ," & udtT.intSEISAN_DENP)
        ' DEL_TNMT, PGMID, TEIKEICD and TEIKEIKINCD are the quoted text values; every other value
        ' here is numeric and unquoted.
        strSQL.AppendLine(" ,'" & SqlStr(udtT.strDEL_TNMT) & "'")
        strSQL.AppendLine(" ," & udtT.intSETDATE)
        strSQL.AppendLine(" ," & udtT.intTNMTNO)
        strSQL.AppendLine(" ,'" & SqlStr(udtT.strPGMID) & "'")
        '[M091]↓↓↓
        strSQL.AppendLine(" ,'" & SqlStr(udtT.strTEIKEICD) & "'")
        strSQL.AppendLine(" ,'" & SqlStr(udtT.strTEIKEIKINCD) & "'")
        '[M091]↑↑↑
        strSQL.AppendLine("  ) ")
        intResult = dbWrite(strSQL.ToString(), dbTransaction)

        Return intResult
    End Function

    ''' <summary>
    ''' Sets HEN_DAT, TNMTNO, PGMID and KUBN on header rows and returns the affected row count, 0
    ''' when no row matched, or -2 from dbWrite on an exception. The WHERE clause uses KAISYA,
    ''' S_DATE, TENPO, REGNO and DENP but not HOLDCD, so every header row sharing those five values
    ''' is updated.
    ''' </summary>
    Public Function Update_Status(ByVal udtT As Data_T) As Integer
        Dim strSQL As New System.Text.StringBuilder
        Dim intResult As Integer = 0

        '一覧に反映済み
        strSQL.AppendLine("update HOLDTZT set")
        ' Now is turned into text by VB's default date conversion and quoted, so the stored text
        ' follows the running culture's date format.
        strSQL.AppendLine("  HEN_DAT = '" & Now & "'")
        strSQL.AppendLine(" ,TNMTNO  = " & udtT.intTNMTNO)
        strSQL.AppendLine(" ,PGMID   = '" & SqlStr(udtT.strPGMID) & "'")
        strSQL.AppendLine(" ,KUBN = " & udtT.intKUBN)
        strSQL.AppendLine("where KAISYA   = " & udtT.udtKey.intKAISYA)
        strSQL.AppendLine("  and S_DATE   = " & udtT.udtKey.intS_DATE)
        strSQL.AppendLine("  and TENPO    = " & udtT.udtKey.intTENPO)
        strSQL.AppendLine("  and REGNO    = " & udtT.udtKey.intREGNO)
        strSQL.AppendLine("  and DENP     = " & udtT.udtKey.intDENP)

        ' No transaction is passed, so the update runs as its own statement, separate from any
        ' Insert call.
        intResult = dbWrite(strSQL.ToString())

        Return intResult
    End Function

    ''' <summary>
    ''' Runs a non-query and returns ExecuteNonQuery's affected row count. The transaction is
    ''' optional; Insert_HoldT and Insert_HoldM pass theirs so their commands run inside it, and
    ''' Update_Status passes none.
    ''' </summary>
    Public Function dbWrite(ByVal strSQL As String, Optional ByVal dbTransaction As System.Data.Common.DbTransaction = Nothing) As Integer
        Dim intRtn As Integer = 0
        Dim ObjDBCmd As System.Data.Common.DbCommand

        ObjDBCmd = mobjCommDB.CommConnection.CreateCommand()

        Try
            With ObjDBCmd
                .CommandText = strSQL
                .Connection = mobjCommDB.CommConnection
                ' Update_Status leaves dbTransaction as Nothing, so Transaction is set only when a
                ' caller supplies one.
                If dbTransaction IsNot Nothing Then
                    ObjDBCmd.Transaction = dbTransaction
                End If
            End With

            intRtn = ObjDBCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' -2 can never be a row count, so Insert's check for 1 treats it as failure and rolls
            ' back; the SQL text and error message go to the error log instead of being thrown.
            intRtn = -2

            mobjCommDB.psbログ出力ERR_LOG("clsHold", ex.Message & "  SQL = " & strSQL, Nothing)

        End Try

        ' CreateCommand runs before the Try, so an exception there propagates, while one thrown
        ' inside the Try is caught above and the command is still disposed here.
        ObjDBCmd.Dispose()

        Return intRtn
    End Function

    ''' <summary>
    ''' Runs a query and returns 0 with dbReader set to the open reader, or -1 with dbReader left as
    ''' Nothing after logging the error; the caller must check the result before using the reader
    ''' and is responsible for closing it.
    ''' </summary>
    Public Function dbRead(ByVal strSQL As String, ByRef dbReader As System.Data.Common.DbDataReader) As Integer
        Dim intRtn As Integer = 0
        Dim ObjDBCmd As System.Data.Common.DbCommand

        ObjDBCmd = mobjCommDB.CommConnection.CreateCommand()
        ' Clearing dbReader first means a caller's earlier reader value is never returned on
        ' failure.
        dbReader = Nothing
        Try
            With ObjDBCmd
                .CommandText = strSQL
                .Connection = mobjCommDB.CommConnection
            End With

            dbReader = ObjDBCmd.ExecuteReader()
            intRtn = 0

        Catch ex As Exception
            intRtn = -1

            mobjCommDB.psbログ出力ERR_LOG("clsHold", ex.Message & "  SQL = " & strSQL, Nothing)

        End Try

        ObjDBCmd.Dispose()

        Return intRtn
    End Function

#Region "データ宣言"
    '---------------------------
    ' 持置　ヘッダ情報F　データ宣言
    '---------------------------
    '関数NEW用と統一させるためPublicに宣言。
    Public Structure Data_T
        ''' <summary>
        ''' Holds one HOLDTZT header row; udtKey supplies the six key columns, and only part of the
        ''' remaining fields is read by Insert_HoldT and Update_Status.
        ''' </summary>
        Public udtKey As Key                               'KEY
        ''' <summary>
        ''' Typed Long despite its prefix; written to KUBN by both Insert_HoldT and Update_Status.
        ''' </summary>
        Public intKUBN As Long
        Public lngKYAKU As Long
        Public intHANBI As Integer
        ''' <summary>
        ''' Typed Integer here, while the same-named field in Data_M is Long.
        ''' </summary>
        Public lngTANTO As Integer
        Public intUDATE As Integer
        Public intUTIME As Integer
        Public intKYKSO As Integer
        Public intTAX_HOW As Integer
        Public intTAX_RITU As Integer
        Public intTOTAL_GYO As Integer
        Public intTOTAL_KOSU As Integer
        Public intTOTAL_URKEI As Integer
        ''' <summary>
        ''' This and the other Date fields of this structure are not read anywhere in this class.
        ''' </summary>
        Public dteSEISAN_DATE As Date
        Public intSEISAN_SDATE As Integer
        Public intSEISAN_REGNO As Integer
        Public intSEISAN_DENP As Integer
        Public intSEISAN_KOSU As Integer
        Public intSEISAN_URKEI As Integer
        Public dteDEL_DATE As Date
        Public strDEL_TNMT As String
        Public intSETDATE As Integer
        Public dteSET_DATE As Date
        Public dteHEN_DATE As Date
        Public intTNMTNO As Integer
        Public strPGMID As String
        '[M091]↓↓↓
        Public strTEIKEICD As String
        Public strTEIKEIKINCD As String
        '[M091]↑↑↑
    End Structure

    ''' <summary>
    ''' Holds one HOLDTZM detail row; Insert_HoldM writes every field here except dteSET_DATE,
    ''' dteHEN_DATE, strTEIKEICD and strTEIKEIKINCD.
    ''' </summary>
    Public Structure Data_M
        Public udtKey As Key
        Public intGYO As Integer
        Public lngKYAKU As Long
        Public intHANBI As Integer
        Public lngTANTO As Long
        Public intUDATE As Integer
        Public intUTIME As Integer
        Public intKYKSO As Integer
        Public lngJAN As Long
        Public strSYOHN_NM As String
        Public intBUMON As Integer
        Public strBUMON_NM As String
        Public intBUNRI As Integer
        Public intTAX_KUBN As Integer
        Public intTAX_RITU As Integer
        Public intTAX_HASU As Integer
        Public decUKIN As Decimal
        Public decUKINS As Decimal
        Public decURKIN_N As Decimal
        Public decURKIN As Decimal
        Public decURKINS As Decimal
        Public intTAX_KIN As Integer
        Public intNEBIKI_HASU As Integer
        Public intNEBI_KIN As Integer
        Public intWARI_RITU As Integer
        Public intWARIBI_KIN As Integer
        Public intNEWARIBI_KIN As Integer
        Public intURKIN1 As Integer 'UWORK
        Public decKOSU As Decimal
        Public intURKEI1 As Integer
        Public intNEBIKI As Integer
        Public intWARIBIKI As Integer
        Public intNEWARIBIKI_N As Integer
        Public intNEWARIBIKI As Integer
        Public intNEWARIBIKIS As Integer
        Public intURKEI2 As Integer
        Public intURKEI As Integer
        Public intURKEIS As Integer
        Public intTAX As Integer
        Public intBIHEN_FLG As Integer
        Public intSYOHN_UKIN As Integer
        Public intSYOHN_UKINS As Integer
        Public intTOKUBAI As Integer
        Public intMIX As Integer
        Public strMIX_NM As String
        Public decDKIN As Decimal
        Public intDKEI As Integer
        Public intSIIRE As Integer
        Public strHINBAN As String
        Public intSETDATE As Integer
        Public dteSET_DATE As Date
        Public dteHEN_DATE As Date
        Public intTNMTNO As Integer
        Public strPGMID As String
        Public intTAXNO As Integer
        Public decTAXRATE As Decimal
        ''' <summary>
        ''' Typed Decimal despite its prefix; written as an unquoted number to TAXNO_D.
        ''' </summary>
        Public intTAXNO_D As Decimal
        Public decTAXRATE_D As Decimal
        Public intTAXSWITCHFLAG As Integer
        '[M091]↓↓↓
        Public strTEIKEICD As String
        Public strTEIKEIKINCD As String
        '[M091]↑↑↑
    End Structure

    ''' <summary>
    ''' Key shared by header and detail rows; Insert copies the header's lngHOLDCD into each detail
    ''' key, while Update_Status matches rows on every field except lngHOLDCD.
    ''' </summary>
    Public Structure Key
        Public intKAISYA As Integer     '会社コード
        Public intS_DATE As Integer     '日付
        ''' <summary>
        ''' The only Long in the key; it is the value copied from the header onto each detail row
        ''' before the detail insert.
        ''' </summary>
        Public lngHOLDCD As Long    '持置きNO
        Public intTENPO As Integer      '店舗
        Public intREGNO As Integer      'レジ番号(端末番号)
        Public intDENP As Integer       '伝票番号
    End Structure
#End Region
End Class
