Imports FrmHandyGARTERA

''' <summary>
''' Sales files (*Uri.dat, lines of 113 characters) through the program: slips into URTZM/URTZT,
''' customers by card number, the sales CSV.
''' </summary>
Public Class SalesTests

    Private Const PEN As Long = 4900000000011, SETITEM As Long = 4900000000028, REFILL As Long = 4900000000035, NOTE As Long = 4900000000042

    ''' <summary>A sales line of 113 characters: zeros, with each (position, width, value) put in (digits padded with zeros after any minus sign).</summary>
    Private Function UriLine(ByVal strKind As String, ByVal ParamArray objFields() As Object) As String
        Dim chrs As Char() = (strKind & New String("0"c, 111)).ToCharArray()
        For i As Integer = 0 To objFields.Length - 1 Step 3
            Dim strValue As String = CStr(objFields(i + 2))
            If strValue.All(Function(c) Char.IsDigit(c)) Then strValue = strValue.PadLeft(CInt(objFields(i + 1)), "0"c)
            If strValue.StartsWith("-") Then strValue = "-" & strValue.Substring(1).PadLeft(CInt(objFields(i + 1)) - 1, "0"c)
            strValue.CopyTo(0, chrs, CInt(objFields(i)), strValue.Length)
        Next
        Return New String(chrs)
    End Function

    ''' <summary>A detail line (60) of store 1, register 2, 2024-05-01 10:20:30, clerk 7, 10 % tax included: the amount and its discount.</summary>
    Private Function Line60(ByVal intDenp As Integer, ByVal intGyo As Integer, ByVal lngJan As Long, ByVal intKosu As Integer, ByVal intAmount As Integer, Optional ByVal intDisc As Integer = 0) As String
        Return UriLine("60", 2, 4, "1", 6, 3, "2", 9, 4, intDenp, 13, 4, intGyo, 17, 13, lngJan, 30, 13, lngJan, 46, 4, "10", 50, 5, intKosu, _
                       55, 9, intAmount, 64, 2, "10", 66, 6, "240501", 72, 5, "7", 78, 9, intDisc, 87, 6, "102030")
    End Function

    ''' <summary>The closing total line (61, kind "1") of a slip: the total with its tax, paid in tender 1, and the card number.</summary>
    Private Function Line61(ByVal intDenp As Integer, ByVal intTotal As Integer, ByVal intTax As Integer, Optional ByVal lngCCD As Long = 0) As String
        Return UriLine("61", 2, 4, "1", 6, 3, "2", 9, 4, intDenp, 17, 9, intTotal, 26, 7, intTax, 33, 9, intTotal, 42, 9, intTotal, _
                       60, 6, "240501", 66, 6, "102030", 72, 5, "7", 77, 1, "1", 87, 13, lngCCD, 103, 1, "1")
    End Function

    ''' <summary>Slip 11: two pens 660 and the set 440 less 40; slip 12: a notebook 220.</summary>
    Private Function TwoSlips() As String()
        Return {Line60(11, 1, PEN, 2, 660), Line60(11, 2, SETITEM, 1, 440, 40), Line61(11, 1060, 96), _
                Line60(12, 1, NOTE, 1, 220), Line61(12, 220, 20)}
    End Function

    ''' <summary>Store 1, department 10, the products and the set (two refills and a notebook).</summary>
    Private Function SeedMasters() As clsCommDB.mclsCommDB
        Dim objDB = OpenCommDB()
        ResetCompany1(objDB)
        Exec(objDB, "INSERT INTO TENPO (KAISYA, CD, NM) VALUES (1, 1, '本店')")
        Exec(objDB, "INSERT INTO BUMON (KAISYA, CD, NM) VALUES (1, 10, '文具')")
        Exec(objDB, "INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, BUMON, SETKUB, URITAX, SIRTAX, UKIN, UKINS) VALUES" & _
                    " (1, 1, " & PEN & ", 'ペン', 10, 0, 1, 1, 300, 330), (1, 1, " & SETITEM & ", 'セット', 10, 1, 1, 1, 400, 440)," & _
                    " (1, 1, " & REFILL & ", '替芯', 10, 0, 1, 1, 100, 110), (1, 1, " & NOTE & ", 'ノート', 10, 0, 1, 1, 200, 220)")
        Exec(objDB, "INSERT INTO SETMF (KAISYA, TENPO, CD, GYO, JAN, KOSU, UKIN, UKINS) VALUES" & _
                    " (1, 1, " & SETITEM & ", 1, " & REFILL & ", 2, 100, 110), (1, 1, " & SETITEM & ", 2, " & NOTE & ", 1, 200, 220)")
        Return objDB
    End Function

    Private Function ReadLog(ByVal strDir As String) As String
        Return File.ReadAllText(Directory.GetFiles(Path.Combine(strDir, "Handy", "Log"))(0), Text.Encoding.GetEncoding("Shift_JIS"))
    End Function

    <Fact>
    Public Sub SlipsAreStoredOnceAndABadFileGoesToErr()
        Dim objDB = SeedMasters()
        Dim strDir As String = MakeProgramDir()
        PutHandyFile(strDir, "0001002_a_Uri.dat", TwoSlips())

        RunProgram(strDir, "/auto=1")

        ' The set line (GYO 2) carries its components (BGYO 1, 2), the set's discount spread over them.
        Assert.Equal("11/1/0/" & PEN & "/2/660/600|11/2/0/" & SETITEM & "/1/400/364|11/2/1/" & REFILL & "/2/200/182|11/2/2/" & NOTE & "/1/200/182|12/1/0/" & NOTE & "/1/220/200", _
            Scalar(objDB, "SELECT string_agg(DENP || '/' || GYO || '/' || BGYO || '/' || JAN || '/' || KOSU || '/' || URKES || '/' || URKEN, '|' ORDER BY DENP, GYO, BGYO)" & _
                          " FROM URTZM WHERE KAISYA = 1 AND S_DATE = 20240501 AND TENPO = 1 AND REGNO = 2 AND KUBN = 1 AND DDATE = 20240501 AND TANTO = 7"))
        ' Each slip: its tender (DKUBN 1, the amount paid) and its total (DKUBN 0: items, amount, tax).
        Assert.Equal("11/0/1/1060/0/0/0|11/1/0/1/3/1060/96|12/0/1/220/0/0/0|12/1/0/1/1/220/20", _
            Scalar(objDB, "SELECT string_agg(DENP || '/' || GYO || '/' || DKUBN || '/' || DATA1 || '/' || DATA2 || '/' || DATA3 || '/' || DATA11, '|' ORDER BY DENP, GYO)" & _
                          " FROM URTZT WHERE KAISYA = 1 AND S_DATE = 20240501 AND TENPO = 1 AND REGNO = 2 AND KUBN = 1 AND TANTO = 7"))
        Dim strLog As String = ReadLog(strDir)
        Assert.Contains("○売上 書込成功。    伝票番号=11    レジ番号=2    件数=2(2)", strLog)
        Assert.Contains("売上送信処理 終了    対象件数=3    不正件数=0    書込失敗件数=0", strLog)
        Assert.Single(Directory.GetFiles(Path.Combine(strDir, "Handy", "Data_Bak"), "0001002_*URI.DAT"))
        Assert.False(File.Exists(Path.Combine(strDir, "Handy", "0001002_a_Uri.dat")))

        ' The same slips again, and (in a register folder) a file whose last line is one character too long.
        PutHandyFile(strDir, "0001002_b_Uri.dat", TwoSlips())
        Dim strRegDir As String = Directory.CreateDirectory(Path.Combine(strDir, "Handy", "192.168.0.5")).FullName
        File.WriteAllText(Path.Combine(strRegDir, "0001003_UriSend.dat"), Line60(21, 1, PEN, 1, 330) & vbCrLf & Line61(21, 330, 30) & vbCrLf & Line61(21, 330, 30) & "0" & vbCrLf)

        RunProgram(strDir, "/auto=1")

        Assert.Equal(9L, Scalar(objDB, "SELECT (SELECT count(*) FROM URTZM WHERE KAISYA = 1) + (SELECT count(*) FROM URTZT WHERE KAISYA = 1)"))
        strLog = ReadLog(strDir)
        Assert.Contains("▲売上 既に存在。    伝票番号=11", strLog)
        Assert.Contains("▲売上 既に存在。    伝票番号=12", strLog)
        Assert.Equal({"0001003_UriSend.err"}, Directory.GetFiles(Path.Combine(strRegDir, "Data_Bak")).Select(Function(s) Path.GetFileName(s)))
        Assert.Empty(Directory.GetFiles(strRegDir))
    End Sub

    ''' <summary>
    ''' The program starts with gint顧客作成しない = 1 (1 = 作成しない): a card number names the customer
    ''' that has it, an unknown one stays the customer number and no customer is made. Slips without
    ''' lines (a total alone; the cash records 71–73) are written with their totals only.
    ''' </summary>
    <Fact>
    Public Sub CardsNameTheirCustomerAndSlipsWithoutLinesAreWritten()
        Dim objDB = SeedMasters()
        Exec(objDB, "INSERT INTO KMF (KAISYA, CD, CCD, NM, POINT) VALUES (1, 5001, 123456, '山田', 0)")
        Dim strDir As String = MakeProgramDir()
        PutHandyFile(strDir, "0001002_a_Uri.dat", Line60(12, 1, NOTE, 1, 220), Line61(12, 220, 20, 123456), Line61(13, 500, 45, 654321), _
            UriLine("71", 2, 4, "1", 6, 3, "2", 9, 4, "14", 33, 9, "30000", 60, 6, "240501", 66, 6, "090000", 72, 5, "7"), _
            UriLine("73", 2, 4, "1", 6, 3, "2", 9, 4, "15", 33, 9, "84000", 60, 6, "240501", 66, 6, "200000", 72, 5, "7"))

        RunProgram(strDir, "/auto=1")

        Assert.Equal("12/5001/123456/1", Scalar(objDB, "SELECT string_agg(DENP || '/' || KYAKU || '/' || CCD || '/' || GYO, '|') FROM URTZM WHERE KAISYA = 1"))
        Assert.Equal("12/5001/123456/0/1/220/0|12/5001/123456/1/0/1/1|13/654321/654321/0/1/500/0|13/654321/654321/1/0/1/0|14/0/0/0/25/30000/0|15/0/0/0/25/0/84000", _
            Scalar(objDB, "SELECT string_agg(DENP || '/' || KYAKU || '/' || CCD || '/' || GYO || '/' || DKUBN || '/' || DATA1 || '/' || DATA2, '|' ORDER BY DENP, GYO)" & _
                          " FROM URTZT WHERE KAISYA = 1 AND S_DATE = 20240501 AND TENPO = 1 AND REGNO = 2 AND KUBN = 1"))
        Assert.Equal("5001/0", Scalar(objDB, "SELECT string_agg(CD || '/' || POINT, '|') FROM KMF WHERE KAISYA = 1"))
        Assert.Equal(0L, Scalar(objDB, "SELECT count(*) FROM SKMF WHERE KAISYA = 1"))
        Dim strLog As String = ReadLog(strDir)
        Assert.Contains("★明細ｾﾞﾛ書込成功。    伝票番号=13", strLog)
        Assert.Contains("★明細ｾﾞﾛ書込成功。    伝票番号=15", strLog)
        Assert.Contains("対象件数=3", strLog)
    End Sub

    ''' <summary>
    ''' With option 291 each written slip's lines go to MOTO{S_DATE}.CSV in C:\MATE\CSV, copied to the
    ''' folder of option 230 as URI{S_DATE}.CSV; option 73 = 1 adds the EOS code (duplicate EOSCD rows
    ''' give one line). Under Mono the working folder is C:/MATE/CSV below the program folder: made
    ''' here as MATE's folder exists on its site (Mono makes a folder named "C:\MATE\CSV" itself, which
    ''' its file calls do not find).
    ''' </summary>
    <Fact>
    Public Sub WrittenSlipsReachTheCsvFiles()
        Dim objDB = SeedMasters()
        Dim strDir As String = MakeProgramDir()
        Dim strPickup As String = Path.Combine(strDir, "pickup")
        Exec(objDB, "INSERT INTO SNAME (KAISYA, MAIN, SUB, NM, VALUE1, NM2) VALUES (1, 999, 291, '', 1, ''), (1, 999, 73, '', 1, '')," & _
                    " (1, 999, 230, '', 0, '" & strPickup & "'), (1, 7, 1, '現金', 0, '')")
        Exec(objDB, "INSERT INTO EOSCD (KAISYA, TENPO, JAN, EOSCD) VALUES (1, 1, " & PEN & ", 777001), (1, 1, " & PEN & ", 777001)")
        Exec(objDB, "UPDATE SYOHN SET NM = 'ノート,A5' WHERE KAISYA = 1 AND CD = " & NOTE)
        Directory.CreateDirectory(Path.Combine(strDir, "C:", "MATE", "CSV"))
        PutHandyFile(strDir, "0001002_a_Uri.dat", TwoSlips())

        RunProgram(strDir, "/auto=1")

        ' store, name, date, time, register, slip, kind, customer, clerk, line, JAN, EOS, supplier, department, name,
        ' quantity, (cost), price, discount, sales total with and without tax, (cost total), tender, its name, ""
        Dim strHead As String = "1,本店,20240501,102030,2,"
        Dim strExpected As String() = {
            strHead & "11,売上,0,7,1," & PEN & ",777001,0,10,ペン,2,,330,0,660,600,,1,現金,",
            strHead & "11,売上,0,7,2," & SETITEM & ",0,0,10,セット,1,,440,40,400,364,,1,現金,",
            strHead & "11,売上,0,7,2," & REFILL & ",0,0,10,替芯,2,,110,20,200,182,,1,現金,",
            strHead & "11,売上,0,7,2," & NOTE & ",0,0,10,""ノート,A5"",1,,220,20,200,182,,1,現金,",
            strHead & "12,売上,0,7,1," & NOTE & ",0,0,10,""ノート,A5"",1,,220,0,220,200,,1,現金,"}
        Dim enc As Text.Encoding = Text.Encoding.GetEncoding("Shift_JIS")
        For Each strFile As String In {Path.Combine(strDir, "C:", "MATE", "CSV", "MOTO20240501.CSV"), Path.Combine(strPickup, "URI20240501.CSV")}
            Assert.Equal(strExpected.OrderBy(Function(s) s), File.ReadAllLines(strFile, enc).OrderBy(Function(s) s))
        Next
    End Sub

    ''' <summary>
    ''' A set's rounding remainder goes to its own first part when every part is negative (a return of
    ''' two sets), and a set whose first part is in no master is reported while its slip is stored.
    ''' </summary>
    <Fact>
    Public Sub EachReturnedSetTakesItsOwnRemainderAndASetWithoutItsFirstPartIsReported()
        Dim objDB = SeedMasters()
        Exec(objDB, "INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, BUMON, SETKUB, URITAX, SIRTAX, UKIN, UKINS) VALUES (1, 1, 4900000000059, 'セット2', 10, 1, 1, 1, 400, 440)")
        Exec(objDB, "INSERT INTO SETMF (KAISYA, TENPO, CD, GYO, JAN, KOSU, UKIN, UKINS) VALUES (1, 1, 4900000000059, 1, 4999999999999, 1, 200, 220), (1, 1, 4900000000059, 2, " & NOTE & ", 1, 200, 220)")
        Dim strDir As String = MakeProgramDir()
        PutHandyFile(strDir, "0001002_a_Uri.dat", Line60(51, 1, SETITEM, -1, -440, -39), Line60(51, 2, SETITEM, -1, -440, -39), Line61(51, -802, -72), _
                     Line60(52, 1, 4900000000059, 1, 440, 40), Line61(52, 400, 36))

        RunProgram(strDir, "/auto=1")

        ' Each set: -39 spread as -20 and -20 over its parts of -220, the remainder 1 on its refills.
        Assert.Equal("1/1/-201|1/2/-200|2/1/-201|2/2/-200", Scalar(objDB, "SELECT string_agg(GYO || '/' || BGYO || '/' || URKES, '|' ORDER BY GYO, BGYO) FROM URTZM WHERE KAISYA = 1 AND DENP = 51 AND BGYO > 0"))
        Assert.Equal(1L, Scalar(objDB, "SELECT count(*) FROM URTZM WHERE KAISYA = 1 AND DENP = 52"))
        Assert.Contains("バラ商品情報 無し。　 JAN=4900000000059", ReadLog(strDir))
    End Sub

    ''' <summary>
    ''' Point records (61 with kind 2, the 101 records) of a slip are summed into its total: earned,
    ''' used points, used amount, unit and amount into DATA7 to DATA11.
    ''' </summary>
    <Fact>
    Public Sub PointRecordsOfASlipAreSummedIntoItsTotal()
        Dim objDB = SeedMasters()
        Dim strDir As String = MakeProgramDir()
        Dim fncPoint = Function(intAmount As Integer, intUnit As Integer, intUsed As Integer, intEarned As Integer, intUsedAmount As Integer) _
            UriLine("61", 2, 4, "1", 6, 3, "2", 9, 4, "31", 17, 9, intAmount, 26, 7, intUnit, 33, 9, intUsed, 42, 9, intEarned, 51, 9, intUsedAmount, _
                    60, 6, "240501", 66, 6, "102030", 72, 5, "7", 85, 2, "01", 103, 1, "2", 110, 2, "01")
        PutHandyFile(strDir, "0001002_a_Uri.dat", Line60(31, 1, NOTE, 1, 220), fncPoint(15, 0, 0, 2, 0), fncPoint(5, 0, 10, 0, 10), Line61(31, 220, 20))

        RunProgram(strDir, "/auto=1")

        Assert.Equal("2/10/10/0/20", Scalar(objDB, "SELECT DATA7 || '/' || DATA8 || '/' || DATA9 || '/' || DATA10 || '/' || DATA11 FROM URTZT WHERE KAISYA = 1 AND DENP = 31 AND DKUBN = 0"))
        Assert.Equal(2L, Scalar(objDB, "SELECT count(*) FROM URTZT WHERE KAISYA = 1 AND DENP = 31 AND DKUBN = 101"))
    End Sub

    ''' <summary>
    ''' XmlMATE 2 looks up color and size names for each line; a line is still judged by its product
    ''' lookup: a product without a size name is fine, an unknown product is reported.
    ''' </summary>
    <Fact>
    Public Sub LinesAreJudgedByTheirProductLookupNotByTheirSizeName()
        Dim objDB = SeedMasters()
        Exec(objDB, "UPDATE SYOHN SET SIZENO = 5 WHERE KAISYA = 1 AND CD = " & PEN)
        Exec(objDB, "INSERT INTO SNAME (KAISYA, MAIN, SUB, NM) VALUES (1, 6, 0, 'フリー')")
        Dim strDir As String = MakeProgramDir()
        UseMate2(strDir)
        PutHandyFile(strDir, "0001002_a_Uri.dat", Line60(41, 1, PEN, 1, 330), Line60(41, 2, 4999999999999, 1, 110), Line61(41, 440, 40))

        RunProgram(strDir, "/auto=1")

        Dim strErrors As String() = ReadLog(strDir).Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(s) s.Contains("商品ｺｰﾄﾞ 又は 部門ｺｰﾄﾞ 無し")).ToArray()
        Assert.Contains("JAN=4999999999999", strErrors.Single())
    End Sub

    ''' <summary>
    ''' Rules no sales file reaches as the program ships (it sets gint顧客作成しない to 1, and a total
    ''' line's kind is one digit, so no total is of type 28), run in the program's own code here:
    ''' with the option at 0 a new card number becomes a customer; a type 28 total adds DATA2+DATA3+DATA4
    ''' to the points of the card's customer and queues the customer in SKMF, unless its DATA13 is 1.
    ''' </summary>
    <Fact>
    Public Sub NewCardBecomesACustomerAndATypeTwentyEightTotalAddsItsPoints()
        Dim objDB = SeedMasters()
        File.Copy(Path.Combine(MakeSettingsDir(), "INI", "CommDB.xml"), Path.Combine(Application.StartupPath, "INI", "CommDB.xml"), True)
        Assert.True(fncStartMain())
        gintNowKaisya = gintIni会社
        Assert.Equal("", fncInitDB())
        Dim strFile As String = Path.Combine(MakeSettingsDir(), "0001002_Uri.dat")
        File.WriteAllLines(strFile, {Line61(13, 500, 45, 654321)})
        Dim intOption As Integer = gint顧客作成しない
        gint顧客作成しない = 0
        Try
            Syori_UriageHT(strFile)

            Assert.Equal("654321/654321/1/20240501/0", Scalar(objDB, "SELECT CD || '/' || CCD || '/' || TENPO || '/' || NYUKAI || '/' || POINT FROM KMF WHERE KAISYA = 1"))
            Dim lstT As New List(Of clsURTZ.ClsURTZ.Data_T) From {
                New clsURTZ.ClsURTZ.Data_T With {.intDKUBN = 0, .lngTANTO = 7},
                New clsURTZ.ClsURTZ.Data_T With {.intGYO = 1, .intDKUBN = 28, .lngTANTO = 7, .DecDATA2 = 10, .DecDATA3 = 20, .DecDATA4 = -5}}
            gobjURTZ.mudtKey.intDENP = 16
            Assert.Equal(0, fncCheckExistsInsert("test", New List(Of clsURTZ.ClsURTZ.Data_M), New List(Of clsURTZ.ClsURTZ.Data_M), lstT))
            lstT = New List(Of clsURTZ.ClsURTZ.Data_T) From {New clsURTZ.ClsURTZ.Data_T With {.intDKUBN = 28, .DecDATA2 = 100, .DecDATA13 = 1}}
            gobjURTZ.mudtKey.intDENP = 17
            Assert.Equal(0, fncCheckExistsInsert("test", New List(Of clsURTZ.ClsURTZ.Data_M), New List(Of clsURTZ.ClsURTZ.Data_M), lstT))

            Assert.Equal("13|16|17", Scalar(objDB, "SELECT string_agg(DISTINCT DENP::text, '|') FROM URTZT WHERE KAISYA = 1 AND KYAKU = 654321"))
            Assert.Equal(25D, Scalar(objDB, "SELECT POINT FROM KMF WHERE KAISYA = 1 AND CCD = 654321"))
            Assert.Equal("654321/1", Scalar(objDB, "SELECT string_agg(CD || '/' || KUBN, '|') FROM SKMF WHERE KAISYA = 1"))
        Finally
            gint顧客作成しない = intOption
            gobjCommDB.CommConnection.Close()
        End Try
    End Sub

End Class
