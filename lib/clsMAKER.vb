Imports System.Data.Common

Namespace clsMAKER

    ''' <summary>Maker master MAKER: maker names and the maker list of a company.</summary>
    Public Class mclsMAKER

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Company of fncMaker_Check and of the list.</summary>
        Public mintKaisya As Integer
        ''' <summary>Maker looked up by fncMaker_Check.</summary>
        Public mintCd As Integer
        ''' <summary>Name found by fncMaker_Check ("" when none).</summary>
        Public mstrMaker_Name As String = ""

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>True when maker mintCd of mintKaisya exists; sets mstrMaker_Name.</summary>
        Public Function fncMaker_Check() As Boolean
            Return fncLookupName(mstrMaker_Name, mobjConn, mobjcommDB, "clsMAKER", "SELECT NM FROM MAKER WHERE KAISYA = @p0 AND CD = @p1", mintKaisya, mintCd)
        End Function

        ''' <summary>Refills dtb (CD, NM) with the makers of mintKaisya; the count, -1 when the query fails.</summary>
        Public Function fncSQL_DataTable_Index_Get(ByVal dtb As DataTable) As Integer
            Return fncFillCdNm(dtb, mobjConn, mobjcommDB, "clsMAKER", "SELECT CD, NM FROM MAKER WHERE KAISYA = @p0 ORDER BY CD", mintKaisya)
        End Function

    End Class

End Namespace
