Imports System.Data.Common

Namespace clsTENPO

    ''' <summary>Store master TENPO: the store list of a company.</summary>
    Public Class mclsTENPO

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Company whose stores fncSQL_DataTable_Index_Get lists.</summary>
        Public mintKAISYA As Integer

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>Refills dtb (CD, NM) with the stores of mintKAISYA; the count, -1 when the query fails.</summary>
        Public Function fncSQL_DataTable_Index_Get(ByVal dtb As DataTable) As Integer
            Return fncFillCdNm(dtb, mobjConn, mobjcommDB, "clsTENPO", "SELECT CD, NM FROM TENPO WHERE KAISYA = @p0 ORDER BY CD", mintKAISYA)
        End Function

    End Class

End Namespace
