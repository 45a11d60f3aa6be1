<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChangePass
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChangePass))
        Me.AllowSamePass = New System.Windows.Forms.CheckBox()
        Me.ForceUsername = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.domain = New System.Windows.Forms.TextBox()
        Me.username = New System.Windows.Forms.TextBox()
        Me.password1 = New System.Windows.Forms.TextBox()
        Me.password2 = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.oldpass = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'AllowSamePass
        '
        Me.AllowSamePass.AutoSize = True
        Me.AllowSamePass.Location = New System.Drawing.Point(30, 182)
        Me.AllowSamePass.Name = "AllowSamePass"
        Me.AllowSamePass.Size = New System.Drawing.Size(101, 17)
        Me.AllowSamePass.TabIndex = 6
        Me.AllowSamePass.Text = "AllowSamePass"
        Me.AllowSamePass.UseVisualStyleBackColor = True
        '
        'ForceUsername
        '
        Me.ForceUsername.AutoSize = True
        Me.ForceUsername.Location = New System.Drawing.Point(149, 182)
        Me.ForceUsername.Name = "ForceUsername"
        Me.ForceUsername.Size = New System.Drawing.Size(103, 17)
        Me.ForceUsername.TabIndex = 7
        Me.ForceUsername.Text = "ForceUserName"
        Me.ForceUsername.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(27, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(46, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Domain:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(27, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(58, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Username:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(27, 119)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(81, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "New Password:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(27, 149)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(94, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Repeat Password:"
        '
        'domain
        '
        Me.domain.Enabled = False
        Me.domain.Location = New System.Drawing.Point(149, 18)
        Me.domain.Name = "domain"
        Me.domain.Size = New System.Drawing.Size(180, 20)
        Me.domain.TabIndex = 1
        '
        'username
        '
        Me.username.Enabled = False
        Me.username.Location = New System.Drawing.Point(149, 49)
        Me.username.Name = "username"
        Me.username.Size = New System.Drawing.Size(180, 20)
        Me.username.TabIndex = 2
        '
        'password1
        '
        Me.password1.Location = New System.Drawing.Point(150, 112)
        Me.password1.Name = "password1"
        Me.password1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.password1.Size = New System.Drawing.Size(179, 20)
        Me.password1.TabIndex = 4
        Me.password1.UseSystemPasswordChar = True
        '
        'password2
        '
        Me.password2.Location = New System.Drawing.Point(149, 142)
        Me.password2.Name = "password2"
        Me.password2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.password2.Size = New System.Drawing.Size(179, 20)
        Me.password2.TabIndex = 5
        Me.password2.UseSystemPasswordChar = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(275, 182)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(53, 27)
        Me.Button1.TabIndex = 8
        Me.Button1.Text = "Change"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(27, 86)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(75, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Old Password:"
        '
        'oldpass
        '
        Me.oldpass.Location = New System.Drawing.Point(149, 79)
        Me.oldpass.Name = "oldpass"
        Me.oldpass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.oldpass.Size = New System.Drawing.Size(180, 20)
        Me.oldpass.TabIndex = 3
        Me.oldpass.UseSystemPasswordChar = True
        '
        'ChangePass
        '
        Me.AcceptButton = Me.Button1
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 231)
        Me.Controls.Add(Me.oldpass)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.password2)
        Me.Controls.Add(Me.password1)
        Me.Controls.Add(Me.username)
        Me.Controls.Add(Me.domain)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ForceUsername)
        Me.Controls.Add(Me.AllowSamePass)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ChangePass"
        Me.ShowInTaskbar = False
        Me.Text = "ChangePass"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents AllowSamePass As System.Windows.Forms.CheckBox
    Friend WithEvents ForceUsername As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents domain As System.Windows.Forms.TextBox
    Friend WithEvents username As System.Windows.Forms.TextBox
    Friend WithEvents password1 As System.Windows.Forms.TextBox
    Friend WithEvents password2 As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents oldpass As System.Windows.Forms.TextBox
End Class
