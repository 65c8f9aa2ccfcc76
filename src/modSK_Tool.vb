' Product-code helpers: issuing a new JAN from a label sequence, telling whether a JAN is in the
' product master, and resolving a size name. Each one sets fields on a shared global object before
' calling its check or fetch method, so that setup order matters. Size names are cut to 10
' Shift_JIS bytes with fncTrimByteSize.
Imports VB = Microsoft.VisualBasic
Module modSK_Tool

    ''' <summary>Where a product's JAN is registered: the product master alone, or with its item number.</summary>
    Public Enum SyohnFlag As Integer
        Mast
        MastAndHinab
    End Enum

    Public Function fncGetNewJAN() As Long
        fncGetNewJAN = 0
        ' The sequence is fetched first, and 210000000000 is added to it, so sequence 5 gives
        ' 210000000005 as input. The result is mlngOutJAN only when fncＪＡＮ_Chk_Add returns True,
        ' otherwise 0.
        gobjCommDB.pfcGetLabelSEQ_999()
        gobj共通JAN.mlngInJAN = 210000000000 + gobjCommDB.mintLabelSEQ_999
        If gobj共通JAN.fncＪＡＮ_Chk_Add Then fncGetNewJAN = gobj共通JAN.mlngOutJAN
    End Function
    Public Function fncGetJAN_Flag(intTenpo As Integer, lngJAN As Long) As Integer

        gobjSYOHN.mintKaisya = gintNowKaisya
        gobjSYOHN.mintTenpo = intTenpo
        gobjSYOHN.mlngCd = lngJAN
        ' Mast when fncSyohn_Check succeeds for this company, store and code, otherwise
        ' MastAndHinab.
        If gobjSYOHN.fncSyohn_Check Then
            Return SyohnFlag.Mast
        Else
            Return SyohnFlag.MastAndHinab
        End If
    End Function
    ''' <summary>
    ''' TradeDat も使うが、保守対象はこちら by 20170405
    ''' </summary>
    ''' <param name="intSIZEKUBN"></param>
    ''' <param name="intSIZENO"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncGetSIZE_NM(intSIZEKUBN As Integer, intSIZENO As Integer, Optional intBUMON As Integer = 0) As String
        ' The size group defaults to intSIZEKUBN. A positive intBUMON replaces it with that
        ' department's SIZEKUBN, and a department that cannot be read gives "".
        Dim intSizeName As Integer = intSIZEKUBN
        Const C_MAX長 As Integer = 10
        If 0 < intBUMON Then
            gobjBumon.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
            gobjBumon.mudtBUMON(0).mintCD = intBUMON
            If gobjBumon.fnc部門_get() Then
                intSizeName = gobjBumon.mudtBUMON(0).mintSIZEKUBN
            Else
                Return ""
            End If
        End If

        With gobjSName
            .mintKaisya = gintNowKaisya
            .mintMain = intSizeName
            .mlngSub = intSIZENO
        End With
        If gobjSName.fncSname_Check Then
            ' A name of six double-byte characters (12 bytes) comes back as its first five.
            Return fncTrimByteSize(gobjSName.mstrSname_Name, C_MAX長)
        Else
            Return ""
        End If
    End Function

End Module
