<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.cmdDLStop = New System.Windows.Forms.Button()
        Me.cmdCabExtract = New System.Windows.Forms.Button()
        Me.cmdUpStart = New System.Windows.Forms.Button()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.pgbCabCount = New System.Windows.Forms.ProgressBar()
        Me.pgbDL = New System.Windows.Forms.ProgressBar()
        Me.tmrDL = New System.Windows.Forms.Timer(Me.components)
        Me.cmdGo = New System.Windows.Forms.Button()
        Me.picAD = New System.Windows.Forms.PictureBox()
        CType(Me.picAD, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdDLStop
        '
        Me.cmdDLStop.Enabled = False
        Me.cmdDLStop.Location = New System.Drawing.Point(90, 192)
        Me.cmdDLStop.Name = "cmdDLStop"
        Me.cmdDLStop.Size = New System.Drawing.Size(78, 24)
        Me.cmdDLStop.TabIndex = 0
        Me.cmdDLStop.Text = "中止"
        Me.cmdDLStop.UseVisualStyleBackColor = True
        '
        'cmdCabExtract
        '
        Me.cmdCabExtract.Location = New System.Drawing.Point(247, 33)
        Me.cmdCabExtract.Name = "cmdCabExtract"
        Me.cmdCabExtract.Size = New System.Drawing.Size(78, 24)
        Me.cmdCabExtract.TabIndex = 19
        Me.cmdCabExtract.Text = "cab展開"
        Me.cmdCabExtract.UseVisualStyleBackColor = True
        Me.cmdCabExtract.Visible = False
        '
        'cmdUpStart
        '
        Me.cmdUpStart.Location = New System.Drawing.Point(6, 192)
        Me.cmdUpStart.Name = "cmdUpStart"
        Me.cmdUpStart.Size = New System.Drawing.Size(78, 24)
        Me.cmdUpStart.TabIndex = 0
        Me.cmdUpStart.Text = "再試行"
        Me.cmdUpStart.UseVisualStyleBackColor = True
        '
        'txtResult
        '
        Me.txtResult.Location = New System.Drawing.Point(6, 72)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.ReadOnly = True
        Me.txtResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResult.ShortcutsEnabled = False
        Me.txtResult.Size = New System.Drawing.Size(320, 78)
        Me.txtResult.TabIndex = 0
        '
        'pgbCabCount
        '
        Me.pgbCabCount.Location = New System.Drawing.Point(7, 156)
        Me.pgbCabCount.Name = "pgbCabCount"
        Me.pgbCabCount.Size = New System.Drawing.Size(318, 12)
        Me.pgbCabCount.Step = 1
        Me.pgbCabCount.TabIndex = 22
        '
        'pgbDL
        '
        Me.pgbDL.Location = New System.Drawing.Point(7, 174)
        Me.pgbDL.Name = "pgbDL"
        Me.pgbDL.Size = New System.Drawing.Size(318, 12)
        Me.pgbDL.Step = 1
        Me.pgbDL.TabIndex = 23
        '
        'tmrDL
        '
        Me.tmrDL.Enabled = True
        '
        'cmdGo
        '
        Me.cmdGo.Enabled = False
        Me.cmdGo.Location = New System.Drawing.Point(174, 192)
        Me.cmdGo.Name = "cmdGo"
        Me.cmdGo.Size = New System.Drawing.Size(152, 24)
        Me.cmdGo.TabIndex = 0
        Me.cmdGo.Text = "閉じる"
        Me.cmdGo.UseVisualStyleBackColor = True
        '
        'picAD
        '
        Me.picAD.BackColor = System.Drawing.SystemColors.ControlDark
        Me.picAD.Cursor = System.Windows.Forms.Cursors.Default
        Me.picAD.Image = CType(resources.GetObject("picAD.Image"), System.Drawing.Image)
        Me.picAD.Location = New System.Drawing.Point(6, 6)
        Me.picAD.Name = "picAD"
        Me.picAD.Size = New System.Drawing.Size(320, 60)
        Me.picAD.TabIndex = 25
        Me.picAD.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(332, 223)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdGo)
        Me.Controls.Add(Me.pgbDL)
        Me.Controls.Add(Me.pgbCabCount)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.cmdUpStart)
        Me.Controls.Add(Me.cmdCabExtract)
        Me.Controls.Add(Me.cmdDLStop)
        Me.Controls.Add(Me.picAD)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmMain"
        CType(Me.picAD, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdDLStop As System.Windows.Forms.Button
    Friend WithEvents cmdCabExtract As System.Windows.Forms.Button
    Friend WithEvents cmdUpStart As System.Windows.Forms.Button
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
    Friend WithEvents pgbCabCount As System.Windows.Forms.ProgressBar
    Friend WithEvents pgbDL As System.Windows.Forms.ProgressBar
    Friend WithEvents tmrDL As System.Windows.Forms.Timer
    Friend WithEvents cmdGo As System.Windows.Forms.Button
    Friend WithEvents picAD As System.Windows.Forms.PictureBox
End Class
