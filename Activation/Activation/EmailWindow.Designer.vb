Namespace Activation
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EmailWindow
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EmailWindow))
        Me.RecipientBuffer = New System.Windows.Forms.RichTextBox
        Me.ServerLabel = New System.Windows.Forms.Label
        Me.FromLabel = New System.Windows.Forms.Label
        Me.SubjectLabel = New System.Windows.Forms.Label
        Me.EmailSubjectBox = New System.Windows.Forms.TextBox
        Me.FromAddressBox = New System.Windows.Forms.TextBox
        Me.ToAddressBox = New System.Windows.Forms.RichTextBox
        Me.SmtpServerNameBox = New System.Windows.Forms.TextBox
        Me.EmailBodyBox = New System.Windows.Forms.RichTextBox
        Me.IconImages = New System.Windows.Forms.ImageList(Me.components)
        Me.TopPanel = New System.Windows.Forms.Panel
        Me.HeaderIcon = New System.Windows.Forms.PictureBox
        Me.InstructionLabel = New System.Windows.Forms.Label
        Me.SendButton = New System.Windows.Forms.Button
        Me.MainToolStrip = New System.Windows.Forms.ToolStrip
        Me.CheckNameButton = New System.Windows.Forms.ToolStripButton
        Me.SeparatorLine = New System.Windows.Forms.GroupBox
        Me.MenuBar = New System.Windows.Forms.MenuStrip
        Me.ToolsMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CheckNamesMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AddressBookButton = New System.Windows.Forms.Button
        Me.ToolTipHelper = New System.Windows.Forms.ToolTip(Me.components)
        Me.PicPelveraLogo = New System.Windows.Forms.PictureBox
        Me.TopPanel.SuspendLayout()
        CType(Me.HeaderIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainToolStrip.SuspendLayout()
        Me.MenuBar.SuspendLayout()
        CType(Me.PicPelveraLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RecipientBuffer
        '
        Me.RecipientBuffer.Location = New System.Drawing.Point(779, 610)
        Me.RecipientBuffer.Name = "RichTextBox1"
        Me.RecipientBuffer.Size = New System.Drawing.Size(563, 25)
        Me.RecipientBuffer.TabIndex = 2
        Me.RecipientBuffer.Text = ""
        '
        'ServerLabel
        '
        Me.ServerLabel.AutoSize = True
        Me.ServerLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ServerLabel.Location = New System.Drawing.Point(52, 66)
        Me.ServerLabel.Name = "ServerLabel"
        Me.ServerLabel.Size = New System.Drawing.Size(72, 13)
        Me.ServerLabel.TabIndex = 2
        Me.ServerLabel.Text = "S&MTP Server:"
        '
        'FromLabel
        '
        Me.FromLabel.AutoSize = True
        Me.FromLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FromLabel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.FromLabel.Location = New System.Drawing.Point(77, 93)
        Me.FromLabel.Name = "FromLabel"
        Me.FromLabel.Size = New System.Drawing.Size(47, 13)
        Me.FromLabel.TabIndex = 4
        Me.FromLabel.Text = "    &From:"
        Me.FromLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SubjectLabel
        '
        Me.SubjectLabel.AutoSize = True
        Me.SubjectLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SubjectLabel.Location = New System.Drawing.Point(77, 154)
        Me.SubjectLabel.Name = "SubjectLabel"
        Me.SubjectLabel.Size = New System.Drawing.Size(47, 13)
        Me.SubjectLabel.TabIndex = 8
        Me.SubjectLabel.Text = "S&ubject:"
        '
        'EmailSubjectBox
        '
        Me.EmailSubjectBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EmailSubjectBox.Location = New System.Drawing.Point(130, 151)
        Me.EmailSubjectBox.Name = "txtEmailSubject"
        Me.EmailSubjectBox.Size = New System.Drawing.Size(469, 21)
        Me.EmailSubjectBox.TabIndex = 9
        '
        'FromAddressBox
        '
        Me.FromAddressBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FromAddressBox.Location = New System.Drawing.Point(130, 90)
        Me.FromAddressBox.Name = "txtFromAddress"
        Me.FromAddressBox.Size = New System.Drawing.Size(469, 21)
        Me.FromAddressBox.TabIndex = 5
        '
        'ToAddressBox
        '
        Me.ToAddressBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToAddressBox.Location = New System.Drawing.Point(130, 119)
        Me.ToAddressBox.Name = "txtToAddress"
        Me.ToAddressBox.Size = New System.Drawing.Size(432, 22)
        Me.ToAddressBox.TabIndex = 7
        Me.ToAddressBox.Text = ""
        '
        'SmtpServerNameBox
        '
        Me.SmtpServerNameBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SmtpServerNameBox.Location = New System.Drawing.Point(130, 63)
        Me.SmtpServerNameBox.Name = "txtSMTPServerName"
        Me.SmtpServerNameBox.Size = New System.Drawing.Size(470, 21)
        Me.SmtpServerNameBox.TabIndex = 3
        '
        'EmailBodyBox
        '
        Me.EmailBodyBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EmailBodyBox.Location = New System.Drawing.Point(7, 181)
        Me.EmailBodyBox.Name = "txtEmailBodyText"
        Me.EmailBodyBox.Size = New System.Drawing.Size(599, 216)
        Me.EmailBodyBox.TabIndex = 13
        Me.EmailBodyBox.Text = ""
        '
        'IconImages
        '
        Me.IconImages.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.IconImages.TransparentColor = System.Drawing.Color.Transparent
        Me.IconImages.Images.SetKeyName(0, "UtilityText.ico")
        '
        'TopPanel
        '
        Me.TopPanel.BackColor = System.Drawing.SystemColors.Window
        Me.TopPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.TopPanel.Controls.Add(Me.HeaderIcon)
        Me.TopPanel.Controls.Add(Me.InstructionLabel)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Name = "Panel1"
        Me.TopPanel.Size = New System.Drawing.Size(605, 56)
        Me.TopPanel.TabIndex = 0
        '
        'HeaderIcon
        '
        Me.HeaderIcon.BackColor = System.Drawing.Color.Transparent
        Me.HeaderIcon.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.HeaderIcon.Location = New System.Drawing.Point(15, 5)
        Me.HeaderIcon.Name = "PictureBox2"
        Me.HeaderIcon.Size = New System.Drawing.Size(48, 48)
        Me.HeaderIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.HeaderIcon.TabIndex = 24
        Me.HeaderIcon.TabStop = False
        '
        'InstructionLabel
        '
        Me.InstructionLabel.BackColor = System.Drawing.Color.Transparent
        Me.InstructionLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InstructionLabel.Location = New System.Drawing.Point(81, 9)
        Me.InstructionLabel.Name = "Label1"
        Me.InstructionLabel.Size = New System.Drawing.Size(528, 40)
        Me.InstructionLabel.TabIndex = 0
        Me.InstructionLabel.Text = "Specify SMTP Server name, From Address, To address, Subject, Body of the e-mail m" & _
            "essage."
        '
        'SendButton
        '
        Me.SendButton.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SendButton.Image = CType(resources.GetObject("cmdSend.Image"), System.Drawing.Image)
        Me.SendButton.Location = New System.Drawing.Point(7, 90)
        Me.SendButton.Name = "cmdSend"
        Me.SendButton.Size = New System.Drawing.Size(48, 82)
        Me.SendButton.TabIndex = 14
        Me.SendButton.Text = vbCrLf & vbCrLf & vbCrLf & "&Send"
        Me.SendButton.UseVisualStyleBackColor = True
        '
        'MainToolStrip
        '
        Me.MainToolStrip.Dock = System.Windows.Forms.DockStyle.None
        Me.MainToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.MainToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CheckNameButton})
        Me.MainToolStrip.Location = New System.Drawing.Point(565, 110)
        Me.MainToolStrip.Name = "ToolStrip1"
        Me.MainToolStrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.MainToolStrip.Size = New System.Drawing.Size(47, 38)
        Me.MainToolStrip.TabIndex = 15
        Me.MainToolStrip.Text = "ToolStrip1"
        '
        'CheckNameButton
        '
        Me.CheckNameButton.Image = CType(resources.GetObject("CheckNameButton.Image"), System.Drawing.Image)
        Me.CheckNameButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CheckNameButton.Name = "CheckNameButton"
        Me.CheckNameButton.Size = New System.Drawing.Size(44, 35)
        Me.CheckNameButton.Text = "Check"
        Me.CheckNameButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'SeparatorLine
        '
        Me.SeparatorLine.Dock = System.Windows.Forms.DockStyle.Top
        Me.SeparatorLine.Location = New System.Drawing.Point(0, 56)
        Me.SeparatorLine.Name = "Sep1"
        Me.SeparatorLine.Size = New System.Drawing.Size(605, 2)
        Me.SeparatorLine.TabIndex = 1
        Me.SeparatorLine.TabStop = False
        '
        'MenuBar
        '
        Me.MenuBar.Dock = System.Windows.Forms.DockStyle.None
        Me.MenuBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolsMenuItem})
        Me.MenuBar.Location = New System.Drawing.Point(212, 401)
        Me.MenuBar.Name = "MenuStrip1"
        Me.MenuBar.Size = New System.Drawing.Size(56, 24)
        Me.MenuBar.TabIndex = 23
        Me.MenuBar.Text = "MenuStrip1"
        Me.MenuBar.Visible = False
        '
        'ToolsMenuItem
        '
        Me.ToolsMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CheckNamesMenuItem})
        Me.ToolsMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsMenuItem.Size = New System.Drawing.Size(48, 20)
        Me.ToolsMenuItem.Text = "Tools"
        '
        'CheckNamesMenuItem
        '
        Me.CheckNamesMenuItem.Name = "CheckNamesToolStripMenuItem"
        Me.CheckNamesMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.K), System.Windows.Forms.Keys)
        Me.CheckNamesMenuItem.Size = New System.Drawing.Size(188, 22)
        Me.CheckNamesMenuItem.Text = "Check Names"
        '
        'AddressBookButton
        '
        Me.AddressBookButton.Image = CType(resources.GetObject("cmdAddressBook.Image"), System.Drawing.Image)
        Me.AddressBookButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.AddressBookButton.Location = New System.Drawing.Point(63, 118)
        Me.AddressBookButton.Name = "cmdAddressBook"
        Me.AddressBookButton.Size = New System.Drawing.Size(61, 23)
        Me.AddressBookButton.TabIndex = 6
        Me.AddressBookButton.Text = "&To..."
        Me.AddressBookButton.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.AddressBookButton.UseVisualStyleBackColor = False
        '
        'PicPelveraLogo
        '
        Me.PicPelveraLogo.Image = CType(resources.GetObject("PicPelveraLogo.Image"), System.Drawing.Image)
        Me.PicPelveraLogo.Location = New System.Drawing.Point(0, 59)
        Me.PicPelveraLogo.Name = "PicPelveraLogo"
        Me.PicPelveraLogo.Size = New System.Drawing.Size(100, 50)
        Me.PicPelveraLogo.TabIndex = 24
        Me.PicPelveraLogo.TabStop = False
        Me.PicPelveraLogo.Visible = False
        '
        'EmailWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(605, 399)
        Me.Controls.Add(Me.AddressBookButton)
        Me.Controls.Add(Me.SeparatorLine)
        Me.Controls.Add(Me.MainToolStrip)
        Me.Controls.Add(Me.SendButton)
        Me.Controls.Add(Me.TopPanel)
        Me.Controls.Add(Me.EmailBodyBox)
        Me.Controls.Add(Me.SmtpServerNameBox)
        Me.Controls.Add(Me.ToAddressBox)
        Me.Controls.Add(Me.FromAddressBox)
        Me.Controls.Add(Me.EmailSubjectBox)
        Me.Controls.Add(Me.SubjectLabel)
        Me.Controls.Add(Me.FromLabel)
        Me.Controls.Add(Me.ServerLabel)
        Me.Controls.Add(Me.RecipientBuffer)
        Me.Controls.Add(Me.PicPelveraLogo)
        Me.Controls.Add(Me.MenuBar)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuBar
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "E_MailWindow"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "E-mail"
        Me.TopPanel.ResumeLayout(False)
        Me.TopPanel.PerformLayout()
        CType(Me.HeaderIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainToolStrip.ResumeLayout(False)
        Me.MainToolStrip.PerformLayout()
        Me.MenuBar.ResumeLayout(False)
        Me.MenuBar.PerformLayout()
        CType(Me.PicPelveraLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RecipientBuffer As System.Windows.Forms.RichTextBox
    Friend WithEvents ServerLabel As System.Windows.Forms.Label
    Friend WithEvents FromLabel As System.Windows.Forms.Label
    Friend WithEvents SubjectLabel As System.Windows.Forms.Label
    Friend WithEvents EmailSubjectBox As System.Windows.Forms.TextBox
    Friend WithEvents FromAddressBox As System.Windows.Forms.TextBox
    Friend WithEvents ToAddressBox As System.Windows.Forms.RichTextBox
    Friend WithEvents SmtpServerNameBox As System.Windows.Forms.TextBox
    Friend WithEvents EmailBodyBox As System.Windows.Forms.RichTextBox
    Friend WithEvents IconImages As System.Windows.Forms.ImageList
    Friend WithEvents TopPanel As System.Windows.Forms.Panel
    Friend WithEvents InstructionLabel As System.Windows.Forms.Label
    Friend WithEvents SendButton As System.Windows.Forms.Button
    Friend WithEvents MainToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents CheckNameButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SeparatorLine As System.Windows.Forms.GroupBox
    Friend WithEvents MenuBar As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckNamesMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HeaderIcon As System.Windows.Forms.PictureBox
    Friend WithEvents AddressBookButton As System.Windows.Forms.Button
    Friend WithEvents ToolTipHelper As System.Windows.Forms.ToolTip
    Public WithEvents PicPelveraLogo As System.Windows.Forms.PictureBox
End Class
End Namespace
