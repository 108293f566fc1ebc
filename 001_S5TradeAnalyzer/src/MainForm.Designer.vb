<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.components = New System.ComponentModel.Container()
        Me.LblAccount = New System.Windows.Forms.Label()
        Me.CBAccount = New System.Windows.Forms.ComboBox()
        Me.LblGroup = New System.Windows.Forms.Label()
        Me.CBGroup = New System.Windows.Forms.ComboBox()
        Me.LblBase = New System.Windows.Forms.Label()
        Me.CBBase = New System.Windows.Forms.ComboBox()
        Me.LblContract = New System.Windows.Forms.Label()
        Me.CBContract = New System.Windows.Forms.ComboBox()
        Me.BtnOpen = New System.Windows.Forms.Button()
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'LblAccount
        '
        Me.LblAccount.Location = New System.Drawing.Point(12, 15)
        Me.LblAccount.Name = "LblAccount"
        Me.LblAccount.Size = New System.Drawing.Size(85, 16)
        Me.LblAccount.TabIndex = 0
        Me.LblAccount.Text = "Account:"
        Me.LblAccount.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CBAccount
        '
        Me.CBAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CBAccount.FormattingEnabled = True
        Me.CBAccount.Location = New System.Drawing.Point(103, 12)
        Me.CBAccount.Name = "CBAccount"
        Me.CBAccount.Size = New System.Drawing.Size(180, 21)
        Me.CBAccount.TabIndex = 1
        '
        'LblGroup
        '
        Me.LblGroup.Location = New System.Drawing.Point(12, 42)
        Me.LblGroup.Name = "LblGroup"
        Me.LblGroup.Size = New System.Drawing.Size(85, 16)
        Me.LblGroup.TabIndex = 2
        Me.LblGroup.Text = "Group:"
        Me.LblGroup.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CBGroup
        '
        Me.CBGroup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CBGroup.FormattingEnabled = True
        Me.CBGroup.Location = New System.Drawing.Point(103, 39)
        Me.CBGroup.Name = "CBGroup"
        Me.CBGroup.Size = New System.Drawing.Size(180, 21)
        Me.CBGroup.TabIndex = 3
        '
        'LblBase
        '
        Me.LblBase.Location = New System.Drawing.Point(12, 69)
        Me.LblBase.Name = "LblBase"
        Me.LblBase.Size = New System.Drawing.Size(85, 16)
        Me.LblBase.TabIndex = 4
        Me.LblBase.Text = "Base Contract:"
        Me.LblBase.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CBBase
        '
        Me.CBBase.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CBBase.FormattingEnabled = True
        Me.CBBase.Location = New System.Drawing.Point(103, 66)
        Me.CBBase.Name = "CBBase"
        Me.CBBase.Size = New System.Drawing.Size(180, 21)
        Me.CBBase.TabIndex = 5
        '
        'LblContract
        '
        Me.LblContract.Location = New System.Drawing.Point(12, 96)
        Me.LblContract.Name = "LblContract"
        Me.LblContract.Size = New System.Drawing.Size(85, 16)
        Me.LblContract.TabIndex = 6
        Me.LblContract.Text = "Contract:"
        Me.LblContract.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CBContract
        '
        Me.CBContract.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CBContract.FormattingEnabled = True
        Me.CBContract.Location = New System.Drawing.Point(103, 93)
        Me.CBContract.Name = "CBContract"
        Me.CBContract.Size = New System.Drawing.Size(180, 21)
        Me.CBContract.TabIndex = 7
        '
        'BtnOpen
        '
        Me.BtnOpen.Location = New System.Drawing.Point(103, 124)
        Me.BtnOpen.Name = "BtnOpen"
        Me.BtnOpen.Size = New System.Drawing.Size(110, 23)
        Me.BtnOpen.TabIndex = 8
        Me.BtnOpen.Text = "Trade Summary"
        Me.BtnOpen.UseVisualStyleBackColor = True
        '
        'LblStatus
        '
        Me.LblStatus.Location = New System.Drawing.Point(12, 157)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(271, 32)
        Me.LblStatus.TabIndex = 9
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(298, 198)
        Me.Controls.Add(Me.LblStatus)
        Me.Controls.Add(Me.BtnOpen)
        Me.Controls.Add(Me.CBContract)
        Me.Controls.Add(Me.LblContract)
        Me.Controls.Add(Me.CBBase)
        Me.Controls.Add(Me.LblBase)
        Me.Controls.Add(Me.CBGroup)
        Me.Controls.Add(Me.LblGroup)
        Me.Controls.Add(Me.CBAccount)
        Me.Controls.Add(Me.LblAccount)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "MainForm"
        Me.Text = "CALBELIX Trade Analyzer"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LblAccount As System.Windows.Forms.Label
    Friend WithEvents CBAccount As System.Windows.Forms.ComboBox
    Friend WithEvents LblGroup As System.Windows.Forms.Label
    Friend WithEvents CBGroup As System.Windows.Forms.ComboBox
    Friend WithEvents LblBase As System.Windows.Forms.Label
    Friend WithEvents CBBase As System.Windows.Forms.ComboBox
    Friend WithEvents LblContract As System.Windows.Forms.Label
    Friend WithEvents CBContract As System.Windows.Forms.ComboBox
    Friend WithEvents BtnOpen As System.Windows.Forms.Button
    Friend WithEvents LblStatus As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
