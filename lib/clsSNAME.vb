Imports System.Data.Common

Namespace clsSNAME

    ''' <summary>Other-names master SNAME: names and option values keyed by MAIN/SUB.</summary>
    Public Class mclsSNAME

        ''' <summary>An SNAME row.</summary>
        Public Structure Data
            Public mintKAISYA As Integer
            Public mintMAIN As Integer
            Public mlngSUB As Long
            Public mstrNM2 As String
            Public mdecVALUE1 As Decimal
            Public mdecVALUE2 As Decimal
        End Structure

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Record of fncその他名_get: the caller sets the keys of element 0.</summary>
        Public mudtSNAME As Data() = New Data(0) {}
        ''' <summary>Key of fncSname_Check; mintKaisya is also the company of fncMainDBTable.</summary>
        Public mintKaisya As Integer
        Public mintMain As Integer
        Public mlngSub As Long
        ''' <summary>Name found by fncSname_Check ("" when none).</summary>
        Public mstrSname_Name As String = ""

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Reads row mudtSNAME(0).mintKAISYA/mintMAIN/mlngSUB into mudtSNAME(0). True when found;
        ''' otherwise False with only the keys left (VALUE1, VALUE2 0).
        ''' </summary>
        Public Function fncその他名_get() As Boolean
            Dim udtKey As Data = mudtSNAME(0)
            Return fncLookupRecord(mudtSNAME(0), New Data With {.mintKAISYA = udtKey.mintKAISYA, .mintMAIN = udtKey.mintMAIN, .mlngSUB = udtKey.mlngSUB}, _
                mobjConn, mobjcommDB, "clsSNAME", "SELECT * FROM SNAME WHERE KAISYA = @p0 AND MAIN = @p1 AND SUB = @p2", _
                udtKey.mintKAISYA, udtKey.mintMAIN, udtKey.mlngSUB) IsNot Nothing
        End Function

        ''' <summary>True when row mintKaisya/mintMain/mlngSub exists; sets mstrSname_Name.</summary>
        Public Function fncSname_Check() As Boolean
            Return fncLookupName(mstrSname_Name, mobjConn, mobjcommDB, "clsSNAME", "SELECT NM FROM SNAME WHERE KAISYA = @p0 AND MAIN = @p1 AND SUB = @p2", _
                mintKaisya, mintMain, mlngSub)
        End Function

        ''' <summary>Starts a new empty record: mudtSNAME(0) exists and is cleared.</summary>
        Public Sub subその他名_Clear_All()
            mudtSNAME = New Data(0) {}
        End Sub

        ''' <summary>
        ''' Refills dtb (CD, NM) with the names of MAIN intMain of mintKaisya from SUB lngSub up (the
        ''' program passes 1, leaving out SUB 0). lngSetCredate is not used: SNAME keeps no creation
        ''' date to filter on (the program passes 0). Returns the count, -1 when the query fails.
        ''' </summary>
        Public Function fncMainDBTable(ByVal dtb As DataTable, ByVal intMain As Integer, ByVal lngSub As Long, ByVal lngSetCredate As Long) As Integer
            Return fncFillCdNm(dtb, mobjConn, mobjcommDB, "clsSNAME", "SELECT SUB AS CD, NM FROM SNAME WHERE KAISYA = @p0 AND MAIN = @p1 AND SUB >= @p2 ORDER BY SUB", _
                mintKaisya, intMain, lngSub)
        End Function

    End Class

End Namespace
