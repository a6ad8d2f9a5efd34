<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEventLogView_DataGrid
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlTop = New System.Windows.Forms.Panel
        Me.cmdNextMM = New System.Windows.Forms.Button
        Me.cmdCurrentMM = New System.Windows.Forms.Button
        Me.cmdPreMM = New System.Windows.Forms.Button
        Me.dtpMM = New System.Windows.Forms.DateTimePicker
        Me.dtpYYYY = New System.Windows.Forms.DateTimePicker
        Me.lblDispYm = New System.Windows.Forms.Label
        Me.grpCopy = New System.Windows.Forms.GroupBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.txtSplitString = New System.Windows.Forms.TextBox
        Me.rbtnSplitString = New System.Windows.Forms.RadioButton
        Me.rbtnColon2Tab = New System.Windows.Forms.RadioButton
        Me.chkRound = New System.Windows.Forms.CheckBox
        Me.chkTime = New System.Windows.Forms.CheckBox
        Me.dtpHHmm = New System.Windows.Forms.DateTimePicker
        Me.cmdCopy = New System.Windows.Forms.Button
        Me.numMinutes = New System.Windows.Forms.NumericUpDown
        Me.rbtnBoth = New System.Windows.Forms.RadioButton
        Me.rbtnStartOnly = New System.Windows.Forms.RadioButton
        Me.rbtnEndOnly = New System.Windows.Forms.RadioButton
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.dgrid = New System.Windows.Forms.DataGrid
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel
        Me.Label1 = New System.Windows.Forms.Label
        Me.numStartID = New System.Windows.Forms.NumericUpDown
        Me.Label2 = New System.Windows.Forms.Label
        Me.numEndID = New System.Windows.Forms.NumericUpDown
        Me.pnlTop.SuspendLayout()
        Me.grpCopy.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.numMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.dgrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        CType(Me.numStartID, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numEndID, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.cmdNextMM)
        Me.pnlTop.Controls.Add(Me.cmdCurrentMM)
        Me.pnlTop.Controls.Add(Me.cmdPreMM)
        Me.pnlTop.Controls.Add(Me.dtpMM)
        Me.pnlTop.Controls.Add(Me.dtpYYYY)
        Me.pnlTop.Controls.Add(Me.lblDispYm)
        Me.pnlTop.Controls.Add(Me.grpCopy)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(747, 83)
        Me.pnlTop.TabIndex = 2
        '
        'cmdNextMM
        '
        Me.cmdNextMM.Location = New System.Drawing.Point(144, 36)
        Me.cmdNextMM.Name = "cmdNextMM"
        Me.cmdNextMM.Size = New System.Drawing.Size(60, 23)
        Me.cmdNextMM.TabIndex = 4
        Me.cmdNextMM.Text = "次月(+)"
        Me.cmdNextMM.UseVisualStyleBackColor = True
        '
        'cmdCurrentMM
        '
        Me.cmdCurrentMM.Location = New System.Drawing.Point(78, 36)
        Me.cmdCurrentMM.Name = "cmdCurrentMM"
        Me.cmdCurrentMM.Size = New System.Drawing.Size(60, 23)
        Me.cmdCurrentMM.TabIndex = 4
        Me.cmdCurrentMM.Text = "今月"
        Me.cmdCurrentMM.UseVisualStyleBackColor = True
        '
        'cmdPreMM
        '
        Me.cmdPreMM.Location = New System.Drawing.Point(12, 36)
        Me.cmdPreMM.Name = "cmdPreMM"
        Me.cmdPreMM.Size = New System.Drawing.Size(60, 23)
        Me.cmdPreMM.TabIndex = 4
        Me.cmdPreMM.Text = "前月(-)"
        Me.cmdPreMM.UseVisualStyleBackColor = True
        '
        'dtpMM
        '
        Me.dtpMM.CustomFormat = " MM月"
        Me.dtpMM.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpMM.Location = New System.Drawing.Point(140, 6)
        Me.dtpMM.Name = "dtpMM"
        Me.dtpMM.ShowUpDown = True
        Me.dtpMM.Size = New System.Drawing.Size(64, 19)
        Me.dtpMM.TabIndex = 0
        '
        'dtpYYYY
        '
        Me.dtpYYYY.CustomFormat = " yyyy年"
        Me.dtpYYYY.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpYYYY.Location = New System.Drawing.Point(66, 6)
        Me.dtpYYYY.Name = "dtpYYYY"
        Me.dtpYYYY.ShowUpDown = True
        Me.dtpYYYY.Size = New System.Drawing.Size(68, 19)
        Me.dtpYYYY.TabIndex = 0
        '
        'lblDispYm
        '
        Me.lblDispYm.Location = New System.Drawing.Point(6, 6)
        Me.lblDispYm.Name = "lblDispYm"
        Me.lblDispYm.Size = New System.Drawing.Size(75, 19)
        Me.lblDispYm.TabIndex = 3
        Me.lblDispYm.Text = "表示年月"
        Me.lblDispYm.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grpCopy
        '
        Me.grpCopy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpCopy.Controls.Add(Me.GroupBox2)
        Me.grpCopy.Controls.Add(Me.chkRound)
        Me.grpCopy.Controls.Add(Me.chkTime)
        Me.grpCopy.Controls.Add(Me.dtpHHmm)
        Me.grpCopy.Controls.Add(Me.cmdCopy)
        Me.grpCopy.Controls.Add(Me.numMinutes)
        Me.grpCopy.Location = New System.Drawing.Point(210, 0)
        Me.grpCopy.Name = "grpCopy"
        Me.grpCopy.Size = New System.Drawing.Size(537, 83)
        Me.grpCopy.TabIndex = 2
        Me.grpCopy.TabStop = False
        Me.grpCopy.Text = "月の勤務データをクリップボードにコピー"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtSplitString)
        Me.GroupBox2.Controls.Add(Me.rbtnSplitString)
        Me.GroupBox2.Controls.Add(Me.rbtnColon2Tab)
        Me.GroupBox2.Location = New System.Drawing.Point(308, 6)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(154, 71)
        Me.GroupBox2.TabIndex = 6
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "時：分の 区切り文字"
        '
        'txtSplitString
        '
        Me.txtSplitString.Location = New System.Drawing.Point(104, 18)
        Me.txtSplitString.Name = "txtSplitString"
        Me.txtSplitString.Size = New System.Drawing.Size(37, 19)
        Me.txtSplitString.TabIndex = 5
        Me.txtSplitString.Text = ":"
        Me.txtSplitString.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'rbtnSplitString
        '
        Me.rbtnSplitString.AutoSize = True
        Me.rbtnSplitString.Checked = True
        Me.rbtnSplitString.Location = New System.Drawing.Point(15, 18)
        Me.rbtnSplitString.Name = "rbtnSplitString"
        Me.rbtnSplitString.Size = New System.Drawing.Size(83, 16)
        Me.rbtnSplitString.TabIndex = 4
        Me.rbtnSplitString.TabStop = True
        Me.rbtnSplitString.Text = "任意の文字"
        Me.rbtnSplitString.UseVisualStyleBackColor = True
        '
        'rbtnColon2Tab
        '
        Me.rbtnColon2Tab.AutoSize = True
        Me.rbtnColon2Tab.Location = New System.Drawing.Point(15, 46)
        Me.rbtnColon2Tab.Name = "rbtnColon2Tab"
        Me.rbtnColon2Tab.Size = New System.Drawing.Size(101, 16)
        Me.rbtnColon2Tab.TabIndex = 4
        Me.rbtnColon2Tab.Text = "Tab(\t)にする"
        Me.rbtnColon2Tab.UseVisualStyleBackColor = True
        '
        'chkRound
        '
        Me.chkRound.Checked = True
        Me.chkRound.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRound.Location = New System.Drawing.Point(4, 45)
        Me.chkRound.Name = "chkRound"
        Me.chkRound.Size = New System.Drawing.Size(149, 32)
        Me.chkRound.TabIndex = 3
        Me.chkRound.Text = "丸めを有効にする(分)"
        '
        'chkTime
        '
        Me.chkTime.Checked = True
        Me.chkTime.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTime.Location = New System.Drawing.Point(4, 12)
        Me.chkTime.Name = "chkTime"
        Me.chkTime.Size = New System.Drawing.Size(222, 32)
        Me.chkTime.TabIndex = 3
        Me.chkTime.Text = "開始時刻を右記時間に揃えてコピー"
        '
        'dtpHHmm
        '
        Me.dtpHHmm.CustomFormat = "HH:mm"
        Me.dtpHHmm.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpHHmm.Location = New System.Drawing.Point(232, 18)
        Me.dtpHHmm.Name = "dtpHHmm"
        Me.dtpHHmm.ShowUpDown = True
        Me.dtpHHmm.Size = New System.Drawing.Size(66, 19)
        Me.dtpHHmm.TabIndex = 2
        Me.dtpHHmm.Value = New Date(2005, 5, 18, 9, 0, 0, 0)
        '
        'cmdCopy
        '
        Me.cmdCopy.Dock = System.Windows.Forms.DockStyle.Right
        Me.cmdCopy.Location = New System.Drawing.Point(464, 15)
        Me.cmdCopy.Name = "cmdCopy"
        Me.cmdCopy.Size = New System.Drawing.Size(70, 65)
        Me.cmdCopy.TabIndex = 1
        Me.cmdCopy.Text = "整形ログのCopy(&C)"
        '
        'numMinutes
        '
        Me.numMinutes.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.numMinutes.Location = New System.Drawing.Point(232, 52)
        Me.numMinutes.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.numMinutes.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numMinutes.Name = "numMinutes"
        Me.numMinutes.Size = New System.Drawing.Size(45, 19)
        Me.numMinutes.TabIndex = 5
        Me.numMinutes.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numMinutes.Value = New Decimal(New Integer() {15, 0, 0, 0})
        '
        'rbtnBoth
        '
        Me.rbtnBoth.Location = New System.Drawing.Point(3, 3)
        Me.rbtnBoth.Name = "rbtnBoth"
        Me.rbtnBoth.Size = New System.Drawing.Size(135, 20)
        Me.rbtnBoth.TabIndex = 4
        Me.rbtnBoth.Text = "両方（開始・終了）"
        '
        'rbtnStartOnly
        '
        Me.rbtnStartOnly.Location = New System.Drawing.Point(144, 3)
        Me.rbtnStartOnly.Name = "rbtnStartOnly"
        Me.rbtnStartOnly.Size = New System.Drawing.Size(102, 20)
        Me.rbtnStartOnly.TabIndex = 4
        Me.rbtnStartOnly.Text = "開始のみ表示"
        '
        'rbtnEndOnly
        '
        Me.rbtnEndOnly.Location = New System.Drawing.Point(252, 3)
        Me.rbtnEndOnly.Name = "rbtnEndOnly"
        Me.rbtnEndOnly.Size = New System.Drawing.Size(117, 20)
        Me.rbtnEndOnly.TabIndex = 4
        Me.rbtnEndOnly.Text = "終了の未表示"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.dgrid)
        Me.GroupBox1.Controls.Add(Me.FlowLayoutPanel1)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Location = New System.Drawing.Point(0, 83)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(747, 498)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "表示年月の生イベントログ抽出"
        '
        'dgrid
        '
        Me.dgrid.BackgroundColor = System.Drawing.Color.Lavender
        Me.dgrid.DataMember = ""
        Me.dgrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgrid.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.dgrid.Location = New System.Drawing.Point(3, 40)
        Me.dgrid.Name = "dgrid"
        Me.dgrid.ParentRowsVisible = False
        Me.dgrid.ReadOnly = True
        Me.dgrid.Size = New System.Drawing.Size(741, 455)
        Me.dgrid.TabIndex = 1
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.rbtnBoth)
        Me.FlowLayoutPanel1.Controls.Add(Me.rbtnStartOnly)
        Me.FlowLayoutPanel1.Controls.Add(Me.rbtnEndOnly)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label1)
        Me.FlowLayoutPanel1.Controls.Add(Me.numStartID)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label2)
        Me.FlowLayoutPanel1.Controls.Add(Me.numEndID)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(3, 15)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(10, 3, 3, 3)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(741, 25)
        Me.FlowLayoutPanel1.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(375, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 12)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "開始ID"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'numStartID
        '
        Me.numStartID.Location = New System.Drawing.Point(422, 3)
        Me.numStartID.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.numStartID.Name = "numStartID"
        Me.numStartID.Size = New System.Drawing.Size(62, 19)
        Me.numStartID.TabIndex = 5
        Me.numStartID.Value = New Decimal(New Integer() {6005, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(490, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 12)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "終了ID"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'numEndID
        '
        Me.numEndID.Location = New System.Drawing.Point(537, 3)
        Me.numEndID.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.numEndID.Name = "numEndID"
        Me.numEndID.Size = New System.Drawing.Size(62, 19)
        Me.numEndID.TabIndex = 5
        Me.numEndID.Value = New Decimal(New Integer() {6006, 0, 0, 0})
        '
        'frmEventLogView_DataGrid
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 12)
        Me.ClientSize = New System.Drawing.Size(747, 581)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.pnlTop)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.MaximumSize = New System.Drawing.Size(800, 1600)
        Me.Name = "frmEventLogView_DataGrid"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "イベントログ取得ツール"
        Me.pnlTop.ResumeLayout(False)
        Me.grpCopy.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.numMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.dgrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        CType(Me.numStartID, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numEndID, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents dtpMM As System.Windows.Forms.DateTimePicker

    Friend WithEvents dtpYYYY As System.Windows.Forms.DateTimePicker
    Friend WithEvents cmdCopy As System.Windows.Forms.Button
    Friend WithEvents grpCopy As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents dgrid As System.Windows.Forms.DataGrid
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents cmdNextMM As System.Windows.Forms.Button
    Friend WithEvents cmdCurrentMM As System.Windows.Forms.Button
    Friend WithEvents cmdPreMM As System.Windows.Forms.Button
    Friend WithEvents dtpHHmm As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkTime As System.Windows.Forms.CheckBox
    Friend WithEvents lblDispYm As System.Windows.Forms.Label
    Friend WithEvents rbtnBoth As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnStartOnly As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnEndOnly As System.Windows.Forms.RadioButton
    Friend WithEvents chkRound As System.Windows.Forms.CheckBox
    Friend WithEvents numStartID As System.Windows.Forms.NumericUpDown
    Friend WithEvents numEndID As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents numMinutes As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtSplitString As System.Windows.Forms.TextBox
    Friend WithEvents rbtnSplitString As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnColon2Tab As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
