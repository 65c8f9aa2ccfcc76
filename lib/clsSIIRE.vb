Imports System.Data.Common

Namespace clsSIIRE

    ''' <summary>Supplier master SIIRE.</summary>
    Public Class mclsSIIRE

        ''' <summary>A supplier row.</summary>
        Public Structure Data
            Public mintKAISYA As Integer
            Public mintCD As Integer
            Public mstrNM As String
            Public mintTAXCOMP As Integer
            Public mintTAXKUBN As Integer
            Public mintHAKUBN As Integer
            Public mintHAHOU As Integer
            Public mintCYOUAI As Integer
            Public mintSOUGAKU As Integer
            ''' <summary>Delivery cycle by weekday.</summary>
            Public mintNCYCLE1 As Integer
            Public mintNCYCLE2 As Integer
            Public mintNCYCLE3 As Integer
            Public mintNCYCLE4 As Integer
            Public mintNCYCLE5 As Integer
            Public mintNCYCLE6 As Integer
            Public mintNCYCLE7 As Integer
        End Structure

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Record of fnc仕入先_get: the caller sets the keys of element 0.</summary>
        Public mudtSIIRE As Data() = New Data(0) {}

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Reads supplier mudtSIIRE(0).mintKAISYA/mintCD into mudtSIIRE(0). True when found;
        ''' otherwise False with only the keys left in the record.
        ''' </summary>
        Public Function fnc仕入先_get() As Boolean
            Dim udtKey As Data = mudtSIIRE(0)
            Return fncLookupRecord(mudtSIIRE(0), New Data With {.mintKAISYA = udtKey.mintKAISYA, .mintCD = udtKey.mintCD}, _
                mobjConn, mobjcommDB, "clsSIIRE", "SELECT * FROM SIIRE WHERE KAISYA = @p0 AND CD = @p1", udtKey.mintKAISYA, udtKey.mintCD) IsNot Nothing
        End Function

    End Class

End Namespace
