<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SetCredentials
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SetCredentials))
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.usern = New System.Windows.Forms.TextBox
        Me.domain = New System.Windows.Forms.TextBox
        Me.pass1 = New System.Windows.Forms.TextBox
        Me.pass2 = New System.Windows.Forms.TextBox
        Me.OK = New System.Windows.Forms.Button
        Me.certlist = New System.Windows.Forms.CheckedListBox
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ImportLicenseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.BlogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 46)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Username:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 84)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 17)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Domain:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 118)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(73, 17)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Password:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 153)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(123, 17)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Repeat Password:"
        '
        'usern
        '
        Me.usern.Location = New System.Drawing.Point(149, 39)
        Me.usern.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.usern.Name = "usern"
        Me.usern.Size = New System.Drawing.Size(276, 22)
        Me.usern.TabIndex = 4
        '
        'domain
        '
        Me.domain.Location = New System.Drawing.Point(149, 75)
        Me.domain.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.domain.Name = "domain"
        Me.domain.Size = New System.Drawing.Size(276, 22)
        Me.domain.TabIndex = 5
        '
        'pass1
        '
        Me.pass1.Location = New System.Drawing.Point(149, 114)
        Me.pass1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.pass1.Name = "pass1"
        Me.pass1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.pass1.Size = New System.Drawing.Size(276, 22)
        Me.pass1.TabIndex = 6
        '
        'pass2
        '
        Me.pass2.Location = New System.Drawing.Point(149, 148)
        Me.pass2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.pass2.Name = "pass2"
        Me.pass2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.pass2.Size = New System.Drawing.Size(276, 22)
        Me.pass2.TabIndex = 7
        '
        'OK
        '
        Me.OK.Location = New System.Drawing.Point(293, 335)
        Me.OK.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.OK.Name = "OK"
        Me.OK.Size = New System.Drawing.Size(132, 46)
        Me.OK.TabIndex = 8
        Me.OK.Text = "Set Credentials"
        Me.OK.UseVisualStyleBackColor = True
        '
        'certlist
        '
        Me.certlist.FormattingEnabled = True
        Me.certlist.Location = New System.Drawing.Point(19, 191)
        Me.certlist.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.certlist.Name = "certlist"
        Me.certlist.Size = New System.Drawing.Size(405, 123)
        Me.certlist.TabIndex = 9
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Padding = New System.Windows.Forms.Padding(8, 2, 0, 2)
        Me.MenuStrip1.Size = New System.Drawing.Size(444, 28)
        Me.MenuStrip1.TabIndex = 10
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImportLicenseToolStripMenuItem, Me.BlogToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(57, 24)
        Me.ToolsToolStripMenuItem.Text = "Tools"
        '
        'ImportLicenseToolStripMenuItem
        '
        Me.ImportLicenseToolStripMenuItem.Name = "ImportLicenseToolStripMenuItem"
        Me.ImportLicenseToolStripMenuItem.Size = New System.Drawing.Size(175, 24)
        Me.ImportLicenseToolStripMenuItem.Text = "Import License"
        '
        'BlogToolStripMenuItem
        '
        Me.BlogToolStripMenuItem.Name = "BlogToolStripMenuItem"
        Me.BlogToolStripMenuItem.Size = New System.Drawing.Size(175, 24)
        Me.BlogToolStripMenuItem.Text = "Homepage"
        '
        'SetCredentials
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(444, 395)
        Me.Controls.Add(Me.certlist)
        Me.Controls.Add(Me.OK)
        Me.Controls.Add(Me.pass2)
        Me.Controls.Add(Me.pass1)
        Me.Controls.Add(Me.domain)
        Me.Controls.Add(Me.usern)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.Name = "SetCredentials"
        Me.Text = "Selravio Smart Login Set Credentials"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents usern As System.Windows.Forms.TextBox
    Friend WithEvents domain As System.Windows.Forms.TextBox
    Friend WithEvents pass1 As System.Windows.Forms.TextBox
    Friend WithEvents pass2 As System.Windows.Forms.TextBox
    Friend WithEvents OK As System.Windows.Forms.Button
    Friend WithEvents certlist As System.Windows.Forms.CheckedListBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImportLicenseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BlogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
