Imports FrmHandyGARTERA

''' <summary>
''' One unattended run (FrmHandyGARTERA.exe /auto=1, as the scheduler starts it) over the Handy
''' folder and subfolders named like IP addresses. The store sends in the 122-byte layout
''' (SNAME 999/129 VALUE1 1; a held-goods total carries its hold code in columns 113-119) and
''' keeps the history (VALUE2 1). The tests read back what it left.
''' </summary>
Public Class AutoRunFixture
    Implements IDisposable

    ''' <summary>
    ''' Temporary program folder from MakeProgramDir. The Handy input tree and the program's Log
    ''' folder live under it, and Dispose deletes it recursively.
    ''' </summary>
    Public ReadOnly Dir As String
    ''' <summary>
    ''' Connection kept open for the lifetime of the fixture so every test can read back what the
    ''' single run left. Dispose closes it.
    ''' </summary>
    Public ReadOnly DB As clsCommDB.mclsCommDB

    ''' <summary>
    ''' xUnit builds an IClassFixture once for the class, so all seeding, file writing and the one
    ''' program run happen here. The tests share that result and must only read, never change, the
    ''' data or folders.
    ''' </summary>
    Public Sub New()
        DB = OpenCommDB()
        ResetCompany1(DB)
        Exec(DB, "INSERT INTO SNAME (KAISYA, MAIN, SUB, VALUE1, VALUE2) VALUES (1, 999, 129, 1, 1)")
        Exec(DB, "INSERT INTO TENPO (KAISYA, CD, NM) VALUES (1, 12, '駅前店')")
        ' Department 10 is the BUMON of both products below. Its NM is what HOLDTZM stores as
        ' BUMON_NM.
        Exec(DB, "INSERT INTO BUMON (KAISYA, CD, NM, SIRTAX, GRUP, IKUBN, URITAX, GENKARITU, TAXNO1, TAXNO2, TAXNO_D) VALUES (1, 10, '菓子', 1, 3, 0, 1, 70, 1, 1, 1)")
        ' TAXMF rows carry no KAISYA, so ON CONFLICT DO NOTHING lets this insert pass when the
        ' rate row is already present.
        Exec(DB, "INSERT INTO TAXMF (TAXNO, SDATE, RITU) VALUES (1, 20191001, 10) ON CONFLICT DO NOTHING")
        ' The chips carry MIX 5, which matches the MIXMT row below and so gets a MIX_NM. The tea
        ' carries MIX 0 and ends up with an empty MIX_NM in the assertions.
        Exec(DB, "INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, BUMON, SIIRE, SIRTAX, URITAX, UKIN, UKINS, DKIN, DKINS, MIX, HINBAN, SETKUB, DELDATE, TAXNO1, TAXNO2, TAXNO_D) VALUES" &
             " (1, 12, 4901234567894, 'ポテトチップス', 10, 0, 1, 1, 150, 165, 100, 110, 5, 'PC-01', 0, 0, 0, 0, 0)," &
             " (1, 12, 4909876543213, '緑茶', 10, 0, 1, 1, 120, 132, 80, 88, 0, 'GT-02', 0, 0, 0, 0, 0)")
        Exec(DB, "INSERT INTO MIXMT (KAISYA, TENPO, CD, NM) VALUES (1, 12, 5, 'よりどり3点')")

        Dir = MakeProgramDir()
        ' Handy: an HT file of terminal 1 (two stocktake lines, one price change) and a sales file
        ' still in the 113-byte layout.
        PutHandyFile(Dir, "0012001_HT.dat",
            HtLine("10", "12", "1", "1", "4901234567894", "5", "250520", "101500", "7", "0", "0", "100", "150", "0", "0", "0", "0", ""),
            HtLine("10", "12", "1", "1", "4909876543213", "2", "250520", "101510", "7", "0", "0", "80", "120", "0", "0", "0", "0", ""),
            HtLine("30", "12", "1", "0", "4909876543213", "1", "250520", "101520", "7", "0", "0", "0", "110", "0", "0", "0", "0", ""))
        ' Hour 10 gives the HT file's history row RECEIVE_TIME 102030.
        Stamp("0012001_HT.dat", 10)
        ' Cutting a full 122-character sales detail to 113 characters gives the file the wrong
        ' line length. The run must then reject it with result 3 and rename it to .err, storing no
        ' slip 51.
        PutHandyFile(Dir, "0012002_Uri.dat", SalesDetail(2, 51, 4909876543213, 1, 120).Substring(0, 113))
        ' Hour 11 gives RECEIVE_TIME 112030, which the wrong-length test filters on.
        Stamp("0012002_Uri.dat", 11)
        ' 192.168.0.10: held slip 45 of register 3, a register CSV with slips 46 and 47 (both files
        ' stamped alike, so one history key), and an immediate sales slip of register 4.
        Put("192.168.0.10", "0012003_MaeSend.dat", HoldDetail(45, 1, 4901234567894, 3, 450, 30), HoldDetail(45, 2, 4909876543213, 1, 120, 0), HoldTotal(45, 540, "0000123"))
        ' The CSV in the same folder is also stamped at hour 12. Both files share RECEIVE_TIME
        ' 122030, so their history rows are told apart only by GYO 1 and 2.
        Stamp("192.168.0.10\0012003_MaeSend.dat", 12)
        Put("192.168.0.10", "TABURIA_0001.csv",
            "60,12,3,46,1,4901234567894,1234,3,10,2,198,10,20250520,7,0,20,101530,1,0,1,0,10,1,1,ポテトチップス",
            "60,12,3,46,2,4909876543213,1234,3,10,1,120,10,20250520,7,0,0,101530,1,0,1,0,0,1,1,緑茶",
            "60,12,3,47,1,4909876543213,0,2,10,3,120,10,20250520,7,0,0,101600,1,0,1,0,0,1,1,緑茶")
        Stamp("192.168.0.10\TABURIA_0001.csv", 12)
        ' Left unstamped, so its history key is whatever write time the file system gives it. No
        ' test looks it up by time.
        Put("192.168.0.10", "0012004_UriSend.dat", SalesDetail(4, 50, 4909876543213, 1, 120), SalesTotal(4, 50, 120))
        ' 192.168.0.11: slip 60 is sound; slip 61 repeats line number 1.
        Put("192.168.0.11", "0012003_MaeSend.dat",
            HoldDetail(60, 1, 4909876543213, 1, 120, 0), HoldTotal(60, 120, "0000126"),
            HoldDetail(61, 1, 4909876543213, 1, 120, 0), HoldDetail(61, 1, 4901234567894, 1, 150, 0), HoldTotal(61, 270, "0000127"))
        ' Hour 13 is the RECEIVE_TIME 132030 the rollback test reads. That file holds 3 details
        ' and 2 totals, matching MAESABA_M 3 and MAESABA_D 2 there.
        Stamp("192.168.0.11\0012003_MaeSend.dat", 13)
        ' 192.168.0.12 holds two held-goods files; Sub1 is no IP folder.
        Put("192.168.0.12", "0012003_MaeSend.dat", HoldDetail(70, 1, 4909876543213, 1, 120, 0), HoldTotal(70, 120, "0000128"))
        ' Second file that also ends in MaeSend.dat in the same IP folder. The test expects
        ' exactly one of slips 70 and 71 stored and one file left behind.
        Put("192.168.0.12", "0012003_2MaeSend.dat", HoldDetail(71, 1, 4909876543213, 1, 120, 0), HoldTotal(71, 120, "0000129"))
        ' 192.168.0.13: held slip 90 closes with a total whose flag is not 1, then slip 91; a register
        ' CSV whose slip 48 has a tax-free line and a line at 10 %, both of tax class 0.
        Put("192.168.0.13", "0012003_MaeSend.dat", HoldDetail(90, 1, 4909876543213, 1, 120, 0), HoldTotal(90, 120, "0000131").Remove(103, 1).Insert(103, "0"),
            HoldDetail(91, 1, 4909876543213, 1, 120, 0), HoldTotal(91, 120, "0000132"))
        ' In the Put above, the character at index 103 of slip 90's total is the flag written as
        ' "1" by HoldTotal. Counting the widths 2+4+3+4+4+9+7+9+9+9+6+6+5+1+9+13+3 gives 103, so
        ' Remove/Insert turns the flag into "0".
        Stamp("192.168.0.13\0012003_MaeSend.dat", 14)
        ' Slip 48 sells tea at 100 with rate 0 and chips at 200 with rate 10, both with tax class
        ' 0. This is the input for the per-rate tax test.
        Put("192.168.0.13", "TABURIA_0001.csv",
            "60,12,3,48,1,4909876543213,0,2,10,1,100,0,20250520,7,0,0,101600,1,0,0,0,0,1,1,緑茶",
            "60,12,3,48,2,4901234567894,0,2,10,1,200,10,20250520,7,0,0,101600,1,0,0,0,0,1,1,ポテトチップス")
        ' Hour 14 matches the held file of the same folder, and that file's history row is read at
        ' RECEIVE_TIME 142030.
        Stamp("192.168.0.13\TABURIA_0001.csv", 14)
        ' Same file name as in the IP folders but under a folder named Sub1. It must stay
        ' untouched and store no slip 80.
        Put("Sub1", "0012003_MaeSend.dat", HoldDetail(80, 1, 4909876543213, 1, 120, 0), HoldTotal(80, 120, "0000130"))

        ' Runs only after every file is written and stamped, because the program picks up whatever
        ' the folders hold at start.
        RunProgram(Dir, "/auto=1")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DB.CommConnection.Close()
        ' Recursive delete removes the Handy tree, Data_Bak copies and logs together.
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>The full path of a file or folder under the program's Handy folder.</summary>
    Public Function Handy(ByVal strName As String) As String
        ' Callers write subpaths with backslashes. Replacing them with the platform separator
        ' keeps names like "Data_Bak\x" working on any OS.
        Return Path.Combine(Dir, "Handy", strName.Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    ''' <summary>The names of the files left in a Handy subfolder.</summary>
    Public Function FilesIn(ByVal strFolder As String) As String()
        ' Sorting by name makes the result order independent of the file system, so tests can
        ' compare it with a fixed array.
        Return Directory.GetFiles(Handy(strFolder)).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Private Sub Put(ByVal strFolder As String, ByVal strName As String, ByVal ParamArray strLines() As String)
        Directory.CreateDirectory(Handy(strFolder))
        ' Lines are joined with CRLF plus a trailing CRLF and encoded as Shift_JIS, so Japanese
        ' product names reach the program as bytes.
        File.WriteAllText(Path.Combine(Handy(strFolder), strName), String.Join(vbCrLf, strLines) & vbCrLf, Text.Encoding.GetEncoding("Shift_JIS"))
    End Sub

    ''' <summary>Sets the file's time to 2025-05-20 intHour:20:30, which becomes its history key.</summary>
    Private Sub Stamp(ByVal strName As String, ByVal intHour As Integer)
        ' Minutes and seconds are fixed at 20:30, so hour 12 becomes RECEIVE_TIME 122030.
        File.SetLastWriteTime(Handy(strName), New DateTime(2025, 5, 20, intHour, 20, 30))
    End Sub

    Private Shared Function N(ByVal lngValue As Long, ByVal intWidth As Integer) As String
        ' Zero-pads to intWidth but never truncates. For example, N(45, 4) is "0045", while a
        ' value wider than intWidth would shift every later field.
        Return lngValue.ToString().PadLeft(intWidth, "0"c)
    End Function

    ''' <summary>A held-goods detail (60) of store 12, register 3, 2025-05-20 10:15:30: amount and discount, tax included at 10 %, rounding 1 (truncate).</summary>
    Private Shared Function HoldDetail(ByVal intDenp As Integer, ByVal intGyo As Integer, ByVal lngJan As Long, ByVal intKosu As Integer, ByVal intAmount As Integer, ByVal intDiscount As Integer) As String
        ' The fields sum to 106 characters: type, store, register, slip, line, JAN, customer 1234,
        ' kind 3, department 10, pieces, amount, rate, date, a code 7, flag, discount, time and
        ' the closing flags. PadRight fills the line to the 122-byte layout with zeros.
        Return ("60" & N(12, 4) & N(3, 3) & N(intDenp, 4) & N(intGyo, 4) & N(lngJan, 13) & N(1234, 13) & N(3, 3) & N(10, 4) &
                N(intKosu, 5) & N(intAmount, 9) & "10" & "250520" & N(7, 5) & "0" & N(intDiscount, 9) & "101530" &
                "01" & "0" & "1" & N(0, 4) & N(0, 3) & "1" & "1").PadRight(122, "0"c)
    End Function

    ''' <summary>A held-goods total (61, flag 1) closing slip intDenp; strHold is the first 7 digits of the hold code.</summary>
    Private Shared Function HoldTotal(ByVal intDenp As Integer, ByVal intTotal As Integer, ByVal strHold As String) As String
        ' The hold flag "1" sits at index 103, and after 8 zeros and one "0" strHold fills indexes
        ' 113 to 119. Two padding zeros then complete the 122 characters.
        Return ("61" & N(12, 4) & N(3, 3) & N(intDenp, 4) & N(0, 4) & N(0, 9) & N(0, 7) & N(intTotal, 9) & N(0, 9) & N(0, 9) &
                "250520" & "101530" & N(7, 5) & "0" & N(0, 9) & N(1234, 13) & N(3, 3) & "1" & N(0, 8) & "0" & strHold).PadRight(122, "0"c)
    End Function

    ''' <summary>A sales detail (60) of store 12 without discount, tax included at 10 %.</summary>
    Private Shared Function SalesDetail(ByVal intReg As Integer, ByVal intDenp As Integer, ByVal lngJan As Long, ByVal intKosu As Integer, ByVal intAmount As Integer) As String
        ' Same field widths as HoldDetail up to index 101, with line number 1, no customer, no
        ' discount and no trailing flags.
        Return ("60" & N(12, 4) & N(intReg, 3) & N(intDenp, 4) & N(1, 4) & N(lngJan, 13) & N(0, 13) & N(0, 3) & N(10, 4) &
                N(intKosu, 5) & N(intAmount, 9) & "10" & "250520" & N(7, 5) & "0" & N(0, 9) & "101530" &
                "01" & "0" & "1" & N(0, 4)).PadRight(122, "0"c)
    End Function

    ''' <summary>A sales total (61, subtotal kind 1) of slip intDenp: net, included tax and total.</summary>
    Private Shared Function SalesTotal(ByVal intReg As Integer, ByVal intDenp As Integer, ByVal intTotal As Integer) As String
        ' Tax included at 10 % is taken as intTotal \ 11 with integer division. For 120 that gives
        ' tax 10 and net 110.
        Return ("61" & N(12, 4) & N(intReg, 3) & N(intDenp, 4) & N(0, 4) & N(intTotal - intTotal \ 11, 9) & N(intTotal \ 11, 7) & N(intTotal, 9) & N(intTotal, 9) & N(0, 9) &
                "250520" & "250520" & N(7, 5) & "0" & N(0, 9) & N(0, 13) & N(0, 3) & "1" & N(0, 8)).PadRight(122, "0"c)
    End Function

End Class

Public Class AutoRunTests
    Implements IClassFixture(Of AutoRunFixture)

    Private ReadOnly F As AutoRunFixture

    Public Sub New(ByVal objFixture As AutoRunFixture)
        F = objFixture
    End Sub

    Private Function Rows(ByVal strSQL As String) As String
        Return Scalar(F.DB, strSQL).ToString()
    End Function

    <Fact>
    Public Sub HeldSlipOfAMaeSendFileIsStoredAndTheFileMovesToDataBak()
        ' HOLDCD reads as hold code 0000123 followed by store 0012, register 003 and slip 00045,
        ' with the leading zeros lost in the number. Pieces are 3+1=4 and the total is
        ' 420+120=540.
        Assert.Equal("123001200300045/20250520/1234/7/101530/3/2/4/540", Rows(
            "SELECT string_agg(HOLDCD || '/' || S_DATE || '/' || KYAKU || '/' || HANBI || '/' || UTIME || '/' || KYKSO || '/' || TOTAL_GYO || '/' || TOTAL_KOSU || '/' || TOTAL_URKEI, '|')" &
            " FROM HOLDTZT WHERE KAISYA = 1 AND TENPO = 12 AND REGNO = 3 AND DENP = 45"))
        ' Line 1: 3 × 150 less 30, tax included 10 % truncated; its MIX name comes from MIXMT.
        Assert.Equal("1/4901234567894/ポテトチップス/菓子/5/よりどり3点/3/450/-30/420/382/38|2/4909876543213/緑茶/菓子/0//1/120/0/120/110/10", Rows(
            "SELECT string_agg(GYO || '/' || JAN || '/' || SYOHN_NM || '/' || BUMON_NM || '/' || MIX || '/' || MIX_NM || '/' || KOSU::int || '/' || URKEI1 || '/' || NEWARIBIKI_N || '/' || URKEIS || '/' || URKEI || '/' || TAX, '|' ORDER BY GYO)" &
            " FROM HOLDTZM WHERE KAISYA = 1 AND HOLDCD = 123001200300045 AND DENP = 45"))
        ' The MaeSend file must leave the IP folder, and exactly one copy must appear in Data_Bak
        ' with an upper-cased .DAT ending.
        Assert.Empty(F.FilesIn("192.168.0.10").Where(Function(f) f.ToUpper().Contains("MAESEND")))
        Assert.Single(F.FilesIn("192.168.0.10\Data_Bak").Where(Function(f) f.StartsWith("0012003_") AndAlso f.EndsWith("MAESEND.DAT")))
    End Sub

    <Fact>
    Public Sub EachSlipOfATaburiaCsvIsStoredAndTheFileMovesToDataBak()
        ' Slip 46 totals 316+120=436 over 3 pieces, and slip 47 totals 3×120=360.
        Assert.Equal("30000001200300046/2/3/436/0|30000001200300047/1/3/360/0", Rows(
            "SELECT string_agg(HOLDCD || '/' || TOTAL_GYO || '/' || TOTAL_KOSU || '/' || TOTAL_URKEI || '/' || TEIKEICD, '|' ORDER BY DENP)" &
            " FROM HOLDTZT WHERE KAISYA = 1 AND DENP IN (46, 47)"))
        ' 46/1: 2 × 198, discount 20 a piece and 10 % (19.8 rounded up) a piece.
        Assert.Equal("46/1/2/396/-40/-40/316/よりどり3点|46/2/1/120/0/0/120/|47/1/3/360/0/0/360/", Rows(
            "SELECT string_agg(DENP || '/' || GYO || '/' || KOSU::int || '/' || URKEI1 || '/' || NEBIKI || '/' || WARIBIKI || '/' || URKEI2 || '/' || MIX_NM, '|' ORDER BY DENP, GYO)" &
            " FROM HOLDTZM m WHERE KAISYA = 1 AND DENP IN (46, 47) AND HOLDCD = (SELECT HOLDCD FROM HOLDTZT t WHERE t.KAISYA = 1 AND t.DENP = m.DENP)"))
        ' Neither the CSV nor any renamed copy may stay in the IP folder, and exactly one
        ' upper-cased .CSV copy sits in Data_Bak.
        Assert.Empty(F.FilesIn("192.168.0.10").Where(Function(f) f.ToUpper().Contains("TABURIA")))
        Assert.Single(F.FilesIn("192.168.0.10\Data_Bak").Where(Function(f) f.EndsWith("TABURIA.CSV")))
    End Sub

    <Fact>
    Public Sub AHeldTotalNotFlaggedOneDropsItsSlipAndTheNextSlipIsStored()
        ' Slip 90 lost its total flag, so only slip 91 may appear.
        Assert.Equal("91", Rows("SELECT string_agg(DENP::text, '|') FROM HOLDTZT WHERE KAISYA = 1 AND DENP IN (90, 91)"))
        ' MAESABA_M 2 and MAESABA_D 2 still count slip 90's detail and total, even though that
        ' slip was dropped.
        Assert.Equal("1/2/2/即時 前捌 ", Rows("SELECT string_agg(RESULT || '/' || MAESABA_M || '/' || MAESABA_D || '/' || MEMO, '|') FROM HANDY_HISTORY WHERE KAISYA = 1 AND RECEIVE_FILE = '0012003_MaeSend.dat' AND RECEIVE_TIME = 142030"))
    End Sub

    ''' <summary>Tax of a CSV slip is taken per rate on the summed net: the tax-free line adds no tax.</summary>
    <Fact>
    Public Sub TaxFreeLineOfACsvSlipIsNotTaxedAtTheRateOfTheNextLine()
        ' Taxing only the 10 % line gives 100+200+20=320. Charging 10 % on both lines would have
        ' given 330.
        Assert.Equal("2/2/320", Rows("SELECT TOTAL_GYO || '/' || TOTAL_KOSU || '/' || TOTAL_URKEI FROM HOLDTZT WHERE KAISYA = 1 AND DENP = 48"))
    End Sub

    <Fact>
    Public Sub UriSendFileOfAnIpFolderIsStoredAsSales()
        ' Slip 50 of register 4 came from a UriSend file in an IP folder and must land in URTZM,
        ' the sales table.
        Assert.Equal("4909876543213/1/120", Rows("SELECT string_agg(JAN || '/' || KOSU::int || '/' || URKES::int, '|') FROM URTZM WHERE KAISYA = 1 AND TENPO = 12 AND REGNO = 4 AND DENP = 50"))
        Assert.Empty(F.FilesIn("192.168.0.10").Where(Function(f) f.ToUpper().Contains("URISEND")))
    End Sub

    <Fact>
    Public Sub EachHandledFileLeavesAHistoryRowWithItsCounts()
        ' TENPO/HT_NUM/RECEIVE_DATE/RECEIVE_TIME/GYO/TANA/BAIHEN/MAESABA_M/MAESABA_D/RESULT/MEMO
        Dim strCols As String = "TENPO || '/' || HT_NUM || '/' || RECEIVE_DATE || '/' || RECEIVE_TIME || '/' || GYO || '/' || TANA || '/' || BAIHEN || '/' || MAESABA_M || '/' || MAESABA_D || '/' || RESULT || '/' || MEMO"
        ' The HT file yields TANA 2 for its two stocktake lines and BAIHEN 1 for the price change.
        ' RECEIVE_TIME 102030 comes from the hour-10 stamp.
        Assert.Equal("12/1/20250520/102030/1/2/1/0/0/1/  ", Rows("SELECT string_agg(" & strCols & ", '|') FROM HANDY_HISTORY WHERE KAISYA = 1 AND RECEIVE_FILE = '0012001_HT.dat' AND PGMID = 'FrmHandyGARTERA'"))
        ' The held-goods file and the CSV share a key: the second row is numbered 2.
        Assert.Equal("12/3/20250520/122030/1/0/0/2/1/1/即時 前捌 |12/3/20250520/122030/2/0/0/3/0/1/即時 前捌 ", Rows(
            "SELECT string_agg(" & strCols & ", '|' ORDER BY GYO) FROM HANDY_HISTORY WHERE KAISYA = 1 AND RECEIVE_FILE IN ('0012003_MaeSend.dat', 'TABURIA_0001.csv') AND RECEIVE_TIME = 122030"))
    End Sub

    <Fact>
    Public Sub FileOfTheWrongLineLengthIsSetAsideWithResult3()
        ' Result 3 with the line-length memo confirms that the 113-byte file was rejected rather
        ' than read.
        Assert.Equal("12/2/20250520/112030/1/3/1行の桁数不正 ", Rows(
            "SELECT string_agg(TENPO || '/' || HT_NUM || '/' || RECEIVE_DATE || '/' || RECEIVE_TIME || '/' || GYO || '/' || RESULT || '/' || MEMO, '|') FROM HANDY_HISTORY WHERE KAISYA = 1 AND RECEIVE_FILE = '0012002_Uri.dat'"))
        Assert.False(File.Exists(F.Handy("0012002_Uri.dat")))
        Assert.True(File.Exists(F.Handy("Data_Bak\0012002_Uri.err")))
        Assert.Equal(0L, CLng(Scalar(F.DB, "SELECT COUNT(*) FROM URTZM WHERE KAISYA = 1 AND DENP = 51")))
    End Sub

    <Fact>
    Public Sub AFailingLineRollsBackItsOwnSlipOnlyAndTheFileGetsResult2()
        ' Slip 60 keeps its single line, while slip 61's duplicate line number 1 removes the whole
        ' slip, total included.
        Assert.Equal("60:1", Rows("SELECT string_agg(DENP || ':' || (SELECT COUNT(*) FROM HOLDTZM m WHERE m.KAISYA = 1 AND m.HOLDCD = t.HOLDCD), '|') FROM HOLDTZT t WHERE KAISYA = 1 AND DENP IN (60, 61)"))
        Assert.Equal(0L, CLng(Scalar(F.DB, "SELECT COUNT(*) FROM HOLDTZM WHERE KAISYA = 1 AND DENP = 61")))
        ' Result 2 marks a file that was handled with a failure. The counts cover all 3 details
        ' and 2 totals, the failing slip included.
        Assert.Equal("2/3/2/DB Insert失敗 ", Rows("SELECT string_agg(RESULT || '/' || MAESABA_M || '/' || MAESABA_D || '/' || MEMO, '|') FROM HANDY_HISTORY WHERE KAISYA = 1 AND RECEIVE_TIME = 132030"))
        Assert.Empty(F.FilesIn("192.168.0.11"))
        Assert.Single(F.FilesIn("192.168.0.11\Data_Bak"))
        ' The rollback reason is written to Err* files under the program's Log folder. The
        ' primary-key name shows the duplicate line was the cause.
        Dim strErrLog As String = String.Join("", Directory.GetFiles(Path.Combine(F.Dir, "Log"), "Err*").Select(Function(f) File.ReadAllText(f)))
        Assert.Contains("holdtzm_pkey", strErrLog)
    End Sub

    <Fact>
    Public Sub OnlyTheFirstFileOfAPatternAndOnlyIpFoldersAreTaken()
        ' Only one of the two matching files in the same folder is taken, so exactly one of slips
        ' 70 and 71 is stored.
        Assert.Equal(1L, CLng(Scalar(F.DB, "SELECT COUNT(*) FROM HOLDTZT WHERE KAISYA = 1 AND DENP IN (70, 71)")))
        Assert.Single(F.FilesIn("192.168.0.12").Where(Function(f) f.EndsWith("MaeSend.dat")))
        Assert.Equal(0L, CLng(Scalar(F.DB, "SELECT COUNT(*) FROM HOLDTZT WHERE KAISYA = 1 AND DENP = 80")))
        ' The non-IP folder keeps its file unmoved, and no Data_Bak is created inside it.
        Assert.Equal({"0012003_MaeSend.dat"}, F.FilesIn("Sub1"))
    End Sub

    <Fact>
    Public Sub HistoryTableIsFoundOnlyWhenTheDatabaseHasIt()
        ' CheckExistTable takes only a table name, so the global gobjCommDB is pointed at a fresh
        ' connection first. Finally closes it and restores the saved object so other code sees the
        ' original.
        Dim objSaved = gobjCommDB
        gobjCommDB = OpenCommDB()
        Try
            Assert.True(CheckExistTable("HANDY_HISTORY"))
            Assert.False(CheckExistTable("HANDY_HISTORY_OLD"))
        Finally
            gobjCommDB.CommConnection.Close()
            gobjCommDB = objSaved
        End Try
    End Sub

End Class
