Imports System.Data.Common

Namespace clsHACF

    ''' <summary>Writes order lines (発注ファイル) into HACF.</summary>
    Public Class mclsHACF

        ''' <summary>An order line; one HACF row.</summary>
        Public Structure Data_M
            ''' <summary>
            ''' The caller fills every field of each line; nothing in this class sets or checks them
            ''' before they are written.
            ''' </summary>
            Public intKAISYA As Integer
            Public intTENPO As Integer
            Public intSDATE As Integer
            Public intNDATE As Integer
            Public intHDATE As Integer
            Public lngJAN As Long
            Public strJANNM As String
            Public intBUNRI As Integer
            Public intBUMON As Integer
            Public intSIIRE As Integer
            Public strSIIRENM As String
            Public lngTANTO As Long
            Public intKUBN As Integer
            Public intHAHOU As Integer
            Public intIKUBN As Integer
            Public intTAXKUBN As Integer
            Public intERFLAG As Integer
            Public decUKIN As Decimal
            Public decDKIN As Decimal
            Public decUKINS As Decimal
            Public decDKINS As Decimal
            Public decKOSU As Decimal
            Public intKOSI As Integer
            Public strMEMO1 As String
            Public strMEMO2 As String
            Public intHTNO As Integer
            Public intTNMTNO As Integer
            Public strPGMID As String
        End Structure

        ''' <summary>The program's session, for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Lines 1..mintM_udt_Max (element 0 unused).</summary>
        Public mudtM As Data_M()
        ''' <summary>
        ''' This count is passed with mudtM, and since element 0 is unused, mudtM needs at least
        ''' mintM_udt_Max + 1 elements.
        ''' </summary>
        Public mintM_udt_Max As Integer
        ''' <summary>
        ''' These four values go to fncSlipColumns as the columns shared by all lines of one call,
        ''' so they are set before FncHACFL_Insert_Syori.
        ''' </summary>
        Public mintKaisya As Integer
        Public mlngTANTO As Long
        Public mintTNMTNO As Integer
        Public mstrPGMID As String

        ''' <summary>
        ''' This stays Nothing until SetCommConnection is called, which has to happen before any
        ''' insert.
        ''' </summary>
        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>Writes the lines in one transaction. True when all were written; nothing is left behind otherwise.</summary>
        Public Function FncHACFL_Insert_Syori() As Boolean
            ' The shared columns are built once, outside the lambda, so every line written in the
            ' call gets the same values.
            Dim objCols As Object() = fncSlipColumns(mintKaisya, mlngTANTO, mintTNMTNO, mstrPGMID)
            ' HACF rows take an empty key-record array, unlike IDOTZ, which passes mudtKey; the
            ' lambda receives the transaction objTran, and the result of fncInTransaction is
            ' returned as is.
            Return fncInTransaction(mobjConn, mobjcommDB, "clsHACF", _
                Sub(objTran) subInsertLines(mobjConn, objTran, "HACF", New Object() {}, mudtM, mintM_udt_Max, objCols))
        End Function

    End Class

End Namespace
