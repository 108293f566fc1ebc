<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TradeSumm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TradeSumm))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabCurr = New System.Windows.Forms.TabPage()
        Me.LblTIT = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.LblBSO = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.LblMAE = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.LblMFE = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.LblPos = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.LblTheo = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TabDaily = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.LblAsterisk = New System.Windows.Forms.Label()
        Me.BtnDn = New System.Windows.Forms.Button()
        Me.BtnUp = New System.Windows.Forms.Button()
        Me.TabChart = New System.Windows.Forms.TabPage()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.PBChart = New System.Windows.Forms.PictureBox()
        Me.LblMkt = New System.Windows.Forms.Label()
        Me.SFD1 = New System.Windows.Forms.SaveFileDialog()
        Me.CBStayontop = New System.Windows.Forms.CheckBox()
        Me.LblCopy = New System.Windows.Forms.Label()
        Me.BtnLogTrades = New System.Windows.Forms.Button()
        Me.TabControl1.SuspendLayout()
        Me.TabCurr.SuspendLayout()
        Me.TabDaily.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabChart.SuspendLayout()
        CType(Me.PBChart, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabCurr)
        Me.TabControl1.Controls.Add(Me.TabDaily)
        Me.TabControl1.Controls.Add(Me.TabChart)
        Me.TabControl1.Location = New System.Drawing.Point(0, 42)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(540, 503)
        Me.TabControl1.TabIndex = 0
        '
        'TabCurr
        '
        Me.TabCurr.BackColor = System.Drawing.SystemColors.Control
        Me.TabCurr.Controls.Add(Me.LblTIT)
        Me.TabCurr.Controls.Add(Me.Label14)
        Me.TabCurr.Controls.Add(Me.LblBSO)
        Me.TabCurr.Controls.Add(Me.Label12)
        Me.TabCurr.Controls.Add(Me.LblMAE)
        Me.TabCurr.Controls.Add(Me.Label10)
        Me.TabCurr.Controls.Add(Me.LblMFE)
        Me.TabCurr.Controls.Add(Me.Label8)
        Me.TabCurr.Controls.Add(Me.LblPos)
        Me.TabCurr.Controls.Add(Me.Label6)
        Me.TabCurr.Controls.Add(Me.Label4)
        Me.TabCurr.Controls.Add(Me.LblTheo)
        Me.TabCurr.Controls.Add(Me.Label2)
        Me.TabCurr.Location = New System.Drawing.Point(4, 22)
        Me.TabCurr.Name = "TabCurr"
        Me.TabCurr.Padding = New System.Windows.Forms.Padding(3)
        Me.TabCurr.Size = New System.Drawing.Size(532, 477)
        Me.TabCurr.TabIndex = 0
        Me.TabCurr.Text = "Current"
        '
        'LblTIT
        '
        Me.LblTIT.AutoSize = True
        Me.LblTIT.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblTIT.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblTIT.Location = New System.Drawing.Point(170, 208)
        Me.LblTIT.Name = "LblTIT"
        Me.LblTIT.Size = New System.Drawing.Size(0, 20)
        Me.LblTIT.TabIndex = 13
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(22, 208)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(95, 16)
        Me.Label14.TabIndex = 12
        Me.Label14.Text = "Time in Trade:"
        '
        'LblBSO
        '
        Me.LblBSO.AutoSize = True
        Me.LblBSO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblBSO.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblBSO.Location = New System.Drawing.Point(170, 179)
        Me.LblBSO.Name = "LblBSO"
        Me.LblBSO.Size = New System.Drawing.Size(29, 20)
        Me.LblBSO.TabIndex = 11
        Me.LblBSO.Text = "35"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(22, 179)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(138, 16)
        Me.Label12.TabIndex = 10
        Me.Label12.Text = "Best Scale-Out (ticks):"
        '
        'LblMAE
        '
        Me.LblMAE.AutoSize = True
        Me.LblMAE.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblMAE.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblMAE.Location = New System.Drawing.Point(170, 151)
        Me.LblMAE.Name = "LblMAE"
        Me.LblMAE.Size = New System.Drawing.Size(0, 20)
        Me.LblMAE.TabIndex = 9
        Me.LblMAE.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(22, 151)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(78, 16)
        Me.Label10.TabIndex = 8
        Me.Label10.Text = "MAE (ticks):"
        '
        'LblMFE
        '
        Me.LblMFE.AutoSize = True
        Me.LblMFE.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblMFE.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblMFE.Location = New System.Drawing.Point(170, 124)
        Me.LblMFE.Name = "LblMFE"
        Me.LblMFE.Size = New System.Drawing.Size(0, 20)
        Me.LblMFE.TabIndex = 7
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(22, 124)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(77, 16)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "MFE (ticks):"
        '
        'LblPos
        '
        Me.LblPos.AutoSize = True
        Me.LblPos.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblPos.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblPos.Location = New System.Drawing.Point(170, 93)
        Me.LblPos.Name = "LblPos"
        Me.LblPos.Size = New System.Drawing.Size(0, 20)
        Me.LblPos.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(22, 93)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(59, 16)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Position:"
        '
        'Label4
        '
        Me.Label4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.BackColor = System.Drawing.Color.White
        Me.Label4.Location = New System.Drawing.Point(8, 72)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(480, 2)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Label4"
        '
        'LblTheo
        '
        Me.LblTheo.AutoSize = True
        Me.LblTheo.BackColor = System.Drawing.Color.Black
        Me.LblTheo.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblTheo.ForeColor = System.Drawing.Color.White
        Me.LblTheo.Location = New System.Drawing.Point(170, 31)
        Me.LblTheo.Name = "LblTheo"
        Me.LblTheo.Size = New System.Drawing.Size(0, 29)
        Me.LblTheo.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(22, 36)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(142, 18)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Theoretical Average:"
        '
        'TabDaily
        '
        Me.TabDaily.BackColor = System.Drawing.SystemColors.Control
        Me.TabDaily.Controls.Add(Me.GroupBox1)
        Me.TabDaily.Location = New System.Drawing.Point(4, 22)
        Me.TabDaily.Name = "TabDaily"
        Me.TabDaily.Padding = New System.Windows.Forms.Padding(3)
        Me.TabDaily.Size = New System.Drawing.Size(532, 477)
        Me.TabDaily.TabIndex = 1
        Me.TabDaily.Text = "Daily"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.BackColor = System.Drawing.SystemColors.Control
        Me.GroupBox1.Controls.Add(Me.BtnLogTrades)
        Me.GroupBox1.Controls.Add(Me.BtnSave)
        Me.GroupBox1.Controls.Add(Me.LblAsterisk)
        Me.GroupBox1.Controls.Add(Me.BtnDn)
        Me.GroupBox1.Controls.Add(Me.BtnUp)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(518, 487)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'BtnSave
        '
        Me.BtnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnSave.Location = New System.Drawing.Point(437, 6)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(75, 23)
        Me.BtnSave.TabIndex = 59
        Me.BtnSave.Text = "Save"
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'LblAsterisk
        '
        Me.LblAsterisk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LblAsterisk.AutoSize = True
        Me.LblAsterisk.Location = New System.Drawing.Point(15, 465)
        Me.LblAsterisk.Name = "LblAsterisk"
        Me.LblAsterisk.Size = New System.Drawing.Size(101, 13)
        Me.LblAsterisk.TabIndex = 58
        Me.LblAsterisk.Text = "* - Previous Position"
        Me.LblAsterisk.Visible = False
        '
        'BtnDn
        '
        Me.BtnDn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnDn.BackColor = System.Drawing.Color.Navy
        Me.BtnDn.BackgroundImage = CType(resources.GetObject("BtnDn.BackgroundImage"), System.Drawing.Image)
        Me.BtnDn.Location = New System.Drawing.Point(225, 455)
        Me.BtnDn.Name = "BtnDn"
        Me.BtnDn.Size = New System.Drawing.Size(72, 23)
        Me.BtnDn.TabIndex = 57
        Me.BtnDn.UseVisualStyleBackColor = False
        '
        'BtnUp
        '
        Me.BtnUp.BackColor = System.Drawing.Color.Navy
        Me.BtnUp.BackgroundImage = CType(resources.GetObject("BtnUp.BackgroundImage"), System.Drawing.Image)
        Me.BtnUp.Location = New System.Drawing.Point(225, 6)
        Me.BtnUp.Name = "BtnUp"
        Me.BtnUp.Size = New System.Drawing.Size(72, 23)
        Me.BtnUp.TabIndex = 56
        Me.BtnUp.UseVisualStyleBackColor = False
        '
        'TabChart
        '
        Me.TabChart.Controls.Add(Me.Label21)
        Me.TabChart.Controls.Add(Me.Label22)
        Me.TabChart.Controls.Add(Me.Label19)
        Me.TabChart.Controls.Add(Me.Label20)
        Me.TabChart.Controls.Add(Me.Label17)
        Me.TabChart.Controls.Add(Me.Label18)
        Me.TabChart.Controls.Add(Me.Label16)
        Me.TabChart.Controls.Add(Me.Label15)
        Me.TabChart.Controls.Add(Me.PBChart)
        Me.TabChart.Location = New System.Drawing.Point(4, 22)
        Me.TabChart.Name = "TabChart"
        Me.TabChart.Size = New System.Drawing.Size(532, 477)
        Me.TabChart.TabIndex = 2
        Me.TabChart.Text = "Chart"
        Me.TabChart.UseVisualStyleBackColor = True
        '
        'Label21
        '
        Me.Label21.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label21.AutoSize = True
        Me.Label21.ForeColor = System.Drawing.Color.Black
        Me.Label21.Location = New System.Drawing.Point(406, 215)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(69, 13)
        Me.Label21.TabIndex = 8
        Me.Label21.Text = "Running P&&L"
        '
        'Label22
        '
        Me.Label22.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label22.BackColor = System.Drawing.Color.Blue
        Me.Label22.Location = New System.Drawing.Point(356, 220)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(48, 4)
        Me.Label22.TabIndex = 7
        '
        'Label19
        '
        Me.Label19.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label19.AutoSize = True
        Me.Label19.ForeColor = System.Drawing.Color.Black
        Me.Label19.Location = New System.Drawing.Point(406, 169)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(30, 13)
        Me.Label19.TabIndex = 6
        Me.Label19.Text = "MAE"
        '
        'Label20
        '
        Me.Label20.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label20.BackColor = System.Drawing.Color.Red
        Me.Label20.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label20.Location = New System.Drawing.Point(356, 164)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(48, 23)
        Me.Label20.TabIndex = 5
        '
        'Label17
        '
        Me.Label17.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label17.AutoSize = True
        Me.Label17.ForeColor = System.Drawing.Color.Black
        Me.Label17.Location = New System.Drawing.Point(406, 126)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(29, 13)
        Me.Label17.TabIndex = 4
        Me.Label17.Text = "MFE"
        '
        'Label18
        '
        Me.Label18.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label18.BackColor = System.Drawing.Color.LimeGreen
        Me.Label18.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label18.Location = New System.Drawing.Point(356, 121)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(48, 23)
        Me.Label18.TabIndex = 3
        '
        'Label16
        '
        Me.Label16.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label16.AutoSize = True
        Me.Label16.ForeColor = System.Drawing.Color.Black
        Me.Label16.Location = New System.Drawing.Point(406, 76)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(56, 13)
        Me.Label16.TabIndex = 2
        Me.Label16.Text = "Gain/Loss"
        '
        'Label15
        '
        Me.Label15.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label15.BackColor = System.Drawing.Color.Black
        Me.Label15.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label15.Location = New System.Drawing.Point(356, 75)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(48, 24)
        Me.Label15.TabIndex = 1
        '
        'PBChart
        '
        Me.PBChart.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PBChart.Location = New System.Drawing.Point(-4, 0)
        Me.PBChart.Name = "PBChart"
        Me.PBChart.Size = New System.Drawing.Size(360, 494)
        Me.PBChart.TabIndex = 0
        Me.PBChart.TabStop = False
        '
        'LblMkt
        '
        Me.LblMkt.AutoSize = True
        Me.LblMkt.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblMkt.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblMkt.Location = New System.Drawing.Point(0, 11)
        Me.LblMkt.Name = "LblMkt"
        Me.LblMkt.Size = New System.Drawing.Size(0, 24)
        Me.LblMkt.TabIndex = 1
        '
        'SFD1
        '
        Me.SFD1.Filter = ".csv files|*.csv|All Files|*.*"
        Me.SFD1.Title = "Save Daily Trades"
        '
        'CBStayontop
        '
        Me.CBStayontop.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CBStayontop.AutoSize = True
        Me.CBStayontop.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CBStayontop.Location = New System.Drawing.Point(447, 10)
        Me.CBStayontop.Name = "CBStayontop"
        Me.CBStayontop.Size = New System.Drawing.Size(91, 17)
        Me.CBStayontop.TabIndex = 2
        Me.CBStayontop.Text = "Stay on top"
        Me.CBStayontop.UseVisualStyleBackColor = True
        '
        'LblCopy
        '
        Me.LblCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblCopy.AutoSize = True
        Me.LblCopy.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblCopy.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblCopy.Location = New System.Drawing.Point(316, 545)
        Me.LblCopy.Name = "LblCopy"
        Me.LblCopy.Size = New System.Drawing.Size(223, 12)
        Me.LblCopy.TabIndex = 149
        Me.LblCopy.Text = "Copyright X Contoso Ltd. All rights reserved."
        '
        'BtnLogTrades
        '
        Me.BtnLogTrades.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnLogTrades.Location = New System.Drawing.Point(341, 6)
        Me.BtnLogTrades.Name = "BtnLogTrades"
        Me.BtnLogTrades.Size = New System.Drawing.Size(75, 23)
        Me.BtnLogTrades.TabIndex = 60
        Me.BtnLogTrades.Text = "Log Trades"
        Me.BtnLogTrades.UseVisualStyleBackColor = True
        '
        'TradeSumm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(541, 557)
        Me.Controls.Add(Me.LblCopy)
        Me.Controls.Add(Me.CBStayontop)
        Me.Controls.Add(Me.LblMkt)
        Me.Controls.Add(Me.TabControl1)
        Me.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "TradeSumm"
        Me.Text = "CALBELIX Trade Analyzer"
        Me.TabControl1.ResumeLayout(False)
        Me.TabCurr.ResumeLayout(False)
        Me.TabCurr.PerformLayout()
        Me.TabDaily.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabChart.ResumeLayout(False)
        Me.TabChart.PerformLayout()
        CType(Me.PBChart, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabCurr As System.Windows.Forms.TabPage
    Friend WithEvents TabDaily As System.Windows.Forms.TabPage
    Friend WithEvents LblMkt As System.Windows.Forms.Label
    Friend WithEvents TabChart As System.Windows.Forms.TabPage
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LblTheo As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents LblPos As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents LblTIT As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents LblBSO As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents LblMAE As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents LblMFE As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents BtnDn As System.Windows.Forms.Button
    Friend WithEvents BtnUp As System.Windows.Forms.Button
    Friend WithEvents PBChart As System.Windows.Forms.PictureBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents LblAsterisk As System.Windows.Forms.Label
    Friend WithEvents BtnSave As System.Windows.Forms.Button
    Friend WithEvents SFD1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents CBStayontop As System.Windows.Forms.CheckBox
    Friend WithEvents LblCopy As System.Windows.Forms.Label
    Friend WithEvents BtnLogTrades As System.Windows.Forms.Button
End Class
