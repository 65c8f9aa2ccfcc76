Imports System.Data.Common

Namespace clsTNAT

    ''' <summary>Writes a stocktake (棚卸) slip into TNATZ.</summary>
    Public Class ClsTNAT

        ''' <summary>Slip key: each TNATZ row carries it.</summary>
        Public Structure Data_Key
            ''' <summary>
            ''' intKAISYA here is part of the row key, while mintKaisya below feeds only
            ''' fncSlipColumns, so callers set both.
            ''' </summary>
            Public intKAISYA As Integer
            Public intTENPO As Integer
            Public intKUBN As Integer
            Public intHTNO As Integer
            Public intDENP As Integer
        End Structure

        ''' <summary>A counted line or a set component (told apart by BGYO); one TNATZ row each.</summary>
        Public Structure Data_M
            Public intLine As Integer
            Public intGYO As Integer
            Public intBGYO As Integer
            Public intMKUBN As Integer
            Public intSDATE As Integer
            Public intSTIME As Integer
            Public intTANA As Integer
            Public lngTANTO As Long
            Public intSIIRE As Integer
            Public intMAKER As Integer
            Public intBUMON As Integer
            Public lngJAN As Long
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
            Public intSKUBN As Integer
            Public intTNAERR As Integer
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
            Public intJAN_Flag As Integer
            Public strNAME As String
            Public strCOLONAME As String
            Public strSIZENAME As String
            Public intSIRTAX As Integer
            Public intSSDATE As Integer
            Public intESDATE As Integer
            Public intHINBAN_N As Integer
            Public intCOLOR_N As Integer
            ''' <summary>
            ''' Callers fill these tax number and rate pairs; this class computes nothing from them
            ''' and only passes the structure on to the insert.
            ''' </summary>
            Public intTAXNO As Integer
            Public decTAXRATE As Decimal
            Public intTAXNO_D As Integer
            Public decTAXRATE_D As Decimal
        End Structure

        ''' <summary>The program's session, for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mudtKey As Data_Key
        ''' <summary>Lines 1..mintM_udt_Max (element 0 unused).</summary>
        Public mudtM As Data_M()
        ''' <summary>Set components 1..mintMB_udt_Max (element 0 unused).</summary>
        Public mudtMB As Data_M()
        ''' <summary>
        ''' These are the counts of filled elements in mudtM and mudtMB; element 0 is skipped, so
        ''' each array needs at least count + 1 elements, and a count of 0 writes nothing from that
        ''' array.
        ''' </summary>
        Public mintM_udt_Max As Integer
        Public mintMB_udt_Max As Integer
        Public mintKaisya As Integer
        ''' <summary>
        ''' Operator, terminal and program id reach the rows only through fncSlipColumns; the lines'
        ''' own lngTANTO is a separate field.
        ''' </summary>
        Public mlngTANTO As Long
        Public mintTNMTNO As Integer
        Public mstrPGMID As String

        ''' <summary>
        ''' Set through SetCommConnection before FncTNATZ_Insert_Syori; both insert calls run on
        ''' this connection under the same objTran.
        ''' </summary>
        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Writes the lines and components, each with the key, in one transaction. True when all
        ''' were written; nothing is left behind otherwise.
        ''' </summary>
        Public Function FncTNATZ_Insert_Syori() As Boolean
            ' Column values are built once and shared by every line and component row of this
            ' slip.
            Dim objCols As Object() = fncSlipColumns(mintKaisya, mlngTANTO, mintTNMTNO, mstrPGMID)
            Return fncInTransaction(mobjConn, mobjcommDB, "clsTNAT", _
                Sub(objTran)
                    ' Only the key is merged into each row: unlike the purchase slip, no header
                    ' row is written, and both arrays go to TNATZ.
                    subInsertLines(mobjConn, objTran, "TNATZ", New Object() {mudtKey}, mudtM, mintM_udt_Max, objCols)
                    ' Components are written after all lines, through the same helper and into the
                    ' same table, so rows from both arrays sit under one slip key.
                    subInsertLines(mobjConn, objTran, "TNATZ", New Object() {mudtKey}, mudtMB, mintMB_udt_Max, objCols)
                End Sub)
        End Function

    End Class

End Namespace
