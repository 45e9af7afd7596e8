<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class About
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(About))
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Button3 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Label5 = New System.Windows.Forms.Label
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider
        Me.FACPreview = New ZenleLio.FrontierActorControl
        Me.FrontierLabelControl6 = New ZenleLio.FrontierLabelControl
        Me.FrontierLabelControl7 = New ZenleLio.FrontierLabelControl
        Me.FrontierLabelControl4 = New ZenleLio.FrontierLabelControl
        Me.FrontierLabelControl5 = New ZenleLio.FrontierLabelControl
        Me.FrontierLabelControl2 = New ZenleLio.FrontierLabelControl
        Me.FrontierLabelControl1 = New ZenleLio.FrontierLabelControl
        Me.FrontierLabelControl3 = New ZenleLio.FrontierLabelControl
        Me.TabPage2.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.Panel2)
        Me.TabPage2.Controls.Add(Me.PictureBox1)
        Me.TabPage2.Controls.Add(Me.FrontierLabelControl2)
        Me.TabPage2.Controls.Add(Me.FrontierLabelControl1)
        Me.TabPage2.Controls.Add(Me.FrontierLabelControl3)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(361, 342)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Copyright"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.FrontierLabelControl6)
        Me.Panel2.Controls.Add(Me.FrontierLabelControl7)
        Me.Panel2.Controls.Add(Me.FrontierLabelControl4)
        Me.Panel2.Controls.Add(Me.FrontierLabelControl5)
        Me.Panel2.Location = New System.Drawing.Point(23, 95)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(321, 100)
        Me.Panel2.TabIndex = 15
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.FrontierActorIcon64PX
        Me.PictureBox1.Location = New System.Drawing.Point(23, 26)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'Button3
        '
        Me.Button3.Enabled = False
        Me.Button3.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Button3.Location = New System.Drawing.Point(301, 384)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(75, 23)
        Me.Button3.TabIndex = 11
        Me.Button3.Text = "Apply"
        Me.Button3.UseVisualStyleBackColor = False
        '
        'Button2
        '
        Me.Button2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Button2.Location = New System.Drawing.Point(139, 384)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 10
        Me.Button2.Text = "OK"
        Me.Button2.UseVisualStyleBackColor = False
        '
        'Button1
        '
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Button1.Location = New System.Drawing.Point(220, 384)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 9
        Me.Button1.Text = "Cancel"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(7, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(369, 368)
        Me.TabControl1.TabIndex = 12
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(361, 342)
        Me.TabPage1.TabIndex = 2
        Me.TabPage1.Text = "Preview"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Panel1)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.TextBox1)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(347, 311)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Options"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(66, 126)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(88, 13)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Character name: "
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.DimGray
        Me.Panel1.Controls.Add(Me.FACPreview)
        Me.Panel1.Location = New System.Drawing.Point(69, 142)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(192, 144)
        Me.Panel1.TabIndex = 5
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 16)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(97, 13)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Actor file previewer"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(5, 34)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(335, 20)
        Me.TextBox1.TabIndex = 2
        Me.TextBox1.Text = "C:\PATH\TO\ACTORFILE.ACT"
        '
        'FACPreview
        '
        Me.FACPreview.Cursor = System.Windows.Forms.Cursors.Default
        Me.FACPreview.Location = New System.Drawing.Point(0, 0)
        Me.FACPreview.Name = "FACPreview"
        Me.FACPreview.OptionalSAPI4 = False
        Me.FACPreview.Sapi4DefaultModeGuid = ""
        Me.FACPreview.Size = New System.Drawing.Size(192, 144)
        Me.FACPreview.SourceFile = ""
        Me.FACPreview.TabIndex = 4
        Me.FACPreview.TransparencyColor = System.Drawing.Color.Empty
        '
        'FrontierLabelControl6
        '
        Me.FrontierLabelControl6.BackColor = System.Drawing.Color.Transparent
        Me.FrontierLabelControl6.Caption = "for developers. By using this software, you agree to any applicable "
        Me.FrontierLabelControl6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.FrontierLabelControl6.ForeColor = System.Drawing.Color.Black
        Me.FrontierLabelControl6.Location = New System.Drawing.Point(3, 36)
        Me.FrontierLabelControl6.Name = "FrontierLabelControl6"
        Me.FrontierLabelControl6.Size = New System.Drawing.Size(315, 13)
        Me.FrontierLabelControl6.TabIndex = 13
        Me.FrontierLabelControl6.TabStop = False
        Me.FrontierLabelControl6.Text = "for developers. By using this software, you agree to any applicable "
        '
        'FrontierLabelControl7
        '
        Me.FrontierLabelControl7.BackColor = System.Drawing.Color.Transparent
        Me.FrontierLabelControl7.Caption = "license terms."
        Me.FrontierLabelControl7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.FrontierLabelControl7.ForeColor = System.Drawing.Color.Black
        Me.FrontierLabelControl7.Location = New System.Drawing.Point(3, 52)
        Me.FrontierLabelControl7.Name = "FrontierLabelControl7"
        Me.FrontierLabelControl7.Size = New System.Drawing.Size(308, 13)
        Me.FrontierLabelControl7.TabIndex = 14
        Me.FrontierLabelControl7.TabStop = False
        Me.FrontierLabelControl7.Text = "license terms."
        '
        'FrontierLabelControl4
        '
        Me.FrontierLabelControl4.BackColor = System.Drawing.Color.Transparent
        Me.FrontierLabelControl4.Caption = "Frontier Actor restores functionality of Microsoft Actor on modern"
        Me.FrontierLabelControl4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.FrontierLabelControl4.ForeColor = System.Drawing.Color.Black
        Me.FrontierLabelControl4.Location = New System.Drawing.Point(3, 8)
        Me.FrontierLabelControl4.Name = "FrontierLabelControl4"
        Me.FrontierLabelControl4.Size = New System.Drawing.Size(308, 13)
        Me.FrontierLabelControl4.TabIndex = 11
        Me.FrontierLabelControl4.TabStop = False
        Me.FrontierLabelControl4.Text = "Frontier Actor restores functionality of Microsoft Actor on modern"
        '
        'FrontierLabelControl5
        '
        Me.FrontierLabelControl5.BackColor = System.Drawing.Color.Transparent
        Me.FrontierLabelControl5.Caption = "versions of Windows, alongside additional programmatic features"
        Me.FrontierLabelControl5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.FrontierLabelControl5.ForeColor = System.Drawing.Color.Black
        Me.FrontierLabelControl5.Location = New System.Drawing.Point(3, 22)
        Me.FrontierLabelControl5.Name = "FrontierLabelControl5"
        Me.FrontierLabelControl5.Size = New System.Drawing.Size(308, 13)
        Me.FrontierLabelControl5.TabIndex = 12
        Me.FrontierLabelControl5.TabStop = False
        Me.FrontierLabelControl5.Text = "versions of Windows, alongside additional programmatic features"
        '
        'FrontierLabelControl2
        '
        Me.FrontierLabelControl2.BackColor = System.Drawing.Color.Transparent
        Me.FrontierLabelControl2.Caption = "Copyright (c) 2018-2026 SELRIRO"
        Me.FrontierLabelControl2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrontierLabelControl2.ForeColor = System.Drawing.Color.Black
        Me.FrontierLabelControl2.Location = New System.Drawing.Point(80, 44)
        Me.FrontierLabelControl2.Margin = New System.Windows.Forms.Padding(4)
        Me.FrontierLabelControl2.Name = "FrontierLabelControl2"
        Me.FrontierLabelControl2.Size = New System.Drawing.Size(204, 14)
        Me.FrontierLabelControl2.TabIndex = 9
        Me.FrontierLabelControl2.TabStop = False
        Me.FrontierLabelControl2.Text = "Copyright (c) 2018-2026 SELRIRO"
        '
        'FrontierLabelControl1
        '
        Me.FrontierLabelControl1.BackColor = System.Drawing.Color.Transparent
        Me.FrontierLabelControl1.Caption = "Frontier Actor"
        Me.FrontierLabelControl1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrontierLabelControl1.ForeColor = System.Drawing.Color.Black
        Me.FrontierLabelControl1.Location = New System.Drawing.Point(80, 26)
        Me.FrontierLabelControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.FrontierLabelControl1.Name = "FrontierLabelControl1"
        Me.FrontierLabelControl1.Size = New System.Drawing.Size(98, 14)
        Me.FrontierLabelControl1.TabIndex = 8
        Me.FrontierLabelControl1.TabStop = False
        Me.FrontierLabelControl1.Text = "Frontier Actor"
        '
        'FrontierLabelControl3
        '
        Me.FrontierLabelControl3.BackColor = System.Drawing.Color.Transparent
        Me.FrontierLabelControl3.Caption = "Version 1.0.0.368"
        Me.FrontierLabelControl3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.FrontierLabelControl3.ForeColor = System.Drawing.Color.Black
        Me.FrontierLabelControl3.Location = New System.Drawing.Point(81, 62)
        Me.FrontierLabelControl3.Name = "FrontierLabelControl3"
        Me.FrontierLabelControl3.Size = New System.Drawing.Size(122, 13)
        Me.FrontierLabelControl3.TabIndex = 10
        Me.FrontierLabelControl3.TabStop = False
        Me.FrontierLabelControl3.Text = "Version 1.0.0.368"
        '
        'About
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 411)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(400, 450)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 450)
        Me.Name = "About"
        Me.Text = "About Frontier Actor"
        Me.TabPage2.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents FACPreview As ZenleLio.FrontierActorControl
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents HelpProvider1 As System.Windows.Forms.HelpProvider
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents FrontierLabelControl6 As FrontierLabelControl
    Friend WithEvents FrontierLabelControl7 As FrontierLabelControl
    Friend WithEvents FrontierLabelControl4 As FrontierLabelControl
    Friend WithEvents FrontierLabelControl5 As FrontierLabelControl
    Friend WithEvents FrontierLabelControl2 As FrontierLabelControl
    Friend WithEvents FrontierLabelControl1 As FrontierLabelControl
    Friend WithEvents FrontierLabelControl3 As FrontierLabelControl
End Class
