''' <summary>
''' Checks the master lookup classes directly against the test database. Each test opens a
''' connection with OpenCommDB and seeds rows under its own company number (701 to 705), so the
''' tests do not share rows. It then gives a class the connection through mobjcommDB and
''' SetCommConnection, fills key fields, calls a get or check method, and reads the result from the
''' class's data record or through Scalar. Each test closes the connection it opened.
''' </summary>
Public Class MasterTests

    <Fact>
    Public Sub ProductLookupKeepsDeleteDateTakesTaxesFromDepartmentAndHonoursStoreLock()
        Dim objDB = OpenCommDB()
        ' The department carries SIRTAX 2, URITAX 1 and tax numbers 2, 1, 3, while the product row
        ' has 9, 0 and 0, 0, 4, so each Effective value below shows which row it was taken from.
        Exec(objDB, "INSERT INTO BUMON (KAISYA, CD, NM, SIRTAX, URITAX, TAXNO1, TAXNO2, TAXNO_D) VALUES (701, 5, 'Food', 2, 1, 2, 1, 3)")
        Exec(objDB, "INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, BUMON, SIRTAX, URITAX, TAXNO1, TAXNO2, TAXNO_D, DELDATE, UKIN) VALUES (701, 0, 4901234567894, 'Tea', 5, 9, 0, 0, 0, 4, 20240101, 150)")
        Dim objSyohn As New clsSYOHN.mclsSYOHN With {.mobjcommDB = objDB}
        objSyohn.SetCommConnection(objDB.CommConnection)

        objSyohn.mudtSYOHN(0) = New clsSYOHN.mclsSYOHN.Data With {.mintKAISYA = 701, .mintTENPO = 0, .mlngCD = 4901234567894}
        Assert.True(objSyohn.fnc商品_get())
        With objSyohn.mudtSYOHN(0)
            Assert.Equal(20240101, .mintDELDATE)
            Assert.Equal(150D, .mdecUKIN)
            ' The raw SIRTAX stays 9 but the effective one is the department's 2. The effective
            ' URITAX is the product's 0, not the department's 1. The first two tax numbers come
            ' from the department (2, 1), and the D number keeps the product's 4.
            Assert.Equal(9, .mintSIRTAX)
            Assert.Equal(2, .EffectiveSirTax)
            Assert.Equal(0, .EffectiveUriTax)
            Assert.Equal({2, 1, 4}, {.EffectiveTaxNo1, .EffectiveTaxNo2, .EffectiveTaxNoD})
        End With

        ' Store 3 has no row of its own: a miss leaves nothing of the row read before.
        objSyohn.mudtSYOHN(0).mintTENPO = 3
        Assert.False(objSyohn.fnc商品_get())
        Assert.Equal(0, objSyohn.mudtSYOHN(0).mintDELDATE)
        Assert.Null(objSyohn.mudtSYOHN(0).mstrNM)

        ' With mintSyohnTenpoLock at 1, the same store 3 key finds the row seeded under store 0.
        objSyohn.mintSyohnTenpoLock = 1
        ' TENPO is set again so the key does not depend on what the failed lookup left in the
        ' record.
        objSyohn.mudtSYOHN(0).mintTENPO = 3
        Assert.True(objSyohn.fnc商品_get())
        Assert.Equal("Tea", objSyohn.mudtSYOHN(0).mstrNM)
        ' fncSyohn_Check takes its key from the class fields rather than the data record and
        ' returns the name in mstrSyohn_Name; the lock still applies.
        objSyohn.mintKaisya = 701 : objSyohn.mintTenpo = 3 : objSyohn.mlngCd = 4901234567894
        Assert.True(objSyohn.fncSyohn_Check())
        Assert.Equal("Tea", objSyohn.mstrSyohn_Name)
        objDB.CommConnection.Close()
    End Sub

    <Fact>
    Public Sub OptionMissClearsValuesAndFailingQueryAnswersFalse()
        Dim objDB = OpenCommDB()
        Exec(objDB, "INSERT INTO SNAME (KAISYA, MAIN, SUB, NM, VALUE1) VALUES (702, 999, 40, 'lock', 1)")
        Dim objSName As New clsSNAME.mclsSNAME With {.mobjcommDB = objDB}
        objSName.SetCommConnection(objDB.CommConnection)

        objSName.mudtSNAME(0) = New clsSNAME.mclsSNAME.Data With {.mintKAISYA = 702, .mintMAIN = 999, .mlngSUB = 40}
        Assert.True(objSName.fncその他名_get())
        Assert.Equal(1D, objSName.mudtSNAME(0).mdecVALUE1)
        ' SUB 49 has no row, so the lookup returns False and resets VALUE1 to 0.
        objSName.mudtSNAME(0).mlngSUB = 49
        Assert.False(objSName.fncその他名_get())
        Assert.Equal(0D, objSName.mudtSNAME(0).mdecVALUE1)

        ' With the connection closed the query fails, and the method answers False instead of
        ' raising.
        objDB.CommConnection.Close()
        objSName.mudtSNAME(0).mlngSUB = 40
        Assert.False(objSName.fncその他名_get())
    End Sub

    <Fact>
    Public Sub TaxRateIsTheOneValidOnTheDate()
        Dim objDB = OpenCommDB()
        ' GetTaxInfo returns the row whose SDATE is the latest not after the given date. A day
        ' before the later start gives 8, the start itself gives 10, and a date before the earlier
        ' start gives Nothing.
        Exec(objDB, "INSERT INTO TAXMF (TAXNO, SDATE, RITU) VALUES (703, 20140401, 8), (703, 20191001, 10)")
        Dim objTax As New clsTAXMF.mclsTAXMF With {.mobjcommDB = objDB}
        objTax.SetCommConnection(objDB.CommConnection)

        Assert.Equal(8D, objTax.GetTaxInfo(703, 20190930).RITU)
        Assert.Equal(10D, objTax.GetTaxInfo(703, 20191001).RITU)
        Assert.Null(objTax.GetTaxInfo(703, 20140331))
        objDB.CommConnection.Close()
    End Sub

    <Fact>
    Public Sub NewCustomerIsFoundByCardAndQueued()
        Dim objDB = OpenCommDB()
        Dim objKmf As New clsKMF.mclsKMF With {.mobjcommDB = objDB, .mintKaisya = 704}
        objKmf.SetCommConnection(objDB.CommConnection)
        Assert.False(objKmf.fncGetByCCD(8801))

        ' Clearing before filling, and again before the read, proves that the values read back
        ' come from the database.
        objKmf.sub顧客_Clear_All()
        objKmf.mudtKMF(0) = New clsKMF.mclsKMF.Data With {.mintKAISYA = 704, .mlngCD = 8801, .mlngCCD = 8801, .mstrNM = "？", .mintTENPO = 1}
        Assert.True(objKmf.fnc顧客_新規())
        objKmf.sub顧客_Clear_All()
        Assert.True(objKmf.fncGetByCCD(8801))
        Assert.Equal(8801L, objKmf.mudtKMF(0).mlngCD)
        Assert.Equal(0D, CDec(Scalar(objDB, "SELECT POINT FROM KMF WHERE KAISYA = 704 AND CD = 8801")))

        ' The argument 1 appears as KUBN of the SKMF row queued for this customer.
        Assert.True(objKmf.Fnc送信顧客ファイル処理(1))
        Assert.Equal(1L, CLng(Scalar(objDB, "SELECT count(*) FROM SKMF WHERE KAISYA = 704 AND CD = 8801 AND KUBN = 1")))
        objDB.CommConnection.Close()
    End Sub

    <Fact>
    Public Sub ListFillAddsNoDuplicatesAndSetComponentsStartAtOne()
        Dim objDB = OpenCommDB()
        Exec(objDB, "INSERT INTO MAKER (KAISYA, CD, NM) VALUES (705, 1, 'A'), (705, 2, 'B')")
        ' GYO 2 is inserted before GYO 1, so JAN 11 in slot 1 shows that fncGetAll orders by GYO
        ' and fills from index 1.
        Exec(objDB, "INSERT INTO SETMF (KAISYA, TENPO, CD, GYO, JAN, KOSU) VALUES (705, 0, 99, 2, 22, 1), (705, 0, 99, 1, 11, 2)")
        Dim objMaker As New clsMAKER.mclsMAKER With {.mobjcommDB = objDB, .mintKaisya = 705}
        objMaker.SetCommConnection(objDB.CommConnection)
        Dim dtb As New DataTable
        dtb.PrimaryKey = {dtb.Columns.Add("CD", GetType(Integer))}
        dtb.Columns.Add("NM", GetType(String))
        objMaker.fncSQL_DataTable_Index_Get(dtb)
        ' The second call into a table keyed on CD still leaves two rows.
        objMaker.fncSQL_DataTable_Index_Get(dtb)
        Assert.Equal(2, dtb.Rows.Count)

        Dim objSet As New clsSETMF.mclsSETMF With {.mobjcommDB = objDB, .mintKaisya = 705, .mintTenpo = 0, .mlngCd = 99}
        objSet.SetCommConnection(objDB.CommConnection)
        Assert.Equal(2, objSet.fncGetAll())
        Assert.Equal({11L, 22L}, {objSet.mudtSETMF(1).mlngJAN, objSet.mudtSETMF(2).mlngJAN})
        objSet.mlngCd = 98
        Assert.Equal(0, objSet.fncGetAll())
        objDB.CommConnection.Close()
    End Sub

End Class
