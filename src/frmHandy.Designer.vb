<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHandy
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lblCircle = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btn実行 = New System.Windows.Forms.Button()
        Me.NnsTxt処理日付 = New NnsTextBox.NnsTextBox()
        Me.lbl処理日付 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.grpURIdat = New System.Windows.Forms.GroupBox()
        Me.lbl書込失敗件数_売上 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lbl内容不正件数_売上 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.lbl対象件数_売上 = New System.Windows.Forms.Label()
        Me.grpHTdat = New System.Windows.Forms.GroupBox()
        Me.lbl書込失敗件数 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lbl内容不正件数 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lbl対象件数 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lblResultMsg = New System.Windows.Forms.Label()
        Me.lbl実行結果 = New System.Windows.Forms.Label()
        Me.lbl正常更新 = New System.Windows.Forms.Label()
        Me.lbl正常件数 = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlGrid = New System.Windows.Forms.Panel()
        Me.dgvFileInfo = New System.Windows.Forms.DataGridView()
        Me.Kakeritu = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Tenpo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Tanaorosi = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Hacyu = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Henpin = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Kenpin = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IdoOut = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IdoIn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Uriage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Etc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Recv = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Panel1.SuspendLayout()
        Me.grpURIdat.SuspendLayout()
        Me.grpHTdat.SuspendLayout()
        Me.pnlGrid.SuspendLayout()
        CType(Me.dgvFileInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblCircle
        '
        Me.lblCircle.AutoSize = True
        Me.lblCircle.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblCircle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblCircle.Location = New System.Drawing.Point(8, 12)
        Me.lblCircle.Name = "lblCircle"
        Me.lblCircle.Size = New System.Drawing.Size(20, 13)
        Me.lblCircle.TabIndex = 11
        Me.lblCircle.Text = "●"
        Me.lblCircle.Visible = False
        '
        'btnClose
        '
        Me.btnClose.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnClose.Location = New System.Drawing.Point(160, 644)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(104, 32)
        Me.btnClose.TabIndex = 1016
        Me.btnClose.Text = "F3. 閉じる"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btn実行
        '
        Me.btn実行.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn実行.Location = New System.Drawing.Point(464, 644)
        Me.btn実行.Name = "btn実行"
        Me.btn実行.Size = New System.Drawing.Size(104, 32)
        Me.btn実行.TabIndex = 1015
        Me.btn実行.Text = "F5. 実行"
        Me.btn実行.UseVisualStyleBackColor = True
        '
        'NnsTxt処理日付
        '
        Me.NnsTxt処理日付.Font = New System.Drawing.Font("ＭＳ ゴシック", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.NnsTxt処理日付.Location = New System.Drawing.Point(268, 240)
        Me.NnsTxt処理日付.Name = "NnsTxt処理日付"
        Me.NnsTxt処理日付.NnsCharMode = NnsTextBox.NnsTextBox.CHAR_MODE.DEFAULT
        Me.NnsTxt処理日付.NnsDecimal = 0
        Me.NnsTxt処理日付.NnsDefault = ""
        Me.NnsTxt処理日付.NnsErrValue = False
        Me.NnsTxt処理日付.NnsExitCheck = True
        Me.NnsTxt処理日付.NnsFormat = ""
        Me.NnsTxt処理日付.NnsMaxByte = CType(32767, Short)
        Me.NnsTxt処理日付.NnsMaxValue = New Decimal(New Integer() {99999999, 0, 0, 0})
        Me.NnsTxt処理日付.NnsMinValue = New Decimal(New Integer() {0, 0, 0, 0})
        Me.NnsTxt処理日付.NnsMode = NnsTextBox.NnsTextBox.USE_MODE.DATE
        Me.NnsTxt処理日付.NnsMsg = "入力の日付が正しくありません"
        Me.NnsTxt処理日付.NnsNextFocus = True
        Me.NnsTxt処理日付.NnsOnlyChar = ""
        Me.NnsTxt処理日付.NnsSelAll = True
        Me.NnsTxt処理日付.Nnsﾏｲﾅｽ = False
        Me.NnsTxt処理日付.Size = New System.Drawing.Size(136, 26)
        Me.NnsTxt処理日付.TabIndex = 1017
        Me.NnsTxt処理日付.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lbl処理日付
        '
        Me.lbl処理日付.AutoSize = True
        Me.lbl処理日付.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl処理日付.Location = New System.Drawing.Point(164, 244)
        Me.lbl処理日付.Name = "lbl処理日付"
        Me.lbl処理日付.Size = New System.Drawing.Size(85, 19)
        Me.lbl処理日付.TabIndex = 1018
        Me.lbl処理日付.Text = "処理日付"
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.grpURIdat)
        Me.Panel1.Controls.Add(Me.grpHTdat)
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Controls.Add(Me.lblResultMsg)
        Me.Panel1.Location = New System.Drawing.Point(24, 300)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(632, 316)
        Me.Panel1.TabIndex = 1019
        '
        'grpURIdat
        '
        Me.grpURIdat.BackColor = System.Drawing.SystemColors.Control
        Me.grpURIdat.Controls.Add(Me.lbl書込失敗件数_売上)
        Me.grpURIdat.Controls.Add(Me.Label9)
        Me.grpURIdat.Controls.Add(Me.lbl内容不正件数_売上)
        Me.grpURIdat.Controls.Add(Me.Label11)
        Me.grpURIdat.Controls.Add(Me.Label12)
        Me.grpURIdat.Controls.Add(Me.lbl対象件数_売上)
        Me.grpURIdat.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpURIdat.Location = New System.Drawing.Point(328, 8)
        Me.grpURIdat.Name = "grpURIdat"
        Me.grpURIdat.Size = New System.Drawing.Size(280, 156)
        Me.grpURIdat.TabIndex = 21
        Me.grpURIdat.TabStop = False
        Me.grpURIdat.Text = "売上データ"
        '
        'lbl書込失敗件数_売上
        '
        Me.lbl書込失敗件数_売上.BackColor = System.Drawing.Color.White
        Me.lbl書込失敗件数_売上.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl書込失敗件数_売上.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl書込失敗件数_売上.Location = New System.Drawing.Point(160, 112)
        Me.lbl書込失敗件数_売上.Name = "lbl書込失敗件数_売上"
        Me.lbl書込失敗件数_売上.Size = New System.Drawing.Size(96, 32)
        Me.lbl書込失敗件数_売上.TabIndex = 15
        Me.lbl書込失敗件数_売上.Text = "1234"
        Me.lbl書込失敗件数_売上.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label9.Location = New System.Drawing.Point(24, 80)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(129, 19)
        Me.Label9.TabIndex = 12
        Me.Label9.Text = "内容不正 件数"
        '
        'lbl内容不正件数_売上
        '
        Me.lbl内容不正件数_売上.BackColor = System.Drawing.Color.White
        Me.lbl内容不正件数_売上.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl内容不正件数_売上.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl内容不正件数_売上.Location = New System.Drawing.Point(160, 72)
        Me.lbl内容不正件数_売上.Name = "lbl内容不正件数_売上"
        Me.lbl内容不正件数_売上.Size = New System.Drawing.Size(96, 32)
        Me.lbl内容不正件数_売上.TabIndex = 13
        Me.lbl内容不正件数_売上.Text = "1234"
        Me.lbl内容不正件数_売上.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label11.Location = New System.Drawing.Point(64, 40)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(85, 19)
        Me.Label11.TabIndex = 17
        Me.Label11.Text = "対象件数"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label12.Location = New System.Drawing.Point(24, 116)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(129, 19)
        Me.Label12.TabIndex = 14
        Me.Label12.Text = "書込失敗 件数"
        '
        'lbl対象件数_売上
        '
        Me.lbl対象件数_売上.BackColor = System.Drawing.Color.White
        Me.lbl対象件数_売上.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl対象件数_売上.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl対象件数_売上.Location = New System.Drawing.Point(160, 32)
        Me.lbl対象件数_売上.Name = "lbl対象件数_売上"
        Me.lbl対象件数_売上.Size = New System.Drawing.Size(96, 32)
        Me.lbl対象件数_売上.TabIndex = 16
        Me.lbl対象件数_売上.Text = "1234"
        Me.lbl対象件数_売上.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'grpHTdat
        '
        Me.grpHTdat.BackColor = System.Drawing.SystemColors.Control
        Me.grpHTdat.Controls.Add(Me.lbl書込失敗件数)
        Me.grpHTdat.Controls.Add(Me.Label4)
        Me.grpHTdat.Controls.Add(Me.lbl内容不正件数)
        Me.grpHTdat.Controls.Add(Me.Label2)
        Me.grpHTdat.Controls.Add(Me.Label5)
        Me.grpHTdat.Controls.Add(Me.lbl対象件数)
        Me.grpHTdat.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpHTdat.Location = New System.Drawing.Point(16, 8)
        Me.grpHTdat.Name = "grpHTdat"
        Me.grpHTdat.Size = New System.Drawing.Size(280, 156)
        Me.grpHTdat.TabIndex = 20
        Me.grpHTdat.TabStop = False
        Me.grpHTdat.Text = "収集データ "
        '
        'lbl書込失敗件数
        '
        Me.lbl書込失敗件数.BackColor = System.Drawing.Color.White
        Me.lbl書込失敗件数.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl書込失敗件数.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl書込失敗件数.Location = New System.Drawing.Point(160, 112)
        Me.lbl書込失敗件数.Name = "lbl書込失敗件数"
        Me.lbl書込失敗件数.Size = New System.Drawing.Size(96, 32)
        Me.lbl書込失敗件数.TabIndex = 15
        Me.lbl書込失敗件数.Text = "1234"
        Me.lbl書込失敗件数.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label4.Location = New System.Drawing.Point(24, 80)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(129, 19)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "内容不正 件数"
        '
        'lbl内容不正件数
        '
        Me.lbl内容不正件数.BackColor = System.Drawing.Color.White
        Me.lbl内容不正件数.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl内容不正件数.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl内容不正件数.Location = New System.Drawing.Point(160, 72)
        Me.lbl内容不正件数.Name = "lbl内容不正件数"
        Me.lbl内容不正件数.Size = New System.Drawing.Size(96, 32)
        Me.lbl内容不正件数.TabIndex = 13
        Me.lbl内容不正件数.Text = "1234"
        Me.lbl内容不正件数.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(64, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 19)
        Me.Label2.TabIndex = 17
        Me.Label2.Text = "対象件数"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label5.Location = New System.Drawing.Point(24, 116)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(129, 19)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "書込失敗 件数"
        '
        'lbl対象件数
        '
        Me.lbl対象件数.BackColor = System.Drawing.Color.White
        Me.lbl対象件数.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl対象件数.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl対象件数.Location = New System.Drawing.Point(160, 32)
        Me.lbl対象件数.Name = "lbl対象件数"
        Me.lbl対象件数.Size = New System.Drawing.Size(96, 32)
        Me.lbl対象件数.TabIndex = 16
        Me.lbl対象件数.Text = "1234"
        Me.lbl対象件数.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label7.Location = New System.Drawing.Point(24, 172)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(62, 15)
        Me.Label7.TabIndex = 19
        Me.Label7.Text = "メッセージ"
        '
        'lblResultMsg
        '
        Me.lblResultMsg.BackColor = System.Drawing.Color.White
        Me.lblResultMsg.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblResultMsg.ForeColor = System.Drawing.Color.Blue
        Me.lblResultMsg.Location = New System.Drawing.Point(16, 192)
        Me.lblResultMsg.Name = "lblResultMsg"
        Me.lblResultMsg.Size = New System.Drawing.Size(596, 112)
        Me.lblResultMsg.TabIndex = 18
        Me.lblResultMsg.Text = "受信データをデータベースへ取込み中 ・・・"
        Me.lblResultMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl実行結果
        '
        Me.lbl実行結果.AutoSize = True
        Me.lbl実行結果.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl実行結果.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lbl実行結果.Location = New System.Drawing.Point(44, 280)
        Me.lbl実行結果.Name = "lbl実行結果"
        Me.lbl実行結果.Size = New System.Drawing.Size(76, 16)
        Me.lbl実行結果.TabIndex = 1020
        Me.lbl実行結果.Text = "実行結果"
        '
        'lbl正常更新
        '
        Me.lbl正常更新.AutoSize = True
        Me.lbl正常更新.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl正常更新.Location = New System.Drawing.Point(498, 226)
        Me.lbl正常更新.Name = "lbl正常更新"
        Me.lbl正常更新.Size = New System.Drawing.Size(129, 19)
        Me.lbl正常更新.TabIndex = 1022
        Me.lbl正常更新.Text = "正常更新 件数"
        Me.lbl正常更新.Visible = False
        '
        'lbl正常件数
        '
        Me.lbl正常件数.BackColor = System.Drawing.Color.White
        Me.lbl正常件数.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl正常件数.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl正常件数.Location = New System.Drawing.Point(522, 250)
        Me.lbl正常件数.Name = "lbl正常件数"
        Me.lbl正常件数.Size = New System.Drawing.Size(96, 32)
        Me.lbl正常件数.TabIndex = 1021
        Me.lbl正常件数.Text = "1234"
        Me.lbl正常件数.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lbl正常件数.Visible = False
        '
        'lblTitle
        '
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTitle.Font = New System.Drawing.Font("MS UI Gothic", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTitle.ForeColor = System.Drawing.Color.Blue
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(806, 36)
        Me.lblTitle.TabIndex = 1023
        Me.lblTitle.Text = "受信データを 本部のデータベースへ送信します"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlGrid
        '
        Me.pnlGrid.Controls.Add(Me.dgvFileInfo)
        Me.pnlGrid.Controls.Add(Me.Label8)
        Me.pnlGrid.Controls.Add(Me.Label6)
        Me.pnlGrid.Location = New System.Drawing.Point(4, 48)
        Me.pnlGrid.Name = "pnlGrid"
        Me.pnlGrid.Size = New System.Drawing.Size(796, 176)
        Me.pnlGrid.TabIndex = 1024
        '
        'dgvFileInfo
        '
        Me.dgvFileInfo.AllowUserToAddRows = False
        Me.dgvFileInfo.AllowUserToResizeColumns = False
        Me.dgvFileInfo.AllowUserToResizeRows = False
        Me.dgvFileInfo.BackgroundColor = System.Drawing.SystemColors.ControlLightLight
        Me.dgvFileInfo.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFileInfo.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Kakeritu, Me.Tenpo, Me.Tanaorosi, Me.Hacyu, Me.Henpin, Me.Kenpin, Me.IdoOut, Me.IdoIn, Me.Uriage, Me.Etc, Me.Recv})
        Me.dgvFileInfo.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dgvFileInfo.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.dgvFileInfo.Location = New System.Drawing.Point(8, 44)
        Me.dgvFileInfo.MultiSelect = False
        Me.dgvFileInfo.Name = "dgvFileInfo"
        Me.dgvFileInfo.RowHeadersVisible = False
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle2.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.dgvFileInfo.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.dgvFileInfo.RowTemplate.Height = 21
        Me.dgvFileInfo.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvFileInfo.Size = New System.Drawing.Size(780, 128)
        Me.dgvFileInfo.TabIndex = 0
        '
        'Kakeritu
        '
        Me.Kakeritu.HeaderText = "掛率%"
        Me.Kakeritu.MaxInputLength = 3
        Me.Kakeritu.Name = "Kakeritu"
        Me.Kakeritu.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Kakeritu.Width = 60
        '
        'Tenpo
        '
        Me.Tenpo.HeaderText = "店番"
        Me.Tenpo.Name = "Tenpo"
        Me.Tenpo.ReadOnly = True
        Me.Tenpo.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Tenpo.Width = 60
        '
        'Tanaorosi
        '
        Me.Tanaorosi.HeaderText = "棚卸"
        Me.Tanaorosi.Name = "Tanaorosi"
        Me.Tanaorosi.ReadOnly = True
        Me.Tanaorosi.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Tanaorosi.Width = 60
        '
        'Hacyu
        '
        Me.Hacyu.HeaderText = "発注"
        Me.Hacyu.Name = "Hacyu"
        Me.Hacyu.ReadOnly = True
        Me.Hacyu.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Hacyu.Width = 60
        '
        'Henpin
        '
        Me.Henpin.HeaderText = "返品"
        Me.Henpin.Name = "Henpin"
        Me.Henpin.ReadOnly = True
        Me.Henpin.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Henpin.Width = 60
        '
        'Kenpin
        '
        Me.Kenpin.HeaderText = "検品"
        Me.Kenpin.Name = "Kenpin"
        Me.Kenpin.ReadOnly = True
        Me.Kenpin.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Kenpin.Width = 60
        '
        'IdoOut
        '
        Me.IdoOut.HeaderText = "出庫"
        Me.IdoOut.Name = "IdoOut"
        Me.IdoOut.ReadOnly = True
        Me.IdoOut.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.IdoOut.Width = 60
        '
        'IdoIn
        '
        Me.IdoIn.HeaderText = "入庫"
        Me.IdoIn.Name = "IdoIn"
        Me.IdoIn.ReadOnly = True
        Me.IdoIn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.IdoIn.Width = 60
        '
        'Uriage
        '
        Me.Uriage.HeaderText = "売上"
        Me.Uriage.Name = "Uriage"
        Me.Uriage.ReadOnly = True
        Me.Uriage.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Uriage.Width = 60
        '
        'Etc
        '
        Me.Etc.HeaderText = "その他"
        Me.Etc.Name = "Etc"
        Me.Etc.ReadOnly = True
        Me.Etc.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Etc.Width = 60
        '
        'Recv
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Recv.DefaultCellStyle = DataGridViewCellStyle1
        Me.Recv.HeaderText = "受信日時"
        Me.Recv.Name = "Recv"
        Me.Recv.ReadOnly = True
        Me.Recv.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Recv.Width = 160
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label8.Location = New System.Drawing.Point(4, 24)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(457, 15)
        Me.Label8.TabIndex = 18
        Me.Label8.Text = "棚卸がある行は 掛率％を入力して下さい。 ゼロ％の場合も 0 を入力のこと。"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label6.Location = New System.Drawing.Point(4, 4)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(182, 15)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "次の受信ファイルを処理します"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(68, 620)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(532, 12)
        Me.ProgressBar1.TabIndex = 1025
        '
        'frmHandy
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(806, 683)
        Me.ControlBox = False
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.pnlGrid)
        Me.Controls.Add(Me.lblCircle)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lbl正常更新)
        Me.Controls.Add(Me.lbl正常件数)
        Me.Controls.Add(Me.lbl実行結果)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.NnsTxt処理日付)
        Me.Controls.Add(Me.lbl処理日付)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btn実行)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmHandy"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ハンディー受信データの本部送信"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.grpURIdat.ResumeLayout(False)
        Me.grpURIdat.PerformLayout()
        Me.grpHTdat.ResumeLayout(False)
        Me.grpHTdat.PerformLayout()
        Me.pnlGrid.ResumeLayout(False)
        Me.pnlGrid.PerformLayout()
        CType(Me.dgvFileInfo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblCircle As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btn実行 As System.Windows.Forms.Button
    Friend WithEvents NnsTxt処理日付 As NnsTextBox.NnsTextBox
    Friend WithEvents lbl処理日付 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lbl書込失敗件数_売上 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lbl内容不正件数_売上 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents lbl対象件数_売上 As System.Windows.Forms.Label
    Friend WithEvents lbl書込失敗件数 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lbl内容不正件数 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lbl対象件数 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblResultMsg As System.Windows.Forms.Label
    Friend WithEvents lbl実行結果 As System.Windows.Forms.Label
    Friend WithEvents lbl正常更新 As System.Windows.Forms.Label
    Friend WithEvents lbl正常件数 As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Public WithEvents dgvFileInfo As System.Windows.Forms.DataGridView
    Friend WithEvents Kakeritu As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Tenpo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Tanaorosi As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Hacyu As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Henpin As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Kenpin As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IdoOut As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IdoIn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Uriage As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Etc As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Recv As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents grpURIdat As System.Windows.Forms.GroupBox
    Public WithEvents grpHTdat As System.Windows.Forms.GroupBox
    Public WithEvents pnlGrid As System.Windows.Forms.Panel
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar

End Class
