Imports System.Data.Common

Namespace clsSETMF

    ''' <summary>Set master SETMF: the components of a set product.</summary>
    Public Class mclsSETMF

        ''' <summary>A component line of a set.</summary>
        Public Structure Data
            Public mintGYO As Integer
            ''' <summary>Component product (JAN).</summary>
            Public mlngJAN As Long
            ''' <summary>Quantity per set.</summary>
            Public mdecKOSU As Decimal
            Public mdecDKIN As Decimal
            Public mdecDKINS As Decimal
            Public mdecUKIN As Decimal
            Public mdecUKINS As Decimal
        End Structure

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Components read by fncGetAll, in mudtSETMF(1..n).</summary>
        Public mudtSETMF As Data() = New Data(0) {}
        ''' <summary>Key of the set product: company, store, JAN.</summary>
        Public mintKaisya As Integer
        Public mintTenpo As Integer
        Public mlngCd As Long

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Reads the components of set mintKaisya/mintTenpo/mlngCd in line order into
        ''' mudtSETMF(1..n). Returns n: 0 when the product is no set, -1 when the query fails.
        ''' </summary>
        Public Function fncGetAll() As Integer
            mudtSETMF = New Data(0) {}
            Dim lstRows As List(Of Dictionary(Of String, Object)) = fncLookupRows(mobjConn, mobjcommDB, "clsSETMF", _
                "SELECT * FROM SETMF WHERE KAISYA = @p0 AND TENPO = @p1 AND CD = @p2 ORDER BY GYO", mintKaisya, mintTenpo, mlngCd)
            If lstRows Is Nothing Then Return -1
            mudtSETMF = New Data(lstRows.Count) {}
            For i As Integer = 1 To lstRows.Count
                mudtSETMF(i) = fncReadRecord(Of Data)(lstRows(i - 1))
            Next
            Return lstRows.Count
        End Function

    End Class

End Namespace
