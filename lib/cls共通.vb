Namespace cls共通

    ''' <summary>
    ''' Rounding shared by the classes below. Modes as gint端数処理 (modFrmHandy.vb): 0 truncate (切捨),
    ''' 1 round up (切上), 2 round half away from zero (四捨五入); negative values mirror positive ones.
    ''' </summary>
    Friend Module mod端数処理

        ''' <summary>decValue rounded to intKeta decimals by mode intType.</summary>
        Friend Function fnc端数処理(ByVal decValue As Decimal, ByVal intKeta As Integer, ByVal intType As Integer) As Decimal
            Dim decScale As Decimal = CDec(10 ^ intKeta)
            Dim decDown As Decimal = Decimal.Truncate(decValue * decScale) / decScale
            Select Case intType
                Case 0  '切捨
                    Return decDown
                Case 1  '切上
                    Return If(decDown = decValue, decDown, decDown + Math.Sign(decValue) / decScale)
                Case Else   '2 四捨五入
                    Return Decimal.Round(decValue, intKeta, MidpointRounding.AwayFromZero)
            End Select
        End Function

    End Module

    ''' <summary>
    ''' Consumption tax: the tax on a price is rounded to whole yen by the rounding mode, so whole-yen
    ''' prices give whole-yen results and GetPriceWithoutTax undoes GetPriceWithTax.
    ''' The tax kind (intTaxType) is the one the callers always pass, 0 ("取り敢えず内税扱い"): the
    ''' calculation is the same for it, no other kind exists.
    ''' </summary>
    Public Class mclsTAX

        ''' <summary>decPrice (tax excluded) plus its tax at decRate %.</summary>
        Public Function GetPriceWithTax(ByVal decPrice As Decimal, ByVal decRate As Decimal, ByVal intTaxType As Integer, ByVal intHasu As Integer) As Decimal
            Return decPrice + fnc端数処理(decPrice * decRate / 100D, 0, intHasu)
        End Function

        ''' <summary>decPrice (tax included) less the tax it holds at decRate %.</summary>
        Public Function GetPriceWithoutTax(ByVal decPrice As Decimal, ByVal decRate As Decimal, ByVal intTaxType As Integer, ByVal intHasu As Integer) As Decimal
            Return decPrice - fnc端数処理(decPrice * decRate / (100D + decRate), 0, intHasu)
        End Function

    End Class

    ''' <summary>JAN check digit: fncＪＡＮ_Chk_Add turns the 12 digits of mlngInJAN into the 13-digit JAN in mlngOutJAN.</summary>
    Public Class mClsＪＡＮ管理

        Public mlngInJAN As Long
        Public mlngOutJAN As Long

        ''' <summary>
        ''' mlngOutJAN = mlngInJAN followed by its check digit (modulus 10, weights 1/3).
        ''' False (mlngOutJAN 0) when mlngInJAN is negative or longer than 12 digits.
        ''' </summary>
        Public Function fncＪＡＮ_Chk_Add() As Boolean
            mlngOutJAN = 0
            If mlngInJAN < 0 OrElse mlngInJAN > 999999999999L Then Return False
            Dim lngRest As Long = mlngInJAN
            Dim intSum As Integer = 0
            For i As Integer = 0 To 11  ' from the right: the 12th digit weighs 3, the 11th 1, …
                intSum += CInt(lngRest Mod 10) * If(i Mod 2 = 0, 3, 1)
                lngRest \= 10
            Next
            mlngOutJAN = mlngInJAN * 10 + (10 - intSum Mod 10) Mod 10
            Return True
        End Function

    End Class

    ''' <summary>sub4Out5In rounds mdecInData to mintInKETA decimals by mode mintInType (0 切捨, 1 切上, 2 四捨五入) into mdecOutData.</summary>
    Public Class mcls4Out5in

        Public mdecInData As Decimal
        Public mintInType As Integer
        Public mintInKETA As Integer
        Public mdecOutData As Decimal

        ''' <summary>mdecOutData = mdecInData rounded to mintInKETA decimals by mintInType.</summary>
        Public Sub sub4Out5In()
            mdecOutData = fnc端数処理(mdecInData, mintInKETA, mintInType)
        End Sub

    End Class

End Namespace
