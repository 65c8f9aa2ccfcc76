''' <summary>
''' Exercises the shared calculation classes: tax added to or taken out of a price under each
''' rounding mode, rounding a decimal to a set number of places, the JAN check digit, and cutting a
''' string to a byte limit.
''' </summary>
Public Class CommonTests

    ' Modes: 0 切捨, 1 切上, 2 四捨五入 (GAPS A6); the tax is rounded, negative prices mirror positive ones.
    <Fact>
    Public Sub PriceWithTaxRoundsTheTaxByEachMode()
        Dim objTax As New cls共通.mclsTAX
        ' 101 at 10 % carries 10.1 of tax, which is cut to 10 in mode 0, raised to 11 in mode 1
        ' and rounded to 10 in mode 2; 105 carries 10.5, which mode 2 rounds up to 11.
        Assert.Equal(111D, objTax.GetPriceWithTax(101D, 10D, 0, 0))
        Assert.Equal(115D, objTax.GetPriceWithTax(105D, 10D, 0, 0))
        Assert.Equal(112D, objTax.GetPriceWithTax(101D, 10D, 0, 1))
        Assert.Equal(111D, objTax.GetPriceWithTax(101D, 10D, 0, 2))
        Assert.Equal(116D, objTax.GetPriceWithTax(105D, 10D, 0, 2))
        Assert.Equal(-115D, objTax.GetPriceWithTax(-105D, 10D, 0, 0))
        Assert.Equal(-112D, objTax.GetPriceWithTax(-101D, 10D, 0, 1))
        Assert.Equal(-116D, objTax.GetPriceWithTax(-105D, 10D, 0, 2))
    End Sub

    <Fact>
    Public Sub PriceWithoutTaxRoundsTheTaxByEachMode()
        Dim objTax As New cls共通.mclsTAX
        ' 1000 holds 90.909… of tax at 10 %, 1006 holds 91.454….
        Assert.Equal(910D, objTax.GetPriceWithoutTax(1000D, 10D, 0, 0))
        ' The net price is the gross less the rounded tax: mode 0 cuts 90.909 to 90, giving 910,
        ' and mode 1 raises it to 91, giving 909; for 1006, mode 1 takes 92 (914) and mode 2 takes
        ' 91 (915).
        Assert.Equal(909D, objTax.GetPriceWithoutTax(1000D, 10D, 0, 1))
        Assert.Equal(914D, objTax.GetPriceWithoutTax(1006D, 10D, 0, 1))
        Assert.Equal(909D, objTax.GetPriceWithoutTax(1000D, 10D, 0, 2))
        Assert.Equal(915D, objTax.GetPriceWithoutTax(1006D, 10D, 0, 2))
        Assert.Equal(-910D, objTax.GetPriceWithoutTax(-1000D, 10D, 0, 0))
        Assert.Equal(-914D, objTax.GetPriceWithoutTax(-1006D, 10D, 0, 1))
        Assert.Equal(-915D, objTax.GetPriceWithoutTax(-1006D, 10D, 0, 2))
    End Sub

    <Fact>
    Public Sub Round4Out5InKeepsTheDecimalsByEachMode()
        Dim obj As New cls共通.mcls4Out5in
        ' The class takes its inputs from fields and writes mdecOutData, so each case sets every
        ' field before calling sub4Out5In; the number of places stays at 2.
        Dim fnc = Function(decIn As Decimal, intType As Integer) As Decimal
                      obj.mdecInData = decIn
                      obj.mintInType = intType
                      obj.mintInKETA = 2
                      obj.sub4Out5In()
                      Return obj.mdecOutData
                  End Function
        Assert.Equal(12.34D, fnc(12.349D, 0))
        Assert.Equal(12.35D, fnc(12.341D, 1))
        Assert.Equal(12.34D, fnc(12.34D, 1))
        Assert.Equal(12.35D, fnc(12.345D, 2))
        Assert.Equal(12.34D, fnc(12.344D, 2))
        Assert.Equal(-12.34D, fnc(-12.349D, 0))
        Assert.Equal(-12.35D, fnc(-12.341D, 1))
        Assert.Equal(-12.35D, fnc(-12.345D, 2))
    End Sub

    <Fact>
    Public Sub JanGetsItsCheckDigit()
        Dim obj As New cls共通.mClsＪＡＮ管理
        obj.mlngInJAN = 490123456789
        Assert.True(obj.fncＪＡＮ_Chk_Add())
        Assert.Equal(4901234567894L, obj.mlngOutJAN)
    End Sub

    <Fact>
    Public Sub JanOfThirteenDigitsIsRefused()
        Dim obj As New cls共通.mClsＪＡＮ管理
        obj.mlngInJAN = 4901234567894
        Assert.False(obj.fncＪＡＮ_Chk_Add())
    End Sub

    <Fact>
    Public Sub ByteCutNeverSplitsADoubleByteCharacter()
        ' At 5 bytes the cut keeps "ABあ" (2 + 2 bytes), and "い" would need 6, so it is dropped
        ' whole.
        Assert.Equal("ABあ", MyLib.Tool.GetByteSizeStr("ABあいう", 5))
    End Sub

End Class
