Imports System.Data.Common

Namespace clsHACY

    ''' <summary>Order data (発注データ HACY) that MATE 2 purchases are matched against.</summary>
    Public Class ClsHACY

        ''' <summary>The order searched: store, kind (1 仕入) and supplier in; its date and slip number out.</summary>
        Public Structure Data_Key
            Public intTENPO As Integer
            Public intKUBN As Integer
            Public intSIIRE As Integer
            Public intS_DATE As Integer
            Public intDENP As Integer
        End Structure

        ''' <summary>An order line; one HACY row.</summary>
        Public Structure Data_M
            Public intGYO As Integer
            Public intTAXNO As Integer
            Public intTAXNO_D As Integer
            Public intMAKER As Integer
            Public intBUMON As Integer
            Public lngJAN As Long
            Public intTOKUBAI As Integer
            Public intHAHOU As Integer
            Public intITAK As Integer
            Public intTAXKUBN As Integer
            Public decDKIN As Decimal
            Public decDKINS As Decimal
            Public decUKIN As Decimal
            Public decUKINS As Decimal
            Public strHINBAN As String
            Public intCOLONO As Integer
            Public intSIZENO As Integer
            Public intKISETU As Integer
            Public decKOSU As Decimal
            Public decSIKOSU As Decimal
            Public intNDATE1 As Integer
            Public intKIKAKCD1 As Integer
            Public intKIKAKCD2 As Integer
            Public intKIKAKCD3 As Integer
            Public intKIKAKCD4 As Integer
            Public intKIKAKCD5 As Integer
            Public intKIKAKCD6 As Integer
            Public intHINKUBN1 As Integer
            Public intHINKUBN2 As Integer
            Public intGENKA As Integer
            Public intPRES As Integer
            Public intMGYO As Integer
            Public strCOLONAME As String
            Public strSIZENAME As String
            Public intNDATE As Integer
        End Structure

        ''' <summary>The program's session, for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mudtKey As Data_Key
        ''' <summary>Open order lines 1..mintM_Raed_Max found by FncFindJAN (element 0 unused).</summary>
        Public mudtM As Data_M()
        Public mintKaisya As Integer
        Public mintM_Raed_Max As Integer

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>
        ''' Finds the order lines of mudtKey (store, kind, supplier) under mintKaisya for the JAN. False
        ''' when the JAN was never ordered there (or the query fails). Otherwise True, with the lines
        ''' still open (SIKOSU received below KOSU ordered), oldest order first, in
        ''' mudtM(1..mintM_Raed_Max) and the order of mudtM(1) (S_DATE, DENP) in mudtKey;
        ''' mintM_Raed_Max is 0 when everything was received.
        ''' </summary>
        Public Function FncFindJAN(ByVal lngJAN As Long) As Boolean
            mintM_Raed_Max = 0
            mudtM = New Data_M(0) {}
            Dim lstRows As List(Of Dictionary(Of String, Object))
            Try
                lstRows = fncReadRows(mobjConn, "SELECT * FROM HACY WHERE KAISYA = @p0 AND TENPO = @p1 AND KUBN = @p2 AND SIIRE = @p3" & _
                                      " AND JAN = @p4 AND COALESCE(DELDATE, 0) = 0 ORDER BY S_DATE, DENP, GYO", _
                                      mintKaisya, mudtKey.intTENPO, mudtKey.intKUBN, mudtKey.intSIIRE, lngJAN)
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR_LOG("clsHACY", "FncFindJAN " & ex.Message, Nothing)
                Return False
            End Try
            If lstRows.Count = 0 Then Return False

            Dim lstOpen As List(Of Dictionary(Of String, Object)) = lstRows.Where(Function(r) fncDec(r, "SIKOSU") < fncDec(r, "KOSU")).ToList()
            mudtM = New Data_M(lstOpen.Count) {}
            lstOpen.Select(Function(r) fncReadRecord(Of Data_M)(r)).ToList().CopyTo(mudtM, 1)
            mintM_Raed_Max = lstOpen.Count
            If lstOpen.Count > 0 Then
                mudtKey.intS_DATE = fncInt(lstOpen(0), "S_DATE")
                mudtKey.intDENP = fncInt(lstOpen(0), "DENP")
            End If
            Return True
        End Function

    End Class

End Namespace
