'2014.06.30 Fileget fileput など得体がおかしい！ 未経験のはずの流れで pack する場合の参照ファイルに錯誤があり
'           書込みはできないが読込んで同一書込みが行われているかのよう 
'送信データ作るときに Pack オブジェクトでなければならない
''' <summary>
''' Shared counters and pack flags used while writing handheld data to the database.
''' </summary>
Module modToDB
    Public gdtbSort As DataTable
    Public gint書込失敗件数 As Integer = 0 '（旧ｸﾗｽから移動）
    Public glngNowRecNum As Long = 0
    Public gintFileNum As Integer = 0
    '2014.03.30
    Public gint書込失敗件数_売上 As Integer = 0 '（旧ｸﾗｽから移動）
    Public gint対象件数_売上 As Integer = 0 '（旧ｸﾗｽから移動）
    Public gint正常件数_売上 As Integer = 0 '（旧ｸﾗｽから移動）
    Public gint内容不正件数_売上 As Integer = 0 '（旧ｸﾗｽから移動）

    '2014.06.13  複数同時実行時のＮＧ件数：各データに書込み不正ではないが書込めなかった
    Public gintSum書込失敗件数 As Integer = 0
    '2014.06.13  複数同時実行時のＮＧ件数：各データに書込み不正
    Public gintSum内容不正件数 As Integer = 0

    '2014.06.13  複数同時実行時のＮＧ件数：各データに書込み不正ではないが書込めなかった
    Public gintSum書込失敗件数_売上 As Integer = 0
    '2014.06.13  複数同時実行時のＮＧ件数：各データに書込み不正
    Public gintSum内容不正件数_売上 As Integer = 0

    '2014.06.23 今は一次元配列 Handy プロデュースが出来ればもう少し改良する
    Public gblnPack棚卸 As Boolean = False
    Public gblnPack発注 As Boolean = False '20140110
    Public gblnPack仕入 As Boolean = False
    Public gblnPack売変 As Boolean = False
    Public gblnPack移動 As Boolean = False
    Public gblnPack返品 As Boolean = False '20140110 追加
    Public gblnPack廃棄 As Boolean = False
    Public gbln入出荷 As Boolean = False '2016.02.24
    ''' <summary>
    ''' 各データクラスは 配列のフィールドは呼ばれた順番にすること
    ''' </summary>
    ''' <param name="strRowData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncMake1Line(ByVal strRowData() As String) As String
        '2014.04.10  各データクラスは 配列のフィールドは呼ばれた順番にすること

        Dim strLineData As String

        ' Fields 0 to 17 are joined with no separator and ended with CRLF. strRowData needs at
        ' least 18 elements; any beyond index 17 are dropped.
        Dim strList(18) As String
        strList(0) = strRowData(0)
        strList(1) = strRowData(1)
        strList(2) = strRowData(2)
        strList(3) = strRowData(3)
        strList(4) = strRowData(4)
        strList(5) = strRowData(5)
        strList(6) = strRowData(6)

        strList(7) = strRowData(7)
        strList(8) = strRowData(8)
        strList(9) = strRowData(9)
        strList(10) = strRowData(10)
        strList(11) = strRowData(11)
        strList(12) = strRowData(12)
        strList(13) = strRowData(13)
        strList(14) = strRowData(14)

        strList(15) = strRowData(15)
        strList(16) = strRowData(16)
        strList(17) = strRowData(17)

        strList(18) = vbCrLf
        strLineData = String.Concat(strList)
        Return strLineData

    End Function
    Public Function fncCheckNumeric(ByVal strRowData() As String) As String
        Dim stromsg As String = ""

        ' Checks run in field order and stop at the first failure. The result is "" only when
        ' every field passes.
        If stromsg = "" Then
            If Not IsNumeric(strRowData(0)) Then
                stromsg = "区分コードが数値でない " & strRowData(0)
            End If
        End If
        If stromsg = "" Then
            If Not IsNumeric(strRowData(1)) Then
                stromsg = "店番コードが数値でない " & strRowData(1)
            End If
        End If
        If stromsg = "" Then
            If Not IsNumeric(strRowData(2)) Then
                stromsg = "号機番号が数値でない " & strRowData(2)
            End If
        End If
        If stromsg = "" Then
            If Not IsNumeric(strRowData(3)) Then
                stromsg = "汎用コードが数値でない " & strRowData(3)
            End If
        End If
        If stromsg = "" Then
            If Not IsNumeric(strRowData(4)) Then
                stromsg = "商品コードが数値でない " & strRowData(4)
            End If
        End If
        If stromsg = "" Then
            If Not IsNumeric(strRowData(5)) Then
                stromsg = "数量が数値でない " & strRowData(5)
            End If
        End If
        ' Field 6 is read as yyMMdd and turned into 20yy/MM/dd. A value shorter than 4 characters
        ' is padded first, so it fails the date check instead of throwing.
        Dim strDate As String = "20" & strRowData(6).PadRight(4).Insert(2, "/").Insert(5, "/")
        If stromsg = "" Then
            If Not IsDate(strDate) Then
                stromsg = "日付の値が不正 " & strRowData(6)
            End If
        End If
        If stromsg = "" Then
            If Not IsNumeric(strRowData(7)) Then
                stromsg = "時刻が数値でない " & strRowData(7)
            End If
        End If

        If stromsg = "" Then
            If Not IsNumeric(strRowData(8)) Then
                stromsg = "担当者コードが数値でない " & strRowData(8)
            End If
        End If
        If stromsg = "" Then
            ' A supplier code that is all spaces or empty is accepted; only non-blank values
            ' must be numeric.
            If strRowData(9) <> Space(strRowData(9).Length) Then
                If Not IsNumeric(strRowData(9)) Then
                    stromsg = "仕入先コードが数値でない " & strRowData(9)
                End If
            End If
        End If

        Return stromsg
    End Function
    'strCOnditionFlag 'B :C〇 '未使用 Z:ﾌﾗｸﾞクリア後更新
    Public Function fncReWriteFlg_C(ByVal lstRecNum As List(Of Long)) As Integer
        '2014.07.08 prefake に関して lst num が 自行番号である保証は無くなった
        Dim lngRecNum As Long

        ' Each listed record is read as gintDataKeta + 3 characters, gets "C" as its first
        ' character, and is written back to the same record number. gintFileNum must already
        ' be open for record-number access. On an exception the function returns -1, and
        ' records rewritten before the failure stay changed.
        Try
            For Each lngRecNum In lstRecNum
                Dim strRecord As String = Space(gintDataKeta + 3)
                FileGet(gintFileNum, strRecord, lngRecNum, True)
                Seek(gintFileNum, lngRecNum)
                Mid(strRecord, 1, 1) = "C"
                FilePut(gintFileNum, strRecord, lngRecNum, True)
            Next

            Return 0
        Catch ex As Exception
            Write_Log("ReWriteFlg_C", "ＤＢ書込み成功行のﾌﾗｸﾞ更新ｴﾗｰ : " & ex.Message)
            Return -1
        End Try

    End Function
    '2014.09.06 新フォーマットに変える サムシング実素手V11 の更新時点後の フォーマットに合わせる。 

    Public Sub subReMakeToNewFormat(ByVal blnMode As Boolean, ByVal strFileName_S As String)
        Dim intFileNumberT As Integer
        Dim intFileNumberS As Integer
        ' The old temp file is deleted first because Append mode would otherwise add to its
        ' contents.
        Dim strDist As String = gstrDirHandy & "\Temp.HtTarget"
        If My.Computer.FileSystem.FileExists(strDist) Then
            My.Computer.FileSystem.DeleteFile(strDist)
        End If
        Dim strRec As String

        intFileNumberS = FreeFile()
        FileOpen(intFileNumberS, strFileName_S, OpenMode.Input)
        intFileNumberT = FreeFile()
        FileOpen(intFileNumberT, strDist, OpenMode.Append)
        Do Until EOF(intFileNumberS)
            strRec = LineInput(intFileNumberS) '共通 第１バイト A 特殊な変更B
            If blnMode Then ' 変更用 ; 'A追加ならｳﾜﾐｼﾞ ｱﾄﾞﾀﾞｲｱﾙｺｰﾄﾞ 行頭の連番を抜き出す
                ' A line that starts with a digit gets "A" put in front; other lines, an empty
                ' one too, are copied unchanged.
                If IsNumeric(Left(strRec, 1)) Then
                    'v11 B Code is number begining 
                    PrintLine(intFileNumberT, "A" & strRec)
                Else
                    PrintLine(intFileNumberT, strRec)
                End If
            Else 'ｱﾄﾞﾀﾞｲｱﾙｺｰﾄﾞ / 数値以外はtemp へ書き込む  
                'v11 B Code is Delete only old format  
                If Left(strRec, 1) = "A" Or Left(strRec, 1) = "B" Then
                    PrintLine(intFileNumberT, strRec)
                End If

            End If
        Loop
        ' Both files are closed before the source is moved, so neither handle stays open.
        FileClose(intFileNumberS)
        FileClose(intFileNumberT)

        subMoveToBackDir(strFileName_S, False)

        ' The temp file takes the source's name only when it has content. When it is empty it
        ' is left in place, and the source is still moved by subMoveToBackDir.
        If My.Computer.FileSystem.GetFileInfo(strDist).Length > 0 Then
            My.Computer.FileSystem.RenameFile(strDist, My.Computer.FileSystem.GetFileInfo(strFileName_S).Name)
        End If


    End Sub

End Module
