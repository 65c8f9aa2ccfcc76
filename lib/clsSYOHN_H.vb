Imports System.Data.Common

Namespace clsSYOHN_H

    ''' <summary>Order-product master SYOHN_H.</summary>
    Public Class mclsSYOHN_H

        ''' <summary>An order-product row.</summary>
        Public Structure Data
            Public mintKAISYA As Integer
            Public mintTENPO As Integer
            Public mlngCD As Long
            ''' <summary>1 = ordered on a day other than its order day.</summary>
            Public mintHATDATE As Integer
        End Structure

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Record of fnc発注商品_get: the caller sets the keys of element 0.</summary>
        Public mudtSYOHN_H As Data() = New Data(0) {}

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Reads order product mudtSYOHN_H(0).mintKAISYA/mintTENPO/mlngCD into mudtSYOHN_H(0). True
        ''' when found; otherwise False with only the keys left in the record.
        ''' </summary>
        Public Function fnc発注商品_get() As Boolean
            Dim udtKey As Data = mudtSYOHN_H(0)
            Return fncLookupRecord(mudtSYOHN_H(0), New Data With {.mintKAISYA = udtKey.mintKAISYA, .mintTENPO = udtKey.mintTENPO, .mlngCD = udtKey.mlngCD}, _
                mobjConn, mobjcommDB, "clsSYOHN_H", "SELECT * FROM SYOHN_H WHERE KAISYA = @p0 AND TENPO = @p1 AND CD = @p2", _
                udtKey.mintKAISYA, udtKey.mintTENPO, udtKey.mlngCD) IsNot Nothing
        End Function

    End Class

End Namespace
