Imports System.Data.Common

Namespace clsSYOHN

    ''' <summary>Product master SYOHN: product records and names (CD is the JAN).</summary>
    Public Class mclsSYOHN

        ''' <summary>A product row, with the tax values in effect for it.</summary>
        Public Structure Data
            Public mintKAISYA As Integer
            Public mintTENPO As Integer
            Public mlngCD As Long
            Public mstrNM As String
            Public mintBUMON As Integer
            Public mintSIIRE As Integer
            Public mintMAKER As Integer
            Public mintITAK As Integer
            ''' <summary>Purchase and sales tax classes as stored (0 exclusive, 1 inclusive, 2 tax-free, 9 the department's).</summary>
            Public mintSIRTAX As Integer
            Public mintURITAX As Integer
            Public mintSETKUB As Integer
            Public mintMIX As Integer
            Public mintCLASS As Integer
            Public mstrHINBAN As String
            Public mintHINBAN_N As Integer
            Public mintCOLONO As Integer
            Public mstrCOLOR As String
            Public mintCOLOR_N As Integer
            Public mintSIZENO As Integer
            Public mstrSSIZE As String
            Public mintKISETU As Integer
            Public mintKIKAKCD1 As Integer
            Public mintKIKAKCD2 As Integer
            Public mintKIKAKCD3 As Integer
            Public mintKIKAKCD4 As Integer
            Public mintKIKAKCD5 As Integer
            Public mintKIKAKCD6 As Integer
            Public mintHINKUBN1 As Integer
            Public mintHINKUBN2 As Integer
            Public mintGENKA As Integer
            Public mintPRES As Integer
            Public mdecTEIKA As Decimal
            Public mdecUKIN As Decimal
            Public mdecUKINS As Decimal
            Public mdecDKIN As Decimal
            Public mdecDKINS As Decimal
            Public mdecIRISUU As Decimal
            Public mintTANI As Integer
            Public mintHMINSUU As Integer
            Public mintHMAXSUU As Integer
            Public mintSSDATE As Integer
            Public mintESDATE As Integer
            ''' <summary>Delete date; not 0 = the product is deleted.</summary>
            Public mintDELDATE As Integer
            ''' <summary>Purchase / sales tax class in effect: the product's, the department's where the product says 9.</summary>
            Public EffectiveSirTax As Integer
            Public EffectiveUriTax As Integer
            ''' <summary>TAXMF numbers in effect for sales, the second sales rate and cost: the product's, the department's where the product has 0.</summary>
            Public EffectiveTaxNo1 As Integer
            Public EffectiveTaxNo2 As Integer
            Public EffectiveTaxNoD As Integer
        End Structure

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Record of fnc商品_get: the caller sets the keys of element 0.</summary>
        Public mudtSYOHN As Data() = New Data(0) {}
        ''' <summary>Key of fncSyohn_Check.</summary>
        Public mintKaisya As Integer
        Public mintTenpo As Integer
        Public mlngCd As Long
        ''' <summary>Name found by fncSyohn_Check ("" when none).</summary>
        Public mstrSyohn_Name As String = ""
        ''' <summary>Terminal and program the program runs as (set once at start).</summary>
        Public mintSyohnPR_TNMTNO As Integer
        Public mstrSyohnPR_PGMID As String = ""
        ''' <summary>1 = product rows are shared by all stores under TENPO 0.</summary>
        Public mintSyohnTenpoLock As Integer

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Reads product mudtSYOHN(0).mintKAISYA/mintTENPO/mlngCD (TENPO 0 under the store lock)
        ''' into mudtSYOHN(0), with the tax values in effect. True when found, deleted or not;
        ''' otherwise False with only the keys left in the record.
        ''' </summary>
        Public Function fnc商品_get() As Boolean
            Dim udtKey As Data = mudtSYOHN(0)
            Dim intTenpo As Integer = fncTenpo(udtKey.mintTENPO)
            Dim row As Dictionary(Of String, Object) = fncLookupRecord(mudtSYOHN(0), New Data With {.mintKAISYA = udtKey.mintKAISYA, .mintTENPO = intTenpo, .mlngCD = udtKey.mlngCD}, _
                mobjConn, mobjcommDB, "clsSYOHN", _
                "SELECT s.*," & _
                " CASE WHEN s.SIRTAX = 9 AND b.CD IS NOT NULL THEN b.SIRTAX ELSE s.SIRTAX END AS EFF_SIRTAX," & _
                " CASE WHEN s.URITAX = 9 AND b.CD IS NOT NULL THEN b.URITAX ELSE s.URITAX END AS EFF_URITAX," & _
                " COALESCE(NULLIF(s.TAXNO1, 0), b.TAXNO1) AS EFF_TAXNO1," & _
                " COALESCE(NULLIF(s.TAXNO2, 0), b.TAXNO2) AS EFF_TAXNO2," & _
                " COALESCE(NULLIF(s.TAXNO_D, 0), b.TAXNO_D) AS EFF_TAXNO_D" & _
                " FROM SYOHN s LEFT JOIN BUMON b ON b.KAISYA = s.KAISYA AND b.CD = s.BUMON" & _
                " WHERE s.KAISYA = @p0 AND s.TENPO = @p1 AND s.CD = @p2", udtKey.mintKAISYA, intTenpo, udtKey.mlngCD)
            If row Is Nothing Then Return False
            With mudtSYOHN(0)
                .EffectiveSirTax = fncInt(row, "EFF_SIRTAX")
                .EffectiveUriTax = fncInt(row, "EFF_URITAX")
                .EffectiveTaxNo1 = fncInt(row, "EFF_TAXNO1")
                .EffectiveTaxNo2 = fncInt(row, "EFF_TAXNO2")
                .EffectiveTaxNoD = fncInt(row, "EFF_TAXNO_D")
            End With
            Return True
        End Function

        ''' <summary>True when product mlngCd of mintKaisya/mintTenpo (TENPO 0 under the store lock) exists; sets mstrSyohn_Name.</summary>
        Public Function fncSyohn_Check() As Boolean
            Return fncLookupName(mstrSyohn_Name, mobjConn, mobjcommDB, "clsSYOHN", "SELECT NM FROM SYOHN WHERE KAISYA = @p0 AND TENPO = @p1 AND CD = @p2", _
                mintKaisya, fncTenpo(mintTenpo), mlngCd)
        End Function

        ''' <summary>Starts a new empty record: mudtSYOHN(0) exists and is cleared.</summary>
        Public Sub sub商品_Clear_All()
            mudtSYOHN = New Data(0) {}
        End Sub

        ''' <summary>The store whose product rows are read: 0 under the store lock.</summary>
        Private Function fncTenpo(ByVal intTenpo As Integer) As Integer
            Return If(mintSyohnTenpoLock = 1, 0, intTenpo)
        End Function

    End Class

End Namespace
