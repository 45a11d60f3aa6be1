Namespace RalroLia
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.savedata = New System.Windows.Forms.Button
        Me.loaddata = New System.Windows.Forms.Button
        Me.TextValue = New System.Windows.Forms.TextBox
        Me.IDtext = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.pass2 = New System.Windows.Forms.TextBox
        Me.pass1 = New System.Windows.Forms.TextBox
        Me.user = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.hashbox = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Button4 = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.Label6 = New System.Windows.Forms.Label
        Me.inifile = New System.Windows.Forms.TextBox
        Me.Schema = New System.Windows.Forms.TabPage
        Me.dtext = New System.Windows.Forms.TextBox
        Me.Button5 = New System.Windows.Forms.Button
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.Schema.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.Schema)
        Me.TabControl1.Location = New System.Drawing.Point(18, 24)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(301, 215)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.savedata)
        Me.TabPage1.Controls.Add(Me.loaddata)
        Me.TabPage1.Controls.Add(Me.TextValue)
        Me.TabPage1.Controls.Add(Me.IDtext)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(293, 189)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Test"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'savedata
        '
        Me.savedata.Location = New System.Drawing.Point(220, 153)
        Me.savedata.Name = "savedata"
        Me.savedata.Size = New System.Drawing.Size(67, 30)
        Me.savedata.TabIndex = 5
        Me.savedata.Text = "Save"
        Me.savedata.UseVisualStyleBackColor = True
        '
        'loaddata
        '
        Me.loaddata.Location = New System.Drawing.Point(14, 153)
        Me.loaddata.Name = "loaddata"
        Me.loaddata.Size = New System.Drawing.Size(67, 30)
        Me.loaddata.TabIndex = 4
        Me.loaddata.Text = "Load"
        Me.loaddata.UseVisualStyleBackColor = True
        '
        'TextValue
        '
        Me.TextValue.Location = New System.Drawing.Point(14, 81)
        Me.TextValue.Multiline = True
        Me.TextValue.Name = "TextValue"
        Me.TextValue.Size = New System.Drawing.Size(273, 66)
        Me.TextValue.TabIndex = 3
        '
        'IDtext
        '
        Me.IDtext.Location = New System.Drawing.Point(38, 18)
        Me.IDtext.Name = "IDtext"
        Me.IDtext.Size = New System.Drawing.Size(249, 20)
        Me.IDtext.TabIndex = 2
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(11, 55)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(37, 13)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Value:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 21)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(21, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "ID:"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.GroupBox1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(293, 189)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Settings"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Button1)
        Me.GroupBox1.Controls.Add(Me.pass2)
        Me.GroupBox1.Controls.Add(Me.pass1)
        Me.GroupBox1.Controls.Add(Me.user)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(18, 17)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(264, 166)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Credentials"
        '
        'Button1
        '
        Me.Button1.Enabled = False
        Me.Button1.Location = New System.Drawing.Point(170, 113)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(84, 32)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "Save"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'pass2
        '
        Me.pass2.Location = New System.Drawing.Point(83, 82)
        Me.pass2.Name = "pass2"
        Me.pass2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.pass2.Size = New System.Drawing.Size(171, 20)
        Me.pass2.TabIndex = 5
        '
        'pass1
        '
        Me.pass1.Location = New System.Drawing.Point(83, 53)
        Me.pass1.Name = "pass1"
        Me.pass1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.pass1.Size = New System.Drawing.Size(171, 20)
        Me.pass1.TabIndex = 4
        '
        'user
        '
        Me.user.Location = New System.Drawing.Point(83, 26)
        Me.user.Name = "user"
        Me.user.Size = New System.Drawing.Size(171, 20)
        Me.user.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 85)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Password:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Password:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Username:"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.hashbox)
        Me.TabPage3.Controls.Add(Me.Label7)
        Me.TabPage3.Controls.Add(Me.Button4)
        Me.TabPage3.Controls.Add(Me.Button3)
        Me.TabPage3.Controls.Add(Me.Button2)
        Me.TabPage3.Controls.Add(Me.Label6)
        Me.TabPage3.Controls.Add(Me.inifile)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(293, 189)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "AD INI Files"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'hashbox
        '
        Me.hashbox.Location = New System.Drawing.Point(77, 90)
        Me.hashbox.Name = "hashbox"
        Me.hashbox.Size = New System.Drawing.Size(196, 20)
        Me.hashbox.TabIndex = 6
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(22, 93)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(49, 13)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "Save as:"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(155, 124)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(119, 38)
        Me.Button4.TabIndex = 4
        Me.Button4.Text = "Download from AD"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(19, 124)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(119, 39)
        Me.Button3.TabIndex = 3
        Me.Button3.Text = "Upload to AD"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(19, 57)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(255, 26)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "Choose File ..."
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(16, 15)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(76, 13)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "Choose INI file"
        '
        'inifile
        '
        Me.inifile.Location = New System.Drawing.Point(19, 31)
        Me.inifile.Name = "inifile"
        Me.inifile.Size = New System.Drawing.Size(255, 20)
        Me.inifile.TabIndex = 0
        '
        'Schema
        '
        Me.Schema.Controls.Add(Me.dtext)
        Me.Schema.Controls.Add(Me.Button5)
        Me.Schema.Location = New System.Drawing.Point(4, 22)
        Me.Schema.Name = "Schema"
        Me.Schema.Size = New System.Drawing.Size(293, 189)
        Me.Schema.TabIndex = 3
        Me.Schema.Text = "Schema"
        Me.Schema.UseVisualStyleBackColor = True
        '
        'dtext
        '
        Me.dtext.Location = New System.Drawing.Point(15, 60)
        Me.dtext.Multiline = True
        Me.dtext.Name = "dtext"
        Me.dtext.Size = New System.Drawing.Size(264, 115)
        Me.dtext.TabIndex = 1
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(15, 21)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(265, 25)
        Me.Button5.TabIndex = 0
        Me.Button5.Text = "Create Schema"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(337, 251)
        Me.Controls.Add(Me.TabControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.Text = "ADSI"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.Schema.ResumeLayout(False)
        Me.Schema.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents pass2 As System.Windows.Forms.TextBox
    Friend WithEvents pass1 As System.Windows.Forms.TextBox
    Friend WithEvents user As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents savedata As System.Windows.Forms.Button
    Friend WithEvents loaddata As System.Windows.Forms.Button
    Friend WithEvents TextValue As System.Windows.Forms.TextBox
    Friend WithEvents IDtext As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents inifile As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents hashbox As System.Windows.Forms.TextBox
    Friend WithEvents Schema As System.Windows.Forms.TabPage
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents dtext As System.Windows.Forms.TextBox

End Class
End Namespace
