' Collects a license-key request from the user and hands it to the default mail client as a mailto
' link. If that launch throws, the same data goes to an EmailWindow dialog instead. The submit
' handler runs the validation first. Validation shows its messages through one shared tooltip, and
' typing or clicking in a field clears it. The phone fields share a KeyDown/KeyPress pair that
' uses one form-level flag to block non-digit characters. When the form is shown, it fills in the
' fully qualified computer name.
Imports System.Windows.Forms
Imports Activation

Namespace ZalvaVik
Public Class frmRegister

#Region "Enums"

    ''' <summary>
    ''' MailFallback returns one of these values: Success, Cancel or Failure, with None as its
    ''' starting value.
    ''' </summary>
    Private Enum RegistrationResult
        Failure = 1
        Success = 0
        None = -1
        OK = 2
        Cancel = 3
    End Enum

#End Region

#Region "Private Variables"

    ''' <summary>
    ''' These fields are passed into the fallback dialog and read back from it when the dialog
    ''' closes without Cancel; strTo is also reset on every submit.
    ''' </summary>
    Dim strSmtp As String       ' SMTP Server Name
    Dim strFrom As String       ' From Mail Address
    Dim strTo As String         ' To Mail Address
    ''' <summary>
    ''' Set by KeyDownCtrl and read by KeyPressCtrl for the same keystroke, because KeyDown fires
    ''' before KeyPress.
    ''' </summary>
    Dim bIsKeyPad As Boolean = False ' KeyPad

#End Region

#Region "Private Methods"

    ''  Sending Mail
    Private Sub SubmitButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click
        Dim strMailToLink As String
        Dim oException As Exception

        'Form Validations
        strTo = "sales@licensing.example.com"

        ' Nothing happens unless every required field passes; the first failing field shows a
        ' tooltip and the form stays open.
        If IsMailFormValid() Then

            Cursor.Current = Cursors.WaitCursor
            Try
                ' The user-entered values are escaped with Uri.EscapeDataString so spaces,
                ' ampersands and similar characters don't break the query string; %0D%0A is an
                ' encoded CRLF that puts each field on its own line in the message body.
                strMailToLink = "mailto:" + strTo + "?subject=License Key Request&body=" +
                "Product Name: " + LicenseManager.gstrProductLongName + " v" + LicenseManager.gstrProductVersion + "%0D%0A" +
                "Contact Name: " + Uri.EscapeDataString(ContactNameTextBox.Text) + "%0D%0A" +
                "Company: " + Uri.EscapeDataString(CompanyNameTextBox.Text) + "%0D%0A" +
                "Email: " + Uri.EscapeDataString(EmailTextBox.Text) + "%0D%0A" +
                "Phone Number: " + Uri.EscapeDataString(CountryCodeTextBox.Text) + " - " + Uri.EscapeDataString(AreaCodeTextBox.Text) + " - " + Uri.EscapeDataString(PhoneNumberTextBox.Text) + "%0D%0A" +
                "Order ID: " + Uri.EscapeDataString(TransactionTextBox.Text) + "%0D%0A" +
                "Full Computer Name: " + Uri.EscapeDataString(FullComputerNameTextBox.Text)
                ' License type is optional and not validated, so its line is added only when the
                ' box has text.
                If Not String.IsNullOrEmpty(LicenseTypeTextBox.Text) Then
                    strMailToLink = strMailToLink + "%0D%0A" + "License Type: " + Uri.EscapeDataString(LicenseTypeTextBox.Text)
                End If

                ' Starting a mailto URI opens the system's default mail client with the message
                ' prefilled; if no handler is available, the exception goes to the Catch below.
                System.Diagnostics.Process.Start(strMailToLink)

                Cursor.Current = Cursors.Default
                Me.Close()
            Catch oException
                ' The form closes whether or not the user finishes the fallback dialog, because
                ' the return value is not checked here.
                MailFallback()
                Cursor.Current = Cursors.Default
                Me.Close()
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Fields are checked top to bottom and the first failure returns False. Trim makes
    ''' whitespace-only input count as empty. If the computer name could not be retrieved, the field
    ''' holds the bracketed placeholder text, which passes this check because it is not empty.
    ''' </summary>
    Private Function IsMailFormValid() As Boolean

        If String.IsNullOrEmpty(ContactNameTextBox.Text.Trim()) Then
            ShowToolTip("Enter the Contact Name.", ContactNameTextBox, LicenseManager.gstrProductShortName, ToolTipIcon.Info)
            Return False
        End If
        If String.IsNullOrEmpty(CompanyNameTextBox.Text.Trim()) Then
            ShowToolTip("Enter Your Company Name.", CompanyNameTextBox, LicenseManager.gstrProductShortName, ToolTipIcon.Info)
            Return False
        End If
        ' An empty email gives the "enter" prompt; a non-empty one is then checked for format by
        ' LicenseManager.IsValidMailID.
        If String.IsNullOrEmpty(EmailTextBox.Text.Trim()) Then
            ShowToolTip("Enter Your Email.", EmailTextBox, LicenseManager.gstrProductShortName, ToolTipIcon.Info)
            Return False
        ElseIf Not LicenseManager.IsValidMailID(EmailTextBox.Text.Trim()) Then
            ShowToolTip("Enter a valid Email in someone@example.com format.", EmailTextBox, LicenseManager.gstrProductShortName, ToolTipIcon.Info)
            Return False
        End If
        If String.IsNullOrEmpty(CountryCodeTextBox.Text.Trim()) Then
            ShowToolTip("Enter the Country Code.", CountryCodeTextBox, LicenseManager.gstrProductShortName, ToolTipIcon.Info)
            Return False
        End If
        If String.IsNullOrEmpty(AreaCodeTextBox.Text.Trim()) Then
            ShowToolTip("Enter the Area Code.", AreaCodeTextBox, LicenseManager.gstrProductShortName, ToolTipIcon.Info)
            Return False
        End If
        If String.IsNullOrEmpty(PhoneNumberTextBox.Text.Trim()) Then
            ShowToolTip("Enter the Phone Number.", PhoneNumberTextBox, LicenseManager.gstrProductShortName, ToolTipIcon.Info)
            Return False
        End If
        If String.IsNullOrEmpty(TransactionTextBox.Text.Trim()) Then
            ShowToolTip("Enter the Order ID.", TransactionTextBox, LicenseManager.gstrProductShortName, ToolTipIcon.Info)
            Return False
        End If
        If String.IsNullOrEmpty(FullComputerNameTextBox.Text.Trim()) Then
            ShowToolTip("Enter the Full Computer Name.", FullComputerNameTextBox, LicenseManager.gstrProductShortName, ToolTipIcon.Info)
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' Copies product info, mail settings and every form field into an EmailWindow, then shows it
    ''' modally. The phone parts are joined as "country - area - number", the same way the mailto
    ''' body joins them.
    ''' </summary>
    Private Function MailFallback() As RegistrationResult
        Dim oRet As RegistrationResult = RegistrationResult.None

        Try

            ' Mail Fallback
            Dim frm As New EmailWindow()
            frm.ProductLongName = LicenseManager.gstrProductLongName
            frm.ProductShortName = LicenseManager.gstrProductShortName
            frm.ProductShortVersion = LicenseManager.gstrProductVersion
            frm.SMTPServerName = strSmtp
            frm.FromAddress = strFrom
            frm.ToAddress = strTo

            ' Form Infos
            frm.Transaction = TransactionTextBox.Text
            frm.ContactName = ContactNameTextBox.Text
            frm.Email = EmailTextBox.Text
            frm.PhoneNumber = CountryCodeTextBox.Text + " - " + AreaCodeTextBox.Text + " - " + PhoneNumberTextBox.Text
            frm.UserCompanyName = CompanyNameTextBox.Text
            frm.LicenseType = LicenseTypeTextBox.Text
            frm.FullComputerName = FullComputerNameTextBox.Text
            ' ShowDialog blocks until the dialog closes; any result other than Cancel counts as
            ' Success.
            Dim dret As DialogResult = frm.ShowDialog()
            If dret = System.Windows.Forms.DialogResult.Cancel Then
                oRet = RegistrationResult.Cancel
            Else
                ' The mail settings the user may have edited are kept in this form's fields, so a
                ' later call in the same instance prefills them.
                strSmtp = frm.SMTPServerName
                strFrom = frm.FromAddress
                strTo = frm.ToAddress
                oRet = RegistrationResult.Success
            End If
            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
            frm.Dispose()
            frm = Nothing

        Catch ex As Exception
            ' Any error while building or showing the dialog is reported to the user and returned
            ' as Failure rather than thrown.
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + " -SED", MessageBoxButtons.OK, MessageBoxIcon.Information)
            oRet = RegistrationResult.Failure
        End Try

        Return oRet

    End Function

    'Tooltip Popup
    Private Sub ShowToolTip(ByVal strMsg As String, ByRef t As System.Windows.Forms.IWin32Window, _
                            Optional ByVal strTitle As String = "", Optional ByRef ti As System.Windows.Forms.ToolTipIcon = ToolTipIcon.None)
        ' Reuses the form's single ToolTipHelper, so a new message replaces the previous one; the
        ' MouseDown and TextChanged handlers clear it.
        Dim myTT As ToolTip
        myTT = Me.ToolTipHelper
        With myTT
            .ToolTipTitle = strTitle
            .ToolTipIcon = ti
            .ShowAlways = False
            .IsBalloon = False
            .BackColor = Color.AliceBlue
            .Show(strMsg, t)
        End With
        myTT = Nothing
    End Sub

    'For KeyPad
    Private Sub KeyDownCtrl(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles AreaCodeTextBox.KeyDown, CountryCodeTextBox.KeyDown, PhoneNumberTextBox.KeyDown
        ' Digit keys (Keys.D0–D9 are 48–57 and NumPad0–9 are 96–105) and Backspace leave the flag
        ' False; any other key sets it, so KeyPress drops that character.
        bIsKeyPad = False
        If (e.KeyCode < 48 Or e.KeyCode > 57) Then
            If (e.KeyCode < 96 Or e.KeyCode > 105) Then
                If (e.KeyCode <> System.Windows.Forms.Keys.Back) Then
                    bIsKeyPad = True
                End If
            End If
        End If

        ' Shift is checked separately, because Shift+1 has KeyCode 49 (a digit) but types "!";
        ' with Shift held alone, every key is blocked.
        If System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Shift Then
            bIsKeyPad = True
        End If
    End Sub
    Private Sub KeyPressCtrl(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles AreaCodeTextBox.KeyPress, CountryCodeTextBox.KeyPress, PhoneNumberTextBox.KeyPress
        If bIsKeyPad = True Then
            e.Handled = True
        End If
    End Sub
    Private Sub TextMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ContactNameTextBox.MouseDown, EmailTextBox.MouseDown, CompanyNameTextBox.MouseDown, TransactionTextBox.MouseDown, LicenseTypeTextBox.MouseDown, AreaCodeTextBox.MouseDown, CountryCodeTextBox.MouseDown, PhoneNumberTextBox.MouseDown
        ' FullComputerNameTextBox is not among the handled controls, so clicking it leaves a
        ' tooltip in place.
        ToolTipHelper.RemoveAll()
    End Sub
    Private Sub TextBoxTextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContactNameTextBox.TextChanged, EmailTextBox.TextChanged, CompanyNameTextBox.TextChanged, TransactionTextBox.TextChanged, LicenseTypeTextBox.TextChanged, AreaCodeTextBox.TextChanged, CountryCodeTextBox.TextChanged, PhoneNumberTextBox.TextChanged
        ToolTipHelper.RemoveAll()
    End Sub

    Private Sub frmRegister_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        'Computer Name
        'Get the computer name
        Dim strResult As String = String.Empty
        Try
            ' This runs in Shown rather than the constructor, so the form is already visible while
            ' the name is looked up.
            strResult = LicenseManager.GetDiffNameFormatForComputer(LicenseManager.ComputerNameFormat.ComputerNameDnsFullyQualified)
            'If retrieved show in finalized computer name.
            If Not String.IsNullOrEmpty(strResult) Then
                ' The name is shown in lowercase and in black, which resets the red used for the
                ' failure text.
                FullComputerNameTextBox.Text = strResult.ToLower()
                FullComputerNameTextBox.ForeColor = Color.Black
            Else
                FullComputerNameTextBox.Text = "[Unable to retrieve value.]"
                FullComputerNameTextBox.ForeColor = Color.Red
            End If
        Catch ex As Exception
            ' If the lookup throws, the box keeps whatever text it had; no message is shown.
            Return
        Finally
        End Try
    End Sub
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
#End Region

End Class
End Namespace
