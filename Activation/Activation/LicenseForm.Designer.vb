Namespace Activation
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class LicenseForm
  Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents txtSecond As System.Windows.Forms.TextBox
	Public WithEvents txtActivateInfo As System.Windows.Forms.TextBox
	Public WithEvents cmdPurchase As System.Windows.Forms.Button
	Public WithEvents txtFilePath As System.Windows.Forms.TextBox
	Public WithEvents cmdOk As System.Windows.Forms.Button
	Public WithEvents cmdBrowseFilePath As System.Windows.Forms.Button
	Public WithEvents txtPID As System.Windows.Forms.TextBox
	Public WithEvents txtFirst As System.Windows.Forms.TextBox
	Public WithEvents pbCursorIcon As System.Windows.Forms.PictureBox
	Public WithEvents lblPassword As System.Windows.Forms.Label
	Public WithEvents lblPID As System.Windows.Forms.Label
	Public WithEvents lblRegisterDesc As System.Windows.Forms.Label
	Public WithEvents lblFilePath As System.Windows.Forms.Label
	Public WithEvents lblProductID As System.Windows.Forms.Label
	Public WithEvents lblSampleLicenseKey As System.Windows.Forms.Label
  Friend WithEvents LicenseTypeBox As System.Windows.Forms.TextBox
  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LicenseForm))
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.cmdCancel = New System.Windows.Forms.Button
    Me.txtSecond = New System.Windows.Forms.TextBox
    Me.txtActivateInfo = New System.Windows.Forms.TextBox
    Me.cmdPurchase = New System.Windows.Forms.Button
    Me.txtFilePath = New System.Windows.Forms.TextBox
    Me.cmdOk = New System.Windows.Forms.Button
    Me.cmdBrowseFilePath = New System.Windows.Forms.Button
    Me.txtPID = New System.Windows.Forms.TextBox
    Me.txtFirst = New System.Windows.Forms.TextBox
    Me.pbCursorIcon = New System.Windows.Forms.PictureBox
    Me.lblPassword = New System.Windows.Forms.Label
    Me.lblPID = New System.Windows.Forms.Label
    Me.lblRegisterDesc = New System.Windows.Forms.Label
    Me.lblFilePath = New System.Windows.Forms.Label
    Me.lblProductID = New System.Windows.Forms.Label
    Me.lblSampleLicenseKey = New System.Windows.Forms.Label
    Me.LicenseTypeBox = New System.Windows.Forms.TextBox
    CType(Me.pbCursorIcon, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'cmdCancel
    '
    Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
    Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
    Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cmdCancel.Location = New System.Drawing.Point(347, 228)
    Me.cmdCancel.Name = "cmdCancel"
    Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cmdCancel.Size = New System.Drawing.Size(67, 24)
    Me.cmdCancel.TabIndex = 4
    Me.cmdCancel.Text = "&Cancel"
    Me.cmdCancel.UseVisualStyleBackColor = False
    '
    'txtSecond
    '
    Me.txtSecond.AcceptsReturn = True
    Me.txtSecond.BackColor = System.Drawing.SystemColors.Window
    Me.txtSecond.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.txtSecond.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtSecond.ForeColor = System.Drawing.SystemColors.WindowText
    Me.txtSecond.Location = New System.Drawing.Point(131, 155)
    Me.txtSecond.MaxLength = 6
    Me.txtSecond.Name = "txtSecond"
    Me.txtSecond.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.txtSecond.Size = New System.Drawing.Size(99, 20)
    Me.txtSecond.TabIndex = 9
    Me.txtSecond.Visible = False
    '
    'txtActivateInfo
    '
    Me.txtActivateInfo.AcceptsReturn = True
    Me.txtActivateInfo.BackColor = System.Drawing.SystemColors.ScrollBar
    Me.txtActivateInfo.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.txtActivateInfo.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtActivateInfo.ForeColor = System.Drawing.SystemColors.WindowText
    Me.txtActivateInfo.Location = New System.Drawing.Point(123, 195)
    Me.txtActivateInfo.MaxLength = 0
    Me.txtActivateInfo.Multiline = True
    Me.txtActivateInfo.Name = "txtActivateInfo"
    Me.txtActivateInfo.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.txtActivateInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.txtActivateInfo.Size = New System.Drawing.Size(443, 19)
    Me.txtActivateInfo.TabIndex = 8
    Me.txtActivateInfo.TabStop = False
    Me.txtActivateInfo.Visible = False
    '
    'cmdPurchase
    '
    Me.cmdPurchase.BackColor = System.Drawing.SystemColors.Control
    Me.cmdPurchase.Cursor = System.Windows.Forms.Cursors.Default
    Me.cmdPurchase.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.cmdPurchase.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cmdPurchase.Location = New System.Drawing.Point(355, 219)
    Me.cmdPurchase.Name = "cmdPurchase"
    Me.cmdPurchase.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cmdPurchase.Size = New System.Drawing.Size(65, 24)
    Me.cmdPurchase.TabIndex = 7
    Me.cmdPurchase.Text = "Purchase"
    Me.cmdPurchase.UseVisualStyleBackColor = False
    Me.cmdPurchase.Visible = False
    '
    'txtFilePath
    '
    Me.txtFilePath.AcceptsReturn = True
    Me.txtFilePath.BackColor = System.Drawing.SystemColors.Window
    Me.txtFilePath.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.txtFilePath.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtFilePath.ForeColor = System.Drawing.SystemColors.WindowText
    Me.txtFilePath.Location = New System.Drawing.Point(27, 113)
    Me.txtFilePath.MaxLength = 0
    Me.txtFilePath.Name = "txtFilePath"
    Me.txtFilePath.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.txtFilePath.Size = New System.Drawing.Size(293, 20)
    Me.txtFilePath.TabIndex = 6
    Me.txtFilePath.Visible = False
    '
    'cmdOk
    '
    Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
    Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
    Me.cmdOk.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cmdOk.Location = New System.Drawing.Point(275, 228)
    Me.cmdOk.Name = "cmdOk"
    Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cmdOk.Size = New System.Drawing.Size(67, 24)
    Me.cmdOk.TabIndex = 5
    Me.cmdOk.Text = "&Apply"
    Me.cmdOk.UseVisualStyleBackColor = False
    '
    'cmdBrowseFilePath
    '
    Me.cmdBrowseFilePath.BackColor = System.Drawing.SystemColors.Control
    Me.cmdBrowseFilePath.Cursor = System.Windows.Forms.Cursors.Default
    Me.cmdBrowseFilePath.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.cmdBrowseFilePath.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cmdBrowseFilePath.Location = New System.Drawing.Point(251, 107)
    Me.cmdBrowseFilePath.Name = "cmdBrowseFilePath"
    Me.cmdBrowseFilePath.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cmdBrowseFilePath.Size = New System.Drawing.Size(67, 25)
    Me.cmdBrowseFilePath.TabIndex = 3
    Me.cmdBrowseFilePath.Text = "&Browse..."
    Me.cmdBrowseFilePath.UseVisualStyleBackColor = False
    Me.cmdBrowseFilePath.Visible = False
    '
    'txtPID
    '
    Me.txtPID.AcceptsReturn = True
    Me.txtPID.BackColor = System.Drawing.SystemColors.Control
    Me.txtPID.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.txtPID.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtPID.ForeColor = System.Drawing.SystemColors.WindowText
    Me.txtPID.Location = New System.Drawing.Point(75, 203)
    Me.txtPID.MaxLength = 0
    Me.txtPID.Name = "txtPID"
    Me.txtPID.ReadOnly = True
    Me.txtPID.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.txtPID.Size = New System.Drawing.Size(97, 20)
    Me.txtPID.TabIndex = 2
    Me.txtPID.Visible = False
    '
    'txtFirst
    '
    Me.txtFirst.AcceptsReturn = True
    Me.txtFirst.BackColor = System.Drawing.SystemColors.Window
    Me.txtFirst.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.txtFirst.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtFirst.ForeColor = System.Drawing.SystemColors.WindowText
    Me.txtFirst.Location = New System.Drawing.Point(6, 72)
    Me.txtFirst.MaxLength = 0
    Me.txtFirst.Multiline = True
    Me.txtFirst.Name = "txtFirst"
    Me.txtFirst.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.txtFirst.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.txtFirst.Size = New System.Drawing.Size(413, 145)
    Me.txtFirst.TabIndex = 1
    '
    'pbCursorIcon
    '
    Me.pbCursorIcon.BackColor = System.Drawing.SystemColors.Control
    Me.pbCursorIcon.Cursor = System.Windows.Forms.Cursors.Default
    Me.pbCursorIcon.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.pbCursorIcon.ForeColor = System.Drawing.SystemColors.WindowText
    Me.pbCursorIcon.Image = CType(resources.GetObject("pbCursorIcon.Image"), System.Drawing.Image)
    Me.pbCursorIcon.Location = New System.Drawing.Point(3, 163)
    Me.pbCursorIcon.Name = "pbCursorIcon"
    Me.pbCursorIcon.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.pbCursorIcon.Size = New System.Drawing.Size(27, 33)
    Me.pbCursorIcon.TabIndex = 0
    Me.pbCursorIcon.TabStop = False
    Me.pbCursorIcon.Visible = False
    '
    'lblPassword
    '
    Me.lblPassword.AutoSize = True
    Me.lblPassword.BackColor = System.Drawing.Color.Transparent
    Me.lblPassword.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblPassword.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblPassword.ForeColor = System.Drawing.SystemColors.ControlText
    Me.lblPassword.Location = New System.Drawing.Point(3, 75)
    Me.lblPassword.Name = "lblPassword"
    Me.lblPassword.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.lblPassword.Size = New System.Drawing.Size(73, 14)
    Me.lblPassword.TabIndex = 16
    Me.lblPassword.Text = "License Key: "
    Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.TopRight
    Me.lblPassword.Visible = False
    '
    'lblPID
    '
    Me.lblPID.AutoSize = True
    Me.lblPID.BackColor = System.Drawing.Color.Transparent
    Me.lblPID.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblPID.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblPID.ForeColor = System.Drawing.SystemColors.WindowText
    Me.lblPID.Location = New System.Drawing.Point(67, 256)
    Me.lblPID.Name = "lblPID"
    Me.lblPID.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.lblPID.Size = New System.Drawing.Size(0, 14)
    Me.lblPID.TabIndex = 15
    '
    'lblRegisterDesc
    '
    Me.lblRegisterDesc.BackColor = System.Drawing.Color.Transparent
    Me.lblRegisterDesc.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblRegisterDesc.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblRegisterDesc.ForeColor = System.Drawing.SystemColors.ControlText
    Me.lblRegisterDesc.Location = New System.Drawing.Point(3, 36)
    Me.lblRegisterDesc.Name = "lblRegisterDesc"
    Me.lblRegisterDesc.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.lblRegisterDesc.Size = New System.Drawing.Size(417, 17)
    Me.lblRegisterDesc.TabIndex = 14
    Me.lblRegisterDesc.Text = "To register the software, enter or browse a valid path that contains the license f" & _
        "ile."
    '
    'lblFilePath
    '
    Me.lblFilePath.BackColor = System.Drawing.Color.Transparent
    Me.lblFilePath.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblFilePath.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblFilePath.ForeColor = System.Drawing.SystemColors.ControlText
    Me.lblFilePath.Location = New System.Drawing.Point(-56, 108)
    Me.lblFilePath.Name = "lblFilePath"
    Me.lblFilePath.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.lblFilePath.Size = New System.Drawing.Size(81, 17)
    Me.lblFilePath.TabIndex = 13
    Me.lblFilePath.Text = "License file path: "
    Me.lblFilePath.Visible = False
    '
    'lblProductID
    '
    Me.lblProductID.AutoSize = True
    Me.lblProductID.BackColor = System.Drawing.Color.Transparent
    Me.lblProductID.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblProductID.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblProductID.ForeColor = System.Drawing.SystemColors.ControlText
    Me.lblProductID.Location = New System.Drawing.Point(-5, 203)
    Me.lblProductID.Name = "lblProductID"
    Me.lblProductID.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.lblProductID.Size = New System.Drawing.Size(70, 14)
    Me.lblProductID.TabIndex = 11
    Me.lblProductID.Text = "Activation ID:"
    Me.lblProductID.TextAlign = System.Drawing.ContentAlignment.TopRight
    Me.lblProductID.Visible = False
    '
    'lblSampleLicenseKey
    '
    Me.lblSampleLicenseKey.AutoSize = True
    Me.lblSampleLicenseKey.BackColor = System.Drawing.Color.Transparent
    Me.lblSampleLicenseKey.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lblSampleLicenseKey.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblSampleLicenseKey.ForeColor = System.Drawing.SystemColors.ActiveCaption
    Me.lblSampleLicenseKey.Location = New System.Drawing.Point(161, 53)
    Me.lblSampleLicenseKey.Name = "lblSampleLicenseKey"
    Me.lblSampleLicenseKey.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.lblSampleLicenseKey.Size = New System.Drawing.Size(69, 14)
    Me.lblSampleLicenseKey.TabIndex = 10
    Me.lblSampleLicenseKey.Text = "See example"
    Me.lblSampleLicenseKey.TextAlign = System.Drawing.ContentAlignment.TopRight
    '
    'LicenseTypeBox
    '
    Me.LicenseTypeBox.BorderStyle = System.Windows.Forms.BorderStyle.None
    Me.LicenseTypeBox.Location = New System.Drawing.Point(6, 5)
    Me.LicenseTypeBox.Multiline = True
    Me.LicenseTypeBox.Name = "txtLicenseType"
    Me.LicenseTypeBox.ReadOnly = True
    Me.LicenseTypeBox.Size = New System.Drawing.Size(411, 28)
    Me.LicenseTypeBox.TabIndex = 17
    '
    'LicenseForm
    '
    Me.AcceptButton = Me.cmdOk
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.SystemColors.Control
    Me.CancelButton = Me.cmdCancel
    Me.ClientSize = New System.Drawing.Size(428, 254)
    Me.ControlBox = False
    Me.Controls.Add(Me.LicenseTypeBox)
    Me.Controls.Add(Me.cmdCancel)
    Me.Controls.Add(Me.txtSecond)
    Me.Controls.Add(Me.txtActivateInfo)
    Me.Controls.Add(Me.cmdPurchase)
    Me.Controls.Add(Me.txtFilePath)
    Me.Controls.Add(Me.cmdOk)
    Me.Controls.Add(Me.cmdBrowseFilePath)
    Me.Controls.Add(Me.txtPID)
    Me.Controls.Add(Me.txtFirst)
    Me.Controls.Add(Me.pbCursorIcon)
    Me.Controls.Add(Me.lblPassword)
    Me.Controls.Add(Me.lblPID)
    Me.Controls.Add(Me.lblRegisterDesc)
    Me.Controls.Add(Me.lblFilePath)
    Me.Controls.Add(Me.lblProductID)
    Me.Controls.Add(Me.lblSampleLicenseKey)
    Me.Cursor = System.Windows.Forms.Cursors.Default
    Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Location = New System.Drawing.Point(3, 22)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmPassword"
    Me.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Activate Full Version"
    CType(Me.pbCursorIcon, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
#End Region 
End Class
End Namespace
