' Keeps module-level code/name DataTables, each with an Int32 primary key "CD" and a string "NM"
' column. Each table is created once on first use. Every call then refills it through a shared
' master object for the current company, gintNowKaisya, and can bind it to a ComboBox that shows
' NM. fncGetNM_MyTable resolves a code to its name in any of these tables through the primary key.
' Because the tables live at module level, the same object is reused when screens are reopened.
Imports System.Data.SqlClient

Module modMyMF_IndexGet

    ''' <summary>
    ''' Returned by fncGetNM_MyTable when a code has no row.
    ''' </summary>
    Public Const C_NM_NG As String = "未登録"
    Public gdtbTENPO As DataTable = Nothing
    '---- 店マスIndex_Get 
    ''' <summary>
    ''' 2014.08.29 部門名等 : 名称マスがID_KEY 一つになったので 名称マスメイン ID で検索
    ''' </summary>
    ''' <param name="ctrl">null可：設定したコントロールにリストを設定する。(初期選択はﾌﾟﾛﾊﾟﾃｨをｾｯﾄすれば可)</param>
    ''' <remarks></remarks>
    Public Sub subMF_Index_Get_Tenpo(Optional ByRef ctrl As ComboBox = Nothing)
        'ComboBoxの０行目が"0"として入ってしまったり？ 2014.05.07
        Dim pColumn2Key(0) As DataColumn
        '２回目以降なら初期化済み、キー設定：表を作成して Pricipal Key の設定必要
        If gdtbTENPO Is Nothing Then
            ' Columns and the primary key are created only once, before the first fill, because
            ' fncGetNM_MyTable depends on Rows.Find and that needs a primary key.
            gdtbTENPO = New DataTable
            pColumn2Key(0) = gdtbTENPO.Columns.Add("CD", Type.GetType("System.Int32")) '主キー
            gdtbTENPO.PrimaryKey = pColumn2Key
            gdtbTENPO.Columns.Add("NM", Type.GetType("System.String"))
            '２回目や前画面に戻った後に呼ばれる可能性有り
        End If
        With gobjTENPO
            ' The company must be set before the fill call, since the master object reads it from
            ' its own field.
            .mintKAISYA = gintNowKaisya
            .fncSQL_DataTable_Index_Get(gdtbTENPO)
        End With

        If ctrl IsNot Nothing Then
            With ctrl
                ' Binding to the shared table means every ComboBox given this table shows the same
                ' rows.
                .DataSource = gdtbTENPO
                .DisplayMember = "NM"
            End With

        End If
    End Sub
    Public gdtbSIIRE As DataTable = Nothing '（旧ｸﾗｽから移動）
    Public gdtbTANTO As DataTable = Nothing '（旧ｸﾗｽから移動）
    Public gdtbBUMON As DataTable = Nothing
    Public gdtbCOLOR As DataTable = Nothing
    Public gdtbSIZE As DataTable = Nothing
    Public gdtb季節 As DataTable = Nothing
    Public gdtbMAKER As DataTable = Nothing  '2014.09.02
    Public gdtbTANI As DataTable = Nothing   '2014.06.30

    Public Sub subMF_Index_Get_Bumon(Optional ByRef ctrl As ComboBox = Nothing)
        '2014.10.02
        'ComboBoxの０行目が"0"として入ってしまったり？ 2014.05.07
        Dim pColumn2Key(0) As DataColumn
        '２回目以降なら初期化済み、キー設定：表を作成して Pricipal Key の設定必要
        If gdtbBUMON Is Nothing Then
            gdtbBUMON = New DataTable
            pColumn2Key(0) = gdtbBUMON.Columns.Add("CD", Type.GetType("System.Int32")) '主キー
            gdtbBUMON.PrimaryKey = pColumn2Key
            gdtbBUMON.Columns.Add("NM", Type.GetType("System.String"))

            '２回目や前画面に戻った後に呼ばれる可能性有り
        End If
        With gobjBumon
            .mintKaisya = gintNowKaisya
            .fncSQL_DataTable_Index_Get(gdtbBUMON)
        End With
        If ctrl IsNot Nothing Then
            With ctrl
                .DataSource = gdtbBUMON
                .DisplayMember = "NM"
            End With

        End If
    End Sub
    '2014.09.02
    'ComboBoxの０行目が"0"として入ってしまったり？ 2014.05.07
    Public Sub subMF_Index_Get_Maker(Optional ByRef ctrl As ComboBox = Nothing)
        Dim pColumn2Key(0) As DataColumn
        '２回目以降なら初期化済み、キー設定：表を作成して Pricipal Key の設定必要
        If gdtbMAKER Is Nothing Then
            gdtbMAKER = New DataTable
            pColumn2Key(0) = gdtbMAKER.Columns.Add("CD", Type.GetType("System.Int32")) '主キー
            gdtbMAKER.PrimaryKey = pColumn2Key
            gdtbMAKER.Columns.Add("NM", Type.GetType("System.String"))

            '２回目や前画面に戻った後に呼ばれる可能性有り
        End If
        With gobjMaker
            .mintKaisya = gintNowKaisya
            .fncSQL_DataTable_Index_Get(gdtbMAKER)
        End With
        If ctrl IsNot Nothing Then
            With ctrl
                .DataSource = gdtbMAKER
                .DisplayMember = "NM"
            End With

        End If
    End Sub
    ''' <summary>
    ''' dtb is ByRef so that a caller passing Nothing, for example gdtbCOLOR, receives the newly
    ''' created table in its own variable. intMainKey selects which group of the name master fills
    ''' the table.
    ''' </summary>
    Public Sub subMF_Index_Get_その他名(ByRef dtb As DataTable, intMainKey As Integer, Optional ByRef ctrl As ComboBox = Nothing)
        Dim pColumn2Key(0) As DataColumn
        ' The sub key 1 and credate 0 are passed unchanged on every call.
        Dim lngSUB As Long = 1 '2014.08.29
        Dim lngSetCredate As Long = 0 '2014.08.29

        '２回目以降なら初期化済み、キー設定：表を作成して Pricipal Key の設定必要
        If dtb Is Nothing Then
            dtb = New DataTable
            pColumn2Key(0) = dtb.Columns.Add("CD", Type.GetType("System.Int32")) '主キー
            dtb.PrimaryKey = pColumn2Key
            dtb.Columns.Add("NM", Type.GetType("System.String"))
            '２回目や前画面に戻った後に呼ばれる可能性有り
        End If
        With gobjSName
            .mintKaisya = gintNowKaisya
            .fncMainDBTable(dtb, intMainKey, lngSUB, lngSetCredate)
        End With

        If ctrl IsNot Nothing Then
            With ctrl
                .DataSource = dtb  '←①gdtbColor
                .DisplayMember = "NM"  '隠しフィールドのバインドの例(この時点で隠しフィールドを決定)
            End With
        End If

    End Sub

    ''' <summary>
    ''' Returns "" when dtb is Nothing and C_NM_NG when the code is absent, so callers can tell an
    ''' unloaded table from an unknown code.
    ''' </summary>
    Public Function fncGetNM_MyTable(ByVal dtb As DataTable, ByVal objCD As Object) As String
        Dim keys(0) As Object
        Dim rp As DataRow
        Dim strRet As String = C_NM_NG
        If dtb Is Nothing Then
            Return ""
        End If
        ' The key goes into a one-element array because the table's primary key has a single
        ' column, CD.
        keys(0) = objCD '0 を文字列の入力として扱う
        rp = dtb.Rows.Find(keys)
        If rp IsNot Nothing Then
            strRet = rp.Item("NM").ToString
        End If


        Return strRet

    End Function
End Module
