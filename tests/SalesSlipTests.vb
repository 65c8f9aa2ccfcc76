''' <summary>
''' Exercises ClsURTZ's slip round trip on the test database. MakeSlip clears one company's URTZM
''' and URTZT rows, then fills the key, two detail lines, one component and one total into arrays
''' whose index 0 is unused. The tests then run the duplicate check, the insert, the load and the
''' delete, and compare stored rows through string_agg queries. Each test uses its own company (781
''' to 783) so their rows do not mix.
''' </summary>
Public Class SalesSlipTests

    ''' <summary>A class on the test database holding a slip of company intKaisya: two lines (GYO 1, 2), one component of line 2 and one total.</summary>
    Private Function MakeSlip(ByVal objDB As clsCommDB.mclsCommDB, ByVal intKaisya As Integer) As clsURTZ.ClsURTZ
        Dim objURTZ As New clsURTZ.ClsURTZ
        objURTZ.SetCommConnection(objDB.CommConnection)
        objURTZ.mobjcommDB = objDB
        ' Emptying both tables first lets a rerun start clean, so the check before the insert
        ' returns 0.
        Exec(objDB, "DELETE FROM URTZM WHERE KAISYA = " & intKaisya & "; DELETE FROM URTZT WHERE KAISYA = " & intKaisya)
        With objURTZ
            .mintKaisya = intKaisya
            .mudtKey.intS_DATE = 20240501 : .mudtKey.intTENPO = 3 : .mudtKey.intREGNO = 2 : .mudtKey.intKUBN = 1
            .mudtKey.lngKYAKU = 555 : .mudtKey.lngCCD = 9555 : .mudtKey.intDDATE = 20240501 : .mudtKey.intDENP = 42
            .mudtM = New clsURTZ.ClsURTZ.Data_M(2) {}
            .mudtM(1).intGYO = 1 : .mudtM(1).lngJAN = 4900000000011 : .mudtM(1).decKOSU = 2 : .mudtM(1).decURKES = 330 : .mudtM(1).strNAME = "ペン" : .mudtM(1).lngTANTO = 8
            .mudtM(2).intGYO = 2 : .mudtM(2).lngJAN = 4900000000028 : .mudtM(2).decKOSU = 1 : .mudtM(2).intMKUBN = 1 : .mudtM(2).strNAME = "セット"
            .mudtMB = New clsURTZ.ClsURTZ.Data_M(1) {}
            .mudtMB(1).intLine = 2 : .mudtMB(1).intBGYO = 1 : .mudtMB(1).lngJAN = 4900000000035 : .mudtMB(1).decKOSU = 3
            .mudtT = New clsURTZ.ClsURTZ.Data_T(1) {}
            .mudtT(1).intGYO = 0 : .mudtT(1).lngTANTO = 7 : .mudtT(1).intDKUBN = 0 : .mudtT(1).DecDATA1 = 1330 : .mudtT(1).DecDATA13 = 1 : .mudtT(1).strMEMO1 = " "
            ' The Max counts tell the insert how many array entries to take, since the arrays
            ' start at index 1.
            .mintM_udt_Max = 2 : .mintMB_udt_Max = 1 : .mintT_udt_Max = 1
            .mlngTANTO = 7 : .mintTNMTNO = 4 : .mstrPGMID = "FrmHandy" : .mblnKmfUpdate禁止 = True
        End With
        Return objURTZ
    End Function

    <Fact>
    Public Sub InsertedSlipIsFoundByTheCheckAndReadsBackWhole()
        Dim objDB = OpenCommDB()
        Dim objURTZ = MakeSlip(objDB, 781)
        Assert.Equal(0, objURTZ.FncURTZ_Check(False))

        Assert.True(objURTZ.FncURTZ_Insert_Syori(False))

        Assert.True(objURTZ.FncURTZ_Check(False) > 0)
        objURTZ.mudtKey.lngKYAKU = 0                          ' the program's "ignore the customer" check
        Assert.True(objURTZ.FncURTZ_Check(False) > 0)
        objURTZ.mudtKey.lngKYAKU = 556
        ' Another customer number no longer matches, so the check returns 0.
        Assert.Equal(0, objURTZ.FncURTZ_Check(False))

        Dim strToday As String = DateTime.Now.ToString("yyyyMMdd")
        Assert.Equal("1/0/8/ペン/330|2/0/7/セット/0|2/1/7//0", Scalar(objDB,
            "SELECT string_agg(GYO || '/' || BGYO || '/' || TANTO || '/' || COALESCE(NAME, '') || '/' || URKES::int, '|' ORDER BY GYO, BGYO) FROM URTZM" &
            " WHERE KAISYA = 781 AND S_DATE = 20240501 AND TENPO = 3 AND REGNO = 2 AND KUBN = 1 AND KYAKU = 555 AND CCD = 9555" &
            " AND DDATE = 20240501 AND DENP = 42 AND TNMTNO = 4 AND PGMID = 'FrmHandy' AND SETDATE = " & strToday & " AND DELDATE = 0"))
        ' The total row is stored with KOSDATE set to today.
        Assert.Equal("0/7/0/1330/1", Scalar(objDB,
            "SELECT string_agg(GYO || '/' || TANTO || '/' || DKUBN || '/' || DATA1::int || '/' || DATA13::int, '|') FROM URTZT" &
            " WHERE KAISYA = 781 AND DENP = 42 AND KYAKU = 555 AND CCD = 9555 AND TNMTNO = 4 AND KOSDATE = " & strToday))
        objDB.CommConnection.Close()
    End Sub

    <Fact>
    Public Sub AFailingLineLeavesNothingBehind()
        Dim objDB = OpenCommDB()
        Dim objURTZ = MakeSlip(objDB, 782)
        objURTZ.mudtM(2).strNAME = "bad" & Chr(0)             ' PostgreSQL refuses a NUL in text

        ' The insert returns False, and no row of either table remains, so the good line and the
        ' total are not kept either.
        Assert.False(objURTZ.FncURTZ_Insert_Syori(False))

        Assert.Equal(0L, CLng(Scalar(objDB, "SELECT (SELECT COUNT(*) FROM URTZM WHERE KAISYA = 782) + (SELECT COUNT(*) FROM URTZT WHERE KAISYA = 782)")))
        objDB.CommConnection.Close()
    End Sub

    <Fact>
    Public Sub StoredSlipIsLoadedAndDeleted()
        Dim objDB = OpenCommDB()
        Dim objURTZ = MakeSlip(objDB, 783)
        Assert.True(objURTZ.FncURTZ_Insert_Syori(False))
        Dim objOther As New clsURTZ.ClsURTZ
        objOther.SetCommConnection(objDB.CommConnection)
        objOther.mintKaisya = 783
        objOther.mudtKey = objURTZ.mudtKey
        ' The load runs with CCD 0 while the stored rows carry 9555, and it still finds the slip.
        objOther.mudtKey.lngCCD = 0

        Assert.True(objOther.FncURTZ_DATA_Get())
        ' mudtM is sized to the two lines read plus the unused index 0.
        Assert.Equal(2, objOther.mudtM.Length - 1)
        Assert.Equal(2, objOther.mintM_Raed_Max)
        Assert.Equal(4900000000028, objOther.mudtM(2).lngJAN)
        Assert.Equal(4900000000035, objOther.mudtMB(1).lngJAN)
        Assert.Equal(1330D, objOther.mudtT(1).DecDATA1)

        ' After the delete both tables are empty for the company, and loading the same key returns
        ' False.
        Assert.True(objOther.FncURTZ_Delete_Syori(True))
        Assert.Equal(0L, CLng(Scalar(objDB, "SELECT (SELECT COUNT(*) FROM URTZM WHERE KAISYA = 783) + (SELECT COUNT(*) FROM URTZT WHERE KAISYA = 783)")))
        Assert.False(objOther.FncURTZ_DATA_Get())
        objDB.CommConnection.Close()
    End Sub

End Class
