<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form監視
    Inherits System.Windows.Forms.Form

    'Form は Dispose をオーバーライドしてコンポーネントの一覧をクリーンアップします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.Label2 = New System.Windows.Forms.Label
        Me.lbl状態 = New System.Windows.Forms.Label
        Me.pnl履歴 = New System.Windows.Forms.Panel
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.btn更新 = New Controls.ButtonExi
        Me.btn履歴表示 = New Controls.ButtonExi
        Me.btn確認全解除 = New Controls.ButtonExi
        Me.dtpTo = New System.Windows.Forms.DateTimePicker
        Me.btn確認全選択 = New Controls.ButtonExi
        Me.txt表示範囲To = New Controls.TextBoxEx
        Me.dtpFrom = New System.Windows.Forms.DateTimePicker
        Me.txt表示範囲From = New Controls.TextBoxEx
        Me.chk登録エラーなしも表示 = New System.Windows.Forms.CheckBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.chk確認済みも表示 = New System.Windows.Forms.CheckBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.dgvログ = New System.Windows.Forms.DataGridView
        Me.colDataID = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colkakunin = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.colDate = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDataOK = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDataLError = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDataRError = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDir = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.btn監視中止 = New Controls.ButtonExi
        Me.lbl異動データファイル = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tmr監視 = New System.Windows.Forms.Timer(Me.components)
        Me.tmrWait = New System.Windows.Forms.Timer(Me.components)
        Me.pnl履歴.SuspendLayout()
        CType(Me.dgvログ, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(12, 29)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(136, 16)
        Me.Label2.TabIndex = 177
        Me.Label2.Text = "異動データファイル"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl状態
        '
        Me.lbl状態.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl状態.BackColor = System.Drawing.SystemColors.Control
        Me.lbl状態.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl状態.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl状態.Location = New System.Drawing.Point(15, 62)
        Me.lbl状態.Name = "lbl状態"
        Me.lbl状態.Size = New System.Drawing.Size(735, 61)
        Me.lbl状態.TabIndex = 176
        Me.lbl状態.Text = "異動データファイルの監視中です"
        Me.lbl状態.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnl履歴
        '
        Me.pnl履歴.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl履歴.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.pnl履歴.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnl履歴.Controls.Add(Me.TextBox1)
        Me.pnl履歴.Controls.Add(Me.btn更新)
        Me.pnl履歴.Controls.Add(Me.btn履歴表示)
        Me.pnl履歴.Controls.Add(Me.btn確認全解除)
        Me.pnl履歴.Controls.Add(Me.dtpTo)
        Me.pnl履歴.Controls.Add(Me.btn確認全選択)
        Me.pnl履歴.Controls.Add(Me.txt表示範囲To)
        Me.pnl履歴.Controls.Add(Me.dtpFrom)
        Me.pnl履歴.Controls.Add(Me.txt表示範囲From)
        Me.pnl履歴.Controls.Add(Me.chk登録エラーなしも表示)
        Me.pnl履歴.Controls.Add(Me.Label6)
        Me.pnl履歴.Controls.Add(Me.Label5)
        Me.pnl履歴.Controls.Add(Me.chk確認済みも表示)
        Me.pnl履歴.Controls.Add(Me.Label3)
        Me.pnl履歴.Controls.Add(Me.dgvログ)
        Me.pnl履歴.Location = New System.Drawing.Point(15, 199)
        Me.pnl履歴.Name = "pnl履歴"
        Me.pnl履歴.Size = New System.Drawing.Size(735, 401)
        Me.pnl履歴.TabIndex = 178
        '
        'TextBox1
        '
        Me.TextBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TextBox1.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(385, 348)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(338, 32)
        Me.TextBox1.TabIndex = 194
        Me.TextBox1.Text = "行のダブルクリックで当該行の取り込みファイルおよびログが表示されます。"
        '
        'btn更新
        '
        Me.btn更新.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btn更新.BackColor = System.Drawing.SystemColors.Control
        Me.btn更新.BackColorFocusOff = System.Drawing.SystemColors.Control
        Me.btn更新.BackColorFocusOn = System.Drawing.Color.Salmon
        Me.btn更新.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn更新.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn更新.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn更新.Location = New System.Drawing.Point(243, 353)
        Me.btn更新.Name = "btn更新"
        Me.btn更新.Size = New System.Drawing.Size(94, 36)
        Me.btn更新.TabIndex = 197
        Me.btn更新.Text = "更新"
        Me.ToolTip1.SetToolTip(Me.btn更新, "履歴の確認状態をDBに更新します。")
        Me.btn更新.UseVisualStyleBackColor = False
        '
        'btn履歴表示
        '
        Me.btn履歴表示.BackColor = System.Drawing.SystemColors.Control
        Me.btn履歴表示.BackColorFocusOff = System.Drawing.SystemColors.Control
        Me.btn履歴表示.BackColorFocusOn = System.Drawing.Color.Salmon
        Me.btn履歴表示.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn履歴表示.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn履歴表示.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn履歴表示.Location = New System.Drawing.Point(612, 34)
        Me.btn履歴表示.Name = "btn履歴表示"
        Me.btn履歴表示.Size = New System.Drawing.Size(111, 53)
        Me.btn履歴表示.TabIndex = 198
        Me.btn履歴表示.Text = "表示"
        Me.btn履歴表示.UseVisualStyleBackColor = False
        '
        'btn確認全解除
        '
        Me.btn確認全解除.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btn確認全解除.BackColor = System.Drawing.SystemColors.Control
        Me.btn確認全解除.BackColorFocusOff = System.Drawing.SystemColors.Control
        Me.btn確認全解除.BackColorFocusOn = System.Drawing.Color.Salmon
        Me.btn確認全解除.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn確認全解除.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn確認全解除.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn確認全解除.Location = New System.Drawing.Point(126, 353)
        Me.btn確認全解除.Name = "btn確認全解除"
        Me.btn確認全解除.Size = New System.Drawing.Size(94, 36)
        Me.btn確認全解除.TabIndex = 196
        Me.btn確認全解除.Text = "全解除"
        Me.btn確認全解除.UseVisualStyleBackColor = False
        '
        'dtpTo
        '
        Me.dtpTo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.dtpTo.CustomFormat = "yyyy/MM/dd"
        Me.dtpTo.Font = New System.Drawing.Font("Comic Sans MS", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpTo.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.dtpTo.Location = New System.Drawing.Point(495, 34)
        Me.dtpTo.Name = "dtpTo"
        Me.dtpTo.Size = New System.Drawing.Size(22, 30)
        Me.dtpTo.TabIndex = 192
        '
        'btn確認全選択
        '
        Me.btn確認全選択.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btn確認全選択.BackColor = System.Drawing.SystemColors.Control
        Me.btn確認全選択.BackColorFocusOff = System.Drawing.SystemColors.Control
        Me.btn確認全選択.BackColorFocusOn = System.Drawing.Color.Salmon
        Me.btn確認全選択.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn確認全選択.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn確認全選択.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn確認全選択.Location = New System.Drawing.Point(11, 353)
        Me.btn確認全選択.Name = "btn確認全選択"
        Me.btn確認全選択.Size = New System.Drawing.Size(94, 36)
        Me.btn確認全選択.TabIndex = 194
        Me.btn確認全選択.Text = "全選択"
        Me.btn確認全選択.UseVisualStyleBackColor = False
        '
        'txt表示範囲To
        '
        Me.txt表示範囲To.BackColorFocusOn = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txt表示範囲To.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txt表示範囲To.Font = New System.Drawing.Font("ＭＳ 明朝", 14.25!)
        Me.txt表示範囲To.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.txt表示範囲To.Location = New System.Drawing.Point(327, 36)
        Me.txt表示範囲To.MaxLength = 50
        Me.txt表示範囲To.Name = "txt表示範囲To"
        Me.txt表示範囲To.Size = New System.Drawing.Size(168, 26)
        Me.txt表示範囲To.TabIndex = 191
        Me.txt表示範囲To.Text = "H99/99/99"
        Me.txt表示範囲To.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txt表示範囲To.WordWrap = False
        '
        'dtpFrom
        '
        Me.dtpFrom.Cursor = System.Windows.Forms.Cursors.Hand
        Me.dtpFrom.CustomFormat = "yyyy/MM/dd"
        Me.dtpFrom.Font = New System.Drawing.Font("Comic Sans MS", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpFrom.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.dtpFrom.Location = New System.Drawing.Point(266, 34)
        Me.dtpFrom.Name = "dtpFrom"
        Me.dtpFrom.Size = New System.Drawing.Size(22, 30)
        Me.dtpFrom.TabIndex = 190
        '
        'txt表示範囲From
        '
        Me.txt表示範囲From.BackColorFocusOn = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txt表示範囲From.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txt表示範囲From.Font = New System.Drawing.Font("ＭＳ 明朝", 14.25!)
        Me.txt表示範囲From.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.txt表示範囲From.Location = New System.Drawing.Point(98, 36)
        Me.txt表示範囲From.MaxLength = 50
        Me.txt表示範囲From.Name = "txt表示範囲From"
        Me.txt表示範囲From.Size = New System.Drawing.Size(168, 26)
        Me.txt表示範囲From.TabIndex = 189
        Me.txt表示範囲From.Text = "H99/99/99"
        Me.txt表示範囲From.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txt表示範囲From.WordWrap = False
        '
        'chk登録エラーなしも表示
        '
        Me.chk登録エラーなしも表示.AutoSize = True
        Me.chk登録エラーなしも表示.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.chk登録エラーなしも表示.Location = New System.Drawing.Point(327, 68)
        Me.chk登録エラーなしも表示.Name = "chk登録エラーなしも表示"
        Me.chk登録エラーなしも表示.Size = New System.Drawing.Size(267, 20)
        Me.chk登録エラーなしも表示.TabIndex = 187
        Me.chk登録エラーなしも表示.Text = "登録エラーなしの履歴も表示する"
        Me.chk登録エラーなしも表示.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label6.Location = New System.Drawing.Point(20, 40)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(72, 16)
        Me.Label6.TabIndex = 185
        Me.Label6.Text = "表示範囲"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label5.Location = New System.Drawing.Point(296, 43)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(25, 16)
        Me.Label5.TabIndex = 184
        Me.Label5.Text = "～"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chk確認済みも表示
        '
        Me.chk確認済みも表示.AutoSize = True
        Me.chk確認済みも表示.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.chk確認済みも表示.Location = New System.Drawing.Point(98, 68)
        Me.chk確認済みも表示.Name = "chk確認済みも表示"
        Me.chk確認済みも表示.Size = New System.Drawing.Size(219, 20)
        Me.chk確認済みも表示.TabIndex = 177
        Me.chk確認済みも表示.Text = "確認済みの履歴も表示する"
        Me.chk確認済みも表示.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label3.Location = New System.Drawing.Point(8, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(104, 16)
        Me.Label3.TabIndex = 176
        Me.Label3.Text = "自動取込履歴"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dgvログ
        '
        Me.dgvログ.AllowUserToAddRows = False
        Me.dgvログ.AllowUserToDeleteRows = False
        Me.dgvログ.AllowUserToOrderColumns = True
        Me.dgvログ.AllowUserToResizeRows = False
        Me.dgvログ.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvログ.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvログ.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvログ.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvログ.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colDataID, Me.colkakunin, Me.colDate, Me.colDataOK, Me.colDataLError, Me.colDataRError, Me.colDir})
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle5.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvログ.DefaultCellStyle = DataGridViewCellStyle5
        Me.dgvログ.Location = New System.Drawing.Point(11, 94)
        Me.dgvログ.MultiSelect = False
        Me.dgvログ.Name = "dgvログ"
        Me.dgvログ.RowHeadersVisible = False
        Me.dgvログ.RowHeadersWidth = 30
        Me.dgvログ.RowTemplate.Height = 21
        Me.dgvログ.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvログ.Size = New System.Drawing.Size(712, 248)
        Me.dgvログ.StandardTab = True
        Me.dgvログ.TabIndex = 173
        '
        'colDataID
        '
        Me.colDataID.HeaderText = "データID"
        Me.colDataID.Name = "colDataID"
        Me.colDataID.Visible = False
        '
        'colkakunin
        '
        Me.colkakunin.HeaderText = "確認"
        Me.colkakunin.Name = "colkakunin"
        Me.colkakunin.Width = 23
        '
        'colDate
        '
        Me.colDate.HeaderText = "取込日時"
        Me.colDate.Name = "colDate"
        Me.colDate.ReadOnly = True
        Me.colDate.Width = 200
        '
        'colDataOK
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colDataOK.DefaultCellStyle = DataGridViewCellStyle2
        Me.colDataOK.HeaderText = "正常件数"
        Me.colDataOK.Name = "colDataOK"
        Me.colDataOK.ReadOnly = True
        Me.colDataOK.Width = 90
        '
        'colDataLError
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colDataLError.DefaultCellStyle = DataGridViewCellStyle3
        Me.colDataLError.HeaderText = "論理ｴﾗｰ件数"
        Me.colDataLError.Name = "colDataLError"
        Me.colDataLError.ReadOnly = True
        Me.colDataLError.Width = 90
        '
        'colDataRError
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colDataRError.DefaultCellStyle = DataGridViewCellStyle4
        Me.colDataRError.HeaderText = "登録ｴﾗｰ件数"
        Me.colDataRError.Name = "colDataRError"
        Me.colDataRError.ReadOnly = True
        Me.colDataRError.Width = 90
        '
        'colDir
        '
        Me.colDir.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDir.FillWeight = 300.0!
        Me.colDir.HeaderText = "取込ファイル・ログ保存先"
        Me.colDir.Name = "colDir"
        Me.colDir.ReadOnly = True
        '
        'btn監視中止
        '
        Me.btn監視中止.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btn監視中止.BackColor = System.Drawing.SystemColors.Control
        Me.btn監視中止.BackColorFocusOff = System.Drawing.SystemColors.Control
        Me.btn監視中止.BackColorFocusOn = System.Drawing.Color.Salmon
        Me.btn監視中止.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn監視中止.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn監視中止.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn監視中止.Location = New System.Drawing.Point(315, 137)
        Me.btn監視中止.Name = "btn監視中止"
        Me.btn監視中止.Size = New System.Drawing.Size(133, 44)
        Me.btn監視中止.TabIndex = 179
        Me.btn監視中止.Text = "監視中止"
        Me.btn監視中止.UseVisualStyleBackColor = False
        '
        'lbl異動データファイル
        '
        Me.lbl異動データファイル.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl異動データファイル.BackColor = System.Drawing.Color.White
        Me.lbl異動データファイル.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl異動データファイル.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl異動データファイル.Location = New System.Drawing.Point(157, 22)
        Me.lbl異動データファイル.Name = "lbl異動データファイル"
        Me.lbl異動データファイル.Size = New System.Drawing.Size(593, 29)
        Me.lbl異動データファイル.TabIndex = 193
        Me.lbl異動データファイル.Text = "C:\異動データ\idou.txt"
        Me.lbl異動データファイル.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tmrWait
        '
        Me.tmrWait.Interval = 1000
        '
        'Form監視
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(765, 612)
        Me.Controls.Add(Me.lbl異動データファイル)
        Me.Controls.Add(Me.btn監視中止)
        Me.Controls.Add(Me.pnl履歴)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lbl状態)
        Me.Name = "Form監視"
        Me.Text = "監視"
        Me.pnl履歴.ResumeLayout(False)
        Me.pnl履歴.PerformLayout()
        CType(Me.dgvログ, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lbl状態 As System.Windows.Forms.Label
    Friend WithEvents pnl履歴 As System.Windows.Forms.Panel
    Friend WithEvents chk登録エラーなしも表示 As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents chk確認済みも表示 As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents dgvログ As System.Windows.Forms.DataGridView
    Friend WithEvents dtpTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents txt表示範囲To As Controls.TextBoxEx
    Friend WithEvents dtpFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents txt表示範囲From As Controls.TextBoxEx
    Friend WithEvents btn監視中止 As Controls.ButtonExi
    Friend WithEvents lbl異動データファイル As System.Windows.Forms.Label
    Friend WithEvents btn履歴表示 As Controls.ButtonExi
    Friend WithEvents btn確認全選択 As Controls.ButtonExi
    Friend WithEvents btn確認全解除 As Controls.ButtonExi
    Friend WithEvents btn更新 As Controls.ButtonExi
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tmr監視 As System.Windows.Forms.Timer
    Friend WithEvents tmrWait As System.Windows.Forms.Timer
    Friend WithEvents colDataID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colkakunin As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colDate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDataOK As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDataLError As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDataRError As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDir As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
End Class
