Imports System.Data.Common

Namespace clsTAXMF

    ''' <summary>A tax rate read from TAXMF.</summary>
    Public Class TaxInfo
        ''' <summary>Rate in percent.</summary>
        Public RITU As Decimal
    End Class

    ''' <summary>Tax master TAXMF: rates by tax number, each valid from its start date SDATE.</summary>
    Public Class mclsTAXMF

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' The rate of tax number intTaxNo valid on intDate (yyyyMMdd): the row with the latest
        ''' SDATE not after it. Nothing when there is none or the query fails.
        ''' </summary>
        Public Function GetTaxInfo(ByVal intTaxNo As Integer, ByVal intDate As Integer) As TaxInfo
            Dim row As Dictionary(Of String, Object) = fncLookupRow(mobjConn, mobjcommDB, "clsTAXMF", _
                "SELECT RITU FROM TAXMF WHERE TAXNO = @p0 AND SDATE <= @p1 ORDER BY SDATE DESC LIMIT 1", intTaxNo, intDate)
            If row Is Nothing Then Return Nothing
            Return New TaxInfo With {.RITU = fncDec(row, "RITU")}
        End Function

    End Class

End Namespace
