Namespace ZalvaVik
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRegister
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
        Me.ProductBannerLabel = New System.Windows.Forms.Label
        Me.HeaderGroupBox = New System.Windows.Forms.GroupBox
        Me.ActionPanel = New System.Windows.Forms.Panel
        Me.CancelActionButton = New System.Windows.Forms.Button
        Me.SubmitButton = New System.Windows.Forms.Button
        Me.SeparatorGroupBox = New System.Windows.Forms.GroupBox
        Me.TransactionLabel = New System.Windows.Forms.Label
        Me.TransactionTextBox = New System.Windows.Forms.TextBox
        Me.ContactNameLabel = New System.Windows.Forms.Label
        Me.ContactNameTextBox = New System.Windows.Forms.TextBox
        Me.EmailLabel = New System.Windows.Forms.Label
        Me.EmailTextBox = New System.Windows.Forms.TextBox
        Me.CompanyNameLabel = New System.Windows.Forms.Label
        Me.CompanyNameTextBox = New System.Windows.Forms.TextBox
        Me.LicenseTypeLabel = New System.Windows.Forms.Label
        Me.LicenseTypeTextBox = New System.Windows.Forms.TextBox
        Me.LicenseTypeExampleLabel = New System.Windows.Forms.Label
        Me.PhoneLabel = New System.Windows.Forms.Label
        Me.CountryCodeTextBox = New System.Windows.Forms.TextBox
        Me.PhoneExampleLabel = New System.Windows.Forms.Label
        Me.AreaCodeTextBox = New System.Windows.Forms.TextBox
        Me.PhoneNumberTextBox = New System.Windows.Forms.TextBox
        Me.ToolTipHelper = New System.Windows.Forms.ToolTip(Me.components)
        Me.OptionalLabel = New System.Windows.Forms.Label
        Me.FullComputerNameLabel = New System.Windows.Forms.Label
        Me.FullComputerNameTextBox = New System.Windows.Forms.TextBox
        Me.ActionPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ProductBannerLabel
        '
        Me.ProductBannerLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProductBannerLabel.Location = New System.Drawing.Point(0, 3)
        Me.ProductBannerLabel.Name = "ProductBannerLabel"
        Me.ProductBannerLabel.Size = New System.Drawing.Size(390, 44)
        Me.ProductBannerLabel.TabIndex = 1
        Me.ProductBannerLabel.Text = "Enter the details below to request a license key to register the product. The lic" & _
            "ense key will be delivered to the e-mail address stated in this form."
        '
        'HeaderGroupBox
        '
        Me.HeaderGroupBox.Location = New System.Drawing.Point(-15, 40)
        Me.HeaderGroupBox.Name = "HeaderGroupBox"
        Me.HeaderGroupBox.Size = New System.Drawing.Size(419, 3)
        Me.HeaderGroupBox.TabIndex = 3
        Me.HeaderGroupBox.TabStop = False
        Me.HeaderGroupBox.Text = "GroupBox1"
        '
        'ActionPanel
        '
        Me.ActionPanel.Controls.Add(Me.CancelActionButton)
        Me.ActionPanel.Controls.Add(Me.SubmitButton)
        Me.ActionPanel.Controls.Add(Me.SeparatorGroupBox)
        Me.ActionPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ActionPanel.Location = New System.Drawing.Point(0, 328)
        Me.ActionPanel.Name = "ActionPanel"
        Me.ActionPanel.Size = New System.Drawing.Size(395, 36)
        Me.ActionPanel.TabIndex = 4
        '
        'CancelActionButton
        '
        Me.CancelActionButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelActionButton.Location = New System.Drawing.Point(315, 9)
        Me.CancelActionButton.Name = "CancelActionButton"
        Me.CancelActionButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelActionButton.TabIndex = 24
        Me.CancelActionButton.Text = "&Cancel"
        Me.CancelActionButton.UseVisualStyleBackColor = True
        '
        'SubmitButton
        '
        Me.SubmitButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SubmitButton.Location = New System.Drawing.Point(237, 9)
        Me.SubmitButton.Name = "SubmitButton"
        Me.SubmitButton.Size = New System.Drawing.Size(75, 23)
        Me.SubmitButton.TabIndex = 23
        Me.SubmitButton.Text = "&Submit"
        '
        'SeparatorGroupBox
        '
        Me.SeparatorGroupBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.SeparatorGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.SeparatorGroupBox.Name = "SeparatorGroupBox"
        Me.SeparatorGroupBox.Size = New System.Drawing.Size(395, 3)
        Me.SeparatorGroupBox.TabIndex = 20
        Me.SeparatorGroupBox.TabStop = False
        Me.SeparatorGroupBox.Text = "GroupBox1"
        '
        'TransactionLabel
        '
        Me.TransactionLabel.AutoSize = True
        Me.TransactionLabel.Location = New System.Drawing.Point(7, 220)
        Me.TransactionLabel.Name = "TransactionLabel"
        Me.TransactionLabel.Size = New System.Drawing.Size(57, 13)
        Me.TransactionLabel.TabIndex = 15
        Me.TransactionLabel.Text = "* O&rder ID:"
        '
        'TransactionTextBox
        '
        Me.TransactionTextBox.Location = New System.Drawing.Point(122, 220)
        Me.TransactionTextBox.Name = "TransactionTextBox"
        Me.TransactionTextBox.Size = New System.Drawing.Size(196, 20)
        Me.TransactionTextBox.TabIndex = 16
        '
        'ContactNameLabel
        '
        Me.ContactNameLabel.AutoSize = True
        Me.ContactNameLabel.Location = New System.Drawing.Point(7, 56)
        Me.ContactNameLabel.Name = "ContactNameLabel"
        Me.ContactNameLabel.Size = New System.Drawing.Size(88, 13)
        Me.ContactNameLabel.TabIndex = 4
        Me.ContactNameLabel.Text = "* Contact &Name: "
        '
        'ContactNameTextBox
        '
        Me.ContactNameTextBox.Location = New System.Drawing.Point(122, 53)
        Me.ContactNameTextBox.Name = "ContactNameTextBox"
        Me.ContactNameTextBox.Size = New System.Drawing.Size(196, 20)
        Me.ContactNameTextBox.TabIndex = 5
        '
        'EmailLabel
        '
        Me.EmailLabel.AutoSize = True
        Me.EmailLabel.Location = New System.Drawing.Point(7, 127)
        Me.EmailLabel.Name = "EmailLabel"
        Me.EmailLabel.Size = New System.Drawing.Size(45, 13)
        Me.EmailLabel.TabIndex = 8
        Me.EmailLabel.Text = "* &Email: "
        '
        'EmailTextBox
        '
        Me.EmailTextBox.Location = New System.Drawing.Point(122, 124)
        Me.EmailTextBox.Name = "EmailTextBox"
        Me.EmailTextBox.Size = New System.Drawing.Size(196, 20)
        Me.EmailTextBox.TabIndex = 9
        '
        'CompanyNameLabel
        '
        Me.CompanyNameLabel.AutoSize = True
        Me.CompanyNameLabel.Location = New System.Drawing.Point(7, 89)
        Me.CompanyNameLabel.Name = "CompanyNameLabel"
        Me.CompanyNameLabel.Size = New System.Drawing.Size(61, 13)
        Me.CompanyNameLabel.TabIndex = 6
        Me.CompanyNameLabel.Text = "* C&ompany:"
        '
        'CompanyNameTextBox
        '
        Me.CompanyNameTextBox.Location = New System.Drawing.Point(122, 86)
        Me.CompanyNameTextBox.Name = "CompanyNameTextBox"
        Me.CompanyNameTextBox.Size = New System.Drawing.Size(196, 20)
        Me.CompanyNameTextBox.TabIndex = 7
        '
        'LicenseTypeLabel
        '
        Me.LicenseTypeLabel.AutoSize = True
        Me.LicenseTypeLabel.Location = New System.Drawing.Point(7, 279)
        Me.LicenseTypeLabel.Name = "LicenseTypeLabel"
        Me.LicenseTypeLabel.Size = New System.Drawing.Size(74, 13)
        Me.LicenseTypeLabel.TabIndex = 19
        Me.LicenseTypeLabel.Text = "&License Type:"
        '
        'LicenseTypeTextBox
        '
        Me.LicenseTypeTextBox.Location = New System.Drawing.Point(122, 275)
        Me.LicenseTypeTextBox.Name = "LicenseTypeTextBox"
        Me.LicenseTypeTextBox.Size = New System.Drawing.Size(196, 20)
        Me.LicenseTypeTextBox.TabIndex = 20
        '
        'LicenseTypeExampleLabel
        '
        Me.LicenseTypeExampleLabel.AutoSize = True
        Me.LicenseTypeExampleLabel.Location = New System.Drawing.Point(122, 304)
        Me.LicenseTypeExampleLabel.Name = "LicenseTypeExampleLabel"
        Me.LicenseTypeExampleLabel.Size = New System.Drawing.Size(164, 13)
        Me.LicenseTypeExampleLabel.TabIndex = 21
        Me.LicenseTypeExampleLabel.Text = "e.g., Single License, Site License"
        '
        'PhoneLabel
        '
        Me.PhoneLabel.AutoSize = True
        Me.PhoneLabel.Location = New System.Drawing.Point(7, 164)
        Me.PhoneLabel.Name = "PhoneLabel"
        Me.PhoneLabel.Size = New System.Drawing.Size(48, 13)
        Me.PhoneLabel.TabIndex = 10
        Me.PhoneLabel.Text = "* &Phone:"
        '
        'CountryCodeTextBox
        '
        Me.CountryCodeTextBox.Location = New System.Drawing.Point(122, 161)
        Me.CountryCodeTextBox.Name = "CountryCodeTextBox"
        Me.CountryCodeTextBox.Size = New System.Drawing.Size(53, 20)
        Me.CountryCodeTextBox.TabIndex = 11
        '
        'PhoneExampleLabel
        '
        Me.PhoneExampleLabel.AutoSize = True
        Me.PhoneExampleLabel.Location = New System.Drawing.Point(119, 192)
        Me.PhoneExampleLabel.Name = "PhoneExampleLabel"
        Me.PhoneExampleLabel.Size = New System.Drawing.Size(190, 13)
        Me.PhoneExampleLabel.TabIndex = 14
        Me.PhoneExampleLabel.Text = "(Country Code, Area Code, Phone No.)"
        '
        'AreaCodeTextBox
        '
        Me.AreaCodeTextBox.Location = New System.Drawing.Point(181, 161)
        Me.AreaCodeTextBox.Name = "AreaCodeTextBox"
        Me.AreaCodeTextBox.Size = New System.Drawing.Size(53, 20)
        Me.AreaCodeTextBox.TabIndex = 12
        '
        'PhoneNumberTextBox
        '
        Me.PhoneNumberTextBox.Location = New System.Drawing.Point(240, 161)
        Me.PhoneNumberTextBox.Name = "PhoneNumberTextBox"
        Me.PhoneNumberTextBox.Size = New System.Drawing.Size(122, 20)
        Me.PhoneNumberTextBox.TabIndex = 13
        '
        'OptionalLabel
        '
        Me.OptionalLabel.AutoSize = True
        Me.OptionalLabel.Location = New System.Drawing.Point(321, 279)
        Me.OptionalLabel.Name = "OptionalLabel"
        Me.OptionalLabel.Size = New System.Drawing.Size(52, 13)
        Me.OptionalLabel.TabIndex = 22
        Me.OptionalLabel.Text = "(Optional)"
        '
        'FullComputerNameLabel
        '
        Me.FullComputerNameLabel.AutoSize = True
        Me.FullComputerNameLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FullComputerNameLabel.Location = New System.Drawing.Point(7, 249)
        Me.FullComputerNameLabel.Name = "FullComputerNameLabel"
        Me.FullComputerNameLabel.Size = New System.Drawing.Size(112, 13)
        Me.FullComputerNameLabel.TabIndex = 17
        Me.FullComputerNameLabel.Text = "* Full Co&mputer Name:"
        '
        'FullComputerNameTextBox
        '
        Me.FullComputerNameTextBox.Location = New System.Drawing.Point(122, 246)
        Me.FullComputerNameTextBox.Name = "FullComputerNameTextBox"
        Me.FullComputerNameTextBox.Size = New System.Drawing.Size(240, 20)
        Me.FullComputerNameTextBox.TabIndex = 18
        '
        'frmRegister
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelActionButton
        Me.ClientSize = New System.Drawing.Size(395, 364)
        Me.Controls.Add(Me.FullComputerNameTextBox)
        Me.Controls.Add(Me.FullComputerNameLabel)
        Me.Controls.Add(Me.OptionalLabel)
        Me.Controls.Add(Me.PhoneNumberTextBox)
        Me.Controls.Add(Me.AreaCodeTextBox)
        Me.Controls.Add(Me.PhoneExampleLabel)
        Me.Controls.Add(Me.CountryCodeTextBox)
        Me.Controls.Add(Me.PhoneLabel)
        Me.Controls.Add(Me.LicenseTypeExampleLabel)
        Me.Controls.Add(Me.LicenseTypeTextBox)
        Me.Controls.Add(Me.LicenseTypeLabel)
        Me.Controls.Add(Me.CompanyNameTextBox)
        Me.Controls.Add(Me.CompanyNameLabel)
        Me.Controls.Add(Me.EmailTextBox)
        Me.Controls.Add(Me.EmailLabel)
        Me.Controls.Add(Me.ContactNameTextBox)
        Me.Controls.Add(Me.ContactNameLabel)
        Me.Controls.Add(Me.TransactionTextBox)
        Me.Controls.Add(Me.TransactionLabel)
        Me.Controls.Add(Me.ActionPanel)
        Me.Controls.Add(Me.HeaderGroupBox)
        Me.Controls.Add(Me.ProductBannerLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRegister"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Request License Key"
        Me.ActionPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProductBannerLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents ActionPanel As System.Windows.Forms.Panel
    Friend WithEvents SubmitButton As System.Windows.Forms.Button
    Friend WithEvents SeparatorGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents TransactionLabel As System.Windows.Forms.Label
    Friend WithEvents TransactionTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ContactNameLabel As System.Windows.Forms.Label
    Friend WithEvents ContactNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents EmailLabel As System.Windows.Forms.Label
    Friend WithEvents EmailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CompanyNameLabel As System.Windows.Forms.Label
    Friend WithEvents CompanyNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LicenseTypeLabel As System.Windows.Forms.Label
    Friend WithEvents LicenseTypeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LicenseTypeExampleLabel As System.Windows.Forms.Label
    Friend WithEvents CancelActionButton As System.Windows.Forms.Button
    Friend WithEvents PhoneLabel As System.Windows.Forms.Label
    Friend WithEvents CountryCodeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PhoneExampleLabel As System.Windows.Forms.Label
    Friend WithEvents AreaCodeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PhoneNumberTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ToolTipHelper As System.Windows.Forms.ToolTip
    Friend WithEvents OptionalLabel As System.Windows.Forms.Label
    Friend WithEvents FullComputerNameLabel As System.Windows.Forms.Label
    Friend WithEvents FullComputerNameTextBox As System.Windows.Forms.TextBox
End Class
End Namespace
