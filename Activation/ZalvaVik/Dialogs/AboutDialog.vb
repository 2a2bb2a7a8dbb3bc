Imports Activation
Namespace ZalvaVik.Dialogs
''' <summary>
''' About box of Fennodex_LicEvaluation.ShowAboutDialog: product, version, copyright and the
''' licence state that Evaluation found; leads to registering a key (RegisterProduct, whose
''' activation reports to the licence-activated callback), to requesting one (frmRegister), to
''' changing the application data folder (folder-change callback) and to the upgrade callback.
''' </summary>
Public Class AboutDialog
    Inherits Form

    ''' <summary>
    ''' ShowState reads it each time for the licence label, and the Register and Upgrade buttons
    ''' pass their calls through it.
    ''' </summary>
    Private ReadOnly m_Evaluation As Fennodex_LicEvaluation
    ''' <summary>
    ''' May be Nothing; the Change button is then disabled, which keeps its click handler from
    ''' invoking a null delegate.
    ''' </summary>
    Private ReadOnly m_FolderChangeHandler As Fennodex_LicEvaluation.AppDataFolderChangeCallback
    Private ReadOnly m_UpgradeHandler As Fennodex_LicEvaluation.UpgradeCallback
    ''' <summary>
    ''' This path is shown on the form and handed to the folder-change handler as the old folder; it
    ''' is replaced after each accepted change.
    ''' </summary>
    Private m_UserDataPath As String

    Private ReadOnly picLogo As New PictureBox With {.Location = New Point(12, 12), .Size = New Size(64, 64), .SizeMode = PictureBoxSizeMode.Zoom}
    Friend ReadOnly lblProduct As New Label With {.Location = New Point(90, 12), .Size = New Size(380, 40)}
    Friend ReadOnly lblLicense As New Label With {.Location = New Point(90, 56), .Size = New Size(380, 48)}
    Friend ReadOnly lblDataFolder As New Label With {.Location = New Point(12, 112), .Size = New Size(380, 32)}
    Private ReadOnly lblCopyright As New Label With {.Location = New Point(12, 150), .Size = New Size(460, 32)}
    Private ReadOnly tipFolder As New ToolTip()
    Friend WithEvents cmdRegister As New Button With {.Text = "Register...", .Location = New Point(12, 190), .Size = New Size(110, 26)}
    Friend WithEvents cmdRequestKey As New Button With {.Text = "Request Key...", .Location = New Point(128, 190), .Size = New Size(110, 26)}
    Friend WithEvents cmdUpgrade As New Button With {.Text = "Upgrade...", .Location = New Point(244, 190), .Size = New Size(110, 26)}
    Friend WithEvents cmdClose As New Button With {.Location = New Point(362, 190), .Size = New Size(110, 26), .DialogResult = DialogResult.OK}
    Friend WithEvents cmdChangeFolder As New Button With {.Text = "Change...", .Location = New Point(398, 112), .Size = New Size(74, 26)}

    Public Sub New(ByVal objEvaluation As Fennodex_LicEvaluation, ByVal loadAtStartup As Boolean, ByVal productLogo As Object, ByVal programFilesPath As String, ByVal appDataPath As String, ByVal userDataPath As String, ByVal appDataFolderName As String, _
                   ByVal showAppDataFolderChangeTooltip As Boolean, ByVal handler As Fennodex_LicEvaluation.AppDataFolderChangeCallback, ByVal licenseActivationHandler As Fennodex_LicEvaluation.LicenseActivatedCallback, ByVal UpgradeHandler As Fennodex_LicEvaluation.UpgradeCallback)
        m_Evaluation = objEvaluation
        m_FolderChangeHandler = handler
        m_UpgradeHandler = UpgradeHandler
        ' An empty user data path falls back to the application data path; e.g. userDataPath ""
        ' and appDataPath "C:\Data" gives C:\Data.
        m_UserDataPath = If(String.IsNullOrEmpty(userDataPath), appDataPath, userDataPath)
        ' The activation code in LicenseManager reports a new licence through this handler.
        LicenseManager.gobjLicenseActivationHandler = licenseActivationHandler

        Me.Text = "About " & LicenseManager.gstrProductLongName
        Me.ClientSize = New Size(484, 228)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        picLogo.Image = TryCast(productLogo, Image)
        ' At startup the button reads Continue, since closing the box lets the program go on; both
        ' Enter and Esc trigger it.
        cmdClose.Text = If(loadAtStartup, "Continue", "Close")
        cmdChangeFolder.Enabled = handler IsNot Nothing
        cmdUpgrade.Enabled = UpgradeHandler IsNot Nothing
        If showAppDataFolderChangeTooltip Then tipFolder.SetToolTip(cmdChangeFolder, "Change the folder where " & appDataFolderName & " keeps its data.")
        lblCopyright.Text = LicenseManager.gstrCopyright
        Me.Controls.AddRange(New Control() {picLogo, lblProduct, lblLicense, lblDataFolder, lblCopyright, cmdRegister, cmdRequestKey, cmdUpgrade, cmdClose, cmdChangeFolder})
        Me.AcceptButton = cmdClose
        Me.CancelButton = cmdClose
        ' The labels are filled before the form is shown, so the first paint already shows the
        ' licence state.
        ShowState()
    End Sub

    Private Sub ShowState()
        lblProduct.Text = LicenseManager.gstrProductLongName & Environment.NewLine & "Version " & LicenseManager.gstrProductVersion
        ' CheckState's 3 to 6 are the licence files that Evaluation refuses (not configured, no
        ' licence type, another product or another version).
        If String.IsNullOrEmpty(m_Evaluation.LicenseType) OrElse m_Evaluation.CheckState(LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion) >= 3 Then
            lblLicense.Text = "Not licensed"
        ElseIf m_Evaluation.LicenseType = "Evaluation Copy" Then
            ' An evaluation copy shows either expiry, taken from LicenseManager.gbExceed, or a day
            ' count such as "day 12 of 30" built from GetNthDay and GetTotalPeriod.
            lblLicense.Text = If(LicenseManager.gbExceed, "Evaluation period expired", "Evaluation: day " & m_Evaluation.GetNthDay() & " of " & m_Evaluation.GetTotalPeriod())
        Else
            ' Any other licence type shows its display name and the customer it is licensed to.
            lblLicense.Text = m_Evaluation.LicenseDisplayName & Environment.NewLine & "Licensed to " & m_Evaluation.CustomerName
        End If
        lblDataFolder.Text = "Application data folder: " & m_UserDataPath
    End Sub

    Private Sub cmdRegister_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRegister.Click
        ' ShowState runs again afterwards, so a key registered during this call shows at once.
        m_Evaluation.RegisterProduct()
        ShowState()
    End Sub

    Private Sub cmdRequestKey_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRequestKey.Click
        Using objRequest As New frmRegister()
            ' The request form is disposed once closed; the licence labels are not refreshed here.
            objRequest.ShowDialog(Me)
        End Using
    End Sub

    Private Sub cmdUpgrade_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpgrade.Click
        ' This is reached only when the handler is set, because the button is disabled otherwise;
        ' the handler receives whether Evaluation finds the licence eligible for upgrade.
        m_UpgradeHandler.Invoke(m_Evaluation.IsEligibleforUpgrade)
    End Sub

    Private Sub cmdChangeFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdChangeFolder.Click
        Using dlgFolder As New FolderBrowserDialog With {.SelectedPath = m_UserDataPath}
            ' The handler runs only when a different folder is chosen; cancelling or picking the
            ' same folder changes nothing.
            If dlgFolder.ShowDialog(Me) = DialogResult.OK AndAlso dlgFolder.SelectedPath <> m_UserDataPath Then
                ' The handler is invoked before m_UserDataPath is updated, so it receives the old
                ' folder first and the new one second.
                m_FolderChangeHandler.Invoke(m_UserDataPath, dlgFolder.SelectedPath)
                m_UserDataPath = dlgFolder.SelectedPath
                ShowState()
            End If
        End Using
    End Sub
End Class
End Namespace
