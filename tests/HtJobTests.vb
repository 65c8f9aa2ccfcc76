Imports System.Data.Common
Imports System.Text.RegularExpressions

''' <summary>
''' The HT jobs as a user runs them: an *HT.dat file in the Handy folder, the program run with
''' /auto=1 (the path of F5 実行), then the rows it wrote, HtErr.dat, the processed copy in Data_Bak
''' (each line's flag) and the counts of the log line "売上以外送信処理 終了".
''' </summary>
Public Class HtJobTests

    Private Const JAN_A As String = "4901234567894"
    Private Const JAN_B As String = "4901234567801"
    Private Const JAN_SET As String = "4901234567818"   ' a set: 2 × A + 1 × B
    Private Const JAN_NONE As String = "4999999999999"  ' in no master
    Private Const JAN_SET2 As String = "4901234567825"  ' a set: 1 × A + 1 × JAN_NONE
    Private ReadOnly SJIS As Text.Encoding = Text.Encoding.GetEncoding("Shift_JIS")

    ''' <summary>Company 1 with stores 1 and 2, department 10, supplier 300, products A, B and the set.</summary>
    Private Function Seed() As clsCommDB.mclsCommDB
        Dim objDB = OpenCommDB()
        ResetCompany1(objDB)
        Exec(objDB, "INSERT INTO TENPO VALUES (1, 1, '本店'), (1, 2, '二号店')")
        Exec(objDB, "INSERT INTO BUMON (KAISYA, CD, NM, SIRTAX, GRUP, IKUBN, URITAX, GENKARITU) VALUES (1, 10, '食品', 1, 5, 0, 1, 70)")
        Exec(objDB, "INSERT INTO SIIRE (KAISYA, CD, TAXCOMP, HAKUBN, NM, HAHOU) VALUES (1, 300, 0, 0, '問屋', 1)")
        Exec(objDB, "INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, SETKUB, SIIRE, BUMON, SIRTAX, URITAX, DKIN, DKINS, UKIN, UKINS, DELDATE, TANABAN) VALUES " & _
                    "(1, 1, " & JAN_A & ", '商品A', 0, 300, 10, 1, 1, 100, 110, 200, 220, 0, 0), " & _
                    "(1, 1, " & JAN_B & ", '商品B', 0, 300, 10, 1, 1, 50, 55, 80, 88, 0, 0), " & _
                    "(1, 1, " & JAN_SET & ", 'セットS', 1, 300, 10, 1, 1, 300, 330, 500, 550, 0, 0), " & _
                    "(1, 2, " & JAN_A & ", '商品A', 0, 300, 10, 1, 1, 100, 110, 200, 220, 0, 0)")
        Exec(objDB, "INSERT INTO SETMF VALUES (1, 1, " & JAN_SET & ", 1, " & JAN_A & ", 2, 90, 99, 180, 198), " & _
                    "(1, 1, " & JAN_SET & ", 2, " & JAN_B & ", 1, 45, 49.5, 70, 77)")
        Return objDB
    End Function

    ''' <summary>An HT line of store 1, terminal 1, staff 7, dated today (of supplier strSiire).</summary>
    Private Function Ht(ByVal strKind As String, ByVal strHanyou As String, ByVal strJan As String, ByVal strQty As String, Optional ByVal strTime As String = "093000", Optional ByVal strSiire As String = "0") As String
        Return HtLine(strKind, "1", "1", strHanyou, strJan, strQty, Today.ToString("yyMMdd"), strTime, "7", strSiire, "0", "0", "0", "0", "1")
    End Function

    ''' <summary>A program copy (Handy_B.xml setting changed when given), the file put in, one auto run.</summary>
    Private Function RunHt(ByVal strXmlFrom As String, ByVal strXmlTo As String, ByVal ParamArray strLines() As String) As String
        Dim strDir As String = MakeProgramDir()
        If strXmlFrom IsNot Nothing Then
            Dim strIni As String = Path.Combine(strDir, "INI", "Handy_B.xml")
            Dim strXml As String = File.ReadAllText(strIni, SJIS)
            Assert.Contains(strXmlFrom, strXml)
            File.WriteAllText(strIni, strXml.Replace(strXmlFrom, strXmlTo), SJIS)
        End If
        PutHandyFile(strDir, "0001001_HT.dat", strLines)
        RunProgram(strDir, "/auto=1")
        Return strDir
    End Function

    ''' <summary>The flag of each line of the processed copy in Data_Bak, e.g. "CCE".</summary>
    Private Function Flags(ByVal strDir As String) As String
        Dim strFile As String = Directory.GetFiles(Path.Combine(strDir, "Handy", "Data_Bak"), "0001001_*").Single()
        Return String.Concat(File.ReadAllLines(strFile, SJIS).Select(Function(s) s.Substring(0, 1)))
    End Function

    Private Function Log(ByVal strDir As String) As String
        Return String.Concat(Directory.GetFiles(Path.Combine(strDir, "Handy", "Log")).Select(Function(f) File.ReadAllText(f, SJIS)))
    End Function

    ''' <summary>対象件数/内容不正件数/書込失敗件数 from the log line of subDispResult.</summary>
    Private Function Counts(ByVal strDir As String) As String
        Dim m As Match = Regex.Match(Log(strDir), "売上以外送信処理 終了\s+対象件数=(\d+)\s+不正件数=(\d+)\s+書込失敗件数=(\d+)")
        Assert.True(m.Success, Log(strDir))
        Return m.Groups(1).Value & "/" & m.Groups(2).Value & "/" & m.Groups(3).Value
    End Function

    ''' <summary>The lines of HtErr.dat (left in the Handy folder after the file).</summary>
    Private Function ErrLines(ByVal strDir As String) As String()
        Dim strFile As String = Path.Combine(strDir, "Handy", "HtErr.dat")
        If Not File.Exists(strFile) Then Return New String() {}
        Return File.ReadAllLines(strFile, SJIS)
    End Function

    ''' <summary>Each row of the query as its values joined by "|".</summary>
    Private Function Rows(ByVal objDB As clsCommDB.mclsCommDB, ByVal strSQL As String) As String()
        Dim lst As New List(Of String)
        Using cmd As DbCommand = objDB.CommConnection.CreateCommand()
            cmd.CommandText = strSQL
            Using dr As DbDataReader = cmd.ExecuteReader()
                While dr.Read()
                    lst.Add(String.Join("|", Enumerable.Range(0, dr.FieldCount).Select(Function(i) Convert.ToString(dr.GetValue(i)))))
                End While
            End Using
        End Using
        Return lst.ToArray()
    End Function

    <Fact>
    Public Sub StocktakeWritesTnatzWithSetComponentsAndGoesOnPastAnUnknownProduct()
        Dim objDB = Seed()
        Dim strDir = RunHt(Nothing, Nothing, Ht("10", "5", JAN_A, "3"), Ht("10", "5", JAN_SET, "2"), _
                           Ht("11", "5", JAN_NONE, "1"), Ht("10", "5", JAN_B, "4"))
        ' GYO, BGYO, MKUBN, JAN, KOSU, DKEI, UKEI, TANA, TNAERR: the set's components come from SETMF
        ' (quantity per set × sets, SETMF prices), the unknown product stays as an error line.
        Assert.Equal({"0|0|0|" & JAN_A & "|3|300|600|5|0", _
                      "1|0|1|" & JAN_SET & "|2|600|1000|5|0", _
                      "1|1|0|" & JAN_A & "|4|360|720|5|0", _
                      "1|2|0|" & JAN_B & "|2|90|140|5|0", _
                      "2|0|0|" & JAN_NONE & "|1|0|0|5|1", _
                      "3|0|0|" & JAN_B & "|4|200|320|5|0"}, _
                     Rows(objDB, "SELECT GYO, BGYO, MKUBN, JAN, KOSU, DKEI, UKEI, TANA, TNAERR FROM TNATZ WHERE KAISYA = 1 AND TENPO = 1 AND HTNO = 1 AND TANTO = 7 ORDER BY GYO, BGYO"))
        Assert.Equal({"11,0001,001,00000005," & JAN_NONE & ",0000001," & Today.ToString("yyMMdd") & ",093000,00007,000000,　／商品未登録,本店, "}, ErrLines(strDir))
        Assert.Equal("4/1/0", Counts(strDir))
        Assert.Equal("CCCC", Flags(strDir))
    End Sub

    <Fact>
    Public Sub OrderWritesHacfWithSupplierAndOrderProductChecks()
        Dim objDB = Seed()
        Exec(objDB, "INSERT INTO SYOHN_H VALUES (1, 1, " & JAN_B & ", 1)")
        Dim strNdate As String = Today.AddDays(3).ToString("yyMMdd")
        Dim strDir = RunHt(Nothing, Nothing, Ht("20", strNdate, JAN_A, "12"), Ht("20", strNdate, JAN_B, "6"), _
                           Ht("20", strNdate, JAN_NONE, "1"), Ht("20", strNdate, JAN_A, "0"))
        ' The 汎用 field is the delivery date; SIIRE gives name and delivery method, BUMON the group;
        ' SYOHN_H.HATDATE 1 (発注日相違) and the unknown product mark ERFLAG 1. Quantity 0 writes nothing.
        Dim strTail As String = "|20" & strNdate & "|" & Today.ToString("yyyyMMdd") & "|" & Today.ToString("yyyyMMdd")
        Assert.Equal({JAN_A & "|12|商品A|300|問屋|1|5|0|200|100|220|110" & strTail, _
                      JAN_B & "|6|商品B|300|問屋|1|5|1|80|50|88|55" & strTail, _
                      JAN_NONE & "|1||0||0|0|1|0|0|0|0" & strTail}, _
                     Rows(objDB, "SELECT JAN, KOSU, JANNM, SIIRE, SIIRENM, HAHOU, BUNRI, ERFLAG, UKIN, DKIN, UKINS, DKINS, NDATE, HDATE, SDATE FROM HACF WHERE KAISYA = 1 AND TENPO = 1 AND TANTO = 7 ORDER BY KOSU DESC"))
        Dim strErr() As String = ErrLines(strDir)
        Assert.Equal(2, strErr.Length)
        Assert.Contains(JAN_B & ",0000006,", strErr(0))
        Assert.EndsWith(",　／発注日相違,本店,商品B", strErr(0))
        Assert.Contains(JAN_NONE & ",0000001,", strErr(1))
        Assert.EndsWith(",　／商品未登録,本店, ", strErr(1))
        Assert.Equal("4/2/0", Counts(strDir))
        Assert.Equal("CCCC", Flags(strDir))
    End Sub

    <Fact>
    Public Sub TransferWritesIdotzAndMarksMissingMastersAsErrorLines()
        Dim objDB = Seed()
        ' 汎用 = source store (4 digits) + destination store (4 digits). The shipped XmlErrOK is 1.
        Dim strDir = RunHt(Nothing, Nothing, Ht("40", "00010002", JAN_A, "5"), Ht("40", "00010002", JAN_SET, "1"), _
                           Ht("40", "00010002", JAN_NONE, "1"), Ht("41", "00010001", JAN_B, "2"))
        ' TENPO, ATEN, GYO, BGYO, MKUBN, JAN, KOSU, DKEI, UKEI, ERR, NAME, BUMONNM: a change of 汎用 starts
        ' a new slip (GYO from 1 again).
        Assert.Equal({"1|2|1|0|0|" & JAN_A & "|5|500|1000|0|商品A|食品", _
                      "1|2|2|0|1|" & JAN_SET & "|1|300|500|0|セットS|食品", _
                      "1|2|2|1|0|" & JAN_A & "|2|180|360|0|商品A|食品", _
                      "1|2|2|2|0|" & JAN_B & "|1|45|70|0|商品B|食品", _
                      "1|2|3|0|0|" & JAN_NONE & "|1|0|0|99999999|| ", _
                      "1|1|1|0|0|" & JAN_B & "|2|100|160|99999999|商品B|食品"}, _
                     Rows(objDB, "SELECT TENPO, ATEN, GYO, BGYO, MKUBN, JAN, KOSU, DKEI, UKEI, ERR, NAME, BUMONNM FROM IDOTZ WHERE KAISYA = 1 AND KUBN = 1 AND TANTO = 7 ORDER BY ATEN DESC, GYO, BGYO"))
        Dim strErr() As String = ErrLines(strDir)
        Assert.Equal(2, strErr.Length)
        Assert.EndsWith(",　／商品未登録,本店, ", strErr(0))
        Assert.Contains(",00010001," & JAN_B & ",", strErr(1))
        Assert.EndsWith(",　／移動店舗番号 同一,本店, ", strErr(1))
        Assert.Equal("4/2/0", Counts(strDir))
        Assert.Equal("CCCC", Flags(strDir))
    End Sub

    <Fact>
    Public Sub DisposalWritesIdotzKind11WithSetComponents()
        Dim objDB = Seed()
        Dim strDir = RunHt(Nothing, Nothing, Ht("91", "0", JAN_A, "2"), Ht("91", "0", JAN_SET, "1"), Ht("91", "0", JAN_NONE, "1"))
        ' Store and ATEN are both the HT's store; S_DATE and DDATE today.
        Dim strToday As String = Today.ToString("yyyyMMdd")
        Assert.Equal({"1|1|1|0|0|" & JAN_A & "|2|200|400|0", _
                      "1|1|2|0|1|" & JAN_SET & "|1|300|500|0", _
                      "1|1|2|1|0|" & JAN_A & "|2|180|360|0", _
                      "1|1|2|2|0|" & JAN_B & "|1|45|70|0", _
                      "1|1|3|0|0|" & JAN_NONE & "|1|0|0|99999999"}, _
                     Rows(objDB, "SELECT TENPO, ATEN, GYO, BGYO, MKUBN, JAN, KOSU, DKEI, UKEI, ERR FROM IDOTZ WHERE KAISYA = 1 AND KUBN = 11 AND TANTO = 7 AND S_DATE = " & strToday & " AND DDATE = " & strToday & " ORDER BY GYO, BGYO"))
        Assert.Equal(1, ErrLines(strDir).Length)
        Assert.Equal("3/1/0", Counts(strDir))
        Assert.Equal("CCC", Flags(strDir))
    End Sub

    ''' <summary>
    ''' With Xml入出荷 1 the file is regrouped before it is read: lines of one slip (汎用) and JAN add
    ''' up. The regrouped lines keep their width, blank fields included, or the fixed-length records
    ''' read after them go astray.
    ''' </summary>
    <Fact>
    Public Sub ReceivingAndShippingGoToHttzmRegroupedBySlip()
        Dim objDB = Seed()
        Dim strDir = RunHt("<Xml入出荷>0</Xml入出荷>", "<Xml入出荷>1</Xml入出荷>", _
                           Ht("81", "1001", JAN_A, "5", "093000"), Ht("81", "1001", JAN_B, "2", "093100"), _
                           Ht("82", "1002", JAN_A, "3", "093200"), Ht("81", "1001", JAN_A, "4", "093300"))
        ' One SEQ per slip: receiving (KUBN 1) 2 lines, shipping (KUBN 2) 1 line.
        Dim strRows() As String = Rows(objDB, "SELECT SEQ, GYO, KUBN, DENP, JAN, KOSU, HTNO, S_DATE FROM HTTZM WHERE KAISYA = 1 AND TENPO = 1 ORDER BY SEQ, GYO")
        Assert.Equal(3, strRows.Length)
        Dim intSeq As Integer = CInt(strRows(0).Split("|"c)(0))
        Dim strTail As String = "|1|" & Today.ToString("yyyyMMdd")
        Assert.Equal({intSeq & "|1|1|1001|" & JAN_B & "|2.0" & strTail, _
                      intSeq & "|2|1|1001|" & JAN_A & "|9.0" & strTail, _
                      intSeq + 1 & "|1|2|1002|" & JAN_A & "|3.0" & strTail}, strRows)
        Assert.Equal("3/0/0", Counts(strDir))
        Assert.Equal("CCC", Flags(strDir))
    End Sub

    <Fact>
    Public Sub ShelfNumberUpdatesSyohnAndCountsAnUnknownProductAsAWriteFailure()
        Dim objDB = Seed()
        Dim strDir = RunHt(Nothing, Nothing, Ht("92", "123", JAN_A, "0"), Ht("92", "456", JAN_B, "0"), Ht("92", "789", JAN_NONE, "0"))
        Assert.Equal({"1|" & JAN_B & "|456|1|FrmHandy", "1|" & JAN_SET & "|0||", "1|" & JAN_A & "|123|1|FrmHandy", "2|" & JAN_A & "|0||"}, _
                     Rows(objDB, "SELECT TENPO, CD, TANABAN, TNMTNO, PGMID FROM SYOHN WHERE KAISYA = 1 ORDER BY TENPO, CD"))
        Dim strErr() As String = ErrLines(strDir)
        Assert.Equal(1, strErr.Length)
        Assert.EndsWith(",　／商品登録なし,本店, ", strErr(0))
        Assert.Equal("3/0/1", Counts(strDir))
        Assert.Equal("CCC", Flags(strDir))
    End Sub

    ''' <summary>
    ''' XmlMATE 2: purchase lines (supplier 300, slip 1001) take the prices of their open HACY order line
    ''' and record on it what was received; a second receipt of a finished order line is refused.
    ''' </summary>
    <Fact>
    Public Sub Mate2PurchaseIsMatchedToItsOrderLineWhichRecordsTheReceipt()
        Dim objDB = Seed()
        Exec(objDB, "INSERT INTO HACY (KAISYA, TENPO, KUBN, SIIRE, S_DATE, DENP, GYO, JAN, KOSU, SIKOSU, DELDATE, TAXKUBN, DKIN, DKINS, UKIN, UKINS) VALUES " & _
                    "(1, 1, 1, 300, 20260101, 55, 1, " & JAN_A & ", 5, 0, 0, 1, 90, 99, 190, 209), (1, 1, 1, 300, 20260101, 55, 2, " & JAN_B & ", 2, 0, 0, 1, 40, 44, 70, 77)")
        Dim strDir As String = MakeProgramDir()
        UseMate2(strDir)
        Dim fncLine = Function(strJan As String, strQty As String) Ht("21", "1001", strJan, strQty, strSiire:="300")
        PutHandyFile(strDir, "0001001_HT.dat", fncLine(JAN_A, "4"), fncLine(JAN_B, "2"))
        RunProgram(strDir, "/auto=1")
        Assert.Equal({JAN_A & "|4|90|190", JAN_B & "|2|40|70"}, Rows(objDB, "SELECT JAN, KOSU, DKIN, UKIN FROM SITZM WHERE KAISYA = 1 AND SIIRE = 300 AND DENP = 1001 ORDER BY GYO"))
        Dim strToday As String = Today.ToString("yyyyMMdd")
        Assert.Equal({"1|4|" & strToday & "|1001|0", "2|2|" & strToday & "|1001|" & strToday}, Rows(objDB, "SELECT GYO, SIKOSU, SIDATE, SIDENP, SIENDDATE FROM HACY WHERE KAISYA = 1 ORDER BY GYO"))
        Assert.Equal("2/0/0", Counts(strDir))

        PutHandyFile(strDir, "0001001_HT.dat", fncLine(JAN_B, "1"))
        RunProgram(strDir, "/auto=1")
        Assert.Equal(1L, Scalar(objDB, "SELECT count(*) FROM SITZM WHERE KAISYA = 1 AND JAN = " & JAN_B))
        Assert.Equal(2D, Scalar(objDB, "SELECT SIKOSU FROM HACY WHERE KAISYA = 1 AND GYO = 2"))
        Assert.EndsWith(",　／発注未登録 又は 仕入完了,本店, ", ErrLines(strDir).Single())
    End Sub

    ''' <summary>
    ''' XmlMATE 1 purchases of a supplier with external tax (TAXKUBN 1): of product A (100) at a tax code
    ''' of 0 % and B (50) at 10 %, only B is taxed, whichever comes first in the slip.
    ''' </summary>
    <Fact>
    Public Sub PurchaseSlipTaxesOnlyItsLinesAtARateAboveZero()
        Dim objDB = Seed()
        Exec(objDB, "UPDATE SIIRE SET TAXKUBN = 1 WHERE KAISYA = 1")
        Exec(objDB, "DELETE FROM TAXMF WHERE TAXNO IN (741, 742)")
        Exec(objDB, "INSERT INTO TAXMF (TAXNO, SDATE, RITU) VALUES (741, 20000101, 0), (742, 20000101, 10)")
        Exec(objDB, "UPDATE SYOHN SET SIRTAX = 0, TAXNO_D = 741 WHERE KAISYA = 1 AND CD = " & JAN_A)
        Exec(objDB, "UPDATE SYOHN SET SIRTAX = 0, TAXNO_D = 742 WHERE KAISYA = 1 AND CD = " & JAN_B)
        Dim fncLine = Function(strDenp As String, strJan As String) Ht("21", strDenp, strJan, "1", strSiire:="300")
        RunHt(Nothing, Nothing, fncLine("1001", JAN_A), fncLine("1001", JAN_B), fncLine("1002", JAN_B), fncLine("1002", JAN_A))
        Assert.Equal({"1001|5", "1002|5"}, Rows(objDB, "SELECT DENP, TAXKIN FROM SITZT WHERE KAISYA = 1 ORDER BY DENP"))
    End Sub

    ''' <summary>
    ''' A set whose part is in no product master: stocktake keeps the set as a plain line, transfer,
    ''' disposal, and the MATE 2 purchase (option 95) and return report it as バラ商品未登録; no line of
    ''' the missing part is written.
    ''' </summary>
    <Fact>
    Public Sub ASetWithAPartMissingFromTheMasterWritesNoLineForThePart()
        Dim fncSeed = Function()
                          Dim objSeeded = Seed()
                          Exec(objSeeded, "INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, SETKUB, SIIRE, BUMON, SIRTAX, URITAX, DKIN, DKINS, UKIN, UKINS, DELDATE, TANABAN) VALUES " & _
                                          "(1, 1, " & JAN_SET2 & ", 'セットT', 1, 300, 10, 1, 1, 150, 165, 250, 275, 0, 0)")
                          Exec(objSeeded, "INSERT INTO SETMF VALUES (1, 1, " & JAN_SET2 & ", 1, " & JAN_A & ", 1, 90, 99, 180, 198), (1, 1, " & JAN_SET2 & ", 2, " & JAN_NONE & ", 1, 60, 66, 70, 77)")
                          Return objSeeded
                      End Function
        Dim objDB = fncSeed()
        Dim strDir = RunHt(Nothing, Nothing, Ht("10", "5", JAN_SET2, "1"), Ht("40", "00010002", JAN_SET2, "1"), Ht("91", "0", JAN_SET2, "1"))
        Assert.Equal({"0|0|" & JAN_SET2, "0|1|" & JAN_A}, Rows(objDB, "SELECT MKUBN, BGYO, JAN FROM TNATZ WHERE KAISYA = 1 ORDER BY BGYO"))
        Assert.Equal({"1|0|" & JAN_SET2, "1|1|" & JAN_A, "11|0|" & JAN_SET2, "11|1|" & JAN_A}, Rows(objDB, "SELECT KUBN, BGYO, JAN FROM IDOTZ WHERE KAISYA = 1 ORDER BY KUBN, BGYO"))
        Assert.Equal(2, ErrLines(strDir).Count(Function(s) s.Contains("　／バラ商品未登録")))

        objDB = fncSeed()
        Exec(objDB, "INSERT INTO SNAME (KAISYA, MAIN, SUB, VALUE1) VALUES (1, 999, 95, 1)")
        strDir = MakeProgramDir()
        UseMate2(strDir)
        PutHandyFile(strDir, "0001001_HT.dat", Ht("21", "1001", JAN_SET2, "1", "093000", "300"), Ht("50", "1002", JAN_SET2, "1", "093100", "300"))
        RunProgram(strDir, "/auto=1")
        Assert.Equal(0L, Scalar(objDB, "SELECT count(*) FROM SITZM WHERE KAISYA = 1 AND JAN = " & JAN_NONE))
        Assert.Equal(2, ErrLines(strDir).Count(Function(s) s.Contains("　／バラ商品未登録")))
    End Sub

    ''' <summary>SYSTM.TADENGYO is the line limit of a stocktake slip: 5 lines under limit 2 give 3 slips.</summary>
    <Fact>
    Public Sub StocktakeSlipBreaksAtTheLineLimit()
        Dim objDB = Seed()
        Exec(objDB, "UPDATE SYSTM SET TADENGYO = 2 WHERE KAISYA = 1")
        Dim strDir = RunHt(Nothing, Nothing, Ht("10", "5", JAN_A, "1", "093001"), Ht("10", "5", JAN_B, "2", "093002"), _
                           Ht("10", "5", JAN_A, "3", "093003"), Ht("10", "5", JAN_B, "4", "093004"), Ht("10", "5", JAN_A, "5", "093005"))
        Assert.Equal({"2", "2", "1"}, Regex.Matches(Log(strDir), "棚卸Insert Ret=True .*明細件数=(\d+)").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
        Assert.Equal({"0|1", "1|2", "0|3", "1|4", "0|5"}, Rows(objDB, "SELECT GYO, KOSU FROM TNATZ WHERE KAISYA = 1 ORDER BY STIME"))
        Assert.Equal("5/0/0", Counts(strDir))
        Assert.Equal("CCCCC", Flags(strDir))
    End Sub

    ''' <summary>
    ''' XmlErrOK 0: a transfer line with an unknown product, an unknown destination store or the same
    ''' store on both sides is rejected (flag E, no row) instead of written as an error line.
    ''' </summary>
    <Fact>
    Public Sub TransferWithErrOKOffRejectsLinesWithMissingMasters()
        Dim objDB = Seed()
        Dim strDir = RunHt("<XmlErrOK>1</XmlErrOK>", "<XmlErrOK>0</XmlErrOK>", _
                           Ht("40", "00010002", JAN_A, "5"), Ht("40", "00010002", JAN_NONE, "1"), _
                           Ht("40", "00010001", JAN_B, "2"), Ht("40", "00010009", JAN_B, "2"))
        Assert.Equal({"1|2|1|" & JAN_A & "|5|0"}, Rows(objDB, "SELECT TENPO, ATEN, GYO, JAN, KOSU, ERR FROM IDOTZ WHERE KAISYA = 1"))
        Dim strErr() As String = ErrLines(strDir)
        Assert.Equal(3, strErr.Length)
        Assert.EndsWith(",　／商品未登録,本店, ", strErr(0))
        Assert.EndsWith(",　／移動店舗番号 同一,本店, ", strErr(1))
        Assert.EndsWith(",　／入庫店舗 未登録 0009, , ", strErr(2))
        Assert.Equal("4/3/0", Counts(strDir))
        Assert.Equal("CEEE", Flags(strDir))
    End Sub

    ''' <summary>
    ''' A slip the database refuses (three tries, 5 s apart) leaves its lines flagged B and counted as
    ''' write failures; the B lines stay in the Handy folder to be sent again. Another kind in the same
    ''' file is still written.
    ''' </summary>
    <Fact>
    Public Sub ARefusedSlipLeavesItsLinesFlaggedBInTheHandyFolder()
        Dim objDB = Seed()
        Exec(objDB, "CREATE OR REPLACE FUNCTION ht_refuse() RETURNS trigger AS $$ BEGIN RAISE EXCEPTION 'refused'; END $$ LANGUAGE plpgsql")
        Exec(objDB, "CREATE TRIGGER ht_refuse BEFORE INSERT ON TNATZ FOR EACH ROW WHEN (NEW.KAISYA = 1 AND NEW.JAN = " & JAN_B & ") EXECUTE FUNCTION ht_refuse()")
        Dim strDir As String = Nothing
        Try
            strDir = RunHt(Nothing, Nothing, Ht("10", "5", JAN_A, "1"), Ht("10", "5", JAN_B, "2"), Ht("91", "0", JAN_A, "3"))
        Finally
            Exec(objDB, "DROP TRIGGER ht_refuse ON TNATZ")
            Exec(objDB, "DROP FUNCTION ht_refuse()")
        End Try
        Assert.Equal(0L, Scalar(objDB, "SELECT count(*) FROM TNATZ WHERE KAISYA = 1"))
        Assert.Equal(1L, Scalar(objDB, "SELECT count(*) FROM IDOTZ WHERE KAISYA = 1 AND KUBN = 11"))
        Assert.Equal("3/0/2", Counts(strDir))
        Assert.Equal("BBC", Flags(strDir))
        Dim strLeft As String = Directory.GetFiles(Path.Combine(strDir, "Handy"), "0001001_*").Single()
        ' (ReMakeRecvFile has put dashes over the product-name field, the last 16 characters.)
        Assert.Equal({"B" & Ht("10", "5", JAN_A, "1").Substring(0, 109) & New String("-"c, 16), _
                      "B" & Ht("10", "5", JAN_B, "2").Substring(0, 109) & New String("-"c, 16)}, File.ReadAllLines(strLeft, SJIS))
    End Sub

End Class
