<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SignIn
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents LblMisc1 As System.Windows.Forms.Label
    Friend WithEvents RBAPI As System.Windows.Forms.RadioButton
    Friend WithEvents Btnlog As System.Windows.Forms.Button
    Friend WithEvents RBsimul As System.Windows.Forms.RadioButton
    Friend WithEvents RBlive As System.Windows.Forms.RadioButton
    Friend WithEvents TxtPass As System.Windows.Forms.TextBox
    Friend WithEvents TxtUser As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TxtVersion As System.Windows.Forms.TextBox
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SignIn))
        Me.LblMisc1 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.RBAPI = New System.Windows.Forms.RadioButton()
        Me.Btnlog = New System.Windows.Forms.Button()
        Me.RBsimul = New System.Windows.Forms.RadioButton()
        Me.RBlive = New System.Windows.Forms.RadioButton()
        Me.TxtPass = New System.Windows.Forms.TextBox()
        Me.TxtUser = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtVersion = New System.Windows.Forms.TextBox()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblMisc1
        '
        Me.LblMisc1.BackColor = System.Drawing.Color.Transparent
        Me.LblMisc1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblMisc1.Location = New System.Drawing.Point(17, 154)
        Me.LblMisc1.Name = "LblMisc1"
        Me.LblMisc1.Size = New System.Drawing.Size(261, 51)
        Me.LblMisc1.TabIndex = 1
        '
        'Timer1
        '
        Me.Timer1.Interval = 250
        '
        'RBAPI
        '
        Me.RBAPI.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RBAPI.ForeColor = System.Drawing.SystemColors.ControlText
        Me.RBAPI.Location = New System.Drawing.Point(189, 59)
        Me.RBAPI.Name = "RBAPI"
        Me.RBAPI.Size = New System.Drawing.Size(80, 24)
        Me.RBAPI.TabIndex = 22
        Me.RBAPI.Text = "API"
        '
        'Btnlog
        '
        Me.Btnlog.BackColor = System.Drawing.Color.Transparent
        Me.Btnlog.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btnlog.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Btnlog.Location = New System.Drawing.Point(68, 109)
        Me.Btnlog.Name = "Btnlog"
        Me.Btnlog.Size = New System.Drawing.Size(66, 23)
        Me.Btnlog.TabIndex = 21
        Me.Btnlog.Text = "Logon"
        Me.Btnlog.UseVisualStyleBackColor = False
        '
        'RBsimul
        '
        Me.RBsimul.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RBsimul.ForeColor = System.Drawing.SystemColors.ControlText
        Me.RBsimul.Location = New System.Drawing.Point(189, 35)
        Me.RBsimul.Name = "RBsimul"
        Me.RBsimul.Size = New System.Drawing.Size(80, 24)
        Me.RBsimul.TabIndex = 20
        Me.RBsimul.Text = "Demo"
        '
        'RBlive
        '
        Me.RBlive.Checked = True
        Me.RBlive.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RBlive.ForeColor = System.Drawing.SystemColors.ControlText
        Me.RBlive.Location = New System.Drawing.Point(189, 14)
        Me.RBlive.Name = "RBlive"
        Me.RBlive.Size = New System.Drawing.Size(48, 24)
        Me.RBlive.TabIndex = 19
        Me.RBlive.TabStop = True
        Me.RBlive.Text = "Live"
        '
        'TxtPass
        '
        Me.TxtPass.ForeColor = System.Drawing.SystemColors.ControlText
        Me.TxtPass.Location = New System.Drawing.Point(84, 44)
        Me.TxtPass.Name = "TxtPass"
        Me.TxtPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxtPass.Size = New System.Drawing.Size(90, 20)
        Me.TxtPass.TabIndex = 18
        '
        'TxtUser
        '
        Me.TxtUser.ForeColor = System.Drawing.SystemColors.ControlText
        Me.TxtUser.Location = New System.Drawing.Point(84, 20)
        Me.TxtUser.Name = "TxtUser"
        Me.TxtUser.Size = New System.Drawing.Size(90, 20)
        Me.TxtUser.TabIndex = 17
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(9, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(65, 16)
        Me.Label3.TabIndex = 16
        Me.Label3.Text = "Password:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(12, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 16)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "User Name:"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(9, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 16)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Version:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'TxtVersion
        '
        Me.TxtVersion.BackColor = System.Drawing.SystemColors.Control
        Me.TxtVersion.Enabled = False
        Me.TxtVersion.ForeColor = System.Drawing.SystemColors.ControlText
        Me.TxtVersion.Location = New System.Drawing.Point(84, 68)
        Me.TxtVersion.Name = "TxtVersion"
        Me.TxtVersion.Size = New System.Drawing.Size(90, 20)
        Me.TxtVersion.TabIndex = 24
        '
        'BtnCancel
        '
        Me.BtnCancel.BackColor = System.Drawing.Color.Transparent
        Me.BtnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.BtnCancel.Location = New System.Drawing.Point(157, 109)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(66, 23)
        Me.BtnCancel.TabIndex = 25
        Me.BtnCancel.Text = "Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = False
        '
        'SignIn
        '
        Me.AcceptButton = Me.Btnlog
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(291, 218)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.TxtVersion)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.RBAPI)
        Me.Controls.Add(Me.Btnlog)
        Me.Controls.Add(Me.RBsimul)
        Me.Controls.Add(Me.RBlive)
        Me.Controls.Add(Me.TxtPass)
        Me.Controls.Add(Me.TxtUser)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.LblMisc1)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "SignIn"
        Me.Text = "Sign-In"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
