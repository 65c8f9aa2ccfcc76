Imports System.Reflection
Imports FrmHandyGARTERA

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Start-up through the program's own code: fncStartMain reads INI\CommDB.xml beside the program
''' (the test runner runs from the test folder, so that is the test folder), fncInitDB the database.
''' </summary>
Public Class StartTests

    Private Sub WriteProgramSettings()
        ' fncStartMain reads its INI folder beside the program, so the generated CommDB.xml is
        ' copied there, overwriting any earlier copy.
        Dim strIni As String = Path.Combine(Application.StartupPath, "INI")
        File.Copy(Path.Combine(MakeSettingsDir(), "INI", "CommDB.xml"), Path.Combine(strIni, "CommDB.xml"), True)
    End Sub

    Private Function StartAndInit(ByVal objDB As clsCommDB.mclsCommDB) As String
        WriteProgramSettings()
        Assert.True(fncStartMain())
        ' The company read from the settings becomes the current company before fncInitDB runs.
        gintNowKaisya = gintIni会社
        Dim strMsg As String = fncInitDB()
        ' The global connection opened by start-up is closed so that tests do not leave it open
        ' between runs.
        gobjCommDB.CommConnection.Close()
        Return strMsg
    End Function

    <Fact>
    Public Sub StartAndInitSetTheGlobalsFromSettingsOptionsAndSystem()
        Dim objDB = OpenCommDB()
        ResetCompany1(objDB)
        ' The line limits are expected to follow SYSTM: SIDENGYO 3 and TADENGYO 7 pass through,
        ' while IDDENGYO 0 is expected to give 100.
        Exec(objDB, "UPDATE SYSTM SET HASU = 1, SIDENGYO = 3, IDDENGYO = 0, TADENGYO = 7 WHERE KAISYA = 1")
        ' The options under MAIN 999 are expected to turn on packing for stocktakes (sub 122) and
        ' to set the purchase cost and price rounding to 1 and 2 (sub 302). With no
        ' purchase-packing row, that flag stays False.
        Exec(objDB, "INSERT INTO SNAME (KAISYA, MAIN, SUB, VALUE1, VALUE2) VALUES (1, 999, 122, 1, 0), (1, 999, 302, 1, 2)")

        Assert.Equal("", StartAndInit(objDB))
        Assert.Equal(1, gintIni会社)
        Assert.Equal(1, gintIni端末)
        Assert.Equal(1, gintIniMATE)
        Assert.Equal(1, gint端数処理)
        Assert.Equal(3, gintMax仕入行番号)
        Assert.Equal(100, gintMax移動行番号)
        Assert.Equal(7, gintMax棚卸行番号)
        Assert.True(gblnPack棚卸)
        Assert.False(gblnPack仕入)
        Assert.Equal(1, gintRound仕入_原価)
        Assert.Equal(2, gintRound仕入_売価)
        ' The globals and company 1 are shared, which is why test parallelization is disabled and
        ' company 1 is reset afterwards.
        ResetCompany1(objDB)
    End Sub

    <Fact>
    Public Sub InitWithoutSystemRowReturnsTheMessage()
        Dim objDB = OpenCommDB()
        ResetCompany1(objDB)
        Exec(objDB, "DELETE FROM SYSTM WHERE KAISYA = 1")
        Dim strMsg As String = StartAndInit(objDB)
        ' The reset runs before the assertion, so company 1 is restored even when the message
        ' differs.
        ResetCompany1(objDB)
        Assert.Equal("システムマスター情報の取得に失敗しました。強制終了します。", strMsg)
    End Sub

    <Fact>
    Public Sub HandyIniGivesTheLineWidthOrItsErrorCode()
        Dim frm As New frmHandy
        ' The reader is private and is reached through reflection; Invoke returns the boxed
        ' Integer result.
        Dim fnc As MethodInfo = GetType(frmHandy).GetMethod("fncReadHandyIni", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim strDir As String = MakeSettingsDir()
        ' A fresh settings folder has no Handy_B.xml, which is expected to give -1. A copy of the
        ' program's own file gives 125, and a non-numeric JAN digit count gives -3.
        Assert.Equal(-1, fnc.Invoke(frm, {strDir}))
        Dim strXml As String = File.ReadAllText(Path.Combine(Application.StartupPath, "INI", "Handy_B.xml"), Text.Encoding.GetEncoding("Shift_JIS"))
        File.WriteAllText(Path.Combine(strDir, "INI", "Handy_B.xml"), strXml, Text.Encoding.GetEncoding("Shift_JIS"))
        Assert.Equal(125, fnc.Invoke(frm, {strDir}))
        File.WriteAllText(Path.Combine(strDir, "INI", "Handy_B.xml"), strXml.Replace(">13</Xml桁数_JAN>", ">x</Xml桁数_JAN>"), Text.Encoding.GetEncoding("Shift_JIS"))
        Assert.Equal(-3, fnc.Invoke(frm, {strDir}))
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' The 処理日付 box on leaving: a date typed in another form is put into yyyy/MM/dd, which F5 reads;
    ''' a text that is no date stays as typed once its warning is closed.
    ''' </summary>
    <Fact>
    Public Sub ProcessingDateBoxPutsADateIntoItsFormatAndLeavesNoDateAsTyped()
        Dim frm As New frmHandy
        For Each strTyped As String() In {({"2026/1/5", "2026/01/05"}), ({"2026-12-14", "2026/12/14"}), ({"2026/13/45", "2026/13/45"})}
            frm.NnsTxt処理日付.Text = strTyped(0)
            ' The 300 ms timer closes any modal form, the date warning included, so
            ' ValidateChildren does not block. The cases are an unpadded slash date, a
            ' dash-separated date and a text with month 13, which stays as typed.
            Dim tmr As New Timer With {.Interval = 300, .Enabled = True}
            AddHandler tmr.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList().ForEach(Sub(f) f.Close())
            frm.ValidateChildren()
            tmr.Dispose()
            Assert.Equal(strTyped(1), frm.NnsTxt処理日付.Text)
        Next
        frm.Dispose()
    End Sub

End Class
