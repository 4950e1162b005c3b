<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GenerateFNISUsers
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LanguageBox = New System.Windows.Forms.ComboBox()
        Me.Patch_ListBox = New System.Windows.Forms.CheckedListBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LanguageBox
        '
        Me.LanguageBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.LanguageBox.Location = New System.Drawing.Point(323, 12)
        Me.LanguageBox.Name = "LanguageBox"
        Me.LanguageBox.Size = New System.Drawing.Size(149, 21)
        Me.LanguageBox.TabIndex = 0
        '
        'Patch_ListBox
        '
        Me.Patch_ListBox.CheckOnClick = True
        Me.Patch_ListBox.Enabled = False
        Me.Patch_ListBox.Location = New System.Drawing.Point(12, 40)
        Me.Patch_ListBox.Name = "Patch_ListBox"
        Me.Patch_ListBox.Size = New System.Drawing.Size(460, 150)
        Me.Patch_ListBox.TabIndex = 1
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(12, 200)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(460, 200)
        Me.TextBox1.TabIndex = 2
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Location = New System.Drawing.Point(12, 408)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.ReadOnly = True
        Me.RichTextBox1.Size = New System.Drawing.Size(460, 36)
        Me.RichTextBox1.TabIndex = 3
        Me.RichTextBox1.Text = ""
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(12, 452)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(225, 30)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "Update FNIS Behavior"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(247, 452)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(225, 30)
        Me.Button2.TabIndex = 5
        Me.Button2.Text = "Consistence Check"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(12, 490)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(225, 30)
        Me.Button3.TabIndex = 6
        Me.Button3.Text = "De-Install Creatures"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(247, 490)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(225, 30)
        Me.Button4.TabIndex = 7
        Me.Button4.Text = "Exit"
        '
        'GenerateFNISUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 532)
        Me.Controls.Add(Me.LanguageBox)
        Me.Controls.Add(Me.Patch_ListBox)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button4)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Name = "GenerateFNISUsers"
        Me.Text = "GenerateFNISforUsers"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LanguageBox As System.Windows.Forms.ComboBox
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button

End Class
