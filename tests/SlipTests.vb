Imports System.Data.Common
Imports System.Text.RegularExpressions

''' <summary>
''' The slips written by ClsTNAT, ClsIDOT, ClsSITZ and mclsHACF (whole, or not at all) and the
''' order lines ClsHACY finds.
''' </summary>
Public Class SlipTests

    ''' <summary>
    ''' Prepare gives these to every slip writer, and AssertRows expects them back in the TANTO,
    ''' TNMTNO and PGMID columns of every row. MakeLines also puts TANTO into each line's lngTANTO,
    ''' so the line value and the expected column value agree.
    ''' </summary>
    Private Const TANTO As Long = 55
    Private Const TNMTNO As Integer = 66
    Private Const PGMID As String = "SlipTests"
    ''' <summary>
    ''' A text holding a NUL character, which a PostgreSQL text column rejects. Each test puts it
    ''' into one field of a record and then expects the insert call to return False and leave no row
    ''' for the failing company.
    ''' </summary>
    Private ReadOnly NUL As String = "x" & ChrW(0)

    <Fact>
    Public Sub StocktakeSlipIsWrittenWholeOrNotAtAll()
        Dim objDB = OpenCommDB()
        Dim obj As New clsTNAT.ClsTNAT
        ' Prepare uses company 701, and the key record's intKAISYA is set to match, so the key
        ' fields and the audit values expect the same KAISYA.
        Prepare(objDB, obj, 701)
        obj.mudtKey = Rec(Of clsTNAT.ClsTNAT.Data_Key)(1, "intKAISYA", 701)
        MakeLines(obj.mudtM, obj.mudtMB)
        ' The arrays are filled from index 1 and index 0 is a blank placeholder, so each count
        ' equals the last index in use.
        obj.mintM_udt_Max = 2 : obj.mintMB_udt_Max = 1
        Assert.True(obj.FncTNATZ_Insert_Syori())
        AssertRows(objDB, 701, "SELECT * FROM TNATZ WHERE KAISYA = 701 ORDER BY GYO, BGYO", _
                   {obj.mudtKey, obj.mudtM(1)}, {obj.mudtKey, obj.mudtMB(1)}, {obj.mudtKey, obj.mudtM(2)})

        ' A second company keeps the failed attempt apart from the 701 rows already written.
        obj.mintKaisya = 702
        ' Only the last line is spoiled, so a count of zero afterwards shows that the earlier line
        ' and component of the same call were not kept either.
        obj.mudtM(2).strNAME = NUL
        Assert.False(obj.FncTNATZ_Insert_Syori())
        Assert.Equal(0L, Scalar(objDB, "SELECT count(*) FROM TNATZ WHERE KAISYA = 702"))
    End Sub

    <Fact>
    Public Sub TransferSlipIsWrittenWholeOrNotAtAll()
        Dim objDB = OpenCommDB()
        Dim obj As New clsIDOT.ClsIDOT
        Prepare(objDB, obj, 711)
        obj.mudtKey = Rec(Of clsIDOT.ClsIDOT.Data_Key)(1, "intKAISYA", 711)
        MakeLines(obj.mudtM, obj.mudtMB)
        obj.mintM_udt_Max = 2 : obj.mintMB_udt_Max = 1
        Assert.True(obj.FncIdotz_Insert_Syori())
        AssertRows(objDB, 711, "SELECT * FROM IDOTZ WHERE KAISYA = 711 ORDER BY GYO, BGYO", _
                   {obj.mudtKey, obj.mudtM(1)}, {obj.mudtKey, obj.mudtMB(1)}, {obj.mudtKey, obj.mudtM(2)})

        obj.mintKaisya = 712
        ' Here the component line carries the NUL rather than a main line.
        obj.mudtMB(1).strNAME = NUL
        Assert.False(obj.FncIdotz_Insert_Syori())
        Assert.Equal(0L, Scalar(objDB, "SELECT count(*) FROM IDOTZ WHERE KAISYA = 712"))
    End Sub

    ''' <summary>Purchase callers leave GYO 0 and number their lines through intLine.</summary>
    <Fact>
    Public Sub PurchaseSlipIsWrittenWholeOrNotAtAll()
        Dim objDB = OpenCommDB()
        Dim obj As New clsSITZ.ClsSITZ
        Prepare(objDB, obj, 721)
        ' No company override is made: the key record keeps its seeded values, and the header
        ' record Data_T gets the test's staff code.
        obj.mudtKey = Rec(Of clsSITZ.ClsSITZ.Data_Key)(1)
        obj.mudtT = Rec(Of clsSITZ.ClsSITZ.Data_T)(5, "lngTANTO", TANTO)
        MakeLines(obj.mudtM, obj.mudtMB)
        ' GYO is zeroed, as purchase callers leave it. The trailing "GYO" pairs in the expected
        ' rows then demand 1, 1 and 2, and they override the records' own 0 because pairs enter
        ' the expected map after the record fields.
        obj.mudtM(1).intGYO = 0 : obj.mudtM(2).intGYO = 0 : obj.mudtMB(1).intGYO = 0
        obj.mintM_udt_Max = 2 : obj.mintMB_udt_Max = 1
        Assert.True(obj.FncSITZ_Insert_Syori())
        ' The header table must hold exactly one row built from the key and header records.
        AssertRows(objDB, 721, "SELECT * FROM SITZT WHERE KAISYA = 721", {obj.mudtKey, obj.mudtT})
        AssertRows(objDB, 721, "SELECT * FROM SITZM WHERE KAISYA = 721 ORDER BY GYO, BGYO", _
                   {obj.mudtKey, obj.mudtM(1), "GYO", 1}, {obj.mudtKey, obj.mudtMB(1), "GYO", 1}, {obj.mudtKey, obj.mudtM(2), "GYO", 2})

        obj.mintKaisya = 722
        obj.mudtM(2).strNAME = NUL
        Assert.False(obj.FncSITZ_Insert_Syori())
        ' One query sums the header and line counts, so a leftover row in either table fails the
        ' check.
        Assert.Equal(0L, Scalar(objDB, "SELECT (SELECT count(*) FROM SITZT WHERE KAISYA = 722) + (SELECT count(*) FROM SITZM WHERE KAISYA = 722)"))
    End Sub

    <Fact>
    Public Sub OrderLinesAreWrittenWholeOrNotAtAll()
        Dim objDB = OpenCommDB()
        Dim obj As New clsHACF.mclsHACF
        Prepare(objDB, obj, 731)
        ' The expected rows are built from the line records alone, so company, staff, terminal and
        ' program must be set in those records.
        Dim objSet As Object() = {"intKAISYA", 731, "lngTANTO", TANTO, "intTNMTNO", TNMTNO, "strPGMID", PGMID}
        obj.mudtM = {Nothing, Rec(Of clsHACF.mclsHACF.Data_M)(2, objSet), Rec(Of clsHACF.mclsHACF.Data_M)(4, objSet)}
        obj.mintM_udt_Max = 2
        Assert.True(obj.FncHACFL_Insert_Syori())
        AssertRows(objDB, 731, "SELECT * FROM HACF WHERE KAISYA = 731 ORDER BY JAN", {obj.mudtM(1)}, {obj.mudtM(2)})

        obj.mintKaisya = 732
        obj.mudtM(2).strMEMO1 = NUL
        Assert.False(obj.FncHACFL_Insert_Syori())
        Assert.Equal(0L, Scalar(objDB, "SELECT count(*) FROM HACF WHERE KAISYA = 732"))
    End Sub

    ''' <summary>
    ''' JAN 111: an order all received, then an open one; 222: received or deleted only; 333: never
    ''' ordered.
    ''' </summary>
    <Fact>
    Public Sub FindJANGivesTheOpenOrderLines()
        Dim objDB = OpenCommDB()
        ' In store 1, JAN 111 has slip 10 fully received (SIKOSU 5 of KOSU 5) and slip 11 open (2
        ' of 5). The store 2 row is open but belongs to another store. JAN 222 has one received
        ' line and one line with a nonzero DELDATE.
        Exec(objDB, "INSERT INTO HACY (KAISYA, TENPO, KUBN, SIIRE, S_DATE, DENP, GYO, JAN, KOSU, SIKOSU, DELDATE, HINBAN) VALUES " & _
             "(741, 1, 1, 5, 20240101, 10, 1, 111, 5, 5, 0, 'a'), (741, 1, 1, 5, 20240102, 11, 2, 111, 5, 2, 0, 'b'), " & _
             "(741, 2, 1, 5, 20240101, 9, 1, 111, 5, 0, 0, 'other store'), " & _
             "(741, 1, 1, 5, 20240103, 12, 1, 222, 5, 5, 0, 'c'), (741, 1, 1, 5, 20240103, 12, 2, 222, 5, 0, 20240104, 'd')")
        Dim obj As New clsHACY.ClsHACY
        obj.SetCommConnection(objDB.CommConnection)
        obj.mobjcommDB = objDB
        obj.mintKaisya = 741
        ' The key filters the search to store 1, KUBN 1 and supplier 5.
        obj.mudtKey.intTENPO = 1 : obj.mudtKey.intKUBN = 1 : obj.mudtKey.intSIIRE = 5

        ' Only slip 11's line should count, so the reader reports one line and moves the key to
        ' that slip's S_DATE and DENP.
        Assert.True(obj.FncFindJAN(111))
        Assert.Equal(1, obj.mintM_Raed_Max)
        Assert.Equal(20240102, obj.mudtKey.intS_DATE)
        Assert.Equal(11, obj.mudtKey.intDENP)
        Assert.Equal("b", obj.mudtM(1).strHINBAN)
        Assert.Equal(2D, obj.mudtM(1).decSIKOSU)

        ' JAN 222 is expected to succeed with no open lines, while JAN 333, never ordered, is
        ' expected to fail.
        Assert.True(obj.FncFindJAN(222))
        Assert.Equal(0, obj.mintM_Raed_Max)
        Assert.False(obj.FncFindJAN(333))
    End Sub

    ''' <summary>Connects a slip writer and gives it the company, staff, terminal and program of a slip.</summary>
    Private Sub Prepare(ByVal objDB As clsCommDB.mclsCommDB, ByVal objSlip As Object, ByVal intKaisya As Integer)
        ' objSlip is typed Object, so these are late-bound calls. Any writer with members of these
        ' names works, and one lacking a member fails at run time.
        objSlip.SetCommConnection(objDB.CommConnection)
        objSlip.mobjcommDB = objDB
        objSlip.mintKaisya = intKaisya
        objSlip.mlngTANTO = TANTO
        objSlip.mintTNMTNO = TNMTNO
        objSlip.mstrPGMID = PGMID
    End Sub

    ''' <summary>A record whose every field holds a value of its own made from the seed, then the given name/value pairs.</summary>
    Private Function Rec(Of T As Structure)(ByVal intSeed As Integer, ByVal ParamArray objSet() As Object) As T
        Dim obj As ValueType = New T()  ' not Object: VB would fill a copy of the boxed structure
        Dim n As Integer = 0
        ' Each field gets seed * 100 plus its position. With seed 2, the third field gets 203, or
        ' "s203" if it is a string; Convert.ChangeType fits the number to the field's numeric
        ' type.
        For Each fi In GetType(T).GetFields()
            n += 1
            Dim v As Integer = intSeed * 100 + n
            fi.SetValue(obj, If(fi.FieldType Is GetType(String), CObj("s" & v), Convert.ChangeType(v, fi.FieldType)))
        Next
        ' Pairs are applied after the seeded values, so they override them. A name that is not a
        ' field makes GetField return Nothing and the SetValue call throw.
        For i As Integer = 0 To objSet.Length - 2 Step 2
            Dim fi = GetType(T).GetField(CStr(objSet(i)))
            fi.SetValue(obj, Convert.ChangeType(objSet(i + 1), fi.FieldType))
        Next
        Return DirectCast(obj, T)
    End Function

    ''' <summary>Lines 1 and 2 (intLine = GYO) and one component of line 1 (BGYO 1), as the callers fill them.</summary>
    Private Sub MakeLines(Of T As Structure)(ByRef udtM As T(), ByRef udtMB As T())
        ' Different seeds (2, 4, 3) keep every record's values distinct. intBGYO 0 marks a main
        ' line and 1 marks its component.
        udtM = {New T(), Rec(Of T)(2, "intLine", 1, "intGYO", 1, "intBGYO", 0, "lngTANTO", TANTO), _
                         Rec(Of T)(4, "intLine", 2, "intGYO", 2, "intBGYO", 0, "lngTANTO", TANTO)}
        udtMB = {New T(), Rec(Of T)(3, "intLine", 1, "intGYO", 1, "intBGYO", 1, "lngTANTO", TANTO)}
    End Sub

    ''' <summary>
    ''' Asserts that the query gives one row per entry, in order, holding the column fields of the
    ''' entry's records (intTENPO → TENPO; working fields like intLine left out), then its
    ''' name/value pairs, and the slip's company, staff, terminal, program and today's dates.
    ''' </summary>
    Private Sub AssertRows(ByVal objDB As clsCommDB.mclsCommDB, ByVal intKaisya As Integer, ByVal strSQL As String, ByVal ParamArray objRows As Object()())
        ' The writers are expected to stamp the three date columns with the run's date as a
        ' yyyyMMdd integer and leave DELDATE 0.
        Dim intToday As Integer = CInt(DateTime.Now.ToString("yyyyMMdd"))
        Dim objAudit As Object() = {"KAISYA", intKaisya, "TANTO", TANTO, "TNMTNO", TNMTNO, "PGMID", PGMID, _
                                    "SETDATE", intToday, "HENDATE", intToday, "KOSDATE", intToday, "DELDATE", 0}
        Using cmd As DbCommand = objDB.CommConnection.CreateCommand()
            cmd.CommandText = strSQL
            Using dr As DbDataReader = cmd.ExecuteReader()
                For Each objRow In objRows
                    ' The audit pairs come last, so they override any same-named column taken from
                    ' the records.
                    Dim objAll As Object() = objRow.Concat(objAudit).ToArray()
                    Dim dicWant As New Dictionary(Of String, Object)
                    Dim i As Integer = 0
                    While i < objAll.Length
                        If TypeOf objAll(i) Is String Then
                            dicWant(CStr(objAll(i))) = objAll(i + 1)
                            i += 2
                        Else
                            For Each fi In objAll(i).GetType().GetFields()
                                ' Only a type prefix followed by an upper-case name maps to a
                                ' column. For example, intTENPO gives TENPO, while intLine fails
                                ' because "ine" is lower-case, so working fields are left out.
                                Dim m = Regex.Match(fi.Name, "^(int|lng|dec|str)([A-Z][A-Z0-9_]*)$")
                                If m.Success Then dicWant(m.Groups(2).Value) = fi.GetValue(objAll(i))
                            Next
                            i += 1
                        End If
                    End While
                    ' One Read per entry checks both the order and the count of rows; the final
                    ' Read makes sure no extra row follows.
                    Assert.True(dr.Read())
                    For Each kv In dicWant
                        ' Comparing "NAME=value" texts through CStr puts the column name into any
                        ' failure message and lets numeric types of different widths compare
                        ' equal.
                        Assert.Equal(kv.Key & "=" & CStr(kv.Value), kv.Key & "=" & CStr(dr(kv.Key)))
                    Next
                Next
                Assert.False(dr.Read())
            End Using
        End Using
    End Sub

End Class
