Imports System.Data.Common

Namespace clsSITZ

    ''' <summary>
    ''' Writes a purchase (仕入) or return (返品) slip: its header and totals into SITZT, its lines
    ''' and set components into SITZM.
    ''' </summary>
    Public Class ClsSITZ

        ''' <summary>Slip key: the header and each line carry it.</summary>
        Public Structure Data_Key
            ''' <summary>
            ''' The same seven values go on the SITZT header and on every SITZM line and component,
            ''' so all rows of one slip share them; set them before calling FncSITZ_Insert_Syori.
            ''' </summary>
            Public intS_DATE As Integer
            Public intTENPO As Integer
            Public intKUBN As Integer
            Public intSIIRE As Integer
            Public intCYOUAI As Integer
            Public intDDATE As Integer
            Public intDENP As Integer
        End Structure

        ''' <summary>
        ''' A slip line or a set component; one SITZM row each. Callers number lines through intLine
        ''' (components take their parent's and are told apart by BGYO), which is stored as GYO.
        ''' </summary>
        Public Structure Data_M
            ''' <summary>
            ''' subInsertM writes this value, not intGYO, as the SITZM GYO column.
            ''' </summary>
            Public intLine As Integer
            Public intGYO As Integer
            Public intBGYO As Integer
            Public intMKUBN As Integer
            Public lngTANTO As Long
            Public intMAKER As Integer
            Public intBUMON As Integer
            Public lngJAN As Long
            Public intTOKUBAI As Integer
            Public intHAHOU As Integer
            Public intITAK As Integer
            Public intTAXKUBN As Integer
            Public decKOSU As Decimal
            Public decDKIN As Decimal
            Public decDKINS As Decimal
            Public decUKIN As Decimal
            Public decUKINS As Decimal
            Public decDKEI As Decimal
            Public decDKEIS As Decimal
            Public decUKEI As Decimal
            Public decUKEIS As Decimal
            Public intZKOSIN As Integer
            Public decDKINN As Decimal
            Public decUKINN As Decimal
            Public decDKEIN As Decimal
            Public decUKEIN As Decimal
            Public intchkDelete As Integer
            Public intERR As Integer
            Public intGENKA As Integer
            Public decTEIKA As Decimal
            Public intCOLOR_N As Integer
            Public strNAME As String
            Public decWDKIN As Decimal
            Public strSIZENAME As String
            Public intHINBAN_Flag As Integer
            Public intTAXNO As Integer
            Public decTAXRATE As Decimal
            Public intTAXNO_D As Integer
            Public decTAXRATE_D As Decimal
            ''' <summary>
            ''' intHSDate, intHTenpo, intHSiire, intHDenp and intHGyo locate the HACY order line
            ''' that FncSITZ_Insert_Syori updates, with the company taken from mintKaisya; an
            ''' intHGyo of 0 or below means the line makes no HACY update.
            ''' </summary>
            Public intHSDate As Integer
            Public intHTenpo As Integer
            Public intHSiire As Integer
            Public intHDenp As Integer
            Public intHGyo As Integer
            ''' <summary>
            ''' These values are written onto that HACY line: intHSIKosu is added to SIKOSU, while
            ''' intHSIDate, intHSIDenp and intHSIENDDate replace SIDATE, SIDENP and SIENDDATE.
            ''' </summary>
            Public intHSIDate As Integer
            Public intHSIKosu As Integer
            Public intHSIDenp As Integer
            Public intHSIENDDate As Integer
            Public strHINBAN As String
            Public intCOLONO As Integer
            Public intSIZENO As Integer
            Public intKISETU As Integer
            Public decKKEI As Decimal
            Public decKKEIS As Decimal
            Public decKKEIN As Decimal
            Public decPKEIN As Decimal
            Public intNDATE As Integer
            Public intNDATE1 As Integer
            Public intHINBAN_N As Integer
            Public intKIKAKCD1 As Integer
            Public intKIKAKCD2 As Integer
            Public intKIKAKCD3 As Integer
            Public intKIKAKCD4 As Integer
            Public intKIKAKCD5 As Integer
            Public intKIKAKCD6 As Integer
            Public intHINKUBN1 As Integer
            Public intHINKUBN2 As Integer
            Public intPRES As Integer
            Public intMGyo As Integer
            Public strCOLONAME As String
            Public strHINKUBNNM As String
            Public strKISETUNM As String
            Public strBUMONNM As String
            Public decTAGKOSU As Decimal
            Public intTAG_Flag As Integer
            Public intJAN_Flag As Integer
            Public intSIRTAX As Integer
            Public intLABELNO As Integer
            Public lngJan_Old As Long
            Public decZKOSU_Old As Decimal
            Public decZDKEI_Old As Decimal
            Public decZUKEI_Old As Decimal
        End Structure

        ''' <summary>Header and totals of the slip; its SITZT row.</summary>
        Public Structure Data_T
            Public intGYO As Integer
            Public intDENPR As Integer
            Public lngTANTO As Long
            Public decTKOSU As Decimal
            Public decTDKEI As Decimal
            Public decTDKEIS As Decimal
            Public decTDKEIN As Decimal
            Public decTUKEI As Decimal
            Public decTUKEIS As Decimal
            Public decTUKEIN As Decimal
            Public decSZEI_TAISYO_D As Decimal
            Public decSZEI_TAISYO_U As Decimal
            Public decUZEI_TAISYO_D As Decimal
            Public decUZEI_TAISYO_U As Decimal
            Public decHZEI_TAISYO_D As Decimal
            Public decHZEI_TAISYO_U As Decimal
            Public decNEBIKI As Decimal
            Public decSORYO As Decimal
            Public decTAXKIN As Decimal
            Public intITAK As Integer
            Public decSKEI As Decimal
            Public lngTEGATA As Long
            Public intTEDATE As Integer
            Public decTESURYO As Decimal
            Public lngZAN As Long
            Public strMEMO As String
            Public decTKKEI As Decimal
            Public decTKKEIS As Decimal
            Public decTKKEIN As Decimal
            Public decSZEI_TAISYO_K As Decimal
            Public decTPKEIN As Decimal
            Public decTAXKKIN As Decimal
        End Structure

        ''' <summary>The program's session, for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mudtKey As Data_Key
        ''' <summary>Lines 1..mintM_udt_Max (element 0 unused).</summary>
        Public mudtM As Data_M()
        ''' <summary>Set components 1..mintMB_udt_Max (element 0 unused).</summary>
        Public mudtMB As Data_M()
        Public mudtT As Data_T
        ''' <summary>
        ''' These counts bound subInsertM and the HACY loop; element 0 is skipped, so each array
        ''' needs at least count + 1 elements, and a count of 0 writes no rows from that array.
        ''' </summary>
        Public mintM_udt_Max As Integer
        Public mintMB_udt_Max As Integer
        ''' <summary>
        ''' Company passed to fncSlipColumns and used as KAISYA when locating the HACY line; the
        ''' slip key carries no company of its own.
        ''' </summary>
        Public mintKaisya As Integer
        ''' <summary>
        ''' Operator, terminal and program id reach the rows only through fncSlipColumns, which is
        ''' called once per insert.
        ''' </summary>
        Public mlngTANTO As Long
        Public mintTNMTNO As Integer
        Public mstrPGMID As String

        ''' <summary>
        ''' Set through SetCommConnection before any insert; every statement here runs on it and is
        ''' given the objTran of the lambda.
        ''' </summary>
        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Writes the header (key + mudtT), the lines and the components in one transaction, and
        ''' records on the HACY order line a MATE 2 line names (intHGyo) what it received. True
        ''' when all were written; nothing is left behind otherwise.
        ''' </summary>
        Public Function FncSITZ_Insert_Syori() As Boolean
            ' Built once and shared by the header, every line and every component, so these column
            ' values are the same across the whole slip.
            Dim objCols As Object() = fncSlipColumns(mintKaisya, mlngTANTO, mintTNMTNO, mstrPGMID)
            Return fncInTransaction(mobjConn, mobjcommDB, "clsSITZ", _
                Sub(objTran)
                    ' The order inside the transaction is header, then lines, then components,
                    ' then HACY updates; each command is given objTran, so they all belong to the
                    ' one transaction.
                    fncInsertRecord(mobjConn, objTran, "SITZT", New Object() {mudtKey, mudtT}, objCols)
                    subInsertM(objTran, mudtM, mintM_udt_Max, objCols)
                    ' Components go through the same routine as lines, so they too take GYO from
                    ' their own intLine.
                    subInsertM(objTran, mudtMB, mintMB_udt_Max, objCols)
                    ' Skip(1) drops the unused element 0 and Take bounds the walk to the filled
                    ' lines; components in mudtMB never update HACY. mudtM must not be Nothing
                    ' here, even when mintM_udt_Max is 0.
                    For Each udtM As Data_M In mudtM.Skip(1).Take(mintM_udt_Max).Where(Function(m) m.intHGyo > 0)
                        ' COALESCE makes a NULL SIKOSU count as 0, because NULL + n would stay
                        ' NULL. For example, NULL with 5 received gives 5, and a later slip with 3
                        ' gives 8. The date and slip number columns are overwritten, so they hold
                        ' the latest receipt.
                        fncCommand(mobjConn, objTran, "UPDATE HACY SET SIKOSU = COALESCE(SIKOSU, 0) + @p0, SIDATE = @p1, SIDENP = @p2, SIENDDATE = @p3" & _
                                   " WHERE KAISYA = @p4 AND S_DATE = @p5 AND TENPO = @p6 AND SIIRE = @p7 AND DENP = @p8 AND GYO = @p9", _
                                   udtM.intHSIKosu, udtM.intHSIDate, udtM.intHSIDenp, udtM.intHSIENDDate, _
                                   mintKaisya, udtM.intHSDate, udtM.intHTenpo, udtM.intHSiire, udtM.intHDenp, udtM.intHGyo).ExecuteNonQuery()
                    Next
                End Sub)
        End Function

        ''' <summary>Inserts lines 1..intMax into SITZM with the key, GYO taken from intLine.</summary>
        Private Sub subInsertM(ByVal objTran As DbTransaction, ByVal udtLines As Data_M(), ByVal intMax As Integer, ByVal objCols As Object())
            ' The loop runs no times when intMax is 0; udtLines must reach index intMax, or the
            ' access throws inside the transaction.
            For i As Integer = 1 To intMax
                ' Concat builds a fresh array for each row, so the shared objCols is not changed
                ' and each row gets only its own GYO pair.
                fncInsertRecord(mobjConn, objTran, "SITZM", New Object() {mudtKey, udtLines(i)}, _
                                objCols.Concat(New Object() {"GYO", udtLines(i).intLine}).ToArray())
            Next
        End Sub

    End Class

End Namespace
