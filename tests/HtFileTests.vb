Imports System.Data.Common
Imports System.Text

''' <summary>
''' HT files put into the Handy folder and run as a user runs them (/auto=1): each kind of line
''' reaches its table or side file, mistakes reach HtErr.dat, and the processed copy of the file in
''' Data_Bak carries each line's flag (C written, E rejected).
''' </summary>
Public Class HtFileTests
    Implements IDisposable

    Private Shared ReadOnly SJIS As Encoding = Encoding.GetEncoding("Shift_JIS")
    Private ReadOnly mobjDB As clsCommDB.mclsCommDB = OpenCommDB()

    ''' <summary>Leaves company 1 as the schema ships it (the test's options and masters gone).</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ResetCompany1(mobjDB)
        mobjDB.CommConnection.Close()
    End Sub

    ''' <summary>
    ''' Store 1, department 12 (cost rate 70 %), product 4901234567894 of store 1 and tax 731 at
    ''' 10 %, then the option rows (SNAME 999) given as "SUB, VALUE1, VALUE2". Returns the program.
    ''' </summary>
    Private Function Prepare(ByVal ParamArray strOptions() As String) As String
        ResetCompany1(mobjDB)
        Exec(mobjDB, "DELETE FROM TAXMF WHERE TAXNO = 731")
        Exec(mobjDB, "INSERT INTO TAXMF (TAXNO, SDATE, RITU) VALUES (731, 20000101, 10)")
        Exec(mobjDB, "INSERT INTO TENPO (KAISYA, CD, NM) VALUES (1, 1, '本店')")
        AddBumon(12, 1, 70)
        Exec(mobjDB, "INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, BUMON, SIIRE, SIRTAX, URITAX, DKIN, DKINS, UKIN, UKINS, SETKUB, DELDATE) " & _
                     "VALUES (1, 1, 4901234567894, '緑茶', 12, 5, 0, 0, 100, 110, 150, 165, 0, 0)")
        For Each strOption As String In strOptions
            Exec(mobjDB, "INSERT INTO SNAME (KAISYA, MAIN, SUB, VALUE1, VALUE2) VALUES (1, 999, " & strOption & ")")
        Next
        Return MakeProgramDir()
    End Function

    Private Sub AddBumon(ByVal intCd As Integer, ByVal intIkubn As Integer, ByVal intGenkaritu As Integer)
        Exec(mobjDB, String.Format("INSERT INTO BUMON (KAISYA, CD, NM, SIRTAX, URITAX, IKUBN, GENKARITU, TAXNO1, TAXNO2, TAXNO_D) " & _
                                   "VALUES (1, {0}, '部門{0}', 0, 0, {1}, {2}, 731, 731, 731)", intCd, intIkubn, intGenkaritu))
    End Sub

    Private Sub RunHt(ByVal strDir As String, ByVal ParamArray strLines() As String)
        PutHandyFile(strDir, "0001001_HT.dat", strLines)
        RunProgram(strDir, "/auto=1")
    End Sub

    ''' <summary>A line as the processed file holds it: the flag, then the line with its name field dashed.</summary>
    Private Function Flagged(ByVal strFlag As String, ByVal strLine As String) As String
        Return strFlag & strLine.Substring(0, 109) & New String("-"c, 16)
    End Function

    ''' <summary>The lines of the Data_Bak copy strPrefix + the processed file's name ("" the file itself).</summary>
    Private Function BakLines(ByVal strDir As String, ByVal strPrefix As String) As String()
        Dim strFile As String = Directory.GetFiles(Path.Combine(strDir, "Handy", "Data_Bak"), strPrefix & "0001001_*HT.DAT").Single()
        Return File.ReadAllLines(strFile, SJIS)
    End Function

    Private Function HandyLines(ByVal strDir As String, ByVal strName As String) As String()
        Return File.ReadAllLines(Path.Combine(strDir, "Handy", strName), SJIS)
    End Function

    Private Function LogText(ByVal strDir As String) As String
        Return File.ReadAllText(Directory.GetFiles(Path.Combine(strDir, "Handy", "Log"), "*_FrmHandyGARTERA.LOG").Single(), SJIS)
    End Function

    ''' <summary>The TNATZ rows of company 1 in line order, each as its columns joined with "|".</summary>
    Private Function TnatzRows(ByVal strColumns As String) As String()
        Dim lst As New List(Of String)
        Using cmd As DbCommand = mobjDB.CommConnection.CreateCommand()
            cmd.CommandText = "SELECT " & strColumns & " FROM TNATZ WHERE KAISYA = 1 ORDER BY GYO"
            Using dr As DbDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim strValues(dr.FieldCount - 1) As String
                    For i As Integer = 0 To dr.FieldCount - 1
                        strValues(i) = If(TypeOf dr.GetValue(i) Is Decimal, CDec(dr.GetValue(i)).ToString("0.##"), dr.GetValue(i).ToString())
                    Next
                    lst.Add(String.Join("|", strValues))
                End While
            End Using
        End Using
        Return lst.ToArray()
    End Function

    <Fact>
    Public Sub PriceChangeLabelAndDateErrorLinesAreAcceptedBesideAStocktakeLine()
        Dim strDir As String = Prepare()
        Dim str売変 As String = HtLine("30", "1", "1", "0", "4901234567894", "1", "250110", "101500", "7", "", "", "", "198")
        Dim strラベル As String = HtLine("90", "1", "1", "0", "4901234567894", "3", "250110", "101600", "7")
        Dim str日付 As String = HtLine("39", "1", "1", "0", "4901234567894", "1", "250110", "101700", "7")
        Dim str棚卸 As String = HtLine("10", "1", "1", "5", "4901234567894", "2", "250110", "101800", "7")
        RunHt(strDir, str売変, strラベル, str日付, str棚卸)

        Assert.Equal({Flagged("", str売変)}, HandyLines(strDir, "HtBaihen.dat"))
        Assert.Equal({Flagged("", strラベル)}, HandyLines(strDir, "HtLabel.dat"))
        Assert.Equal(HandyLines(strDir, "HtBaihen.dat"), BakLines(strDir, "B"))
        Assert.Equal(HandyLines(strDir, "HtLabel.dat"), BakLines(strDir, "L"))
        Assert.Equal({Flagged("C", str売変), Flagged("C", strラベル), Flagged("C", str日付), Flagged("C", str棚卸)}, BakLines(strDir, ""))
        Assert.Equal({"4901234567894|2|12|100|150"}, TnatzRows("JAN, KOSU, BUMON, DKIN, UKIN"))
        Assert.False(File.Exists(Path.Combine(strDir, "Handy", "HtErr.dat")))
        Assert.Empty(Directory.GetFiles(Path.Combine(strDir, "Handy", "Data_Bak"), "E*"))
        Assert.Empty(Directory.GetFiles(Path.Combine(strDir, "Handy"), "*HT.DAT"))
        Assert.Contains("対象件数=4    不正件数=0    書込失敗件数=0", LogText(strDir))
    End Sub

    <Fact>
    Public Sub UnknownStoreProductDepartmentKindAndBadNumbersGoToTheErrorFile()
        Dim strDir As String = Prepare()
        Dim strLines As String() = {
            HtLine("30", "99", "1", "0", "4901234567894", "1", "250110", "101500", "7"),
            HtLine("30", "1", "1", "0", "4900000000001", "1", "250110", "101510", "7"),
            HtLine("10", "1", "1", "5", "13", "2", "250110", "101520", "7", "", "", "", "", "1"),
            HtLine("77", "1", "1", "0", "4901234567894", "1", "250110", "101530", "7"),
            HtLine("21", "1", "1", "X", "4901234567894", "1", "250110", "101540", "7")}
        RunHt(strDir, strLines)

        Dim strErr As String() = {
            "30,0099,001,00000000,4901234567894,0000001,250110,101500,00007,      ,　／店舗未登録0099, , ",
            "30,0001,001,00000000,4900000000001,0000001,250110,101510,00007,      ,　／商品未登録,本店, ",
            "10,0001,001,00000005,0000000000013,0000002,250110,101520,00007,      ,　／部門未登録,本店, ",
            "77,0001,001,00000000,4901234567894,0000001,250110,101530,00007,      ,　／不正区分 = 77,本店, ",
            "21,0001,001,X       ,4901234567894,0000001,250110,101540,00007,      ,汎用コードが数値でない X       , , "}
        Assert.Equal(strErr, HandyLines(strDir, "HtErr.dat"))
        Assert.Equal(strErr, BakLines(strDir, "E"))
        ' With XmlErrOK 1 (shipped) price changes and stocktake go on after their error; the unknown
        ' kind and the bad line are rejected.
        Assert.Equal({"C", "C", "C", "E", "E"}, BakLines(strDir, "").Select(Function(s) s.Substring(0, 1)))
        Assert.Equal({"0|13|1"}, TnatzRows("JAN, BUMON, TNAERR"))
        Assert.Contains("対象件数=5    不正件数=5    書込失敗件数=0", LogText(strDir))
    End Sub

    ''' <summary>部門FLG 1: the JAN field holds the department; prices come from the line and the department's tax.</summary>
    <Fact>
    Public Sub DepartmentInputCountsTheDepartmentWithTheLinePrices()
        Dim strDir As String = Prepare()
        RunHt(strDir, HtLine("10", "1", "1", "5", "12", "3", "250110", "101800", "7", "", "", "300", "550", "1"))

        Assert.Equal({"0|12|1|3|300|330|500|550|900|1650|10"}, TnatzRows("JAN, BUMON, ITAK, KOSU, DKIN, DKINS, UKIN, UKINS, DKEI, UKEIS, TAXRATE"))
        Assert.Equal("C", BakLines(strDir, "").Single().Substring(0, 1))
    End Sub

    ''' <summary>
    ''' Option 346 = 1: a second barcode gives the department (its characters 2–5), and the JAN the
    ''' supplier (8–11) and the cost (2–7).
    ''' </summary>
    <Fact>
    Public Sub SecondBarcodeGivesDepartmentSupplierAndCost()
        Dim strDir As String = Prepare("346, 1, 0")
        AddBumon(34, 2, 60)
        RunHt(strDir, HtLine("10", "1", "1", "5", "2900098000425", "2", "250110", "101900", "7", "", "", "", "", "", "", "", "0000340000000"))

        Assert.Equal({"0|34|42|2|2|980|1078|980|1960"}, TnatzRows("JAN, BUMON, SIIRE, ITAK, KOSU, DKIN, DKINS, GENKA, DKEI"))
        Assert.Equal("C", BakLines(strDir, "").Single().Substring(0, 1))
    End Sub

    ''' <summary>
    ''' Option 396 (books 50, magazines 51): JAN 192… and 491… count under those departments at the
    ''' line's selling price and the department's cost rate; the processed line keeps its width with
    ''' zeroed prices.
    ''' </summary>
    <Fact>
    Public Sub BooksAndMagazinesCountUnderTheirDepartments()
        Dim strDir As String = Prepare("396, 50, 51")
        AddBumon(50, 1, 78)
        AddBumon(51, 1, 80)
        RunHt(strDir, HtLine("10", "1", "1", "5", "1920000000000", "4", "250110", "102000", "7", "", "", "", "1000"),
                      HtLine("10", "1", "1", "5", "4910000000000", "5", "250110", "102100", "7", "", "", "", "500"))

        Assert.Equal({"1920000000000|50|4|780|858|1000|1100|3120", "4910000000000|51|5|400|440|500|550|2000"},
                     TnatzRows("JAN, BUMON, KOSU, DKIN, DKINS, UKIN, UKINS, DKEI"))
        Assert.Equal({Flagged("C", HtLine("10", "1", "1", "5", "1920000000000", "4", "250110", "102000", "7", "", "", "000000000", "000000000")),
                      Flagged("C", HtLine("10", "1", "1", "5", "4910000000000", "5", "250110", "102100", "7", "", "", "000000000", "000000000"))},
                     BakLines(strDir, ""))
    End Sub

    ''' <summary>
    ''' Option 122 (pack stocktake): lines of one JAN come out as one line with the summed quantity,
    ''' ahead of the unpacked price change; the sorted file is kept as Sort + name.
    ''' </summary>
    <Fact>
    Public Sub PackedStocktakeLinesOfOneJanBecomeOneLine()
        Dim strDir As String = Prepare("122, 1, 0")
        Exec(mobjDB, "INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, BUMON, SIIRE, SIRTAX, URITAX, DKIN, DKINS, UKIN, UKINS, SETKUB, DELDATE) " & _
                     "VALUES (1, 1, 4902222222226, '水', 12, 5, 0, 0, 50, 55, 80, 88, 0, 0)")
        Dim str売変 As String = HtLine("30", "1", "1", "0", "4901234567894", "1", "250110", "101500", "7", "", "", "", "198")
        RunHt(strDir, HtLine("10", "1", "1", "5", "4901234567894", "2", "250110", "101800", "7"), str売変,
                      HtLine("10", "1", "1", "5", "4902222222226", "1", "250110", "101850", "7"),
                      HtLine("10", "1", "1", "5", "4901234567894", "3", "250110", "101900", "7"))

        Dim strPacked As String() = {
            Flagged("", HtLine("10", "1", "1", "5", "4901234567894", "+0005.0", "250110", "101900", "7")),
            Flagged("", HtLine("10", "1", "1", "5", "4902222222226", "+0001.0", "250110", "101850", "7")),
            Flagged("", HtLine("30", "1", "1", "0", "4901234567894", "+0001.0", "250110", "101500", "7", "", "", "", "198"))}
        Assert.Equal(strPacked.Select(Function(s) "A" & s), BakLines(strDir, "Sort"))
        Assert.Equal(strPacked.Select(Function(s) "C" & s), BakLines(strDir, ""))
        Assert.Equal({"4901234567894|5", "4902222222226|1"}, TnatzRows("JAN, KOSU"))
        Assert.Contains("対象件数=3    不正件数=0    書込失敗件数=0", LogText(strDir))
    End Sub

    ''' <summary>Pack type 1 (option 127): a packed line counts one for its JAN, whatever the quantities.</summary>
    <Fact>
    Public Sub PackTypeOneCountsAPackedJanAsOne()
        Dim strDir As String = Prepare("122, 1, 0", "127, 1, 0")
        RunHt(strDir, HtLine("10", "1", "1", "5", "4901234567894", "2", "250110", "101800", "7"),
                      HtLine("10", "1", "1", "5", "4901234567894", "3", "250110", "101900", "7"))

        Assert.Equal({"4901234567894|1"}, TnatzRows("JAN, KOSU"))
    End Sub

End Class
