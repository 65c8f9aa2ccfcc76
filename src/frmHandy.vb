' Runs one processing pass over received Handy files. Load reads the Handy_B.xml layout into
' gudtMyIni and sums its field widths into gintDataKeta; the execute button, or Shown in /auto
' mode, resets counters and calls subSyori_Handy, which hands each matching file to Syori_RcvFile.
' ReMakeRecvFile or ReMakeRecvFile_CSV checks a file, counts its kinds into gobjHandy.gudtData and
' renames it. HT files then go through Syori_HTdat, which may sort and merge lines, fills in
' return suppliers and calls fncToDBfromHT. That loop reads fixed-length records led by a status
' flag, posts A and B records through fncSet_WriteData and writes a new flag back into the same
' record. Detail lines are buffered in module counters and inserted as one slip by subCheckInsert
' when a key or slip number changes, a line limit is reached or the file ends.
#Region "Imports"
Imports System.IO
Imports System.Text
Imports System.Data.OleDb
Imports clsCommDB
Imports Microsoft.VisualBasic.FileIO
Imports System.Xml.Serialization
Imports MyLib

#End Region

''' <summary>
''' Everything runs on the UI thread inside form events, so the Refresh calls spread through the
''' processing are what repaint the labels, the status circle and the progress bar while a file is
''' being read.
''' </summary>
Public Class frmHandy

    ''' <summary>
    ''' One history line per HT file, appended by Syori_HTdat: strLogDate is the processing date's
    ''' last four digits formatted as 00/00 plus the current HH:mm, strResult is 正常 or △ (with the
    ''' rate added when the grid is shown), and strRcvFileName is the file name without its
    ''' directory.
    ''' </summary>
    Public Structure DbResult
        Public strLogDate As String
        Public strResult As String
        Public strRcvFileName As String
    End Structure

    ''' <summary>
    ''' Filled by fncReadHandyIni before anything else reads it; every width member is a numeric
    ''' string that the parsing code converts with CInt each time it is used.
    ''' </summary>
    Public gudtMyIni As HandyIni
    ''' <summary>
    ''' Cleared on Load and only appended to in this file, one entry per HT file that reaches the
    ''' end of Syori_HTdat; files rejected by the sort step add no entry.
    ''' </summary>
    Public glstResult As List(Of DbResult) = New List(Of DbResult)

#Region "DBxmlファイルの定義"
    ''' <summary>
    ''' Shape deserialized from INI\Handy_B.xml. The Xml桁数_ members are field widths in record
    ''' order, from 区分 through 商品名; subToArrayHtFormat, SetSiire_In返品, SetColumns and the width
    ''' total all follow that order, so inserting a field means changing each of them. The last four
    ''' may be missing from the XML and are then defaulted to "0".
    ''' </summary>
    Public Structure HandyIni
        Public XmlUserDir As String
        Public XmlMyPrinter As String       ' 印字のプリンターを指定する。
        Public Xml入出荷 As String
        Public XmlPort As String
        Public XmlBaudRate As String
        Public XmlModem As String
        Public XmlErrOK As String           ' 0:内容不正のデータがあると処理終了 1:エラーデータをログに書込み、処理続行する
        Public Xml桁数_区分 As String
        Public Xml桁数_店番 As String
        Public Xml桁数_号機 As String
        Public Xml桁数_汎用 As String
        Public Xml桁数_JAN As String
        Public Xml桁数_数量 As String
        Public Xml桁数_日付 As String
        Public Xml桁数_時刻 As String
        Public Xml桁数_担当 As String
        Public Xml桁数_仕入先 As String
        Public Xml桁数_帳合先 As String
        Public Xml桁数_原価 As String
        Public Xml桁数_売価 As String
        Public Xml桁数_部門FLG As String
        Public Xml桁数_URITAX As String
        Public Xml桁数_予備 As String
        Public Xml桁数_2段目BarCode As String
        Public Xml桁数_商品名 As String
    End Structure
#End Region

    ''' <summary>
    ''' Counts records seen with flag A or B, plus a record with an unknown flag that aborts its
    ''' file, summed over all files of one run; only subInitBefore resets it.
    ''' </summary>
    Private mint対象件数 As Integer = 0
    Private mint正常件数 As Integer = 0
    ''' <summary>
    ''' Per-file count of records written to the error file as invalid; subInitBefore_2 zeroes it
    ''' for each file and Syori_HTdat adds it into gintSum内容不正件数.
    ''' </summary>
    Private mint内容不正件数 As Integer = 0

    ''' <summary>
    ''' Lines buffered for the open slip of each kind; a value above zero means a slip is pending,
    ''' and each counter is set back to 0 right after its slip is inserted. The 棚卸, 移動 and 廃棄
    ''' counters are also passed to their add functions as the line number.
    ''' </summary>
    Private mint仕入Count As Integer = 0
    Private mint返品Count As Integer = 0
    Private mint棚卸行番号 As Integer = 0
    Private mint移動出行番号 As Integer = 0
    Private mint廃棄行番号 As Integer = 0

    ''' <summary>
    ''' Slip number, taken from field 3 (the 汎用 field) as an integer, of the last 仕入, 返品 and 入出荷
    ''' record; subCheckDbInsert closes the pending slip when the next record of the same kind
    ''' carries a different number.
    ''' </summary>
    Private mint前回仕入伝票 As Integer = 0
    Private mint前回返品伝票 As Integer = 0
    Private mint前回入出荷伝票 As Integer = 0
    Private mint入出荷Count As Integer = 0                  ' 100行で改行

    ''' <summary>
    ''' Number of fixed-length records in the current file: LOF divided by the record length with
    ''' integer division, so a trailing partial record is not read.
    ''' </summary>
    Private mlngRecCount As Long = 0

    ''' <summary>
    ''' Record width at which the product-name area is present. ReMakeRecvFile then keeps the first
    ''' 109 characters and appends 16 dashes, 109 + 16 = 125, so names from the file are replaced
    ''' before any processing.
    ''' </summary>
    Private C_商品名有り桁数 As Integer = 125

    Public Sub New()
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Text = "ﾊﾝﾃﾞｨｰ処理 Ver " + Me.ProductVersion
    End Sub

    Private Sub frmHandy_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Const C_RESULT_OK As Integer = 0

        Dim strDir As String
        Dim strMsg As String = ""
        Dim strCompName As String

        If gobjCommDB Is Nothing Then
            gobjCommDB = New clsCommDB.mclsCommDB
        End If

        glstResult.Clear()

        ' A failing fncStartMain ends the process at once with End, so the FormClosed cleanup does
        ' not run on this path.
        If fncStartMain() = False Then
            End
        End If
        ' The working company is fixed for the whole run; most lookups use gintNowKaisya, while
        ' SetSiire_In返品 reads gintIni会社, which holds the same value from here on.
        gintNowKaisya = gintIni会社
        strCompName = ""
        ' The company name is appended to the working folder only when 会社選択 is "888", giving Handy
        ' plus that name; otherwise the folder is plain Handy.
        If Trim(gobjCommDB.Xml初期設定.Xml会社選択) = "888" Then
            strCompName = Trim(gobjCommDB.Xml初期設定.Xml会社)
        End If

        ' fncReadHandyIni returns the summed record width on success and -1, -2 or -3 for a
        ' missing file, an unreadable file or a non-numeric width; any negative value stops the
        ' program here.
        gintDataKeta = fncReadHandyIni(gobjCommDB.mstrSYSTEM_DIR)
        If gintDataKeta < C_RESULT_OK Then
            strMsg = "設定ファイル Handy_B.xmlが無いか、又は 設定内容が不正です。" + vbNewLine + _
                          "         起動を中止します。"
            MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End
        End If

        ' XmlUserDir, when set, replaces the system directory as the base; if that directory does
        ' not exist the form closes rather than falling back to the system directory.
        strDir = Trim(gudtMyIni.XmlUserDir)
        If strDir <> "" Then
            If My.Computer.FileSystem.DirectoryExists(strDir) = False Then
                strMsg = "設定ﾌｧｲﾙ Handy_B.xmlで指定のﾃﾞｨﾚｸﾄﾘｰ " + strDir + vbNewLine + "を認識出来ません。 確認してください。"
                MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Close()
                Exit Sub
            End If
            gstrDirHandy = Path.Combine(strDir, "Handy" + strCompName)
        Else
            gstrDirHandy = Path.Combine(gobjCommDB.mstrSYSTEM_DIR, "Handy" + strCompName)
        End If

        ' Creates the working folder and its back-up and Log subfolders; later steps copy and
        ' rename into these without checking that they exist.
        If Not System.IO.Directory.Exists(gstrDirHandy) Then
            System.IO.Directory.CreateDirectory(gstrDirHandy)
        End If
        If Not System.IO.Directory.Exists(gstrDirHandy + C_DIR_BACK) Then
            System.IO.Directory.CreateDirectory(gstrDirHandy + C_DIR_BACK)
        End If
        If Not System.IO.Directory.Exists(gstrDirHandy + "\Log") Then
            System.IO.Directory.CreateDirectory(gstrDirHandy + "\Log")
        End If
        ' Both switches are on only for the exact value "1" after trimming; any other text,
        ' including an empty element, leaves them off.
        gbln入出荷 = False
        If Trim(gudtMyIni.Xml入出荷) = "1" Then
            gbln入出荷 = True
        End If

        gblnErrOK = False
        If Trim(gudtMyIni.XmlErrOK) = "1" Then
            gblnErrOK = True
        End If

        Dim dif As Integer
        With Me
            ' Today's date fills the processing date in yyyy/MM/dd, the layout the execute handler
            ' turns into an integer.
            .NnsTxt処理日付.Text = Format(Date.Today, "yyyy/MM/dd")
            .lbl対象件数.Text = ""
            .lbl正常件数.Text = ""
            .lbl内容不正件数.Text = ""
            .lbl書込失敗件数.Text = ""
            .lbl対象件数_売上.Text = ""
            .lbl内容不正件数_売上.Text = ""
            .lbl書込失敗件数_売上.Text = ""
            .lblResultMsg.Text = ""
            .btn実行.Visible = True
            ' Without the rate grid (rate processing off or /auto) the grid panel is hidden and
            ' every control below it moves up by dif, the form height above 550; an 800-pixel form
            ' gives dif 250 and ends 550 high. Otherwise the grid is sorted on its Recv column in
            ' descending order and the execute button shifts right by its own width.
            If gint掛率処理 = 0 Or ParseCommandLineArgs("/auto") = "1" Then
                dif = Me.Height - 550
                pnlGrid.Visible = False
                Panel1.Top = Panel1.Top - dif
                lbl実行結果.Top = lbl実行結果.Top - dif
                btnClose.Top = btnClose.Top - dif
                btn実行.Top = btn実行.Top - dif
                lbl処理日付.Top = lbl処理日付.Top - dif
                NnsTxt処理日付.Top = NnsTxt処理日付.Top - dif
                lbl正常更新.Top = lbl正常更新.Top - dif
                lbl正常件数.Top = lbl正常件数.Top - dif
                Me.Height = Me.Height - dif
                Me.Width = 700
                Me.Top = Me.Top + (dif \ 2)
                Me.Left = Me.Left + 60
            Else
                btn実行.Left = btn実行.Left + btn実行.Width
                dgvFileInfo.Sort(dgvFileInfo.Columns("Recv"), System.ComponentModel.ListSortDirection.Descending)
            End If
        End With

        gint顧客作成しない = 1
        gint顧客番号除く = 0
        ' A 担当 field wider than 5 sets gintOfsetTanto to the extra width, so a width of 8 gives 3;
        ' widths of 5 or less leave it unchanged.
        If CInt(gudtMyIni.Xml桁数_担当) > 5 Then
            gintOfsetTanto = CInt(gudtMyIni.Xml桁数_担当) - 5
        End If

        Dim strAutoFlag As String
        strAutoFlag = ParseCommandLineArgs("/auto")
        ' In /auto mode the form becomes a 250 by 30 strip at the top right of the working area,
        ' showing lblCircle as its status light.
        If strAutoFlag = "1" Then
            gblnAuto = True
            With Me
                .Height = 30
                .Width = 250
                .Left = My.Computer.Screen.WorkingArea.Width - .Width
                .Top = 0
                .lblCircle.Visible = True
            End With
        End If

        Write_Log("Load", "FrmHandy *******************")

    End Sub
    Private Sub frmHandy_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Paints the form before fncInitDB runs, so the window is visible during the connection
        ' step; a non-empty message means that step failed and the form closes.
        Me.Refresh()
        Dim strMsg As String
        strMsg = fncInitDB()
        If strMsg <> "" Then
            Call MyMsgBox(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If

        ' When the record's own date is used, fncSet_WriteData sets gintPC処理日 from each record, so
        ' the date box is hidden. The execute handler still parses the box, which works because
        ' Load filled it with today's date.
        If gblnUseHT処理日 Then
            lbl処理日付.Text = "処理日付はハンディーのデータ作成日を使用"
            NnsTxt処理日付.Visible = False
        End If

        ' 自動実行
        If gblnAuto Then
            ' Automatic runs show no confirmation dialog because Load hid the grid in /auto mode;
            ' closing right after the run triggers the cleanup in FormClosed.
            Me.btn実行_Click(sender, e)
            Me.Close()
        End If

    End Sub
    Private Sub frmHandy_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub
    Private Sub frnHandy_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' Logs, runs the shared shutdown and closes the connection if it is still open, then sets
        ' the shared object to Nothing, which Load recreates if the form is loaded again. The
        ' master-table objects are released only in /auto mode.
        Write_Log("Close", "FrmHandy *******************")
        '---- 共通のクローズ処理
        gobjCommDB.psb共通終了()
        If gobjCommDB.CommConnection.State = ConnectionState.Open Then
            gobjCommDB.CommConnection.Close()
        End If
        gobjCommDB = Nothing

        If gblnAuto Then
            gobjHACF = Nothing
            gobjTNATZ = Nothing
            gobjIDOTZ = Nothing
            gobjSITZ = Nothing
            gobjURTZ = Nothing
            gobjHACY = Nothing
            gobjTRTZ = Nothing
            gobjTENPO = Nothing
            gobjRegMF = Nothing
            gobjBumon = Nothing
            gobjSYOHN = Nothing
            gobjSIIRE = Nothing
            gobjSETMF = Nothing
            gobjSYOHN_H = Nothing
            gobjTaxmf = Nothing
            gobjSystem = Nothing
            gobjHinban = Nothing
            gobjSName = Nothing
            gobjKmf = Nothing
            gobjKmfSub = Nothing
            gobjMaker = Nothing
            gobj共通TAX = Nothing
            gobj共通JAN = Nothing
            gobj共通4Out5in = Nothing
        End If
    End Sub
    Private Sub frmHandy_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' F5 needs the execute button to be visible as well as enabled. Once a run starts the
        ' button is hidden and the code in this file does not show it again, so the key cannot
        ' start a second run.
        Select Case e.KeyCode
            Case Keys.F3
                If btnClose.Enabled Then
                    Me.Close()
                End If
            Case Keys.F5
                If btn実行.Enabled And btn実行.Visible Then
                    Call btn実行_Click(sender, e)
                End If
            Case Else
                Exit Select
        End Select
    End Sub
    Private Sub btn実行_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn実行.Click
        Dim strMsgT As String
        Dim strMsg As String = ""
        strMsgT = ""

        btn実行.Focus()
        ' Stops before anything is touched when the date box does not parse as a date.
        If IsDate(NnsTxt処理日付.Text) = False Then
            strMsg = "処理日付の値が不正です。 処理を中止します。"
            MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim i As Integer
        Dim cmbtempTenpo As ComboBox
        cmbtempTenpo = Nothing
        ' Loads the shop, department and maker masters used by the lookups during posting; only an
        ' empty shop table stops the run here.
        Call subMF_Index_Get_Tenpo(cmbtempTenpo)
        cmbtempTenpo = Nothing
        Call subMF_Index_Get_Bumon(cmbtempTenpo)
        cmbtempTenpo = Nothing
        Call subMF_Index_Get_Maker(cmbtempTenpo)

        If gdtbTENPO.Rows.Count = 0 Then
            strMsg = "店舗マスターの取得に失敗しました。 処理を中止します。"
            Call MyMsgBox(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' With the grid shown, every row whose Tanaorosi count is above zero must have a numeric
        ' rate in its first cell. The run then needs an explicit Yes, with No as the default
        ' button.
        If pnlGrid.Visible Then
            For i = 0 To dgvFileInfo.Rows.Count - 1
                If fncCheck_CInt(dgvFileInfo.Rows(i).Cells("Tanaorosi").Value.ToString()) > 0 Then
                    If IsNumeric(dgvFileInfo.Rows(i).Cells(0).Value) = False Then
                        strMsg = (i + 1).ToString + "行目の 棚卸掛率% の設定がありません。 処理を中止します。"
                        MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                End If
            Next

            strMsg = "データの書込処理を実行します。" + vbNewLine + _
                     "      よろしいですか？"
            If DialogResult.Yes <> _
                MessageBox.Show(strMsg, "確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) Then
                Exit Sub
            End If
        End If

        ' Removing the slashes turns the ten-character yyyy/MM/dd text into an eight-digit
        ' yyyyMMdd integer; Syori_HTdat repeats this for each file.
        gintPC処理日 = CInt(Replace(NnsTxt処理日付.Text, "/", ""))

        ' Execute is hidden and close disabled for the whole run, so neither a click nor F3/F5 can
        ' interrupt it; only close is enabled again afterwards.
        btn実行.Visible = False
        btnClose.Enabled = False

        ' 事前処理
        Call subInitBefore()
        ' メイン処理
        Call subSyori_Handy()
        ' 集計処理
        Call subDispResult()

        btnClose.Enabled = True
        Me.Cursor = Cursors.Default
        Me.Refresh()

    End Sub
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Deserializes the layout and returns the record width as the sum of all eighteen field
    ''' widths. The first fourteen widths must be present and numeric; the last four are set to "0"
    ''' when missing and must then be numeric as well. Any non-numeric width returns -3.
    ''' </summary>
    Private Function fncReadHandyIni(ByVal strDir As String) As Integer

        Dim strSerializeDB As String = strDir + "\INI\Handy_B.xml"
        Dim en As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")

        Dim serializerDB As New XmlSerializer(GetType(HandyIni))

        Dim FileLen As Integer
        FileLen = 0

        ' A missing file gives -1, and any other read or XML error gives -2.
        Try
            Using FS As New System.IO.StreamReader(strSerializeDB, en)
                Me.gudtMyIni = CType(serializerDB.Deserialize(FS), HandyIni)
            End Using

        Catch exFne As System.IO.FileNotFoundException
            fncReadHandyIni = -1
            Exit Function
        Catch ex As System.Exception
            fncReadHandyIni = -2
            Exit Function
        End Try

        If IsNumeric(gudtMyIni.Xml桁数_区分) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_店番) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_号機) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_汎用) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_JAN) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_数量) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_日付) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_時刻) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_担当) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_仕入先) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_帳合先) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_原価) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_売価) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_部門FLG) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        ' Missing elements come back as Nothing; defaulting them to "0" keeps layout files without
        ' these elements valid, adding no width and producing empty fields in subToArrayHtFormat.
        If gudtMyIni.Xml桁数_URITAX Is Nothing Then
            gudtMyIni.Xml桁数_URITAX = "0"
        End If
        If gudtMyIni.Xml桁数_予備 Is Nothing Then
            gudtMyIni.Xml桁数_予備 = "0"
        End If
        If gudtMyIni.Xml桁数_2段目BarCode Is Nothing Then
            gudtMyIni.Xml桁数_2段目BarCode = "0"
        End If
        If gudtMyIni.Xml桁数_商品名 Is Nothing Then
            gudtMyIni.Xml桁数_商品名 = "0"
        End If
        If IsNumeric(gudtMyIni.Xml桁数_URITAX) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_予備) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_2段目BarCode) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If
        If IsNumeric(gudtMyIni.Xml桁数_商品名) = False Then
            fncReadHandyIni = -3
            Exit Function
        End If

        ' For example, widths adding up to 125 select the product-name layout handled in
        ' ReMakeRecvFile.
        FileLen += CInt(gudtMyIni.Xml桁数_区分)
        FileLen += CInt(gudtMyIni.Xml桁数_店番)
        FileLen += CInt(gudtMyIni.Xml桁数_号機)
        FileLen += CInt(gudtMyIni.Xml桁数_汎用)
        FileLen += CInt(gudtMyIni.Xml桁数_JAN)
        FileLen += CInt(gudtMyIni.Xml桁数_数量)
        FileLen += CInt(gudtMyIni.Xml桁数_日付)
        FileLen += CInt(gudtMyIni.Xml桁数_時刻)
        FileLen += CInt(gudtMyIni.Xml桁数_担当)
        FileLen += CInt(gudtMyIni.Xml桁数_仕入先)
        FileLen += CInt(gudtMyIni.Xml桁数_帳合先)
        FileLen += CInt(gudtMyIni.Xml桁数_原価)
        FileLen += CInt(gudtMyIni.Xml桁数_売価)
        FileLen += CInt(gudtMyIni.Xml桁数_部門FLG)
        FileLen += CInt(gudtMyIni.Xml桁数_URITAX)
        FileLen += CInt(gudtMyIni.Xml桁数_予備)
        FileLen += CInt(gudtMyIni.Xml桁数_2段目BarCode)
        FileLen += CInt(gudtMyIni.Xml桁数_商品名)

        fncReadHandyIni = FileLen

    End Function

#Region "■ 共通処理 ■"


    ''' <summary>
    ''' Renames in place, because RenameFile takes only the new file name, and logs the outcome; any
    ''' exception is caught and reported as False.
    ''' </summary>
    Private Function fncReName(ByVal strFileName As String, ByVal strReFileName As String) As Boolean
        Try
            My.Computer.FileSystem.RenameFile(strFileName, strReFileName)
            Write_Log("fncReName", "○ReName Success   FileName = " + strFileName)
            Return True
        Catch ex As Exception
            Write_Log("fncReName", "▲ReName Failure   FileName = " + strFileName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed text after "name=" from the last matching argument, or an empty string
    ''' when none matches. The argument is lower-cased before the StartsWith test, so "/AUTO=1"
    ''' yields "1", while the switch passed in must itself be lower case.
    ''' </summary>
    Private Function ParseCommandLineArgs(ByVal strParameta As String) As String
        Dim strArg As String
        Dim strFileDir As String = strParameta + "="
        Dim strValue As String = ""
        For Each strArg In My.Application.CommandLineArgs
            ' Test for switches and filenames.
            If strArg.ToLower().StartsWith(strFileDir) = True Then
                strValue = strArg.Remove(0, strFileDir.Length)
            End If
        Next strArg

        Return Trim(strValue)
    End Function
    ''' <summary>
    ''' Shows a message box only in interactive mode; in /auto mode the message is dropped, so an
    ''' unattended run never waits for a click.
    ''' </summary>
    Public Sub MyMsgBox(ByVal strMsg As String, _
                      ByVal strCaption As String, _
                      ByVal intButton As MessageBoxButtons, _
                      ByVal intIcon As MessageBoxIcon)
        If gblnAuto = False Then
            MessageBox.Show(strMsg, strCaption, intButton, intIcon)
        End If
    End Sub


#End Region

#Region "前処理 ■バックアップ移動、■事前処理■"
    ''' <summary>
    ''' Processes one normalized HT file end to end and records its outcome: optional sort and
    ''' merge, filling in return suppliers, posting to the database, then back-up copies of the side
    ''' files. A failure in the sort step moves the file to the back-up folder and returns without
    ''' adding a DbResult.
    ''' </summary>
    Private Sub Syori_HTdat(ByVal strFileName As String)
        Dim blnKeyBreak As Boolean
        Dim intFileNum As Integer
        Dim strBackUpFile As String
        Dim strTime As String
        Dim strMsg As String = ""
        strBackUpFile = ""
        intFileNum = 0

        ' A file that disappeared after it was listed is ignored and gets no result line.
        If My.Computer.FileSystem.FileExists(strFileName) = False Then
            Exit Sub
        End If

        blnKeyBreak = False
        ' Sorting and merging run when any packing switch or 入出荷 is on; ReMakeSortedHtALL replaces
        ' the file with its sorted version, so the later steps read the merged lines.
        blnKeyBreak = gblnPack発注 Or gblnPack仕入 Or gblnPack棚卸 Or gblnPack売変 Or gblnPack返品 Or gblnPack移動 Or gblnPack廃棄 Or gbln入出荷
        If blnKeyBreak AndAlso ReMakeSortedHtALL(strFileName) = False Then
            If My.Computer.FileSystem.FileExists(strFileName) Then
                Call subMoveToBackDir(strFileName, True)
            End If
            Exit Sub
        End If

        ' Runs after the sort, which rewrites the file, and before posting, so return lines with
        ' supplier 0 are posted with the product's supplier.
        Call SetSiire_In返品(strFileName)

        Call subInitBefore_2()
        ' The date is read again from the box because fncSet_WriteData may have overwritten
        ' gintPC処理日 with record dates from the previous file.
        gintPC処理日 = CInt(Replace(NnsTxt処理日付.Text, "/", ""))
        Write_Log("Syori_HTdat", "送信処理 開始　処理日=" + gintPC処理日.ToString)
        ' HTﾃｰﾌﾞﾙデータの取込
        strMsg = fncToDBfromHT(strFileName)

        ' A non-empty message means the record loop stopped on an unknown flag or a failed flag
        ' rewrite, and the file is moved to back-up; otherwise subReMakeToNewFormat runs with this
        ' file name.
        If strMsg <> "" Then
            Call MyMsgBox(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Write_Log("Syori_HTdat", "■ " + strMsg)
            Call subMoveToBackDir(strFileName, True)
        Else
            Call subReMakeToNewFormat(False, strFileName)
        End If
        ' Per-file error counts are added into the run totals that subDispResult shows.
        gintSum内容不正件数 += mint内容不正件数
        gintSum書込失敗件数 += gint書込失敗件数
        Dim rcvFileName As String
        Dim status As String = "正常"
        ' Uses gintPC処理日 as fncToDBfromHT left it, so with record dates enabled this is the last
        ' record's date. Mod 10000 keeps MMdd, and the 00/00 format turns 315 into 03/15.
        strTime = Format((gintPC処理日 Mod 10000), "00/00") & " " & Format(Now, "HH:mm")

        ' Any invalid or failed record marks the file △ and sets the history result to FAILURE,
        ' which Syori_RcvFile then keeps instead of turning it into SUCCESS.
        If mint内容不正件数 > 0 Or gint書込失敗件数 > 0 Then
            status = "△"
            gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FAILURE
        End If

        ' With the grid shown the rate is padded to three characters, so a rate of 80 gives 正常
        ' 80%.
        If pnlGrid.Visible = True Then
            status = status + gdec掛率.ToString.PadLeft(3, " "c) + "%"
        End If

        rcvFileName = My.Computer.FileSystem.GetFileInfo(strFileName).Name
        Dim Result As DbResult
        Result = New DbResult
        Result.strLogDate = strTime
        Result.strResult = status
        Result.strRcvFileName = rcvFileName
        glstResult.Add(Result)

        ' The side files are copied into the back-up folder with prefixes E, B and L before the
        ' receive file name, overwriting earlier copies. The error file is cleared per file in
        ' subInitBefore_2, but the 売変 and label files only per run in subInitBefore, so their
        ' copies hold every such line appended so far in the run.
        strFileName = Path.Combine(gstrDirHandy, C_FILE_HT_ERR)
        If My.Computer.FileSystem.FileExists(strFileName) Then
            strBackUpFile = Path.Combine(gstrDirHandy + C_DIR_BACK, "E" + rcvFileName)
            My.Computer.FileSystem.CopyFile(strFileName, strBackUpFile, True)
        End If
        strFileName = Path.Combine(gstrDirHandy, C_FILE_BAIHEN)
        If My.Computer.FileSystem.FileExists(strFileName) Then
            strBackUpFile = Path.Combine(gstrDirHandy + C_DIR_BACK, "B" + rcvFileName)
            My.Computer.FileSystem.CopyFile(strFileName, strBackUpFile, True)
        End If
        strFileName = Path.Combine(gstrDirHandy, C_FILE_LABEL)
        If My.Computer.FileSystem.FileExists(strFileName) Then
            strBackUpFile = Path.Combine(gstrDirHandy + C_DIR_BACK, "L" + rcvFileName)
            My.Computer.FileSystem.CopyFile(strFileName, strBackUpFile, True)
        End If
    End Sub

#End Region

#Region "■事前処理■"


    ''' <summary>
    ''' Run-level reset: clears the labels, shows the sending message with a wait cursor, zeroes all
    ''' run totals and deletes the 売変 and label files, so this run appends to empty files.
    ''' </summary>
    Private Sub subInitBefore()

        Dim strFileName As String

        With Me
            .lbl対象件数.Text = ""
            .lbl正常件数.Text = ""
            .lbl内容不正件数.Text = ""
            .lbl書込失敗件数.Text = ""
            .lbl対象件数_売上.Text = ""
            .lbl内容不正件数_売上.Text = ""
            .lbl書込失敗件数_売上.Text = ""
            .lblResultMsg.Text = "データを本部データベースへ送信中 ・・・"
            .lblResultMsg.ForeColor = Color.Blue
            .lblResultMsg.Refresh()
            .Cursor = Cursors.WaitCursor
            .Refresh()
        End With
        gintSum内容不正件数 = 0
        gintSum書込失敗件数 = 0
        gintSum内容不正件数_売上 = 0
        gintSum書込失敗件数_売上 = 0
        mlngRecCount = 0

        mint対象件数 = 0
        mint正常件数 = 0
        mint内容不正件数 = 0
        gint書込失敗件数 = 0
        gint書込失敗件数_売上 = 0
        gint対象件数_売上 = 0
        gint正常件数_売上 = 0
        gint内容不正件数_売上 = 0

        strFileName = Path.Combine(gstrDirHandy, C_FILE_BAIHEN)
        If My.Computer.FileSystem.FileExists(strFileName) Then
            My.Computer.FileSystem.DeleteFile(strFileName)
        End If
        strFileName = Path.Combine(gstrDirHandy, C_FILE_LABEL)
        If My.Computer.FileSystem.FileExists(strFileName) Then
            My.Computer.FileSystem.DeleteFile(strFileName)
        End If


    End Sub

    ''' <summary>
    ''' File-level reset, called by Syori_HTdat before each file is posted. It zeroes the per-file
    ''' counters and pending slip counts, clears the slip buffers through the subClear routines and
    ''' deletes the error file, so its back-up copy covers this file only.
    ''' </summary>
    Private Sub subInitBefore_2()

        mint内容不正件数 = 0
        gint書込失敗件数 = 0

        mint仕入Count = 0
        mint返品Count = 0
        mint棚卸行番号 = 0
        mint移動出行番号 = 0
        mint入出荷Count = 0

        ProgressBar1.Value = 0

        Call subClearT()
        Call subClear仕入()
        Call subClear仕入Mate2()
        Call subClear返品()
        Call subClear棚卸()
        Call subClear移動()
        Call subClear廃棄()
        Call subClear入出荷()

        Dim strFile As String = Path.Combine(gstrDirHandy, C_FILE_HT_ERR)
        If My.Computer.FileSystem.FileExists(strFile) Then
            My.Computer.FileSystem.DeleteFile(strFile)
        End If

    End Sub


#End Region

#Region "■集計処理■"
    ''' <summary>
    ''' Shows the run totals and builds the result message. Invalid records and write failures each
    ''' add a red paragraph, and the green success message is used only when all four totals are
    ''' zero.
    ''' </summary>
    Private Sub subDispResult()

        Dim strResult As String
        Dim strMsg As String = ""

        With Me
            .lbl対象件数_売上.Text = gint対象件数_売上.ToString
            .lbl内容不正件数_売上.Text = gintSum内容不正件数_売上.ToString
            .lbl書込失敗件数_売上.Text = gintSum書込失敗件数_売上.ToString
        End With
        With Me
            .lbl対象件数.Text = mint対象件数.ToString
            .lbl内容不正件数.Text = gintSum内容不正件数.ToString
            .lbl書込失敗件数.Text = gintSum書込失敗件数.ToString
            .btnClose.Enabled = True
            .Cursor = Cursors.Default
        End With

        If gintSum内容不正件数 > 0 Or gintSum内容不正件数_売上 > 0 Then
            strMsg = "不正なデータがありました。「F3.閉じる」でこの画面を閉じてから" + vbNewLine + _
                     "「F5.エラーデータ表示」で内容を確認して下さい。" + vbNewLine
            lblResultMsg.ForeColor = Color.Red
        End If
        If gintSum書込失敗件数 > 0 Or gintSum書込失敗件数_売上 > 0 Then
            strMsg += vbNewLine + "データの送信に失敗したものがあります。 通信状態を確認して" + vbNewLine
            strMsg += "再度 「F7.受信済データの本部送信」を行って下さい。"
            lblResultMsg.ForeColor = Color.Red
        End If
        If gintSum内容不正件数 = 0 And gintSum書込失敗件数 = 0 And _
           gintSum内容不正件数_売上 = 0 And gintSum書込失敗件数_売上 = 0 Then
            strMsg = "本部データベースへの送信を正常に終了しました。"
            lblResultMsg.ForeColor = Color.Green
        End If

        ' A summary line is logged only for a group that had records, so a run with no files
        ' writes nothing here.
        strResult = ""
        If mint対象件数 > 0 Then
            strResult = "売上以外送信処理 終了" & _
                        "    対象件数=" + mint対象件数.ToString + _
                        "    不正件数=" + gintSum内容不正件数.ToString + _
                        "    書込失敗件数=" + gintSum書込失敗件数.ToString
            Write_Log("subDispResult", strResult)
        End If
        If gint対象件数_売上 > 0 Then
            strResult = "売上送信処理 終了" & _
                        "    対象件数=" + gint対象件数_売上.ToString + _
                        "    不正件数=" + gintSum内容不正件数_売上.ToString + _
                        "    書込失敗件数=" + gintSum書込失敗件数_売上.ToString
            Write_Log("subDispResult", strResult)
        End If

        lblResultMsg.Text = strMsg
        lblResultMsg.Refresh()


    End Sub
#End Region

#Region "■メイン処理■"
    ' 受信ファイルの読込 (固定長ランダムアクセス)
    ' 桁数 INI管理

    Private Function fncToDBfromHT(ByVal strFileName As String) As String
        ' Opens the file in Random mode with a record length of gintDataKeta + 3: the status flag,
        ' the data and the two-character line break that WriteLine added in ReMakeRecvFile. With
        ' 125 data bytes each record is 128 bytes, so a 1280-byte file holds 10 records.
        Dim lngRecNum As Long
        Dim FileLen As Integer
        Dim strRowData(17) As String
        Dim strMsg As String
        Dim intRet As Integer

        FileLen = gintDataKeta + 3
        strMsg = ""

        ' The file number is kept in gintFileNum because fncReWriteFlg_B_E writes through it while
        ' this loop is still reading.
        gintFileNum = FreeFile()
        ' レコード数を求める
        FileOpen(gintFileNum, strFileName, OpenMode.Random, OpenAccess.ReadWrite, , FileLen)

        mlngRecCount = LOF(gintFileNum) \ FileLen

        Dim strALLLine As String

        ' Maximum is one above the record count, and the bar is updated only on every tenth
        ' record.
        ProgressBar1.Maximum = CInt(mlngRecCount + 1)
        ProgressBar1.Visible = True
        For lngRecNum = 1 To mlngRecCount
            ' FileGet with a fixed-length string fills exactly the buffer's length, so the buffer
            ' is sized to one record with spaces first.
            strALLLine = Space(FileLen)
            FileGet(gintFileNum, strALLLine, lngRecNum, True)
            glngNowRecNum = lngRecNum
            ' The first byte is the status flag: A and B are posted, C and E are passed over as
            ' already handled, and anything else stops the whole file with an error message.
            Select Case strALLLine.Substring(0, 1)
                Case "A", "B"
                    mint対象件数 += 1
                    ' Order matters here: subCheckDbInsert may insert the previous slip before
                    ' fncSet_WriteData adds this record's line to the buffers.
                    subToArrayHtFormat(strALLLine, strRowData)
                    subCheckDbInsert(strRowData)
                    intRet = fncSet_WriteData(strRowData)
                    ' The record is rebuilt from strRowData, which fncSet_WriteData may have
                    ' changed, and written back with the flag chosen from intRet; a failed rewrite
                    ' stops the loop.
                    If fncReWriteFlg_B_E(lngRecNum, fncMake1Line(strRowData), intRet) <> 0 Then
                        strMsg = "ﾌﾗｸﾞ桁の更新失敗、処理を中止します。"
                        Write_Log("ToDBfromHT", strMsg + " Ret=" + intRet.ToString)
                        Exit For
                    End If
                Case "C", "E"
                Case Else
                    mint対象件数 += 1
                    strMsg = "不正な受信データです、処理を中止します。"
                    Write_Log("ToDBfromHT", strMsg + " Line=" + strALLLine)
                    Exit For
            End Select
            If lngRecNum Mod 10 = 0 Then
                ProgressBar1.Value = CInt(lngRecNum)
                ProgressBar1.Refresh()
            End If
        Next lngRecNum

        ' Inserts any slips still pending after the last record, before the file is closed; the
        ' abort paths also reach this call.
        Call subCheckInsert()
        FileClose(gintFileNum)

        Return strMsg

    End Function

    ''' <summary>
    ''' Compares the record's key fields with those of the previous call, held in Static locals that
    ''' keep their values across files and runs for the life of the form. A change of kind, shop,
    ''' 号機, 汎用 field, date, 担当 or 帳合先 returns True; for kinds 20-23 and 50-53 the supplier counts
    ''' too. Switching only between 10 and 11 is no change. The first call compares against empty
    ''' statics and returns True unless every compared field is empty.
    ''' </summary>
    Private Function fncCheckChange(ByVal strRowData() As String) As Boolean
        Static strX8_担 As String
        Static strX10_帳 As String
        Static strX9_仕 As String
        Static strX0_Kbn As String
        Static strX1_店 As String
        Static strX2_号 As String
        Static strX3_参 As String
        Static strX6_日 As String
        Dim intKubun As Integer
        fncCheckChange = False
        If strRowData(0) <> strX0_Kbn Then
            If strRowData(0) = "10" And strX0_Kbn = "11" Or _
               strRowData(0) = "11" And strX0_Kbn = "10" Then
            Else
                fncCheckChange = True
            End If
        End If
        If strRowData(1) <> strX1_店 Then fncCheckChange = True
        If strRowData(2) <> strX2_号 Then fncCheckChange = True
        If strRowData(3) <> strX3_参 Then fncCheckChange = True
        If strRowData(6) <> strX6_日 Then fncCheckChange = True
        If strRowData(8) <> strX8_担 Then fncCheckChange = True
        If strRowData(10) <> strX10_帳 Then fncCheckChange = True
        ' The kind field must be numeric here, because CInt runs before the numeric check inside
        ' fncSet_WriteData.
        intKubun = CInt(strRowData(0))
        If intKubun >= 20 And intKubun < 24 Or _
           intKubun >= 50 And intKubun < 54 Then
            If strRowData(10) <> strX10_帳 Then fncCheckChange = True
            If strRowData(9) <> strX9_仕 Then fncCheckChange = True
        End If
        strX0_Kbn = strRowData(0)
        strX1_店 = strRowData(1)
        strX2_号 = strRowData(2)
        strX3_参 = strRowData(3)
        strX6_日 = strRowData(6)
        strX8_担 = strRowData(8)
        strX10_帳 = strRowData(10)
        strX9_仕 = strRowData(9)
    End Function
    ''' <summary>
    ''' Inserts each pending slip, one call per kind with a non-zero line count, then zeroes that
    ''' count; 仕入 and 返品 choose the MATE 1 or Mate2 insert by gintIniMATE. The insert results are
    ''' not inspected.
    ''' </summary>
    Private Sub subCheckInsert()
        Dim rtn As Boolean
        Dim strHenkan As String = ""

        If mint仕入Count > 0 Then
            If gintIniMATE = 1 Then
                rtn = fnc仕入_1伝票_Insert()
            Else
                rtn = fnc仕入Mate2_1伝票_Insert()
            End If
            mint仕入Count = 0
        End If
        If mint返品Count > 0 Then
            If gintIniMATE = 1 Then
                rtn = fnc返品_1伝票_Insert()
            Else
                rtn = fnc返品Mate2_1伝票_Insert()
            End If
            mint返品Count = 0
        End If
        If mint棚卸行番号 > 0 Then
            rtn = fnc棚卸_1伝票_Insert()
            mint棚卸行番号 = 0
        End If
        If mint移動出行番号 > 0 Then
            rtn = fnc移動_1伝票_Insert()
            mint移動出行番号 = 0
        End If
        If mint廃棄行番号 > 0 Then
            rtn = fnc廃棄_1伝票_Insert()
            mint廃棄行番号 = 0
        End If
        If mint入出荷Count > 0 Then
            rtn = fnc入出荷_1伝票_Insert()
            mint入出荷Count = 0
        End If
    End Sub

    ''' <summary>
    ''' Splits a flagged record into 18 fields by the INI widths, starting at index 1 to skip the
    ''' flag. With 区分 width 2 and 店番 width 4, field 0 is characters 1-2 and field 1 is characters
    ''' 3-6. The line must be at least 1 + gintDataKeta characters long or Substring throws; a zero
    ''' width gives an empty field.
    ''' </summary>
    Private Sub subToArrayHtFormat(ByVal str1Line As String, ByRef strRowData() As String)

        Dim intIndex As Integer = 1
        intIndex = 1
        strRowData(0) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_区分)) : intIndex += CInt(gudtMyIni.Xml桁数_区分)
        strRowData(1) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_店番)) : intIndex += CInt(gudtMyIni.Xml桁数_店番)
        strRowData(2) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_号機)) : intIndex += CInt(gudtMyIni.Xml桁数_号機)
        strRowData(3) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_汎用)) : intIndex += CInt(gudtMyIni.Xml桁数_汎用)
        strRowData(4) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_JAN)) : intIndex += CInt(gudtMyIni.Xml桁数_JAN)
        strRowData(5) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_数量)) : intIndex += CInt(gudtMyIni.Xml桁数_数量)
        strRowData(6) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_日付)) : intIndex += CInt(gudtMyIni.Xml桁数_日付)
        strRowData(7) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_時刻)) : intIndex += CInt(gudtMyIni.Xml桁数_時刻)
        strRowData(8) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_担当)) : intIndex += CInt(gudtMyIni.Xml桁数_担当)
        strRowData(9) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_仕入先)) : intIndex += CInt(gudtMyIni.Xml桁数_仕入先)
        strRowData(10) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_帳合先)) : intIndex += CInt(gudtMyIni.Xml桁数_帳合先)
        strRowData(11) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_原価)) : intIndex += CInt(gudtMyIni.Xml桁数_原価)
        strRowData(12) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_売価)) : intIndex += CInt(gudtMyIni.Xml桁数_売価)
        strRowData(13) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_部門FLG)) : intIndex += CInt(gudtMyIni.Xml桁数_部門FLG)
        strRowData(14) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_URITAX)) : intIndex += CInt(gudtMyIni.Xml桁数_URITAX)
        strRowData(15) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_予備)) : intIndex += CInt(gudtMyIni.Xml桁数_予備)
        strRowData(16) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_2段目BarCode)) : intIndex += CInt(gudtMyIni.Xml桁数_2段目BarCode)
        strRowData(17) = str1Line.Substring(intIndex, CInt(gudtMyIni.Xml桁数_商品名))

    End Sub

    ''' <summary>
    ''' Decides, before the current record is added, whether pending slips must be inserted first. A
    ''' key change from fncCheckChange inserts all of them. Otherwise 仕入, 返品 and 入出荷 are inserted
    ''' when the current record is of the same kind and its slip number differs or the line limit is
    ''' reached; 棚卸, 移動 and 廃棄 are inserted only on reaching their line limits.
    ''' </summary>
    Private Sub subCheckDbInsert(ByVal strRowData() As String)

        Dim rtn As Boolean
        Dim strKubun As String

        strKubun = strRowData(0)
        If fncCheckChange(strRowData) = True Then
            Call subCheckInsert()
        End If

        ' 伝票番号が変わったか、又は １伝票の行数制限を越えた場合に書込む
        If mint仕入Count > 0 Then
            ' With gintMax仕入行番号 at 6, the sixth line makes the count 6; the seventh 仕入 record sees
            ' 6 <= 6 and inserts the full slip before its own line is buffered.
            If (strKubun = "21" Or strKubun = "22" Or strKubun = "23") AndAlso _
               (CInt(strRowData(3)) <> mint前回仕入伝票 Or _
                gintMax仕入行番号 <= mint仕入Count) Then
                If gintIniMATE = 1 Then
                    rtn = fnc仕入_1伝票_Insert()
                Else
                    rtn = fnc仕入Mate2_1伝票_Insert()
                End If
                mint仕入Count = 0
            End If
        End If
        If mint返品Count > 0 Then
            If (strKubun = "50" Or strKubun = "53") AndAlso _
               (CInt(strRowData(3)) <> mint前回返品伝票 Or _
                gintMax仕入行番号 <= mint返品Count) Then

                If gintIniMATE = 1 Then
                    rtn = fnc返品_1伝票_Insert()
                Else
                    rtn = fnc返品Mate2_1伝票_Insert()
                End If
                mint返品Count = 0
            End If
        End If

        If gintMax棚卸行番号 <= mint棚卸行番号 Then
            rtn = fnc棚卸_1伝票_Insert()
            mint棚卸行番号 = 0
        End If

        If gintMax移動行番号 <= mint移動出行番号 Then
            rtn = fnc移動_1伝票_Insert()
            mint移動出行番号 = 0
        End If

        ' 廃棄 slips use the 移動 line limit.
        If gintMax移動行番号 <= mint廃棄行番号 Then
            rtn = fnc廃棄_1伝票_Insert()
            mint廃棄行番号 = 0
        End If

        ' 入出荷 slips close at 100 lines, a fixed number rather than a setting.
        If mint入出荷Count > 0 Then
            If (strKubun = "81" Or strKubun = "82") AndAlso _
               (CInt(strRowData(3)) <> mint前回入出荷伝票 Or _
                100 <= mint入出荷Count) Then
                rtn = fnc入出荷_1伝票_Insert()
                mint入出荷Count = 0
            End If
        End If

    End Sub

#End Region


#Region "■各Table処理より呼ばれる fncSet_WriteData■"


    ''' <summary>
    ''' Checks one parsed record, resolves its shop and its product or department, and adds it to
    ''' the matching slip buffer or side file. It returns -2 for a rejected record, otherwise the
    ''' add function's result, which fncReWriteFlg_B_E turns into E or a success flag. A non-zero
    ''' intErrNoCheck means an error was already logged for this record and processing continues
    ''' anyway; the add functions receive that value.
    ''' </summary>
    Private Function fncSet_WriteData(ByVal strRowData() As String) As Integer

        ' ※戻り値は、 -2  汎用区分不正,入力データ不正  等により登録失敗
        Dim blnJyanヘッダー有り As Boolean
        Dim blnExistFlg As Boolean
        Dim rtn As Integer = 0
        Dim str店名 As String
        Dim str商品名 As String = ""
        Dim strErrMsg As String = ""
        Dim strNameHead As String = ""
        Dim intErrNoCheck As Integer
        Dim int共通商品FLG As Integer

        int共通商品FLG = 0 : intErrNoCheck = 0
        strErrMsg = ""

        ' Non-numeric fields reject the record before any lookup, with blank shop and product
        ' names in the error line.
        strErrMsg = fncCheckNumeric(strRowData)
        If strErrMsg <> "" Then
            subAppendErrFile(strRowData, strErrMsg, " ", " ")
            mint内容不正件数 += 1
            Return -2
        End If

        ' Record dates are yymmdd; prefixing "20" gives an eight-digit yyyyMMdd value.
        If gblnUseHT処理日 Then gintPC処理日 = CInt("20" + strRowData(6))

        strNameHead = strRowData(0)
        ' 店取得処理 : 存在しないものは INSERT 対象外
        int共通商品FLG = 0
        intErrNoCheck = 0
        Dim int扱コード As Integer
        ' For moves (40, 41) the 汎用 field holds two four-digit shop numbers, and the first, the
        ' shipping shop, is used here; 00120034 gives 12, and the 40/41 case later reads the
        ' second, 34.
        If strNameHead = "40" Or strNameHead = "41" Then
            int扱コード = CInt(strRowData(3).Substring(0, 4))
        Else
            int扱コード = CInt(strRowData(1))
        End If
        str店名 = fncGetNM_MyTable(gdtbTENPO, int扱コード)
        ' An unknown shop rejects the record unless the kind is 20, 10 or 11 or gblnErrOK is on;
        ' in those cases intErrNoCheck = 2 stops further error lines for this record.
        If str店名 = "未登録" Then
            If strNameHead = "40" Or strNameHead = "41" Then
                strErrMsg = strErrMsg + "　／出庫店舗 未登録 " + strRowData(3).Substring(0, 4)
            Else
                strErrMsg = strErrMsg + "　／店舗未登録" + strRowData(1)
            End If
            subAppendErrFile(strRowData, strErrMsg, " ", " ")
            mint内容不正件数 += 1
            If strNameHead = "20" Or strNameHead = "10" Or strNameHead = "11" Or gblnErrOK Then
                intErrNoCheck = 2
            Else
                Return -2
            End If
        End If

        ' 入出荷 records skip every lookup after the shop check: the slip number is remembered, the
        ' line added and 0 returned whatever fncAdd入出荷 reports, so fncReWriteFlg_B_E flags the
        ' record B.
        If strNameHead = "81" Or strNameHead = "82" Then
            mint前回入出荷伝票 = CInt(strRowData(3))
            rtn = fncAdd入出荷(strRowData)
            mint入出荷Count += 1
            Return 0
        ElseIf strNameHead = "92" Then
            ' Kind 92 updates a shelf number. Result 1 is success; 0 (product not registered) and
            ' any other value count as write failures. A result of 0 still gets flag C in
            ' fncReWriteFlg_B_E, while a negative one gets E.
            rtn = fnc棚番号更新(strRowData)
            If rtn = 1 Then
                ' 更新成功
            ElseIf rtn = 0 Then
                strErrMsg += "　／商品登録なし"
                subAppendErrFile(strRowData, strErrMsg, str店名, " ")
                gint書込失敗件数 += 1
            Else
                strErrMsg += "　／棚番号の更新失敗"

                subAppendErrFile(strRowData, strErrMsg, str店名, " ")
                gint書込失敗件数 += 1
            End If
            Return rtn
        Else
            ' ################################################################################
            ' ２段目バーコード、書籍雑誌の判定
            ' ################################################################################
            Dim bln2段目バーコード有り As Boolean
            Dim lng2段目変換Jan As Long
            Dim int2段変換部門 As Integer
            Dim bln書籍雑誌FLG As Boolean

            ' A second barcode exists when field 16 parses to a positive number.
            bln2段目バーコード有り = fncCheck_CLng(strRowData(16)) > 0

            lng2段目変換Jan = 0
            int2段変換部門 = -1

            ' When the JAN starts with the digits of gint部門変換V1, both the JAN and the department
            ' are converted; the department comes from characters 2-5 of the second barcode.
            If bln2段目バーコード有り AndAlso strRowData(4).Substring(0, 2) = gint部門変換V1.ToString Then
                lng2段目変換Jan = ConvertJan(strRowData(4), gint部門変換V1)
                int2段変換部門 = ConvertBumon(strRowData(16).Substring(2, 4))
            End If

            bln書籍雑誌FLG = False
            ' JAN prefixes 192 and 491 mark books and magazines, which are registered by
            ' department using gint書籍部門 or gint雑誌部門.
            If strRowData(4).Substring(0, 3) = "192" Or strRowData(4).Substring(0, 3) = "491" Then
                bln書籍雑誌FLG = True
            End If

            ' For MATE 2 purchases the line is matched against order data in gobjHACY by shop,
            ' kind 1 and supplier, unless gblnMate2UseSyohn is on or the item is a book or
            ' magazine.
            If (gintIniMATE = 2 AndAlso _
                (strNameHead = "21" Or strNameHead = "22" Or strNameHead = "23")) Then
                blnJyanヘッダー有り = True
            Else
                blnJyanヘッダー有り = False
            End If

            If blnJyanヘッダー有り And Not gblnMate2UseSyohn And Not bln書籍雑誌FLG Then
                ' 発注データより仕入
                gobjHACY.mintKaisya = gintNowKaisya
                With gobjHACY
                    .mudtKey.intTENPO = int扱コード
                    .mudtKey.intKUBN = 1                      ' 1:仕入れ
                    .mudtKey.intSIIRE = CInt(strRowData(9))   ' 仕入先
                End With
                blnExistFlg = gobjHACY.FncFindJAN(CLng(strRowData(4)))
                ' No match, or a match with no rows, is logged as 発注未登録 又は 仕入完了; gobjHACY.mudtM is
                ' re-dimensioned to upper bound 1 before the record continues or is rejected.
                If blnExistFlg = False Or gobjHACY.mintM_Raed_Max = 0 Then
                    ReDim gobjHACY.mudtM(1)
                    strErrMsg += "　／発注未登録 又は 仕入完了"
                    subAppendErrFile(strRowData, strErrMsg, str店名, " ")
                    mint内容不正件数 += 1
                    If gblnErrOK Then
                        intErrNoCheck = 1
                    Else
                        Return -2
                    End If
                End If
            Else
                ReDim gobjSYOHN.mudtSYOHN(0)
                ' The department route is taken when 部門FLG starts with 1, when a second barcode
                ' exists with gint2段Type 1 or 2, or for books and magazines; all other records go
                ' through the product master.
                If (String.IsNullOrEmpty(strRowData(13)) = False AndAlso _
                    strRowData(13).Substring(0, 1) = "1") Or _
                    (bln2段目バーコード有り And gint2段Type > 0 And gint2段Type < 3) Or _
                    bln書籍雑誌FLG Then

                    '----------------------------------------
                    ' 部門で登録する (部門入力、２段目バーコード、書籍雑誌)
                    '----------------------------------------
                    ReDim gobjBumon.mudtBUMON(0)
                    gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya

                    ' Department code source: characters 2-5 of the second barcode; else the whole
                    ' JAN field read as a number, as for 部門FLG entries; else the book or magazine
                    ' department.
                    If bln2段目バーコード有り And gint2段Type > 0 And gint2段Type < 3 Then
                        gobjBumon.mudtBUMON(0).mintCD = CInt(strRowData(16).Substring(2, 4))
                    ElseIf Not bln書籍雑誌FLG Then
                        gobjBumon.mudtBUMON(0).mintCD = CInt(strRowData(4))
                    ElseIf strRowData(4).Substring(0, 3) = "192" Then
                        gobjBumon.mudtBUMON(0).mintCD = gint書籍部門
                    ElseIf strRowData(4).Substring(0, 3) = "491" Then
                        gobjBumon.mudtBUMON(0).mintCD = gint雑誌部門
                    End If

                    blnExistFlg = gobjBumon.fnc部門_get()

                    ' Builds a product record with code 0 from the department's tax settings, so
                    ' the add functions below also receive a product record for department lines.
                    With gobjSYOHN.mudtSYOHN(0)
                        .mlngCD = 0
                        .mintBUMON = gobjBumon.mudtBUMON(0).mintCD
                        .mintITAK = gobjBumon.mudtBUMON(0).mintIKUBN
                        .mintSIRTAX = gobjBumon.mudtBUMON(0).mintSIRTAX
                        .mintURITAX = gobjBumon.mudtBUMON(0).mintURITAX

                        .EffectiveSirTax = gobjBumon.mudtBUMON(0).mintSIRTAX
                        .EffectiveUriTax = gobjBumon.mudtBUMON(0).mintURITAX
                        .EffectiveTaxNo1 = gobjBumon.mudtBUMON(0).EffectiveTaxNo1
                        .EffectiveTaxNo2 = gobjBumon.mudtBUMON(0).EffectiveTaxNo2
                        .EffectiveTaxNoD = gobjBumon.mudtBUMON(0).EffectiveTaxNoD

                        ' With gint2段Type 1 the JAN carries the amount in characters 2-7 and the
                        ' supplier in 8-11; type 2 puts the supplier in 2-5 and the amount in
                        ' 6-11. For type 1, 2000150001234 gives amount 1500 and supplier 123.
                        If bln2段目バーコード有り = True Then
                            Dim dec2段目金額 As Decimal
                            If gint2段Type = 1 Then
                                .mintSIIRE = CInt(strRowData(4).Substring(8, 4))
                                dec2段目金額 = CDec(strRowData(4).Substring(2, 6))
                            ElseIf gint2段Type = 2 Then
                                .mintSIIRE = CInt(strRowData(4).Substring(2, 4))
                                dec2段目金額 = CDec(strRowData(4).Substring(6, 6))
                            End If
                            ' SIRTAX 2 uses the amount for both figures; 1 takes it as
                            ' tax-included and derives the excluded figure; any other value takes
                            ' it as tax-excluded and derives the included one. mintGENKA takes the
                            ' excluded figure through CInt, which rounds halves to even.
                            If .mintSIRTAX = 2 Then
                                .mdecDKIN = dec2段目金額
                                .mdecDKINS = dec2段目金額

                            ElseIf .mintSIRTAX = 1 Then
                                .mdecDKINS = dec2段目金額
                                .mdecDKIN = fncGet税抜額(.mdecDKINS, gint端数処理, gobjSYOHN.mudtSYOHN(0), TaxNo.D, gintPC処理日)

                            Else
                                .mdecDKIN = dec2段目金額
                                .mdecDKINS = fncGet税込額(.mdecDKIN, gint端数処理, gobjSYOHN.mudtSYOHN(0), TaxNo.D, gintPC処理日)

                            End If
                            .mintGENKA = CInt(.mdecDKIN)
                        End If

                        ' Books and magazines take the sell price from field 12 (0 if not
                        ' numeric), and the cost is price times the department's GENKARITU / 100,
                        ' rounded by gint端数処理, so 1000 at 75 gives 750. The JAN becomes the
                        ' product code.
                        If bln書籍雑誌FLG = True Then
                            Dim decUKIN As Decimal = 0
                            If IsNumeric(strRowData(12)) Then
                                decUKIN = CDec(strRowData(12))
                            End If
                            .mdecUKIN = decUKIN
                            .mdecUKINS = _
                                fncGet税込額(decUKIN, gint端数処理, gobjSYOHN.mudtSYOHN(0), TaxNo.No1, gintPC処理日)
                            ' 売価 * 原価率 / 100
                            .mdecDKIN = (.mdecUKIN * gobjBumon.mudtBUMON(0).mdecGENKARITU) / 100
                            .mdecDKIN = fncRound(.mdecDKIN, 0, gint端数処理)
                            .mdecDKINS = fncGet税込額(.mdecDKIN, gint端数処理, gobjSYOHN.mudtSYOHN(0), TaxNo.D, gintPC処理日)
                            .mlngCD = CLng(strRowData(4))
                            ' strRowData is an array, so the caller sees these zeros too.
                            ' fncToDBfromHT rebuilds the line from it and writes it back into the
                            ' receive file with the new flag, so the fields keep their width.
                            strRowData(12) = StrDup(Len(strRowData(12)), "0"c)
                            strRowData(11) = StrDup(Len(strRowData(11)), "0"c)
                        End If
                    End With

                    ' A missing department is logged only if nothing was logged yet for this
                    ' record; it is then tolerated under gblnErrOK and otherwise rejects the
                    ' record.
                    If blnExistFlg = False Then
                        If intErrNoCheck = 0 Then
                            ' 部門が未登録の場合
                            strErrMsg += "　／部門未登録"
                            subAppendErrFile(strRowData, "　／部門未登録", str店名, " ")
                            mint内容不正件数 += 1
                        End If
                        If gblnErrOK Then
                            intErrNoCheck = 1
                        Else
                            Return -2
                        End If
                    End If

                Else
                    '----------------------------------------
                    ' 商品マスターで登録する
                    '----------------------------------------
                    With gobjSYOHN.mudtSYOHN(0)
                        ' Products are looked up per shop, using the converted JAN when the
                        ' second-barcode conversion produced one.
                        .mintKAISYA = gintNowKaisya
                        .mintTENPO = int扱コード
                        .mlngCD = CLng(strRowData(4))
                        If lng2段目変換Jan > 0 Then .mlngCD = lng2段目変換Jan
                    End With

                    blnExistFlg = gobjSYOHN.fnc商品_get()
                    ' A missing or deleted product (DELDATE above 0) is looked up again as a
                    ' shop-0 entry for stocktake kinds, and a live match sets int共通商品FLG = 2. If
                    ' that fails too, stocktake still continues with intErrNoCheck = 1; other
                    ' kinds continue only for 20, 30 and 90, or under gblnErrOK when the kind is
                    ' not 31.
                    If blnExistFlg = False OrElse gobjSYOHN.mudtSYOHN(0).mintDELDATE > 0 Then
                        If strNameHead = "10" Or strNameHead = "11" Then
                            ' 全店共通の商品を検索
                            gobjSYOHN.mudtSYOHN(0).mintTENPO = 0
                            blnExistFlg = gobjSYOHN.fnc商品_get()
                            If blnExistFlg AndAlso gobjSYOHN.mudtSYOHN(0).mintDELDATE = 0 Then
                                int共通商品FLG = 2
                            Else
                                If intErrNoCheck = 0 Then
                                    strErrMsg += "　／商品未登録"
                                    subAppendErrFile(strRowData, "　／商品未登録", str店名, " ")
                                    mint内容不正件数 += 1
                                End If
                                intErrNoCheck = 1
                            End If

                        Else
                            If intErrNoCheck = 0 Then
                                strErrMsg += "　／商品未登録"
                                subAppendErrFile(strRowData, "　／商品未登録", str店名, " ")
                                mint内容不正件数 += 1
                            End If
                            If strNameHead = "20" Or strNameHead = "30" Or _
                               strNameHead = "90" Or gblnErrOK And Not strNameHead = "31" Then
                                intErrNoCheck = 1
                            Else
                                Return -2
                            End If
                        End If
                    End If
                End If
            End If
            ' A converted second-barcode department overrides the department the lookup produced;
            ' -1 means no conversion took place.
            If int2段変換部門 >= 0 Then gobjSYOHN.mudtSYOHN(0).mintBUMON = int2段変換部門

            ' 仕入税区分の再セット
            If (gintIniMATE = 2 AndAlso _
                (strNameHead = "21" Or strNameHead = "22" Or strNameHead = "23")) Then
                blnJyanヘッダー有り = True
            Else
                blnJyanヘッダー有り = False
            End If
            ' The order-data route keeps its own tax; otherwise a product SIRTAX of 9 is replaced
            ' by its department's SIRTAX when that department exists.
            If (blnJyanヘッダー有り = True And Not gblnMate2UseSyohn) Then
            ElseIf gobjSYOHN.mudtSYOHN(0).mintSIRTAX = 9 Then
                ReDim gobjBumon.mudtBUMON(0)
                gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                gobjBumon.mudtBUMON(0).mintCD = gobjSYOHN.mudtSYOHN(0).mintBUMON

                blnExistFlg = gobjBumon.fnc部門_get()
                If blnExistFlg = True Then
                    gobjSYOHN.mudtSYOHN(0).mintSIRTAX = gobjBumon.mudtBUMON(0).mintSIRTAX
                End If
            End If

            Select Case strNameHead
                Case "10", "11"
                    ' 棚卸
                    rtn = fncAdd棚卸明細(strRowData, gobjSYOHN.mudtSYOHN(0), mint棚卸行番号, int共通商品FLG, intErrNoCheck)
                    ' The stocktake line counter advances on success or under gblnErrOK; a result
                    ' of -1 is logged as バラ商品未登録 when no error was logged yet.
                    If rtn >= 0 Or gblnErrOK Then mint棚卸行番号 += 1
                    If rtn = -1 Then
                        If intErrNoCheck = 0 Then
                            subAppendErrFile(strRowData, "　／バラ商品未登録", str店名, " ")
                            mint内容不正件数 += 1
                        End If
                    End If
                Case "20"
                    ' 発注
                    rtn = fnc発注処理(strRowData, gobjSYOHN.mudtSYOHN(0), strErrMsg)
                    If strErrMsg <> "" And intErrNoCheck = 0 Then
                        subAppendErrFile(strRowData, strErrMsg, str店名, gobjSYOHN.mudtSYOHN(0).mstrNM)
                        mint内容不正件数 += 1
                    End If

                Case "21", "22", "23"
                    ' 仕入
                    mint前回仕入伝票 = CInt(strRowData(3))
                    If gintIniMATE = 1 Then
                        rtn = fncAdd仕入明細(strRowData, gobjSYOHN.mudtSYOHN(0), intErrNoCheck)
                    Else
                        If gblnMate2UseSyohn Then
                            rtn = fncAdd仕入明細Mate2商品ﾏｽﾀ(strRowData, gobjSYOHN.mudtSYOHN(0), intErrNoCheck)
                        Else
                            rtn = fncAdd仕入明細Mate2(strRowData, gobjHACY, intErrNoCheck)
                        End If
                    End If

                    ' The line count grows on success or under gblnErrOK. Negative results become
                    ' error lines: -11 product, -2/-12 supplier, -3/-13 department, -4/-14 帳合先,
                    ' each written only when nothing was logged earlier.
                    If rtn = 0 Or gblnErrOK Then
                        mint仕入Count += 1
                    End If
                    Select Case rtn
                        Case 0
                        Case -11
                            ' 商品マスターに未登録
                            If intErrNoCheck = 0 Then
                                subAppendErrFile(strRowData, "　／バラ商品未登録", str店名, " ")
                                mint内容不正件数 += 1
                            End If
                        Case -2, -12
                            If intErrNoCheck = 0 Then
                                subAppendErrFile(strRowData, "　／仕入先未登録", str店名, " ")
                                mint内容不正件数 += 1
                            End If
                        Case -3, -13
                            If intErrNoCheck = 0 Then
                                subAppendErrFile(strRowData, "　／部門未登録", str店名, " ")
                                mint内容不正件数 += 1
                            End If
                        Case -4, -14
                            If intErrNoCheck = 0 Then
                                subAppendErrFile(strRowData, "　／帳合先未登録", str店名, " ")
                                mint内容不正件数 += 1
                            End If
                    End Select

                ' Returns work like purchases, except that -2/-12 is logged as 返品先 and there is no
                ' 帳合先 case.
                Case "50", "53"         '返品
                    mint前回返品伝票 = CInt(strRowData(3))
                    If gintIniMATE = 1 Then
                        rtn = fncAdd返品明細(strRowData, gobjSYOHN.mudtSYOHN(0), intErrNoCheck)
                    Else
                        rtn = fncAdd返品明細Mate2(strRowData, gobjSYOHN.mudtSYOHN(0), intErrNoCheck)
                    End If
                    If rtn = 0 Or gblnErrOK Then
                        mint返品Count += 1
                    End If
                    Select Case rtn
                        Case 0
                        Case -11
                            ' 商品マスターに未登録
                            If intErrNoCheck = 0 Then
                                subAppendErrFile(strRowData, "　／バラ商品未登録", str店名, " ")
                                mint内容不正件数 += 1
                            End If
                        Case -2, -12
                            If intErrNoCheck = 0 Then
                                subAppendErrFile(strRowData, "　／返品先未登録", str店名, " ")
                                mint内容不正件数 += 1
                            End If
                        Case -3, -13
                            If intErrNoCheck = 0 Then
                                subAppendErrFile(strRowData, "　／部門未登録", str店名, " ")
                                mint内容不正件数 += 1
                            End If
                    End Select
                Case "40", "41"
                    ' 移動
                    str店名 = fncGetNM_MyTable(gdtbTENPO, CInt(strRowData(3).Substring(4, 4)))
                    If str店名 = "未登録" Then
                        If intErrNoCheck = 0 Then
                            subAppendErrFile(strRowData, "　／入庫店舗 未登録 " + strRowData(3).Substring(4, 4), " ", " ")
                            mint内容不正件数 += 1
                        End If
                        If gblnErrOK Then
                            intErrNoCheck = 10
                        Else
                            Return -2
                        End If
                    End If
                    If strRowData(3).Substring(0, 4) = strRowData(3).Substring(4, 4) Then
                        If intErrNoCheck = 0 Then
                            subAppendErrFile(strRowData, "　／移動店舗番号 同一", str店名, " ")
                            mint内容不正件数 += 1
                        End If
                        If gblnErrOK Then
                            intErrNoCheck = 11
                        Else
                            Return -2
                        End If
                    End If
                    ' The move counter is incremented before the add, so the first line of a slip
                    ' is passed as 1; a result of -1 is logged without checking intErrNoCheck.
                    mint移動出行番号 += 1
                    rtn = fncAdd移動明細(strRowData, gobjSYOHN.mudtSYOHN(0), mint移動出行番号, intErrNoCheck)
                    If rtn = -1 Then
                        subAppendErrFile(strRowData, "　／バラ商品未登録", str店名, " ")
                        mint内容不正件数 += 1
                    End If
                ' 売変 and label records are only appended to their side files, and rtn stays 0.
                Case "30"
                    '売変
                    subAppend売変File(strRowData)

                Case "90"
                    ' ラベル
                    gobjHandy.gudtData.strMemo = "区分 90(ラベル)"
                    subAppendLabelFile(strRowData)

                Case "91"
                    ' 廃棄
                    gobjHandy.gudtData.strMemo = "区分 91(廃棄)"
                    ' Disposal lines are numbered like moves, starting at 1.
                    mint廃棄行番号 += 1
                    rtn = fncAdd廃棄明細(strRowData, gobjSYOHN.mudtSYOHN(0), mint廃棄行番号, intErrNoCheck)
                    If rtn = -1 Then
                        subAppendErrFile(strRowData, "　／バラ商品未登録", str店名, " ")
                        mint内容不正件数 += 1
                    End If

                ' Kind 39 is accepted with no action and returns 0.
                Case "39"
                    ' 日付エラー
                Case Else
                    ' Any other kind is logged as 不正区分 and rejected.
                    gobjHandy.gudtData.strMemo = "汎用区分 " + strNameHead
                    subAppendErrFile(strRowData, "　／不正区分 = " + strNameHead, str店名, " ")
                    mint内容不正件数 += 1
                    Return -2
            End Select
        End If

        Return rtn

    End Function


    '---------------------------------
    ' 戻り値
    '  0 正常
    ' -1 書込み失敗
    Private Function fncReWriteFlg_B_E(ByVal lngRecNum As Long, ByVal str1Line As String, ByVal intRet As Integer) As Integer

        ' Seek moves to the record, then FilePut writes flag plus rebuilt line as a fixed-length
        ' string into record lngRecNum of the open random file; an exception returns -1, which
        ' makes fncToDBfromHT stop.
        Try
            ' Putのため再シーク
            Seek(gintFileNum, lngRecNum)
            ' On success, kinds 90, 30, 31, 49, 39 and 92 get C and are skipped on any later pass.
            ' Kind 20 keeps the flag it had (C from fnc発注処理), and all other kinds get B. A
            ' negative result gets E.
            If intRet >= 0 Then
                Select Case str1Line.Substring(0, 2)
                    Case "20"
                    Case "90", "30", "31", "49", "39", "92"
                        FilePut(gintFileNum, "C" + str1Line, lngRecNum, True)
                    Case Else
                        FilePut(gintFileNum, "B" + str1Line, lngRecNum, True)
                End Select
            Else
                FilePut(gintFileNum, "E" + str1Line, lngRecNum, True)
            End If
            fncReWriteFlg_B_E = 0

        Catch ex As Exception
            Write_Log("ReWriteFlg_B_E", "■Read Error : " + ex.Message)
            fncReWriteFlg_B_E = -1

            Exit Function
        End Try

    End Function

    '---------------------------------
    ' 内容不正ファイル、売変ファイル、ラベルファイルへの追記
    '---------------------------------

    Private Function subAppendErrFile(ByVal strRowData() As String, ByVal strErrMsg As String, ByVal str店舗名称 As String, ByVal str商品名称 As String) As Integer
        ' エラー

        Dim strFileName As String
        Dim strMsg As String = ""
        Dim i As Integer
        strFileName = Path.Combine(gstrDirHandy, C_FILE_HT_ERR)
        i = 0

        Do
            strMsg = strMsg + strRowData(i) + ","
            i += 1
        Loop While (i <= 9)
        strMsg = strMsg + strErrMsg + "," + str店舗名称 + "," + str商品名称 + vbNewLine
        My.Computer.FileSystem.WriteAllText(strFileName, strMsg, True, Encoding.Default)  '日本語エラーメッセージのために

    End Function
    Private Function subAppend売変File(ByVal strRowData() As String) As Integer
        ' 売変ファイル
        Dim strFileName As String
        Dim strMsg As String
        ' Appends the record rebuilt by fncMake1Line to the 売変 file, which subInitBefore empties
        ' once per run.
        strFileName = Path.Combine(gstrDirHandy, C_FILE_BAIHEN)
        strMsg = fncMake1Line(strRowData)
        My.Computer.FileSystem.WriteAllText(strFileName, strMsg, True, Encoding.Default)     '日本語が無いが一貫性のために
    End Function

    Private Function subAppendLabelFile(ByVal strRowData() As String) As Integer
        ' ラベルファイル
        Dim strFileName As String
        Dim strMsg As String
        ' Appends the record rebuilt by fncMake1Line to the label file, which is also emptied once
        ' per run by subInitBefore.
        strFileName = Path.Combine(gstrDirHandy, C_FILE_LABEL)
        strMsg = fncMake1Line(strRowData)
        My.Computer.FileSystem.WriteAllText(strFileName, strMsg, True, Encoding.Default)     '日本語が無いが一貫性のために
    End Function
#End Region

#Region "返品データの仕入先を商品マスターより補完する"
    ''' <summary>
    ''' Fills in the supplier of return lines (kind starting with 5) whose supplier field is 0,
    ''' using the product's supplier for that shop and JAN. It copies the file line by line to
    ''' Temp.HTALL and then gives the temp file the source's name. Offsets count the flag character:
    ''' with 区分 2, 店番 4, 号機 3 and 汎用 8, the shop starts at 3 and the JAN at 18.
    ''' </summary>
    Public Sub SetSiire_In返品(ByVal strFileName_S As String)

        Dim strTempFile As String = Path.Combine(gstrDirHandy, "Temp.HTALL")
        Dim intFileNumS As Integer
        Dim intFileNumT As Integer
        Dim strRead1Line As String

        Dim i仕入先桁数 As Integer
        Dim i店番桁数 As Integer
        Dim iJAN桁数 As Integer
        Dim i仕入先From As Integer
        Dim i店番From As Integer
        Dim iJANFrom As Integer
        Dim int仕入先 As Integer

        int仕入先 = 0
        i店番From = 1
        i店番桁数 = CInt(gudtMyIni.Xml桁数_店番)
        iJAN桁数 = CInt(gudtMyIni.Xml桁数_JAN)
        i仕入先桁数 = CInt(gudtMyIni.Xml桁数_仕入先)

        i店番From += CInt(gudtMyIni.Xml桁数_区分)
        iJANFrom = i店番From
        iJANFrom += CInt(gudtMyIni.Xml桁数_店番)
        iJANFrom += CInt(gudtMyIni.Xml桁数_号機)
        iJANFrom += CInt(gudtMyIni.Xml桁数_汎用)
        i仕入先From = iJANFrom
        i仕入先From += CInt(gudtMyIni.Xml桁数_JAN)
        i仕入先From += CInt(gudtMyIni.Xml桁数_数量)
        i仕入先From += CInt(gudtMyIni.Xml桁数_日付)
        i仕入先From += CInt(gudtMyIni.Xml桁数_時刻)
        i仕入先From += CInt(gudtMyIni.Xml桁数_担当)

        ' The temp file is opened for Append, so a leftover from an earlier run must be deleted
        ' first.
        If My.Computer.FileSystem.FileExists(strTempFile) = True Then
            My.Computer.FileSystem.DeleteFile(strTempFile)
        End If

        intFileNumS = FreeFile()
        FileOpen(intFileNumS, strFileName_S, OpenMode.Input)

        intFileNumT = FreeFile()
        FileOpen(intFileNumT, strTempFile, OpenMode.Append)
        ReDim gobjSYOHN.mudtSYOHN(0)
        Do While (EOF(intFileNumS) = False)
            strRead1Line = LineInput(intFileNumS)
            ' Lines too short to hold the supplier field, or not of a 5x kind, are copied
            ' unchanged. The found supplier is zero-padded to the field width, so 123 in a width
            ' of 6 becomes 000123.
            If strRead1Line.Length >= (i仕入先From + i仕入先桁数) And strRead1Line.Substring(1, 1) = "5" Then
                int仕入先 = fncCheck_CInt(strRead1Line.Substring(i仕入先From, i仕入先桁数))
                If int仕入先 = 0 Then
                    With gobjSYOHN.mudtSYOHN(0)
                        .mintKAISYA = gintIni会社
                        .mintTENPO = CInt(strRead1Line.Substring(i店番From, i店番桁数))
                        .mlngCD = CLng(strRead1Line.Substring(iJANFrom, iJAN桁数))
                    End With
                    If gobjSYOHN.fnc商品_get() Then
                        int仕入先 = gobjSYOHN.mudtSYOHN(0).mintSIIRE
                        strRead1Line = strRead1Line.Substring(0, i仕入先From) + _
                               int仕入先.ToString.PadLeft(i仕入先桁数, "0"c) + _
                               strRead1Line.Substring(i仕入先From + i仕入先桁数)
                    End If
                End If
            End If
            ' Every line, changed or not, is copied, so the temp file has the same number of lines
            ' as the source.
            PrintLine(intFileNumT, strRead1Line)
        Loop
        FileClose(intFileNumS)
        FileClose(intFileNumT)

        ' The original is deleted outright; its copy already sits in Data_Bak.
        My.Computer.FileSystem.DeleteFile(strFileName_S)

        Dim strOldFile As String
        ' The temp file takes the source's name only when it has content; GetFileInfo still
        ' supplies that name after the delete.
        If My.Computer.FileSystem.GetFileInfo(strTempFile).Length > 0 Then
            strOldFile = My.Computer.FileSystem.GetFileInfo(strFileName_S).Name
            My.Computer.FileSystem.RenameFile(strTempFile, strOldFile)
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Sales files are handled before HT files in the working folder. In /auto mode each subfolder
    ''' whose name holds at least two dots (CheckIPdir above 0) is also scanned for UriSend, MaeSend
    ''' and TABURIA files.
    ''' </summary>
    Private Sub subSyori_Handy()

        Dim strFiles(64) As String
        Dim strTaisyouRootDir As String
        Dim strFileName As String


        strTaisyouRootDir = gstrDirHandy
        strFileName = ""

        Syori_RcvFile(strTaisyouRootDir, "*Uri.dat")
        Syori_RcvFile(strTaisyouRootDir, "*HT.dat")

        If gblnAuto Then
            Dim aryStr As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
            Dim dirinfo As System.IO.DirectoryInfo
            Dim dirfullpath As String
            aryStr = My.Computer.FileSystem.GetDirectories(strTaisyouRootDir)
            For Each dirfullpath In aryStr
                dirinfo = My.Computer.FileSystem.GetDirectoryInfo(dirfullpath)
                If 0 < CheckIPdir(dirinfo.Name) Then
                    Syori_RcvFile(dirfullpath, "*UriSend.dat")
                    Syori_RcvFile(dirfullpath, "*MaeSend.dat")
                    Syori_RcvFile(dirfullpath, "TABURIA*.csv")
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the index of the second dot in the name, or -1 when there are fewer than two;
    ''' "ab.cd.ef" gives 5.
    ''' </summary>
    Private Function CheckIPdir(ByVal strDir As String) As Integer
        Dim idx As Integer
        idx = strDir.IndexOf("."c)
        If idx <> -1 Then
            idx = strDir.IndexOf("."c, idx + 1)
        End If

        Return idx
    End Function

    ''' <summary>
    ''' Lists files matching the pattern at the top level only, normalizes each and dispatches by
    ''' pattern. An empty returned path means the file was rejected or is still in use, and it is
    ''' skipped. In /auto mode the loop exits after the first file, so each pattern handles one file
    ''' per run.
    ''' </summary>
    Private Sub Syori_RcvFile(ByVal strDir As String, ByVal strFileType As String)

        Dim strSocFile As String
        Dim strFileName As String
        Dim intRetu As Integer

        ' 処理中であることを知らせるためのステイタス変更
        With Me
            .lblCircle.ForeColor = System.Drawing.Color.Red
            .lblCircle.Refresh()
        End With

        strSocFile = ""

        For Each strFileName In My.Computer.FileSystem.GetFiles(strDir, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, strFileType)
            ' The history result starts as NON for each file; whatever the steps below leave at
            ' NON becomes SUCCESS.
            gobjHandy.gudtData.intRESULT = clsHandy_History.Result.NON
            If strFileType = "TABURIA*.csv" Then
                strSocFile = ReMakeRecvFile_CSV(strFileName, strFileType.ToUpper)
            Else
                strSocFile = ReMakeRecvFile(strFileName, strFileType.ToUpper)
            End If
            If strSocFile <> "" Then

                ' Dispatch uses the upper-cased pattern: Uri and UriSend files both go to
                ' Syori_UriageHT, MaeSend and TABURIA files to the 前捌 routines, each with a memo
                ' naming its source.
                Select Case strFileType.ToUpper
                    Case "*URISEND.DAT"
                        gobjHandy.gudtData.strMemo = "即時 売上"
                        Call Syori_UriageHT(strSocFile)
                    Case "*URI.DAT"
                        gobjHandy.gudtData.strMemo = "精算 売上"
                        Call Syori_UriageHT(strSocFile)
                    Case "*MAESEND.DAT"
                        ' 前捌
                        gobjHandy.gudtData.strMemo = "即時 前捌"
                        Syori_前捌(strSocFile)
                    Case "TABURIA*.CSV"
                        gobjHandy.gudtData.strMemo = "即時 前捌"
                        Syori_前捌_CSV(strSocFile)
                    Case "*HT.DAT"
                        ' The color, size and season name tables, plus the unit table when
                        ' gblnQFLA is on, are loaded on the first HT file only, because gdtbCOLOR
                        ' stays set afterwards.
                        If gdtbCOLOR Is Nothing Then
                            intRetu = 8     ' カラー
                            Dim cmbtemp As ComboBox = Nothing
                            Call subMF_Index_Get_その他名(gdtbCOLOR, intRetu, cmbtemp)
                            intRetu = 6     ' サイズ
                            cmbtemp = Nothing
                            Call subMF_Index_Get_その他名(gdtbSIZE, intRetu, cmbtemp)
                            intRetu = 3     ' 季節
                            cmbtemp = Nothing
                            Call subMF_Index_Get_その他名(gdtb季節, intRetu, cmbtemp)
                            If gblnQFLA Then
                                ' 単位
                                cmbtemp = Nothing
                                Call subMF_Index_Get_その他名(gdtbTANI, 18, cmbtemp)
                            End If
                        End If
                        Syori_HTdat(strSocFile)
                End Select
                If gobjHandy.gudtData.intRESULT = clsHandy_History.Result.NON Then
                    gobjHandy.gudtData.intRESULT = clsHandy_History.Result.SUCCESS
                End If
                ' History rows are written only in /auto mode, and a failed insert is only logged.
                If gblnAuto Then
                    If gobjHandy.Insert() <> 1 Then
                        Write_Log("Syori_UriageHT", "■ HANDY_HISTORYﾃｰﾌﾞﾙ 書込失敗  ")
                    End If
                End If
            End If
            If gblnAuto Then Exit For
        Next
    End Sub

    ' 尚、リネームへは、ファイル名のみを渡す
    Public Function ReMakeRecvFile(ByVal strSocFile As String, ByVal strFileType As String) As String

        ' Checks one receive file, fills the history record and returns the path of the renamed
        ' file, or an empty string on rejection. HT lines are rewritten with an A flag into a temp
        ' file that replaces the source; other files are only checked, counted and renamed. The
        ' new name is the four-digit shop, three-digit 号機, an underscore and the write time,
        ' followed by the pattern without its asterisk, such as 0012003_ plus the time stamp plus
        ' HT.DAT.
        Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(strSocFile)
        Dim intFileLen As Integer
        Dim intErr As Integer
        Dim strTargetFile As String
        Dim strRead1Line As String
        Dim strTargetFile_T As String
        Dim strMsg As String
        ' For *HT.dat this is HT.DAT, whose first letter H selects the HT rules; the sales
        ' patterns give U and MaeSend gives M.
        Dim strRecvFileHead As String = strFileType.Replace("*", "").ToUpper

        strTargetFile_T = Path.Combine(gstrDirHandy, strRecvFileHead(0) + "_Target.dat")
        strRead1Line = ""
        intFileLen = 0
        strMsg = ""
        intErr = 0
        gobjHandy.gudtData.Clear()
        With gobjHandy
            ' A name with an underscore at index 7 carries shop and 号機 in its first seven
            ' characters; each line read later overwrites these values.
            If fi.Name.IndexOf("_"c) = 7 Then
                .gudtData.udtKey.intTENPO = Tool.TrimCInt(fi.Name.Substring(0, 4), "/: ,")
                .gudtData.udtKey.intHT_NUM = Tool.TrimCInt(fi.Name.Substring(4, 3), "/: ,")
            End If
            .gudtData.udtKey.intKAISYA = gintNowKaisya
            ' Receive date and time come from the file's last write time, as yyyyMMdd and HHmmss
            ' integers.
            .gudtData.udtKey.intRECEIVE_DATE = CInt(fi.LastWriteTime.ToString("yyyyMMdd"))
            .gudtData.udtKey.intRECEIVE_TIME = CInt(fi.LastWriteTime.ToString("HHmmss"))
            .gudtData.strRECEIVE_FILE = fi.Name
            .gudtData.strPGMID = Me.ProductName
        End With

        Try
            If System.IO.File.Exists(strTargetFile_T) Then
                My.Computer.FileSystem.DeleteFile(strTargetFile_T)
            End If

            Dim fs As System.IO.Stream
            ' FileShare.None makes the open fail while another process still holds the file; the
            ' Catch recognises that error by its message text and leaves the file for a later run.
            fs = System.IO.File.Open(strSocFile, System.IO.FileMode.Open, _
                    System.IO.FileAccess.Read, System.IO.FileShare.None)

            Using sr As New System.IO.StreamReader(fs, System.Text.Encoding.Default)
                Using sw As New System.IO.StreamWriter(strTargetFile_T, True, System.Text.Encoding.Default)
                    Do While sr.EndOfStream = False
                        strRead1Line = sr.ReadLine()
                        ' Widths are measured in Shift_JIS bytes, matching the byte-based record
                        ' length used by fncToDBfromHT.
                        intFileLen = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strRead1Line)
                        If strRead1Line.Length = 0 Then
                            ' 空行は読み飛ばし
                        Else
                            intErr = 0
                            ' 桁数チェック
                            If strRecvFileHead(0) = "H"c Then
                                ' HT lines must be exactly gintDataKeta bytes, or one more when
                                ' the first character is a non-digit flag, in which case intErr
                                ' shifts every offset by one. Other files must be C_URI_KETA
                                ' bytes. Any mismatch jumps to Err_Message, and leaving the Using
                                ' blocks that way still disposes the reader and writer.
                                If intFileLen = gintDataKeta Then
                                ElseIf intFileLen = gintDataKeta + 1 And Not IsNumeric(strRead1Line(0)) Then
                                    ' 先頭１桁のフラグ付き
                                    intErr = 1
                                Else
                                    GoTo Err_Message
                                End If
                            ElseIf intFileLen <> C_URI_KETA Then
                                GoTo Err_Message
                            End If

                            With gobjHandy
                                ' Shop and 号機 are read at fixed offsets 2 and 6 whatever the INI
                                ' widths, and the kind is the two characters at the flag offset.
                                .gudtData.udtKey.intTENPO = CInt(strRead1Line.Substring(2 + intErr, 4))
                                .gudtData.udtKey.intHT_NUM = CInt(strRead1Line.Substring(6 + intErr, 3))
                                ' 区分別件数
                                Select Case strRead1Line.Substring(0 + intErr, 2)
                                    Case "10", "11"
                                        .gudtData.intTANA += 1
                                    Case "20"
                                        .gudtData.intHACYU += 1
                                    Case "21", "22", "28", "29", "23"
                                        .gudtData.intSIIRE += 1
                                    Case "30"
                                        .gudtData.intBAIHEN += 1
                                    Case "50", "53"
                                        .gudtData.intHENPIN += 1
                                    Case "40", "41"
                                        .gudtData.intIDO += 1
                                    Case "60", "69"
                                        If strRecvFileHead(0) = "M"c Then
                                            .gudtData.intMAESABA_M += 1
                                        Else
                                            .gudtData.intURIAGE_M += 1
                                        End If
                                    Case "61", "68"
                                        If strRecvFileHead(0) = "M"c Then
                                            .gudtData.intMAESABA_D += 1
                                        Else
                                            .gudtData.intURIAGE_D += 1
                                        End If
                                    Case Else
                                        .gudtData.intETC += 1
                                End Select
                                ' Only HT files write the target file: unflagged lines get an A,
                                ' already flagged ones are copied unchanged.
                                If strRecvFileHead(0) = "H"c Then
                                    If intErr = 0 Then
                                        ' 商品名有りの場合、商品名欄を置き換える
                                        If gintDataKeta = C_商品名有り桁数 Then
                                            strRead1Line = strRead1Line.Substring(0, 109) + StrDup(16, "-")
                                        End If
                                        sw.WriteLine("A" + strRead1Line)
                                    Else
                                        sw.WriteLine(strRead1Line)
                                    End If
                                End If
                            End With
                        End If
                    Loop
                End Using
            End Using


            Dim strNowFile As String
            Dim strNowFile2 As String
            strNowFile = ""
            strNowFile2 = ""
            ' ファイル名 店番号機_年月日時分秒 でバックアップ
            If fi.Name.IndexOf("_"c) > 0 Then
                With gobjHandy
                    strNowFile = String.Format("{0:D4}{1:D3}_{2}", .gudtData.udtKey.intTENPO, .gudtData.udtKey.intHT_NUM, fi.LastWriteTime.ToString("yyMMddHHmmss"))
                End With
            Else
                strNowFile = fi.LastWriteTime.ToString("yyMMddHHmmss")
            End If

            strNowFile2 = Path.Combine(gstrDirHandy + C_DIR_BACK, strRecvFileHead(0) + strNowFile + ".dat")
            ' intErr holds the value from the last non-empty line, so a file whose lines were
            ' already flagged is not copied to the back-up folder again, and an existing copy with
            ' the same name is never overwritten.
            If Not System.IO.File.Exists(strNowFile2) And intErr = 0 Then
                My.Computer.FileSystem.CopyFile(strSocFile, strNowFile2)
            End If
            ' Files from a subfolder get a second copy in that folder's own back-up directory,
            ' named without a prefix and ending in the upper-cased pattern, overwriting any
            ' earlier copy.
            If fi.Directory.ToString <> gstrDirHandy Then
                If My.Computer.FileSystem.DirectoryExists(fi.Directory.ToString + C_DIR_BACK) = False Then
                    My.Computer.FileSystem.CreateDirectory(fi.Directory.ToString + C_DIR_BACK)
                End If
                strNowFile2 = Path.Combine(fi.Directory.ToString + C_DIR_BACK, strNowFile + strRecvFileHead)
                My.Computer.FileSystem.CopyFile(strSocFile, strNowFile2, True)
            End If

            If fi.Length > 0 Then
                ' For HT files the source is deleted and the temp file takes the new name in the
                ' working folder; other files are renamed in place unless they already have that
                ' name.
                If strRecvFileHead(0) = "H"c Then
                    ' サイズチェックでゼロで無いことを確認しているので削除可
                    My.Computer.FileSystem.DeleteFile(strSocFile)
                    ' 新しいファイルへリネーム
                    My.Computer.FileSystem.RenameFile(strTargetFile_T, strNowFile + strRecvFileHead)
                ElseIf fi.Name.ToUpper = (strNowFile + strRecvFileHead) Then
                    ' リネームの必要なし
                Else
                    My.Computer.FileSystem.RenameFile(strSocFile, strNowFile + strRecvFileHead)
                End If
                strTargetFile = Path.Combine(fi.Directory.ToString, strNowFile + strRecvFileHead)

            Else
                ' An empty file is moved to back-up and recorded as FILE_ERR.
                subMoveToBackDir(strSocFile, True)
                Write_Log("ReMakeRecvFile", "▲ﾌｧｲﾙｻｲｽﾞ = 0  FileName=" & strSocFile)
                gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FILE_ERR
                gobjHandy.gudtData.strMemo = "ﾌｧｲﾙｻｲｽﾞ ｾﾞﾛ"
                If gblnAuto Then
                    If gobjHandy.Insert() <> 1 Then
                        Write_Log("ReMakeRecvFile", "■ HANDY_HISTORYﾃｰﾌﾞﾙ 書込失敗  ")
                    End If
                End If

                strTargetFile = ""

            End If

        Catch ex As Exception
            ' A sharing violation is only logged and returns an empty path, leaving the file where
            ' it is; any other error moves the file to back-up and records FILE_ERR.
            If ex.Message.IndexOf("別のプロセスで使用されているため") >= 0 Then
                Write_Log("ReMakeRecvFile", "▲FTP書込中  FileName=" + strSocFile + "  " + ex.Message)
            Else
                Write_Log("ReMakeRecvFile", "■Failure  FileName=" + strSocFile + "  " + ex.Message)
                subMoveToBackDir(strSocFile, True)
                Call MyMsgBox(ex.Message, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FILE_ERR
                gobjHandy.gudtData.strMemo = ex.Message
                If gblnAuto Then
                    If gobjHandy.Insert() <> 1 Then
                        Write_Log("ReMakeRecvFile", "■ HANDY_HISTORYﾃｰﾌﾞﾙ 書込失敗  ")
                    End If
                End If
            End If
            strTargetFile = ""
        End Try

        Return strTargetFile

Err_Message:
        ' Reached only by GoTo from the width checks; the partly written temp file stays and is
        ' deleted at the start of the next call.
        strMsg = "■異常ﾃﾞｰﾀ。１行の桁数不正、  桁数=" + intFileLen.ToString + "  ﾌｧｲﾙ名=" + strSocFile
        Write_Log("ReMakeRecvFile", strMsg)
        lblResultMsg.Text = strMsg
        subMoveToBackDir(strSocFile, True)
        Call MyMsgBox("■異常ﾃﾞｰﾀ。１行の桁数不正", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FILE_ERR
        gobjHandy.gudtData.strMemo = "1行の桁数不正"
        If gblnAuto Then
            If gobjHandy.Insert() <> 1 Then
                Write_Log("ReMakeRecvFile", "■ HANDY_HISTORYﾃｰﾌﾞﾙ 書込失敗  ")
            End If
        End If
        strTargetFile = ""

        Return strTargetFile

    End Function

    Public Function ReMakeRecvFile_CSV(ByVal strSocFile As String, ByVal strFileType As String) As String

        ' CSV counterpart for TABURIA files: each line must split into at least 25 comma fields,
        ' with the shop in field 1 and 号機 in field 2, and each line counts as one MAESABA_M entry.
        ' No temp file is written; the file is backed up with an M prefix and .csv extension, then
        ' renamed in place to the shop, 号機 and time name followed by TABURIA.CSV.
        Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(strSocFile)
        Dim strTargetFile As String
        Dim strTargetFile_T As String
        Dim arrLine As String()
        Dim strMsg As String
        Dim strRecvFileHead As String = strFileType.Replace("*", "").ToUpper

        strTargetFile_T = Path.Combine(gstrDirHandy, strRecvFileHead(0) + "_Target.dat")
        strMsg = ""
        gobjHandy.gudtData.Clear()
        With gobjHandy
            .gudtData.udtKey.intKAISYA = gintNowKaisya
            .gudtData.udtKey.intRECEIVE_DATE = CInt(fi.LastWriteTime.ToString("yyyyMMdd"))
            .gudtData.udtKey.intRECEIVE_TIME = CInt(fi.LastWriteTime.ToString("HHmmss"))
            .gudtData.strRECEIVE_FILE = fi.Name
            .gudtData.strPGMID = Me.ProductName
        End With

        Try
            If System.IO.File.Exists(strTargetFile_T) Then
                My.Computer.FileSystem.DeleteFile(strTargetFile_T)
            End If

            Dim fs As System.IO.Stream
            fs = System.IO.File.Open(strSocFile, System.IO.FileMode.Open, _
                    System.IO.FileAccess.Read, System.IO.FileShare.None)

            Using sr As New System.IO.StreamReader(fs, System.Text.Encoding.Default)
                Do While sr.EndOfStream = False
                    Dim strLine As String = sr.ReadLine()

                    arrLine = strLine.Split(","c)
                    If arrLine.Length < 25 Then
                        ' An empty line splits into a single field and so also rejects the whole
                        ' file.
                        GoTo Err_Message
                    End If
                    With gobjHandy
                        .gudtData.udtKey.intTENPO = CInt(arrLine(1))
                        .gudtData.udtKey.intHT_NUM = CInt(arrLine(2))
                        .gudtData.intMAESABA_M += 1
                    End With
                Loop
            End Using

            Dim strNowFile As String = ""
            Dim strNowFile2 As String = ""
            With gobjHandy
                ' The name uses the shop and 号機 of the last line read.
                strNowFile = String.Format("{0:D4}{1:D3}_{2}", .gudtData.udtKey.intTENPO, .gudtData.udtKey.intHT_NUM, fi.LastWriteTime.ToString("yyMMddHHmmss"))
            End With

            strNowFile2 = Path.Combine(gstrDirHandy + C_DIR_BACK, "M" + strNowFile + ".csv")
            If Not System.IO.File.Exists(strNowFile2) Then
                My.Computer.FileSystem.CopyFile(strSocFile, strNowFile2)
            End If
            If fi.Directory.ToString <> gstrDirHandy Then
                If My.Computer.FileSystem.DirectoryExists(fi.Directory.ToString + C_DIR_BACK) = False Then
                    My.Computer.FileSystem.CreateDirectory(fi.Directory.ToString + C_DIR_BACK)
                End If
                strNowFile2 = Path.Combine(fi.Directory.ToString + C_DIR_BACK, strNowFile + strRecvFileHead)
                My.Computer.FileSystem.CopyFile(strSocFile, strNowFile2, True)
            End If

            If fi.Length > 0 Then
                If fi.Name.ToUpper = (strNowFile + strRecvFileHead) Then
                Else
                    My.Computer.FileSystem.RenameFile(strSocFile, strNowFile + strRecvFileHead)
                End If
                strTargetFile = Path.Combine(fi.Directory.ToString, strNowFile + strRecvFileHead)

            Else
                subMoveToBackDir(strSocFile, True)
                Write_Log("ReMakeRecvFile", "▲ﾌｧｲﾙｻｲｽﾞ = 0  FileName=" & strSocFile)
                gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FILE_ERR
                gobjHandy.gudtData.strMemo = "ﾌｧｲﾙｻｲｽﾞ ｾﾞﾛ"
                If gblnAuto Then
                    If gobjHandy.Insert() <> 1 Then
                        Write_Log("ReMakeRecvFile", "■ HANDY_HISTORYﾃｰﾌﾞﾙ 書込失敗  ")
                    End If
                End If

                strTargetFile = ""

            End If

        Catch ex As Exception
            If ex.Message.IndexOf("別のプロセスで使用されているため") >= 0 Then
                Write_Log("ReMakeRecvFile", "▲FTP書込中  FileName=" + strSocFile + "  " + ex.Message)
            Else
                Write_Log("ReMakeRecvFile", "■Failure  FileName=" + strSocFile + "  " + ex.Message)
                subMoveToBackDir(strSocFile, True)
                Call MyMsgBox(ex.Message, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FILE_ERR
                gobjHandy.gudtData.strMemo = ex.Message
                If gblnAuto Then
                    If gobjHandy.Insert() <> 1 Then
                        Write_Log("ReMakeRecvFile", "■ HANDY_HISTORYﾃｰﾌﾞﾙ 書込失敗  ")
                    End If
                End If
            End If
            strTargetFile = ""
        End Try

        Return strTargetFile

Err_Message:
        strMsg = "■異常ﾃﾞｰﾀ。１行の桁数不正、  ﾌｧｲﾙ名=" + strSocFile
        Write_Log("ReMakeRecvFile", strMsg)
        lblResultMsg.Text = strMsg
        subMoveToBackDir(strSocFile, True)
        Call MyMsgBox("■異常ﾃﾞｰﾀ。１行の桁数不正", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        gobjHandy.gudtData.intRESULT = clsHandy_History.Result.FILE_ERR
        gobjHandy.gudtData.strMemo = "1行の桁数不正"
        If gblnAuto Then
            If gobjHandy.Insert() <> 1 Then
                Write_Log("ReMakeRecvFile", "■ HANDY_HISTORYﾃｰﾌﾞﾙ 書込失敗  ")
            End If
        End If
        strTargetFile = ""

        Return strTargetFile

    End Function

    ' 行ナンバーがバッティングするので時間順に ORDER BY
    Public Function ReMakeSortedHtALL(ByVal strFileName As String) As Boolean

        ' Builds the sort table, writes the merged lines to HtTarget.Sort and then replaces the
        ' input file with it, keeping a back-up copy. A file without A or B lines is reported as
        ' having no valid data and returns False, which makes Syori_HTdat move it to back-up.
        Dim strSorted As String = Path.Combine(gstrDirHandy, "HtTarget.Sort")
        Dim strMsg As String = ""

        SetColumns(gdtbSort)
        strMsg = MakeSortTable(strFileName, gdtbSort)

        If strMsg <> "" Then
            Call MyMsgBox(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            gobjCommDB.psbログ出力ERR(gstrPGMID, strMsg, Nothing)
            Return False
        End If
        ' MakeGroupingFile opens its output for append, so a leftover sorted file must be removed
        ' first.
        If My.Computer.FileSystem.FileExists(strSorted) Then
            My.Computer.FileSystem.DeleteFile(strSorted)
        End If

        If gdtbSort.Rows.Count = 0 Then
            strMsg = "有効なデータがありません。"
            Call MyMsgBox(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            gobjCommDB.psbログ出力ERR(gstrPGMID, strMsg, Nothing)
            Return False
        End If

        ' 区分、店、商品 等でまとめる
        strMsg = MakeGroupingFile(strSorted, gdtbSort)
        If strMsg <> "" Then
            Call MyMsgBox(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            gobjCommDB.psbログ出力ERR(gstrPGMID, strMsg, Nothing)
            Return False
        End If

        Try
            ' The input must be deleted before the sorted file can take its name; GetFileInfo
            ' still yields that name after the delete.
            My.Computer.FileSystem.DeleteFile(strFileName)
            Dim strBackUpFile As String
            Dim strOldFile As String = My.Computer.FileSystem.GetFileInfo(strFileName).Name
            ' The back-up name is Sort plus the input's name and is overwritten each time.
            strBackUpFile = Path.Combine(gstrDirHandy + C_DIR_BACK, "Sort" + strOldFile)
            ' ※上書きコピーされる
            My.Computer.FileSystem.CopyFile(strSorted, strBackUpFile, True)
            My.Computer.FileSystem.RenameFile(strSorted, strOldFile)
        Catch ex As Exception
            strMsg = "HtTarget.Sortからのリネームでエラーが発生しました。" + vbNewLine + ex.Message
            Call MyMsgBox(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            gobjCommDB.psbログ出力ERR(gstrPGMID, strMsg, Nothing)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Creates the sort table once: the caller passes the shared gdtbSort, so later files reuse it
    ''' and MakeSortTable only clears its rows. Columns follow the record layout with FLAG first and
    ''' idx last, and MakeGroupingFile relies on KOSU being column 6.
    ''' </summary>
    Private Sub SetColumns(ByRef dtbSort As DataTable)
        If dtbSort Is Nothing Then
            dtbSort = New DataTable()
            With dtbSort.Columns
                .Add("FLAG", GetType(String))
                .Add("KUBN", GetType(String))
                .Add("TENPO", GetType(String))
                .Add("HT_NUM", GetType(String))
                .Add("HANYOU", GetType(String))
                .Add("JAN", GetType(String))
                .Add("KOSU", GetType(String))

                .Add("YYMMDD", GetType(String))
                .Add("HHMMSS", GetType(String))
                .Add("TANTO", GetType(String))

                .Add("SIIRE", GetType(String))
                .Add("CYOUAI", GetType(String))
                .Add("GENKA", GetType(String))
                .Add("BAIKA", GetType(String))
                .Add("BUMON_FLG", GetType(String))
                .Add("URITAX", GetType(String))
                .Add("YOBI", GetType(String))
                .Add("BARCODE2", GetType(String))
                .Add("HINMEI", GetType(String))

                .Add("idx", GetType(Integer))


            End With
            ' idx comes first: packed kinds carry 0 and sort together by 号機, kind, date, shop, 汎用,
            ' supplier, 帳合先, JAN and time, while other rows keep file order through their rising
            ' idx and come after the packed ones.
            dtbSort.DefaultView.Sort = "IDX, HT_NUM, KUBN, YYMMDD, TENPO, HANYOU, SIIRE, CYOUAI, JAN, HHMMSS"
        End If
    End Sub

    ''' <summary>
    ''' Parses every line and keeps those flagged A or B, so lines flagged C or E do not reach the
    ''' sorted file that replaces the input. Kind 11 is stored as 10 so both stocktake kinds merge.
    ''' idx is the running row number, set to 0 for kinds whose packing switch is on and always for
    ''' 81 and 82. On an exception the message reports intRowCnt, the rows kept so far rather than
    ''' the lines read.
    ''' </summary>
    Private Function MakeSortTable(ByVal strFileName As String, ByRef dtbSort As DataTable) As String

        Dim newRow As DataRow

        Dim strMsg As String = ""
        Dim strRowData(17) As String
        Dim strRead1Line As String = ""
        Dim intRows As Integer = 0
        Dim intRowCnt As Integer = 0
        Dim str1stHead As String
        Dim int棚卸以降コード As Integer

        dtbSort.Clear()
        Try

            Using sr As New IO.StreamReader(strFileName, System.Text.Encoding.Default)
                Do While sr.Peek() <> -1
                    strRead1Line = sr.ReadLine()

                    ' FLAG 区分 TENPO HT_NUM HANYOU JAN KOSU YYMMDD HHMMSS TANTO SIIRE CYOUAI GENKA BAIKA BUMON_FLG
                    subToArrayHtFormat(strRead1Line, strRowData)
                    str1stHead = strRead1Line.Substring(0, 1)
                    If str1stHead = "A" Or str1stHead = "B" Then
                        newRow = dtbSort.NewRow()
                        If strRowData(0) = "11" Then strRowData(0) = "10"
                        newRow("FLAG") = str1stHead
                        newRow("KUBN") = strRowData(0)
                        newRow("TENPO") = strRowData(1)
                        newRow("HT_NUM") = strRowData(2)
                        newRow("HANYOU") = strRowData(3)
                        newRow("JAN") = strRowData(4)
                        newRow("KOSU") = strRowData(5)
                        newRow("YYMMDD") = strRowData(6)
                        newRow("HHMMSS") = strRowData(7)
                        newRow("TANTO") = strRowData(8)
                        newRow("SIIRE") = ""
                        newRow("CYOUAI") = ""
                        newRow("GENKA") = ""
                        newRow("BAIKA") = ""
                        newRow("BUMON_FLG") = ""
                        If Len(strRowData(9)) > 0 Then newRow("SIIRE") = strRowData(9)
                        If Len(strRowData(10)) > 0 Then newRow("CYOUAI") = strRowData(10)
                        If Len(strRowData(11)) > 0 Then newRow("GENKA") = strRowData(11)
                        If Len(strRowData(12)) > 0 Then newRow("BAIKA") = strRowData(12)
                        If Len(strRowData(13)) > 0 Then newRow("BUMON_FLG") = strRowData(13)
                        newRow("URITAX") = ""
                        newRow("YOBI") = ""
                        newRow("BARCODE2") = ""
                        newRow("HINMEI") = ""

                        If Len(strRowData(14)) > 0 Then newRow("URITAX") = strRowData(14)
                        If Len(strRowData(15)) > 0 Then newRow("YOBI") = strRowData(15)
                        If Len(strRowData(16)) > 0 Then newRow("BARCODE2") = strRowData(16)
                        If Len(strRowData(17)) > 0 Then newRow("HINMEI") = strRowData(17)

                        intRows += 1
                        int棚卸以降コード = intRows
                        Select Case newRow("KUBN").ToString
                            Case "10", "11"
                                If gblnPack棚卸 Then
                                    int棚卸以降コード = 0
                                End If
                            Case "20"
                                If gblnPack発注 Then
                                    int棚卸以降コード = 0
                                End If
                            Case "21", "22", "28", "29", "23"
                                If gblnPack仕入 Then
                                    int棚卸以降コード = 0
                                End If
                            Case "30"
                                If gblnPack売変 Then
                                    int棚卸以降コード = 0
                                End If
                            Case "40", "41"
                                If gblnPack移動 Then
                                    int棚卸以降コード = 0
                                End If
                            Case "50", "53"
                                If gblnPack返品 Then
                                    int棚卸以降コード = 0
                                End If
                            Case "91"
                                If gblnPack廃棄 Then
                                    int棚卸以降コード = 0
                                End If
                            Case "81", "82"
                                int棚卸以降コード = 0
                        End Select
                        newRow("idx") = int棚卸以降コード
                        intRowCnt += 1


                        dtbSort.Rows.Add(newRow)
                    End If

                Loop

            End Using

        Catch ex As Exception
            strMsg = "データのソートでエラーが発生しました。 " + intRowCnt.ToString + "行目" & vbCrLf & ex.Message
        End Try
        Return strMsg

    End Function


    ''' <summary>
    ''' Walks the sorted view and writes one line per group. For packed kinds, consecutive rows with
    ''' the same key (kind, shop, 号機, 汎用, JAN, date, 担当, supplier, 帳合先, cost, price, 部門FLG) merge
    ''' into one line whose quantity is their sum, and the other columns come from the group's last
    ''' row. Unpacked rows are written one each. A line is written when the next row begins, so the
    ''' last one is written after the loop.
    ''' </summary>
    Private Function MakeGroupingFile(ByVal strFileName As String, ByRef dtbSort As DataTable) As String

        Dim strRowData As String = ""
        Dim strMsg As String = ""
        Dim strSaveKey As String = ""
        Dim strLineKey As String = ""
        Dim decRow計 As Decimal = 0
        Dim blnIsKeyBreak1 As Boolean = False
        Dim blnIsFirstRow As Boolean = True
        Dim BYTENUM As Integer
        Dim decRowNum As Decimal = 0
        Dim dr As DataRowView

        Try
            Using sw As New System.IO.StreamWriter(strFileName, True, System.Text.Encoding.Default)

                For Each dr In dtbSort.DefaultView

                    blnIsKeyBreak1 = False

                    ' Kinds 23, 28, 29 and 53 are not listed here, so they are written one line
                    ' per row, while their idx of 0 from MakeSortTable still sorts them among the
                    ' packed rows.
                    Select Case dr("KUBN").ToString
                        Case "10", "11"
                            If gblnPack棚卸 Then
                                blnIsKeyBreak1 = True
                            End If

                        Case "20"
                            If gblnPack発注 Then
                                blnIsKeyBreak1 = True
                            End If

                        Case "21", "22"
                            If gblnPack仕入 Then
                                blnIsKeyBreak1 = True
                            End If

                        Case "30"
                            If gblnPack売変 Then
                                blnIsKeyBreak1 = True
                            End If

                        Case "40", "41"
                            If gblnPack移動 Then
                                blnIsKeyBreak1 = True
                            End If

                        Case "50"
                            If gblnPack返品 Then
                                blnIsKeyBreak1 = True
                            End If

                        Case "91"
                            If gblnPack廃棄 Then
                                blnIsKeyBreak1 = True
                            End If

                        Case "81", "82"
                            blnIsKeyBreak1 = True
                    End Select

                    ' まとめるためのキー
                    strLineKey = ""
                    strLineKey &= dr("KUBN").ToString
                    strLineKey &= dr("TENPO").ToString
                    strLineKey &= dr("HT_NUM").ToString
                    strLineKey &= dr("HANYOU").ToString
                    strLineKey &= dr("JAN").ToString

                    strLineKey &= dr("YYMMDD").ToString
                    strLineKey &= dr("TANTO").ToString

                    strLineKey &= dr("SIIRE").ToString
                    strLineKey &= dr("CYOUAI").ToString
                    strLineKey &= dr("GENKA").ToString
                    strLineKey &= dr("BAIKA").ToString
                    strLineKey &= dr("BUMON_FLG").ToString

                    ' Nothing is written for the first row; for packed kinds the pending line is
                    ' written only when the key changes, and for other rows before every new row.
                    If blnIsFirstRow = False Then
                        If blnIsKeyBreak1 = True Then
                            If strSaveKey <> strLineKey Then
                                sw.WriteLine(strRowData)
                                decRow計 = 0
                            End If
                        Else
                            sw.WriteLine(strRowData)
                            decRow計 = 0
                        End If
                    End If
                    blnIsFirstRow = False
                    strSaveKey = strLineKey

                    ' 9999 を越えるか、否かのチェック
                    decRowNum = decRow計 + CDec(dr("KOSU"))
                    If decRowNum > 9999 Or decRowNum < -9999 Then
                        sw.WriteLine(strRowData)
                        decRow計 = 0
                    End If
                    decRow計 += CDec(dr("KOSU"))
                    ' With gintPackType 1 the quantity becomes the row's sign, 1, -1 or 0, instead
                    ' of a sum.
                    If gintPackType = 1 Then
                        decRow計 = 0
                        If CDec(dr("KOSU")) > 0 Then
                            decRow計 = 1
                        ElseIf CDec(dr("KOSU")) < 0 Then
                            decRow計 = -1
                        End If
                    End If

                    strRowData = ""
                    For BYTENUM = 0 To dtbSort.Columns.Count - 1
                        ' The quantity always takes seven characters with an explicit sign: 12
                        ' becomes +0012.0 and -3 becomes -0003.0; the literal + pattern is used
                        ' only for values of zero or more.
                        If BYTENUM = 6 Then
                            ' 数量は桁数を確保する
                            If decRow計 < 0 Then
                                strRowData = strRowData & decRow計.ToString("0000.0")
                            Else
                                strRowData = strRowData & decRow計.ToString("+0000.0")
                            End If
                        Else
                            ' idx is skipped, so the line is FLAG followed by the fields in record
                            ' order, the same layout subToArrayHtFormat reads.
                            If dtbSort.Columns(BYTENUM).ColumnName = "idx" Then Continue For
                            strRowData = strRowData & dr(BYTENUM).ToString
                        End If
                    Next

                Next
                ' Writes the last pending line; ReMakeSortedHtALL has already rejected an empty
                ' table, so at least one row has been built by now.
                sw.WriteLine(strRowData)
            End Using
        Catch ex As Exception
            strMsg = "データファイルの変換でエラーが発生しました。" & vbCrLf & ex.Message
            Return strMsg
        End Try

        Return ""

    End Function

End Class
