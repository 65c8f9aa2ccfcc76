''' <summary>
''' Checks that starting the database object opens its connection, reads company "1" from its
''' settings and sets the system folder to the program path, that each 999 sequence call raises the
''' counter, and that starting from an empty folder fails.
''' </summary>
Public Class CommDBTests

    <Fact>
    Public Sub StartAndOpenReachTheDatabaseAndCountersGrow()
        Dim objDB = OpenCommDB()
        Assert.Equal(ConnectionState.Open, objDB.CommConnection.State)
        Assert.Equal("1", objDB.Xml初期設定.Xml会社)
        Assert.Equal(objDB.mstrPATH, objDB.mstrSYSTEM_DIR)
        objDB.pfcGetSirtzSEQ_999()
        Dim intFirst As Integer = objDB.mintSirtzSEQ_999
        objDB.pfcGetSirtzSEQ_999()
        Assert.True(intFirst > 0)
        Assert.True(objDB.mintSirtzSEQ_999 > intFirst)
        objDB.CommConnection.Close()
    End Sub

    <Fact>
    Public Sub StartWithoutSettingsFileFails()
        Dim objDB As New clsCommDB.mclsCommDB
        objDB.mstrPATH = Path.Combine(Path.GetTempPath(), "frmhandy_none_" & Guid.NewGuid().ToString("N"))
        Assert.False(objDB.pfc共通開始(True))
    End Sub

End Class
