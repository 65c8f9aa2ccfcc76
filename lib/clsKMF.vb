Imports System.Data.Common

Namespace clsKMF

    ''' <summary>Customer master KMF: customers by card number, new customers and the customer send queue SKMF.</summary>
    Public Class mclsKMF

        ''' <summary>A customer row.</summary>
        Public Structure Data
            Public mintKAISYA As Integer
            ''' <summary>Customer code and card number.</summary>
            Public mlngCD As Long
            Public mlngCCD As Long
            Public mstrNM As String
            Public mstrKANA As String
            Public mintTENPO As Integer
            ''' <summary>Joining date yyyyMMdd.</summary>
            Public mintNYUKAI As Integer
            Public mintMARR As Integer
            Public mintTNMTNO As Integer
            Public mstrPGMID As String
        End Structure

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>The customer record (element 0).</summary>
        Public mudtKMF As Data() = New Data(0) {}
        ''' <summary>Company of fncGetByCCD.</summary>
        Public mintKaisya As Integer

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Reads the customer of card lngCCD of mintKaisya into mudtKMF(0). True when found;
        ''' otherwise False with only company and card left in the record.
        ''' </summary>
        Public Function fncGetByCCD(ByVal lngCCD As Long) As Boolean
            Return fncLookupRecord(mudtKMF(0), New Data With {.mintKAISYA = mintKaisya, .mlngCCD = lngCCD}, _
                mobjConn, mobjcommDB, "clsKMF", "SELECT * FROM KMF WHERE KAISYA = @p0 AND CCD = @p1 ORDER BY CD LIMIT 1", mintKaisya, lngCCD) IsNot Nothing
        End Function

        ''' <summary>Inserts customer mudtKMF(0) with no points. False when the insert fails.</summary>
        Public Function fnc顧客_新規() As Boolean
            Dim dtNow As DateTime = DateTime.Now
            Return fncInsert("KMF", New Object() {mudtKMF(0)}, "POINT", 0D, _
                "KOSDATE", CInt(dtNow.ToString("yyyyMMdd")), "KOSTIME", CInt(dtNow.ToString("HHmmss")))
        End Function

        ''' <summary>Starts a new empty record: mudtKMF(0) exists and is cleared.</summary>
        Public Sub sub顧客_Clear_All()
            mudtKMF = New Data(0) {}
        End Sub

        ''' <summary>
        ''' Queues customer mudtKMF(0).mintKAISYA/mlngCD for the customer send file: a row in SKMF
        ''' with KUBN intMode and the time queued. False when the insert fails.
        ''' </summary>
        Public Function Fnc送信顧客ファイル処理(ByVal intMode As Integer) As Boolean
            Dim dtNow As DateTime = DateTime.Now
            Return fncInsert("SKMF", New Object() {}, "KAISYA", mudtKMF(0).mintKAISYA, "CD", mudtKMF(0).mlngCD, "KUBN", intMode, _
                "SETDATE", CInt(dtNow.ToString("yyyyMMdd")), "KOSTIME", CInt(dtNow.ToString("HHmmss")))
        End Function

        ''' <summary>Inserts one row (see fncInsertRecord); False after a log line when it fails.</summary>
        Private Function fncInsert(ByVal strTable As String, ByVal objRecords() As Object, ByVal ParamArray objExtra() As Object) As Boolean
            Try
                fncInsertRecord(mobjConn, Nothing, strTable, objRecords, objExtra)
                Return True
            Catch ex As Exception
                subLogErr(mobjcommDB, "clsKMF", strTable & " insert " & ex.Message)
                Return False
            End Try
        End Function

    End Class

End Namespace
