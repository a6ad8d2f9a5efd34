Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class frmSplashWindow
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' 必要なデザイナ変数です。
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' 使用されているリソースをすべてクリーンアップします。
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Windows フォーム デザイナで生成されたコード "

    Friend WithEvents lblMainTitle As System.Windows.Forms.Label
    Friend WithEvents timTimer As System.Windows.Forms.Timer
    Friend WithEvents pnlAllInclude As System.Windows.Forms.Panel
    Friend WithEvents txtMessages As System.Windows.Forms.TextBox
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblMainTitle = New System.Windows.Forms.Label()
        Me.timTimer = New System.Windows.Forms.Timer(Me.components)
        Me.pnlAllInclude = New System.Windows.Forms.Panel()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.txtMessages = New System.Windows.Forms.TextBox()
        Me.pnlAllInclude.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblMainTitle
        '
        Me.lblMainTitle.BackColor = System.Drawing.Color.MediumSlateBlue
        Me.lblMainTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMainTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblMainTitle.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 16.2!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblMainTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblMainTitle.Name = "lblMainTitle"
        Me.lblMainTitle.Size = New System.Drawing.Size(382, 32)
        Me.lblMainTitle.TabIndex = 0
        Me.lblMainTitle.Text = "ProductName..."
        Me.lblMainTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'timTimer
        '
        Me.timTimer.Interval = 200
        '
        'pnlAllInclude
        '
        Me.pnlAllInclude.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlAllInclude.Controls.Add(Me.cmdClose)
        Me.pnlAllInclude.Controls.Add(Me.txtMessages)
        Me.pnlAllInclude.Controls.Add(Me.lblMainTitle)
        Me.pnlAllInclude.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlAllInclude.Location = New System.Drawing.Point(0, 0)
        Me.pnlAllInclude.Name = "pnlAllInclude"
        Me.pnlAllInclude.Size = New System.Drawing.Size(384, 200)
        Me.pnlAllInclude.TabIndex = 1
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.BackColor = System.Drawing.Color.Thistle
        Me.cmdClose.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdClose.Location = New System.Drawing.Point(326, 3)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(54, 26)
        Me.cmdClose.TabIndex = 2
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = False
        '
        'txtMessages
        '
        Me.txtMessages.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.txtMessages.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessages.Enabled = False
        Me.txtMessages.Font = New System.Drawing.Font("ＭＳ 明朝", 13.8!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtMessages.ForeColor = System.Drawing.Color.Black
        Me.txtMessages.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.txtMessages.Location = New System.Drawing.Point(0, 32)
        Me.txtMessages.Multiline = True
        Me.txtMessages.Name = "txtMessages"
        Me.txtMessages.ReadOnly = True
        Me.txtMessages.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtMessages.Size = New System.Drawing.Size(382, 166)
        Me.txtMessages.TabIndex = 1
        Me.txtMessages.TabStop = False
        Me.txtMessages.Text = "Process Messages ..."
        '
        'frmSplashWindow
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(384, 200)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnlAllInclude)
        Me.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.Name = "frmSplashWindow"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmSplashWindow"
        Me.pnlAllInclude.ResumeLayout(False)
        Me.pnlAllInclude.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

#End Region


End Class
