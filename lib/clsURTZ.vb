Imports System.Data.Common

Namespace clsURTZ

    ''' <summary>
    ''' Sales (売上) slips: lines and set-component lines in URTZM, totals and tenders in URTZT.
    ''' A slip is the rows of company mintKaisya and the mudtKey fields S_DATE, TENPO, REGNO, KUBN,
    ''' DDATE, DENP and KYAKU; a KYAKU of 0 matches any customer (the program zeroes it to leave
    ''' the customer out of the duplicate check). CCD is not part of the slip key.
    ''' </summary>
    Public Class ClsURTZ

        ''' <summary>Slip key (URTZT/URTZM key columns).</summary>
        Public Structure Data_Key
            Public intKAISYA As Integer
            Public intS_DATE As Integer
            Public intTENPO As Integer
            Public intREGNO As Integer
            Public intKUBN As Integer
            Public lngKYAKU As Long
            Public lngCCD As Long
            Public intDDATE As Integer
            Public intDENP As Integer
        End Structure

        ''' <summary>One URTZM line (a set component when BGYO &gt; 0).</summary>
        Public Structure Data_M
            Public intGYO As Integer
            Public intBGYO As Integer
            Public intMKUBN As Integer
            Public lngTANTO As Long
            Public intSIIRE As Integer
            Public intMAKER As Integer
            Public intBUMON As Integer
            Public intKYKSU As Integer
            Public lngJAN As Long
            Public intMIX As Integer
            Public intITAK As Integer
            Public intTOKUBAI As Integer
            Public intTAXKUBN As Integer
            Public decKOSU As Decimal
            Public decDKIN As Decimal
            Public decDKINS As Decimal
            Public decUKIN As Decimal
            Public decUKINS As Decimal
            Public decURKIN As Decimal
            Public decURKINS As Decimal
            Public decDKEI As Decimal
            Public decDKEIS As Decimal
            Public decUKEI As Decimal
            Public decUKEIS As Decimal
            Public decURKEN As Decimal
            Public decURKES As Decimal
            Public intNKUBN As Integer
            Public decNEBK As Decimal
            Public decNEBKS As Decimal
            Public decSKEIANBN As Decimal
            Public decMIXANBN As Decimal
            Public decTAXANBN As Decimal
            Public intKYKSO As Integer
            Public intKYKSO1 As Integer
            Public intUTIME As Integer
            Public intZKOSIN As Integer
            Public strHINBAN As String
            Public intCOLONO As Integer
            Public intSIZENO As Integer
            Public intKISETU As Integer
            Public intKIKAKCD1 As Integer
            Public intKIKAKCD2 As Integer
            Public intKIKAKCD3 As Integer
            Public intKIKAKCD4 As Integer
            Public intKIKAKCD5 As Integer
            Public intKIKAKCD6 As Integer
            Public intHINKUBN1 As Integer
            Public intHINKUBN2 As Integer
            Public intGENKA As Integer
            Public intPRES As Integer
            Public strNAME As String
            Public strCOLONAME As String
            Public strSIZENAME As String
            Public intSIRTAX As Integer
            Public intHINBAN_N As Integer
            Public intCOLOR_N As Integer
            Public intCLASS As Integer
            Public decTAXRATE As Decimal
            Public intTAXNO_D As Integer
            Public decTAXRATE_D As Decimal
            Public intTAXNO As Integer
            Public intTAXSWITCHFLAG As Integer
            ''' <summary>Working: position in mudtM of the line (of the set line, for a component).</summary>
            Public intLine As Integer
            Public intJAN_Flag As Integer
            Public intchkDelete As Integer
            Public lngJan_Old As Long
            Public decZKOSU_Old As Decimal
            Public decZDKEI_Old As Decimal
            Public decZUKEI_Old As Decimal
        End Structure

        ''' <summary>One URTZT row: the total (DKUBN 0), a tender or another record kind.</summary>
        Public Structure Data_T
            Public intGYO As Integer
            Public lngTANTO As Long
            Public intKYKSO As Integer
            Public intUTIME As Integer
            Public intDKUBN As Integer
            Public DecDATA1 As Decimal
            Public DecDATA2 As Decimal
            Public DecDATA3 As Decimal
            Public DecDATA4 As Decimal
            Public DecDATA5 As Decimal
            Public DecDATA6 As Decimal
            Public DecDATA7 As Decimal
            Public DecDATA8 As Decimal
            Public DecDATA9 As Decimal
            Public DecDATA10 As Decimal
            Public DecDATA11 As Decimal
            Public DecDATA12 As Decimal
            Public DecDATA13 As Decimal
            Public strMEMO1 As String
            Public strMEMO2 As String
        End Structure

        Private Const C_PGMID As String = "clsURTZ"

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        Private mobjConn As DbConnection

        Public mudtKey As Data_Key
        ''' <summary>Lines, 1-based (element 0 unused).</summary>
        Public mudtM As Data_M() = New Data_M(0) {}
        ''' <summary>Set-component lines, 1-based (element 0 unused).</summary>
        Public mudtMB As Data_M() = New Data_M(0) {}
        ''' <summary>Totals and tenders, 1-based (element 0 unused).</summary>
        Public mudtT As Data_T() = New Data_T(0) {}
        Public mintKaisya As Integer
        Public mintM_udt_Max As Integer
        Public mintMB_udt_Max As Integer
        Public mintT_udt_Max As Integer
        ''' <summary>Lines read by FncURTZ_DATA_Get.</summary>
        Public mintM_Raed_Max As Integer
        ''' <summary>Clerk written on rows that carry none of their own.</summary>
        Public mlngTANTO As Long
        Public mintTNMTNO As Integer
        Public mstrPGMID As String = ""
        ''' <summary>
        ''' True: writing a slip must leave the customer master (KMF) alone, the program updates it
        ''' itself. This class never writes KMF, so it holds either way.
        ''' </summary>
        Public mblnKmfUpdate禁止 As Boolean

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Number of stored URTZT and URTZM rows of the slip of mudtKey: 0 none, -1 when the query
        ''' fails. blnFlag has no effect (the program passes False).
        ''' </summary>
        Public Function FncURTZ_Check(ByVal blnFlag As Boolean) As Integer
            Try
                Dim strWhere As String = fncKeyWhere()
                Dim row As Dictionary(Of String, Object) = fncReadRow(mobjConn, _
                    "SELECT (SELECT COUNT(*) FROM URTZT" & strWhere & ") + (SELECT COUNT(*) FROM URTZM" & strWhere & ") AS CNT", _
                    fncKeyValues())
                Return fncInt(row, "CNT")
            Catch ex As Exception
                subLog("FncURTZ_Check " & ex.Message)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Writes the slip in one transaction: lines mudtM(1..mintM_udt_Max), components
        ''' mudtMB(1..mintMB_udt_Max) (none when blnReadOnly, a slip without lines) and totals
        ''' mudtT(1..mintT_udt_Max), each with the key, company, terminal, program id and today's
        ''' dates. A component takes the GYO of its set line (its intLine). True when all is written.
        ''' </summary>
        Public Function FncURTZ_Insert_Syori(ByVal blnReadOnly As Boolean) As Boolean
            Dim dtNow As DateTime = DateTime.Now
            Dim objExtra() As Object = {"KAISYA", mintKaisya, "SETDATE", CInt(dtNow.ToString("yyyyMMdd")), "HENDATE", 0, _
                                        "DELDATE", 0, "KOSDATE", CInt(dtNow.ToString("yyyyMMdd")), _
                                        "KOSTIME", CInt(dtNow.ToString("HHmmss")), "TNMTNO", mintTNMTNO, "PGMID", mstrPGMID}
            Return fncInTransaction(mobjConn, mobjcommDB, "clsURTZ.FncURTZ_Insert_Syori", _
                Sub(objTran As DbTransaction)
                    If Not blnReadOnly Then
                        For i As Integer = 1 To mintM_udt_Max
                            subInsertM(objTran, mudtM(i), objExtra)
                        Next
                        For i As Integer = 1 To mintMB_udt_Max
                            Dim udtB As Data_M = mudtMB(i)
                            If udtB.intLine >= 1 AndAlso udtB.intLine <= mintM_udt_Max Then udtB.intGYO = mudtM(udtB.intLine).intGYO
                            subInsertM(objTran, udtB, objExtra)
                        Next
                    End If
                    For i As Integer = 1 To mintT_udt_Max
                        Dim udtT As Data_T = mudtT(i)
                        If udtT.lngTANTO = 0 Then udtT.lngTANTO = mlngTANTO
                        fncInsertRecord(mobjConn, objTran, "URTZT", New Object() {mudtKey, udtT}, objExtra)
                    Next
                End Sub)
        End Function

        ''' <summary>
        ''' Loads the stored slip of mudtKey: lines into mudtM, components into mudtMB, totals into
        ''' mudtT (each 1-based, with their Max fields; mintM_Raed_Max = lines read). True when found.
        ''' </summary>
        Public Function FncURTZ_DATA_Get() As Boolean
            Try
                Dim lstM As List(Of Dictionary(Of String, Object)) = fncReadRows(mobjConn, "SELECT * FROM URTZM" & fncKeyWhere() & " ORDER BY GYO, BGYO", fncKeyValues())
                Dim lstT As List(Of Dictionary(Of String, Object)) = fncReadRows(mobjConn, "SELECT * FROM URTZT" & fncKeyWhere() & " ORDER BY GYO", fncKeyValues())
                If lstM.Count = 0 AndAlso lstT.Count = 0 Then Return False
                mudtM = fncRecords(Of Data_M)(lstM.Where(Function(r) fncInt(r, "BGYO") = 0))
                mudtMB = fncRecords(Of Data_M)(lstM.Where(Function(r) fncInt(r, "BGYO") <> 0))
                mudtT = fncRecords(Of Data_T)(lstT)
                mintM_udt_Max = mudtM.Length - 1
                mintMB_udt_Max = mudtMB.Length - 1
                mintT_udt_Max = mudtT.Length - 1
                mintM_Raed_Max = mintM_udt_Max
                Return True
            Catch ex As Exception
                subLog("FncURTZ_DATA_Get " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the slip of mudtKey (its URTZM and URTZT rows) in one transaction. True when done.
        ''' blnFlag has no effect (the program passes True).
        ''' </summary>
        Public Function FncURTZ_Delete_Syori(ByVal blnFlag As Boolean) As Boolean
            Return fncInTransaction(mobjConn, mobjcommDB, "clsURTZ.FncURTZ_Delete_Syori", _
                Sub(objTran As DbTransaction)
                    For Each strTable As String In {"URTZM", "URTZT"}
                        Using cmd As DbCommand = fncCommand(mobjConn, objTran, "DELETE FROM " & strTable & fncKeyWhere(), fncKeyValues())
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                End Sub)
        End Function

        ''' <summary>Runs the program's SELECT into dtb. The row count, -1 when it fails.</summary>
        Public Function FncSQL_DataTable_EXEC(ByVal strSQL As String, ByVal dtb As DataTable) As Integer
            Try
                Using cmd As DbCommand = fncCommand(mobjConn, Nothing, strSQL)
                    Using dr As DbDataReader = cmd.ExecuteReader()
                        dtb.Load(dr)
                    End Using
                End Using
                Return dtb.Rows.Count
            Catch ex As Exception
                subLog("FncSQL_DataTable_EXEC " & ex.Message & " " & strSQL)
                Return -1
            End Try
        End Function

        ''' <summary>The slip condition; its values are fncKeyValues (KYAKU 0 matches any customer).</summary>
        Private Function fncKeyWhere() As String
            Return " WHERE KAISYA = @p0 AND S_DATE = @p1 AND TENPO = @p2 AND REGNO = @p3 AND KUBN = @p4" & _
                   " AND DDATE = @p5 AND DENP = @p6 AND (@p7 = 0 OR KYAKU = @p7)"
        End Function

        Private Function fncKeyValues() As Object()
            With mudtKey
                Return New Object() {mintKaisya, .intS_DATE, .intTENPO, .intREGNO, .intKUBN, .intDDATE, .intDENP, .lngKYAKU}
            End With
        End Function

        ''' <summary>
        ''' Writes one URTZM row; a line without its own clerk gets mlngTANTO. Its sales amounts
        ''' (URKEN, URKES) also go into the line totals URKEI and URKEIS, which the sales CSV reads.
        ''' </summary>
        Private Sub subInsertM(ByVal objTran As DbTransaction, ByVal udtM As Data_M, ByVal objExtra() As Object)
            If udtM.lngTANTO = 0 Then udtM.lngTANTO = mlngTANTO
            fncInsertRecord(mobjConn, objTran, "URTZM", New Object() {mudtKey, udtM}, _
                objExtra.Concat(New Object() {"URKEI", udtM.decURKEN, "URKEIS", udtM.decURKES}).ToArray())
        End Sub

        ''' <summary>Rows as a 1-based array of records (element 0 unused).</summary>
        Private Function fncRecords(Of T)(ByVal rows As IEnumerable(Of Dictionary(Of String, Object))) As T()
            Return New T() {Nothing}.Concat(rows.Select(Function(r) fncReadRecord(Of T)(r))).ToArray()
        End Function

        Private Sub subLog(ByVal strMsg As String)
            If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR(C_PGMID, strMsg, Nothing)
        End Sub

    End Class

End Namespace
