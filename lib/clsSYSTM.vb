Imports System.Data.Common

Namespace clsSYSTM

    ''' <summary>System master SYSTM: rounding and slip sizes of a company.</summary>
    Public Class mclsSYSTM

        ''' <summary>The system row of a company.</summary>
        Public Structure Data
            Public mintKAISYA As Integer
            ''' <summary>Rounding mode: 0 truncate, 1 round up, 2 round half away from zero.</summary>
            Public mintHASU As Integer
            ''' <summary>Most lines on a purchase, transfer and stocktake slip.</summary>
            Public mintSIDENGYO As Integer
            Public mintIDDENGYO As Integer
            Public mintTADENGYO As Integer
        End Structure

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Record of fncシステム_get: the caller sets mintKAISYA of element 0.</summary>
        Public mudtSYSTM As Data() = New Data(0) {}

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Reads the system row of mudtSYSTM(0).mintKAISYA into mudtSYSTM(0). True when found;
        ''' otherwise False with only the company left in the record.
        ''' </summary>
        Public Function fncシステム_get() As Boolean
            Dim intKaisya As Integer = mudtSYSTM(0).mintKAISYA
            Return fncLookupRecord(mudtSYSTM(0), New Data With {.mintKAISYA = intKaisya}, _
                mobjConn, mobjcommDB, "clsSYSTM", "SELECT * FROM SYSTM WHERE KAISYA = @p0", intKaisya) IsNot Nothing
        End Function

        ''' <summary>Starts a new empty record: mudtSYSTM(0) exists and is cleared.</summary>
        Public Sub subシステム_Clear_All()
            mudtSYSTM = New Data(0) {}
        End Sub

    End Class

End Namespace
