Imports System.Data.Common

Namespace clsBUMON

    ''' <summary>Department master BUMON: department records, names and the department list.</summary>
    Public Class mclsBUMON

        ''' <summary>A department row.</summary>
        Public Structure Data
            Public mintKAISYA As Integer
            Public mintCD As Integer
            Public mstrNM As String
            Public mintGRUP As Integer
            Public mintIKUBN As Integer
            ''' <summary>Purchase and sales tax classes (0 exclusive, 1 inclusive, 2 tax-free).</summary>
            Public mintSIRTAX As Integer
            Public mintURITAX As Integer
            Public mintSIZEKUBN As Integer
            Public mdecGENKARITU As Decimal
            ''' <summary>TAXMF numbers of the department (columns TAXNO1, TAXNO2, TAXNO_D): sales, second sales rate, cost.</summary>
            Public EffectiveTaxNo1 As Integer
            Public EffectiveTaxNo2 As Integer
            Public EffectiveTaxNoD As Integer
        End Structure

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Record of fnc部門_get: the caller sets the keys of element 0.</summary>
        Public mudtBUMON As Data() = New Data(0) {}
        ''' <summary>Key of fncBumon_Check.</summary>
        Public mintKaisya As Integer
        Public mintCd As Integer
        ''' <summary>Name found by fncBumon_Check ("" when none).</summary>
        Public mstrBumon_Name As String = ""

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Reads department mudtBUMON(0).mintKAISYA/mintCD into mudtBUMON(0). True when found;
        ''' otherwise False with only the keys left in the record.
        ''' </summary>
        Public Function fnc部門_get() As Boolean
            Dim udtKey As Data = mudtBUMON(0)
            Dim row As Dictionary(Of String, Object) = fncLookupRecord(mudtBUMON(0), New Data With {.mintKAISYA = udtKey.mintKAISYA, .mintCD = udtKey.mintCD}, _
                mobjConn, mobjcommDB, "clsBUMON", "SELECT * FROM BUMON WHERE KAISYA = @p0 AND CD = @p1", udtKey.mintKAISYA, udtKey.mintCD)
            If row Is Nothing Then Return False
            mudtBUMON(0).EffectiveTaxNo1 = fncInt(row, "TAXNO1")
            mudtBUMON(0).EffectiveTaxNo2 = fncInt(row, "TAXNO2")
            mudtBUMON(0).EffectiveTaxNoD = fncInt(row, "TAXNO_D")
            Return True
        End Function

        ''' <summary>True when department mintCd of mintKaisya exists; sets mstrBumon_Name.</summary>
        Public Function fncBumon_Check() As Boolean
            Return fncLookupName(mstrBumon_Name, mobjConn, mobjcommDB, "clsBUMON", "SELECT NM FROM BUMON WHERE KAISYA = @p0 AND CD = @p1", mintKaisya, mintCd)
        End Function

        ''' <summary>Refills dtb (CD, NM) with the departments of mintKaisya; the count, -1 when the query fails.</summary>
        Public Function fncSQL_DataTable_Index_Get(ByVal dtb As DataTable) As Integer
            Return fncFillCdNm(dtb, mobjConn, mobjcommDB, "clsBUMON", "SELECT CD, NM FROM BUMON WHERE KAISYA = @p0 ORDER BY CD", mintKaisya)
        End Function

    End Class

End Namespace
