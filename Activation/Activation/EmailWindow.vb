' Collects SMTP server, From, To, subject and body in a form and sends a license-request email
' built from values the caller sets through the properties before showing it. On the first
' Activated event the form fills its boxes and composes a formatted body from those values and the
' global product name and version. Send validates the required boxes, turns the From and To
' entries into email addresses, and then hands them to SendEmail, which builds a MailMessage with
' plain-text and HTML views and sends it through SmtpClient. An entry is taken as is when it
' contains "@" and is otherwise looked up through the ActiveDirectory helper. After a successful
' send the server and From address are written back to the fields, DialogResult becomes OK and the
' form closes, so the caller can read them back. Failures are logged with WriteToLogFile and
' reported in message boxes or balloon tooltips.
Imports System.Net.Mail
Imports System.DirectoryServices
Imports System.IO

Namespace Activation
Friend Class EmailWindow

#Region "Private constants"
    Private Const strWindowName As String = "E_MailWindow"
#End Region

#Region "Modular variables"
    Private Shared glbstrLogFileName As String
    ''' <summary>
    ''' Set on the first Activated event so the startup fill runs once per form instance; later
    ''' activations, such as switching back from another window, keep the user's edits.
    ''' </summary>
    Private gblnStartupSequenceDone As Boolean
    ''' <summary>
    ''' Backing fields for caller-supplied values; the product short name is also used as the title
    ''' of the validation balloons.
    ''' </summary>
    Private _strProductLongName As String
    Private _strProductShortName As String
    Private _strProductShortVersion As String
    Private _strErrorLogFileName As String
    ''' <summary>
    ''' Seeds the server box on activation and is replaced by the trimmed server name after a
    ''' successful send.
    ''' </summary>
    Private _strSMTPServerName As String
    ''' <summary>
    ''' Seeds the From box on activation and is replaced by the resolved From address after a
    ''' successful send.
    ''' </summary>
    Private _strFromAddress As String
    Private _strBodyText As String
    Private _strToAddress As String
    Private _strTransaction As String
    Private _strPurchaseDate As String
    Private _strContactName As String
    Private _strEmail As String
    Private _strPhoneNumber As String
    Private _strUserCompanyName As String
    Private _strLicenseType As String
    Private _strFullComputerName As String
#End Region

#Region "Public properties"

    ''' <summary>
    ''' Write-only inputs; they must be set before the form is first activated to have any effect
    ''' there.
    ''' </summary>
    Public WriteOnly Property ProductLongName() As String
        Set(ByVal Value As String)
            _strProductLongName = Value
        End Set
    End Property

    Public WriteOnly Property ProductShortName() As String
        Set(ByVal Value As String)
            _strProductShortName = Value
        End Set
    End Property

    Public WriteOnly Property ProductShortVersion() As String
        Set(ByVal Value As String)
            _strProductShortVersion = Value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            _strErrorLogFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Readable so the caller can pick up the server that worked once the dialog returns OK.
    ''' </summary>
    Public Property SMTPServerName() As String
        Get
            SMTPServerName = _strSMTPServerName
        End Get
        Set(ByVal Value As String)
            _strSMTPServerName = Value
        End Set
    End Property

    Public Property FromAddress() As String
        Get
            FromAddress = _strFromAddress
        End Get
        Set(ByVal Value As String)
            _strFromAddress = Value
        End Set
    End Property

    Public Property ToAddress() As String
        Get
            ToAddress = _strToAddress
        End Get
        Set(ByVal Value As String)
            _strToAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' The transaction and contact values are read only once, when the body is composed on first
    ''' activation; setting them afterwards does not change the displayed body.
    ''' </summary>
    Public Property Transaction() As String
        Get
            Transaction = _strTransaction
        End Get
        Set(ByVal Value As String)
            _strTransaction = Value
        End Set
    End Property

    Public Property PurchaseDate() As String
        Get
            PurchaseDate = _strPurchaseDate
        End Get
        Set(ByVal Value As String)
            _strPurchaseDate = Value
        End Set
    End Property

    Public Property ContactName() As String
        Get
            ContactName = _strContactName
        End Get
        Set(ByVal Value As String)
            _strContactName = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Email = _strEmail
        End Get
        Set(ByVal Value As String)
            _strEmail = Value
        End Set
    End Property

    Public Property PhoneNumber() As String
        Get
            PhoneNumber = _strPhoneNumber
        End Get
        Set(ByVal Value As String)
            _strPhoneNumber = Value
        End Set
    End Property

    Public Property UserCompanyName() As String
        Get
            UserCompanyName = _strUserCompanyName
        End Get
        Set(ByVal Value As String)
            _strUserCompanyName = Value
        End Set
    End Property

    Public Property LicenseType() As String
        Get
            LicenseType = _strLicenseType
        End Get
        Set(ByVal Value As String)
            _strLicenseType = Value
        End Set
    End Property

    Public Property BodyText() As String
        Get
            BodyText = _strBodyText
        End Get
        Set(ByVal Value As String)
            _strBodyText = Value
        End Set
    End Property

    Public Property FullComputerName() As String
        Get
            FullComputerName = _strFullComputerName
        End Get
        Set(ByVal Value As String)
            _strFullComputerName = Value
        End Set
    End Property
#End Region

#Region "Data entry validation methods"

    ''' <summary>
    ''' Checks the server, From and To boxes in that order and stops at the first one that is blank
    ''' or whitespace only, so each click shows a balloon on a single control and returns False.
    ''' </summary>
    Private Function ValidateEmailFields() As Boolean

        If Trim(SmtpServerNameBox.Text) = "" Then
            ShowTooltipMessage("Enter SMTP server name.", SmtpServerNameBox, _strProductShortName, ToolTipIcon.Info)
            ShowTooltipMessage("Enter SMTP server name.", SmtpServerNameBox, _strProductShortName, ToolTipIcon.Info)
            Return False
        ElseIf FromAddressBox.Text.Trim() = "" Then
            ShowTooltipMessage("Enter a value for From address.", FromAddressBox, _strProductShortName, ToolTipIcon.Info)
            ShowTooltipMessage("Enter a value for From address.", FromAddressBox, _strProductShortName, ToolTipIcon.Info)
            Return False
        ElseIf ToAddressBox.Text.Trim() = "" Then
            ShowTooltipMessage("Enter a value for To address.", ToAddressBox, _strProductShortName, ToolTipIcon.Info)
            ShowTooltipMessage("Enter a value for To address.", ToAddressBox, _strProductShortName, ToolTipIcon.Info)
            Return False
        Else
            Return True
        End If

    End Function

#End Region

#Region "Command button click events"

    ''' <summary>
    ''' Runs the whole send: validation, address resolution, directory name check, then SendEmail.
    ''' Any empty result along the way ends the click quietly, because the helper that produced it
    ''' has already told the user why.
    ''' </summary>
    Private Sub cmdSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SendButton.Click
        'Used to get and set the ActiveDirectory object properties
        Dim CurrentLoggedOnUserNames() As String = {}
        'Used to invoke ActiveDirectory class object
        Dim objActiveDirectory As ZalvaVik.ActiveDirectory = Nothing
        Dim MailSent As Boolean = False
        Dim strStatusMessage As String = ""

        Dim strSMTPServerName As String = String.Empty
        Dim strFromAddress As String = String.Empty
        Dim strToAddress As String = String.Empty
        Dim strSubject As String = String.Empty
        Dim strBody As String = String.Empty

        Try
            'Validate the data entry
            If ValidateEmailFields() = False Then Exit Sub

            ' Only the server name is taken straight from its box; From and To go through
            ' resolution first.
            strSMTPServerName = SmtpServerNameBox.Text.Trim()
            ' A failed From resolution clears the value, so the emptiness check below skips the
            ' send.
            If GetFromAddress(FromAddressBox, strFromAddress) = False Then
                strFromAddress = String.Empty
            End If

            ' GetToAddress returns False when any single entry is invalid, and the partly joined
            ' list is then discarded here, so no mail goes out with some recipients missing.
            If GetToAddress(ToAddressBox, strToAddress) = False Then
                strToAddress = String.Empty
            End If


            strSubject = EmailSubjectBox.Text.Trim()
            strBody = EmailBodyBox.Text.Trim()
            objActiveDirectory = New ZalvaVik.ActiveDirectory

            'Resolve the entered names
            If objActiveDirectory.GetDisplayNames(ToAddressBox) = True Then
                ' The server, From and To values must all be non-empty before a send is attempted.
                If String.IsNullOrEmpty(strSMTPServerName) = False AndAlso String.IsNullOrEmpty(strFromAddress) = False And String.IsNullOrEmpty(strToAddress) = False Then

                    ' The raw From box text is passed as the sender alias, so a typed directory
                    ' name becomes the display name while the resolved address is used as the
                    ' actual sender.
                    If SendEmail(strFromAddress, strToAddress, strSubject, strBody, strSMTPServerName, , FromAddressBox.Text()) = True Then
                        ' Written back only on success, so the caller reads values that have just
                        ' delivered a message.
                        _strSMTPServerName = strSMTPServerName
                        _strFromAddress = strFromAddress
                        'set the flag and close the form
                        DialogResult = Windows.Forms.DialogResult.OK
                        Me.Close()
                    Else
                        If String.IsNullOrEmpty(strStatusMessage) = False Then
                            MessageBox.Show(strStatusMessage, "E-mail")
                        End If
                    End If
                End If
            End If

            Exit Sub
        Catch ex As System.Exception
            ' Err.Number comes from the VB Err object, which the Catch fills in alongside ex.
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "E-MailWindow", "cmdSend_Click")
            MessageBox.Show(ex.Message, gstrProductLongName & " - Send", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            objActiveDirectory = Nothing
        End Try

    End Sub

    '''<summary>
    ''' Retrieves from address and validates
    ''' </summary>
    ''' <param name="textBox">Control to fetch the value</param>
    ''' <param name="strFromAddress">validated value</param>
    ''' <returns>true when value has passed all validation, false otherwise</returns>
    Private Function GetFromAddress(ByVal textBox As TextBox, ByRef strFromAddress As String) As Boolean
        Dim blnGetFromAddress As Boolean
        Dim blnValidAddress As Boolean = False
        Try
            ' Three cases: text containing ";" is rejected because only one sender is allowed;
            ' text containing "@" is used as the address; anything else is a directory name whose
            ' address the helper writes into strFromAddress by reference. For example "jsmith" is
            ' looked up, while "a;b" ends with the format message and False.
            If String.IsNullOrEmpty(textBox.Text.Trim()) = False Then
                If textBox.Text.Contains(";") = True Then
                    'Multiple From addresses not required
                    strFromAddress = String.Empty
                ElseIf textBox.Text.Contains("@") = True Then
                    'Address already a valid email id
                    strFromAddress = textBox.Text.Trim()
                Else
                    'Get the email id for the entered value
                    Dim objActiveDirectory As New ZalvaVik.ActiveDirectory
                    objActiveDirectory.GetEMailAddressForADObjects(textBox.Text.Trim(), strFromAddress)
                End If

                'Validate the mail id
                If IsValidMailAddress(strFromAddress) = False Then strFromAddress = String.Empty

                ' Starts as True and is cleared when no usable address remains, so a bad format
                ' and a failed lookup both end in the same message.
                blnValidAddress = True
                'Raised if valid address could not be fetched
                If String.IsNullOrEmpty(strFromAddress) = True Then
                    MessageBox.Show("Enter a valid From address in someone@example.com format.", "E-mail", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    blnValidAddress = False
                End If

            Else
                MessageBox.Show("Enter a value for From address.", "E-mail", MessageBoxButtons.OK, MessageBoxIcon.Information)
                blnValidAddress = False
            End If
        Catch ex As System.Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "E-MailWindow", "GetFromAddress")
            MessageBox.Show(ex.Message, gstrProductLongName & " - GFA", MessageBoxButtons.OK, MessageBoxIcon.Information)
            blnValidAddress = False
        Finally
            ' Copied in Finally so the result reflects whichever path ran, including the exception
            ' path.
            blnGetFromAddress = blnValidAddress
        End Try
        Return blnGetFromAddress
    End Function

    ''' <summary>
    ''' Retrieves to address and validates
    ''' </summary>
    ''' <param name="textBox">Control to fetch the value</param>
    ''' <param name="strValidatedToAddress">validated value</param>
    ''' <returns>true when value has passed all validation, false otherwise</returns>
    Private Function GetToAddress(ByVal textBox As RichTextBox, ByRef strValidatedToAddress As String) As Boolean
        Dim blnGetToAddress As Boolean
        Dim blnValidAddress As Boolean = False
        Dim strTempAddress() As String = {}

        Try
            If String.IsNullOrEmpty(textBox.Text.Trim()) = False Then
                'Multiple To addresses separated by ;
                strTempAddress = textBox.Text.Split(";"c)

                ' First pass: each entry is replaced in place by its resolved address, or by an
                ' empty string when it is blank or invalid. strValidatedToAddress only holds the
                ' latest lookup result here and is reset before the join.
                For intListViewCount As Integer = 0 To strTempAddress.GetUpperBound(0)
                    'Process each To address
                    If String.IsNullOrEmpty(strTempAddress(intListViewCount)) = False Then

                        If strTempAddress(intListViewCount).Contains("@") = True Then
                            'Address already a valid email id
                            strValidatedToAddress = strTempAddress(intListViewCount).Trim()
                        Else
                            'Get the email id for the entered value
                            Dim objActiveDirectory As New ZalvaVik.ActiveDirectory
                            objActiveDirectory.GetEMailAddressForADObjects(strTempAddress(intListViewCount).Trim(), strValidatedToAddress)
                        End If
                        strTempAddress(intListViewCount) = strValidatedToAddress
                    Else
                        strTempAddress(intListViewCount) = String.Empty
                    End If

                    'Validate the mail id
                    If IsValidMailAddress(strTempAddress(intListViewCount)) = False Then strTempAddress(intListViewCount) = String.Empty

                Next

                ' Cleared again by the second pass if any entry ended up empty.
                blnValidAddress = True
            Else
                MessageBox.Show("Enter a value for To address.", "E-mail", MessageBoxButtons.OK, MessageBoxIcon.Information)
                blnValidAddress = False
            End If

            'Gather valid email ids
            strValidatedToAddress = ""
            For intListViewCount As Integer = 0 To strTempAddress.GetUpperBound(0)
                'Throw message for invalid email ids
                If String.IsNullOrEmpty(strTempAddress(intListViewCount)) = True Then
                    ShowTooltipMessage("Enter a valid To address in someone@example.com format.", ToAddressBox, "E-mail", ToolTipIcon.Info)
                    ShowTooltipMessage("Enter a valid To address in someone@example.com format.", ToAddressBox, "E-mail", ToolTipIcon.Info)
                    blnValidAddress = False
                    'Add delimiters to multiple email ids
                ElseIf intListViewCount = 0 Then
                    ' Only index 0 is added without a leading separator.
                    strValidatedToAddress = strValidatedToAddress & strTempAddress(intListViewCount)
                Else
                    strValidatedToAddress = strValidatedToAddress & ";" & strTempAddress(intListViewCount)
                End If
            Next

        Catch ex As System.Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "E-MailWindow", "GetToAddress")
            MessageBox.Show(ex.Message, gstrProductLongName & " - GFA", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' On an exception the joined list is cleared, and the result stays at whatever
            ' blnValidAddress held when the exception was raised.
            strValidatedToAddress = ""
        Finally
            ' Copied in Finally so the returned flag matches the state after the exception path as
            ' well.
            blnGetToAddress = blnValidAddress
        End Try
        Return blnGetToAddress
    End Function

    ''' <summary>
    ''' Sends the license request mail
    ''' </summary>
    ''' <param name="strFromAddress">Address to send mail from</param>
    ''' <param name="strToAddress">Address to send mail</param>
    ''' <param name="strSubject">Subject of mail</param>
    ''' <param name="strBody">Content of mail</param>
    ''' <param name="strSMTPServerName">Address of the SMTP server</param>
    ''' <param name="strStatusMessage">Status of the mail to display to the user out of this call, empty otherwise</param>
    ''' <param name="strAlias">Address alias shown in the mail sender</param>
    ''' <returns>True on success, false otherwise</returns>
    Private Function SendEmail(ByVal strFromAddress As String, ByVal strToAddress As String, ByVal strSubject As String, ByVal strBody As String, _
                                ByVal strSMTPServerName As String, Optional ByRef strStatusMessage As String = "", Optional ByVal strAlias As String = "") _
                               As Boolean
        Dim strStatus As String = ""
        Dim blnMailSent As Boolean = False
        Dim chrDelimiter As Char = ";"
        Dim strMailBody As String = ""
        Dim smtp As SmtpClient

        Try
            'if default value is not set, use as default
            If String.IsNullOrEmpty(strSMTPServerName) = True Then strSMTPServerName = "Default"

            strStatus = strSMTPServerName

            If String.IsNullOrEmpty(strStatus) = False Then

                Dim objMailMessage As New MailMessage
                Dim strEMailAddress As String

                ' The alias becomes the sender's display name; without one, the address is also
                ' used as the display name.
                If String.IsNullOrEmpty(strAlias) = False Then
                    objMailMessage.From = New MailAddress(strFromAddress, strAlias)
                Else
                    objMailMessage.From = New MailAddress(strFromAddress, strFromAddress)
                End If

                ' Splits the ";"-joined list produced by GetToAddress and skips empty pieces, so a
                ' stray separator adds no recipient. A malformed address makes Add throw, and the
                ' outer handler catches it.
                For Each strEMailAddress In strToAddress.Split(chrDelimiter)
                    If String.IsNullOrEmpty(strEMailAddress) = False Then
                        objMailMessage.To.Add(strEMailAddress)
                    End If
                Next

                objMailMessage.Subject = strSubject

                ' Two views are attached. The HTML one encodes the body and turns line feeds into
                ' line breaks, so "a<b" + LF + "c" becomes "a&lt;b<br />c".
                Dim plainView As AlternateView = AlternateView.CreateAlternateViewFromString(strBody, Nothing, "text/plain")
                Dim strHtmpMailData As String = System.Net.WebUtility.HtmlEncode(strBody).Replace(vbLf, "<br />")
                Dim htmlView As AlternateView = AlternateView.CreateAlternateViewFromString(strHtmpMailData, Nothing, "text/html")

                ' The logo image is saved to memory in its own raw format and copied into a second
                ' stream; both streams are disposed after the send attempt.
                Dim fileStream As MemoryStream = New MemoryStream()
                PicPelveraLogo.Image.Save(fileStream, PicPelveraLogo.Image.RawFormat)
                Dim bytes As Byte() = fileStream.ToArray
                Dim attachmentStream As Stream = New MemoryStream(bytes)

                objMailMessage.AlternateViews.Add(plainView)
                objMailMessage.AlternateViews.Add(htmlView)
                ' Body is set as well as the two alternate views.
                objMailMessage.Body = strBody
                'Now try to send
                Try
                    ' The client is built from the host name alone, so the port and credentials
                    ' come from SmtpClient's defaults.
                    smtp = New SmtpClient(strStatus)
                    smtp.Send(objMailMessage)
                    blnMailSent = True

                    objMailMessage.Attachments.Clear()
                    smtp.Dispose()
                    smtp = Nothing
                Catch exSmtFailedRecipient As System.Net.Mail.SmtpFailedRecipientsException
                    blnMailSent = False

                    'fictitious recepients as a result of which an email is not delivered back
                    '     to authorized recepients
                    strMailBody = "Failed to deliver message to following recipients."
                    ' Each failed recipient is appended on its own line to the status text, and
                    ' the log and message box are repeated once for each inner exception.
                    For nRecepIndex As Integer = 0 To exSmtFailedRecipient.InnerExceptions.Length - 1
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, exSmtFailedRecipient.Message, "E-MailWindow", "SendEmail-SmtpFailedRecipientsException")
                        MessageBox.Show(exSmtFailedRecipient.Message, gstrProductLongName & " - SMTPFRE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        strMailBody &= vbCrLf & exSmtFailedRecipient.InnerExceptions(nRecepIndex).FailedRecipient

                    Next
                Catch objSmtpException As System.Net.Mail.SmtpException
                    blnMailSent = False
                    ' A non-null inner exception adds its message to the status text and is
                    ' logged; without one, only the outer message is shown.
                    If Not objSmtpException.InnerException Is Nothing Then
                        'delivery issue due to fictitious senders, then inner exception is returned
                        strMailBody &= objSmtpException.Message & objSmtpException.InnerException.Message
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, objSmtpException.Message, "E-MailWindow", "SendEmail-SmtpException")
                        MessageBox.Show(objSmtpException.Message, gstrProductLongName & " - SMTP", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        'smtp server issue
                        strMailBody &= objSmtpException.Message
                        MessageBox.Show(objSmtpException.Message, gstrProductLongName & " - SMTP", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Catch ex As System.Exception
                    blnMailSent = False
                    strMailBody &= ex.Message
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "E-MailWindow", "SendEmail")
                    MessageBox.Show(ex.Message, gstrProductLongName & " - SM", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Try
                ' Cleanup runs after every outcome of the inner Try, because none of its handlers
                ' rethrow.
                objMailMessage.Attachments.Clear()
                If smtp IsNot Nothing Then smtp.Dispose()
                smtp = Nothing
                objMailMessage.Dispose()
                attachmentStream.Dispose()
                fileStream.Dispose()
            Else
                MessageBox.Show("SMTP Server name is not set.", gstrProductLongName & " - SM", MessageBoxButtons.OK, MessageBoxIcon.Information)
                blnMailSent = False
            End If
        Catch ex As System.Exception
            blnMailSent = False
            strMailBody &= ex.Message
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "E-MailWindow", "SendEmail")
            MessageBox.Show(ex.Message, gstrProductLongName & " - SM", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            'set message description
            strStatusMessage = strMailBody
        End Try

        ' The collected failure text is shown once more after the specific messages, so the user
        ' sees a combined summary, such as the list of failed recipients.
        If String.IsNullOrEmpty(strMailBody) = False Then
            MessageBox.Show(strMailBody, "E-mail", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' True only when smtp.Send returned without throwing.
        Return blnMailSent
    End Function

    ''' <summary>
    ''' Runs the same directory name check as Send on the To box without sending anything; its
    ''' result is ignored here.
    ''' </summary>
    Private Sub CheckNameButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckNameButton.Click
        Dim objActiveDirectory As ZalvaVik.ActiveDirectory = Nothing

        Try
            objActiveDirectory = New ZalvaVik.ActiveDirectory
            objActiveDirectory.GetDisplayNames(ToAddressBox)
            Exit Sub
        Catch ex As System.Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "E-MailWindow", "CheckNameButton_Click")
            MessageBox.Show(ex.Message, gstrProductLongName & " - CNB", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            objActiveDirectory = Nothing
        End Try
    End Sub

#End Region

    'run startup sequence for the form
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        'run start-up sequence only once
        If gblnStartupSequenceDone = False Then
            Dim strSectionKeyName As String = ""
            Dim strFilePath As String = ""
            ' Set before any filling, so an exception or a repeated Activated event never rebuilds
            ' the body.
            gblnStartupSequenceDone = True

            ' Without a preset From address the box shows the current Windows user's directory
            ' common name. That entry has no "@", so Send later resolves it to an address through
            ' the lookup.
            If String.IsNullOrEmpty(_strFromAddress) = False Then
                FromAddressBox.Text = _strFromAddress
            Else
                FromAddressBox.Text = GetDisplayNameOfADUser(Environment.UserName)
            End If

            ToAddressBox.Text = _strToAddress

            ' Rebuilds the body from empty as alternating bold labels and normal values, one per
            ' line, after a leading bold blank line.
            EmailBodyBox.Clear()
            MakeBold(vbCrLf, EmailBodyBox)
            MakeBold("Product Name: ", EmailBodyBox)
            ' The product line uses the global product name and version, not the ProductLongName
            ' or ProductShortVersion properties.
            MakeNormal(gstrProductLongName & " v" & gstrProductVersion & vbCrLf, EmailBodyBox)
            MakeBold("Transaction#: ", EmailBodyBox)
            MakeNormal(_strTransaction & vbCrLf, EmailBodyBox)
            MakeBold("Contact Name: ", EmailBodyBox)
            MakeNormal(_strContactName & vbCrLf, EmailBodyBox)
            MakeBold("Email: ", EmailBodyBox)
            MakeNormal(_strEmail & vbCrLf, EmailBodyBox)
            MakeBold("Phone Number: ", EmailBodyBox)
            MakeNormal(_strPhoneNumber & vbCrLf, EmailBodyBox)
            MakeBold("Company Name: ", EmailBodyBox)
            MakeNormal(_strUserCompanyName & vbCrLf, EmailBodyBox)


            ' The license type line is added only when a type was supplied.
            If Not String.IsNullOrEmpty(_strLicenseType) Then
                MakeBold("License Type: ", EmailBodyBox)
                MakeNormal(_strLicenseType & vbCrLf, EmailBodyBox)
            End If

            SmtpServerNameBox.Text = _strSMTPServerName
            ' The subject is fixed and can still be edited by the user before sending.
            EmailSubjectBox.Text = "Request License Key"

        End If
    End Sub

    ''' <summary>
    ''' Looks up the given account name in the current domain and returns its common name (cn), or
    ''' an empty string when nothing matches or an error occurs.
    ''' </summary>
    Private Function GetDisplayNameOfADUser(ByVal strADUserName As String) As String

        Dim strUserName As String = String.Empty
        Dim objDomainDirectoryEntry As DirectoryEntry = Nothing
        Dim objDirectorySearcher As DirectorySearcher = Nothing
        Dim objSearchResults As SearchResultCollection = Nothing
        Dim objSearchResult As SearchResult
        Dim strADPath As String = String.Empty
        Dim strADObjectName As String = String.Empty
        Dim strFilterUserName As String = strADUserName

        Try
            'Escape the characters that have a meaning in an LDAP filter
            If strFilterUserName IsNot Nothing Then
                ' The backslash is replaced first so the escapes added for "*", "(", ")" and NUL
                ' are not escaped a second time; for example "a*b" becomes "a\2ab".
                strFilterUserName = strFilterUserName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0).ToString(), "\00")
            End If

            objDomainDirectoryEntry = Nothing
            objDirectorySearcher = Nothing
            'Get the ldap root of the active directory
            If OpenDirectoryEntryObject("LDAP://RootDSE", String.Empty, String.Empty, AuthenticationTypes.Secure, objDomainDirectoryEntry) = True Then

                ' The domain's distinguished name is read from RootDSE and turned into an LDAP
                ' path to search from.
                strADObjectName = objDomainDirectoryEntry.Properties("defaultNamingContext")(0).ToString()

                If String.IsNullOrEmpty(strADObjectName) = False Then
                    strADPath = "LDAP://" & strADObjectName
                    objDomainDirectoryEntry.Close()
                    objDomainDirectoryEntry = Nothing
                End If

                ' Reopens the entry at the domain root, and the subtree search below covers the
                ' whole domain.
                If OpenDirectoryEntryObject(strADPath, String.Empty, String.Empty, AuthenticationTypes.Secure, objDomainDirectoryEntry) = True Then

                    'Find the user account in the domain
                    If OpenDirectorySearcher(objDomainDirectoryEntry, SearchScope.Subtree, New String() {"cn", "sAMAccountName"}, "(&(ObjectCategory=person)(objectclass=user)(sAMAccountName=" & strFilterUserName & "))", objDirectorySearcher) = True Then
                        ' The filter limits matches to user objects in the person category with
                        ' that account name.
                        objSearchResults = objDirectorySearcher.FindAll()
                        'Loop thru the result
                        If objSearchResults.Count > 0 Then
                            ' When several entries match, the loop keeps the last common name it
                            ' sees.
                            For Each objSearchResult In objSearchResults
                                strUserName = objSearchResult.Properties("cn")(0).ToString()
                            Next objSearchResult
                        End If

                    End If
                End If
            End If

            Return strUserName

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "E-MailWindow", "CurrentlyLoggedonUserName")
            ' A failed lookup leaves the From box blank on startup instead of stopping the form.
            Return String.Empty
        Finally
            ' Disposed in reverse order of creation; each one is checked because a failure may
            ' have left it unassigned.
            If objSearchResults IsNot Nothing Then objSearchResults.Dispose()
            If objDirectorySearcher IsNot Nothing Then objDirectorySearcher.Dispose()
            If objDomainDirectoryEntry IsNot Nothing Then objDomainDirectoryEntry.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The context-menu item reuses the button handler, so both paths behave the same.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckNamesMenuItem.Click

        CheckNameButton_Click(CheckNameButton, New System.EventArgs)

    End Sub

    'reset the default text layout to clear off the unformatted text
    Private Sub txtMessageText_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToAddressBox.TextChanged

        ' Once the To box is emptied, the selection font and colour return to the defaults, so
        ' text typed next does not keep the previous formatting.
        If ToAddressBox.Text.Length = 0 Then
            ToAddressBox.SelectionFont = New Font(Control.DefaultFont, FontStyle.Regular)
            ToAddressBox.SelectionColor = SystemColors.WindowText
        End If

    End Sub

    ''' <summary>
    ''' Opens the helper's address book dialog, owned by this form, to fill the To box.
    ''' </summary>
    Private Sub cmdAddressBook_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddressBookButton.Click
        Dim objActiveDirectory As New ZalvaVik.ActiveDirectory
        objActiveDirectory.ShowAddressBookDialog(ToAddressBox, Me)
        objActiveDirectory = Nothing
    End Sub

#Region "Tooltip related"
    ''' <summary>
    ''' To be call in the before tooltip display
    ''' Reason  : code is repetative in nature while displaying tooltip message
    ''' </summary>
    ''' <param name="msg">Tooltip message text to be displayed</param>
    ''' <param name="ctrl">Control for which tooltip is to be shown</param>
    ''' <param name="title">An optional string specifying tooltip title to be displayed</param>
    ''' <param name="icon">An optional Icon specifying icon to be drawn as part of the tooltip</param>
    Private Sub ShowTooltipMessage(ByVal msg As String, ByRef ctrl As System.Windows.Forms.IWin32Window, Optional ByVal title As String = "", Optional ByRef icon As ToolTipIcon = ToolTipIcon.None)


        '-- show the tooltip as a balloon with the given title and icon
        ToolTipHelper.ToolTipTitle = title
        ' The one shared ToolTipHelper is reconfigured on every call, so each balloon uses the
        ' latest title and icon.
        ToolTipHelper.ToolTipIcon = icon
        ' ShowAlways is False, so the balloon appears only while the form is active.
        ToolTipHelper.ShowAlways = False
        ToolTipHelper.IsBalloon = True
        ToolTipHelper.BackColor = System.Drawing.Color.AliceBlue
        '-- draw tooltip over the control where it is to be shown
        ToolTipHelper.Show(msg, ctrl)
    End Sub

    'To clear the tooltip message when mouse clicked or moved to another control
    Private Sub txtControl_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ToAddressBox.MouseDown, SmtpServerNameBox.MouseDown, FromAddressBox.MouseDown
        ' Any click in one of the three entry boxes removes every visible balloon.
        ToolTipHelper.RemoveAll()
    End Sub

    'To clear the tooltip message when typed in textbox
    Private Sub txtControl_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToAddressBox.Validated, SmtpServerNameBox.TextChanged, FromAddressBox.TextChanged
        ' Wired to Validated for the To box and to TextChanged for the other two, so the To
        ' balloon stays while the user types and is removed once the box is validated on leaving
        ' it.
        ToolTipHelper.RemoveAll()
    End Sub
#End Region

End Class
End Namespace
