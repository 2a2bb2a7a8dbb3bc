Imports System.IO
Imports Activation
Imports ZalvaVik
Imports Xunit

''' <summary>
''' The licence dialogs, driven as a user drives them under Xvfb: registering a key
''' (LicenseForm), requesting one (frmRegister, falling back to EmailWindow when no mail handler is
''' there), sending the request by SMTP (to the sink that tests/run starts) and the About dialog.
''' </summary>
<Collection("Licence")>
Public Class LicenceDialogTests
    ''' <summary>
    ''' Short product name, written into the configuration as PRODUCTNAME and set as
    ''' ProductShortName; the request form's tooltips use it as their title.
    ''' </summary>
    Private Const PRODUCT As String = "PelveraVirtualizationManagementSuite"
    ''' <summary>
    ''' Long name that the dialogs show: the About label, the register dialog's caption and the
    ''' prefix of every message are built from it.
    ''' </summary>
    Private Const LONG_NAME As String = "Pelvera Virtualization Management Suite"
    ''' <summary>
    ''' xUnit makes a new instance of the class for each Fact, so each test gets its own folder for
    ''' the licence files.
    ''' </summary>
    Private ReadOnly m_Folder As String = NewTempFolder()

    ''' <summary>An evaluation installed in the temporary folder, as LicenceEvaluationTests sets one up (of version 2, recorded two days ago).</summary>
    Private Function InstallEvaluation(Optional ByVal intMajorVersion As Integer = 2, Optional ByVal intDaysAgo As Integer = 2) As Fennodex_LicEvaluation
        ' The configuration passes through LicenseManager.Deentinf with mode 0 before it is
        ' written. The major version is a parameter so that 1 can be written against product
        ' version "2.0.0", which the evaluation then refuses.
        File.WriteAllText(Path.Combine(m_Folder, "Fennodex.cfg"), LicenseManager.Deentinf(0, "PRODUCTNAME=" & PRODUCT & "|PRODUCTMAJORVERSION=" & intMajorVersion & "|PRODUCTMINORVERSION=0|LICENSETYPE=Evaluation Copy|FIRSTTIME=NOFALSE|EVALUATIONPERIOD=30"))
        ' Records the trial's period and its last-seen date. The date uses the invariant "G"
        ' format, so the date read back does not depend on the test machine's culture. For
        ' example, intDaysAgo 2 gives a date two days back, shown as "day 3 of 30".
        File.WriteAllText(Path.Combine(m_Folder, "Fennodex.lic"), LicenseManager.Deentinf(0, "[EVALUATIONPERIOD]=[30]|[DATE]=[" & Date.Now.AddDays(-intDaysAgo).ToString("G", Globalization.DateTimeFormatInfo.InvariantInfo) & "]"))
        ' gbExceed is shared state on LicenseManager that a clock turned back sets. It is cleared
        ' so that an earlier test in the collection cannot make this evaluation fail.
        LicenseManager.gbExceed = False
        Dim objEval As New Fennodex_LicEvaluation()
        objEval.SetAppPath(m_Folder)
        ' The path is also set on LicenseManager's shared setting. The About tests discard the
        ' returned object, so they depend on this setting and on the files.
        LicenseManager.SetAppPath_common(m_Folder)
        objEval.ProductLongName = LONG_NAME
        objEval.ProductShortName = PRODUCT
        objEval.ProductVersion = "2.0.0"
        ' Keeps the log that the evaluation writes inside the temporary folder.
        objEval.ProductLogFilePath = Path.Combine(m_Folder, "Suite.Log")
        Return objEval
    End Function

    ''' <summary>
    ''' Snapshot of both files as raw bytes. Comparing it before and after a refused key shows that
    ''' neither file was rewritten.
    ''' </summary>
    Private Function LicenceFiles() As Byte()()
        Return {File.ReadAllBytes(Path.Combine(m_Folder, "Fennodex.cfg")), File.ReadAllBytes(Path.Combine(m_Folder, "Fennodex.lic"))}
    End Function

    ''' <summary>Types into LicenseForm's key box and presses Apply; returns the messages shown.</summary>
    Private Function ApplyKey(ByVal strPasted As String) As List(Of String)
        ' The form is disposed only after the message boxes have been answered and the action has
        ' returned.
        Using frm As New LicenseForm()
            Return AnswerMessageBoxes(Sub()
                                          frm.Show()
                                          frm.txtFirst.Text = strPasted
                                          frm.cmdOk.PerformClick()
                                          ' A refused key leaves the form open; if it had closed,
                                          ' the key would have been taken.
                                          Assert.True(frm.Visible)
                                      End Sub)
        End Using
    End Function

    ''' <summary>
    ''' Three passes through the About dialog. A trial on day 3 shows its day count and opens both
    ''' key dialogs. A 40-day-old trial shows as expired. Version 1 files give one mismatch message
    ''' and "Not licensed".
    ''' </summary>
    <Fact>
    Public Sub AboutShowsTheEvaluationAndLeadsToRegisteringAndRequestingAKey()
        ' 007's mGlob.ShowAboutDialog evaluates the evaluation installed in its application data
        ' folder, then opens the About dialog.
        UseNewDataFolder()
        InstallEvaluation()
        Hyper_V_Suite_Common.mGlob.CommonAppDataPath = m_Folder
        Dim strProduct As String = Nothing, strLicence As String = Nothing
        Dim lstOpened As New List(Of String)
        ' WinForms timers tick on the UI thread while a modal dialog runs its message loop. That
        ' lets the test act inside the About dialog and inside the dialogs it opens. One timer
        ' drives the About dialog; the other closes what it opens.
        Dim tmrAbout As New Timer With {.Interval = 100}, tmrDialogs As New Timer With {.Interval = 100}
        AddHandler tmrAbout.Tick, Sub()
                                      Dim frmAbout As Dialogs.AboutDialog = Application.OpenForms.OfType(Of Dialogs.AboutDialog)().FirstOrDefault()
                                      If frmAbout Is Nothing Then Return
                                      ' Stops before clicking. Each click opens a modal dialog
                                      ' that keeps pumping messages, and a later tick would
                                      ' otherwise find the About dialog again and repeat the
                                      ' clicks.
                                      tmrAbout.Stop()
                                      strProduct = frmAbout.lblProduct.Text
                                      strLicence = frmAbout.lblLicense.Text
                                      ' Each click returns only once tmrDialogs has closed the
                                      ' dialog it opened, so lstOpened holds the register caption
                                      ' first, then the request title.
                                      frmAbout.cmdRegister.PerformClick()
                                      frmAbout.cmdRequestKey.PerformClick()
                                      frmAbout.Close()
                                  End Sub
        ' The dialogs that the About dialog opens (modally) are noted and closed.
        AddHandler tmrDialogs.Tick, Sub()
                                        ' ToList copies the matches, because closing a form
                                        ' changes Application.OpenForms while it is being
                                        ' enumerated.
                                        For Each frm As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) TypeOf f Is LicenseForm OrElse TypeOf f Is frmRegister).ToList()
                                            lstOpened.Add(frm.Text)
                                            frm.Close()
                                        Next
                                    End Sub
        ' tmrAbout is restarted on each call because it stops itself after one About dialog.
        ' strProduct and strLicence are overwritten on each pass.
        Dim ShowAbout = Function()
                            tmrAbout.Start()
                            Return AnswerMessageBoxes(Sub() Hyper_V_Suite_Common.mGlob.ShowAboutDialog(Nothing, Nothing))
                        End Function
        ' tmrDialogs keeps running through all three passes.
        tmrDialogs.Start()
        Try
            Assert.Empty(ShowAbout())
            Assert.Equal(LONG_NAME & Environment.NewLine & "Version " & Hyper_V_Suite_Common.mGlob.VersionNumber, strProduct)
            ' The trial was recorded two days ago, so today is its third day of the 30 configured.
            Assert.Equal("Evaluation: day 3 of 30", strLicence)
            Assert.Equal({"Register " & LONG_NAME, "Request License Key"}, lstOpened)
            ' A trial whose period is over, then a licence file of another version, which the
            ' evaluation refuses.
            InstallEvaluation(intDaysAgo:=40)
            ' 40 days is past the 30-day period: the dialog shows "expired" and raises no message
            ' box.
            Assert.Empty(ShowAbout())
            Assert.Equal("Evaluation period expired", strLicence)
            ' Major version 1 against product version "2.0.0".
            InstallEvaluation(1)
            Assert.Single(ShowAbout(), Function(m) m.Contains("license file version mismatch"))
            Assert.Equal("Not licensed", strLicence)
        Finally
            ' Disposed in Finally, so neither timer keeps ticking into later tests of the
            ' collection.
            tmrAbout.Dispose()
            tmrDialogs.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Moves the data folder into a folder chosen inside itself. The settings are copied, and the
    ''' copy must not descend into its own destination.
    ''' </summary>
    <Fact>
    Public Sub AboutChangesTheDataFolderAndCopiesTheSettingsIntoIt()
        ' The data folder is a product-named folder (a Windows path, which MONO_IOMAP maps); the
        ' user picks a folder inside it and confirms the copy of the settings.
        Dim strRoot As String = UseNewDataFolder()
        Dim strOld As String = strRoot & "\" & LONG_NAME
        Directory.CreateDirectory(Path.Combine(strOld, "Settings"))
        File.WriteAllText(Path.Combine(strOld, "Settings", "Task.xml"), "task")
        ' The configuration is saved and reloaded into mGlob, so the dialog starts from strOld.
        ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppPath = strOld
        ProductConfiguration.ConfigurationManager.Serialize()
        Hyper_V_Suite_Common.mGlob.RefreshConfigurationData()
        InstallEvaluation()
        Hyper_V_Suite_Common.mGlob.CommonAppDataPath = m_Folder
        Dim tmrAbout As New Timer With {.Interval = 100}, tmrDialogs As New Timer With {.Interval = 100}
        AddHandler tmrAbout.Tick, Sub()
                                      Dim frmAbout As Dialogs.AboutDialog = Application.OpenForms.OfType(Of Dialogs.AboutDialog)().FirstOrDefault()
                                      If frmAbout Is Nothing Then Return
                                      tmrAbout.Stop()
                                      ' The click opens the folder browser and then the copy
                                      ' confirmation, both modal, and tmrDialogs answers both.
                                      frmAbout.cmdChangeFolder.PerformClick()
                                      frmAbout.Close()
                                  End Sub
        ' Mono's folder browser is answered with the folder "Backup" inside the data folder, the
        ' settings dialog with OK (copy).
        AddHandler tmrDialogs.Tick, Sub()
                                        ' Scans every open form. Forms without a private "owner"
                                        ' field give Nothing through ?. and are skipped.
                                        For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            Dim objBrowser As Object = frm.GetType().GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(frm)
                                            If TypeOf objBrowser Is FolderBrowserDialog Then
                                                ' Sets the private selectedPath field directly,
                                                ' since nothing can be typed into the browser. The
                                                ' chosen folder, Backup, lies inside the folder
                                                ' whose settings are copied.
                                                GetType(FolderBrowserDialog).GetField("selectedPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(objBrowser, Path.Combine(strOld, "Backup"))
                                                ' Setting DialogResult on a modal form closes it
                                                ' with that result.
                                                frm.DialogResult = DialogResult.OK
                                            ElseIf TypeOf frm Is Hyper_V_Suite_Common.Dialogs.SettingsCopierConfirmationDialog Then
                                                frm.DialogResult = DialogResult.OK
                                            End If
                                        Next
                                    End Sub
        tmrDialogs.Start()
        tmrAbout.Start()
        Try
            Assert.Empty(AnswerMessageBoxes(Sub() Hyper_V_Suite_Common.mGlob.ShowAboutDialog(Nothing, Nothing)))
        Finally
            tmrAbout.Dispose()
            tmrDialogs.Dispose()
        End Try
        ' The new folder holds the settings, and no copy of itself.
        Dim strNew As String = Path.Combine(strOld, "Backup", LONG_NAME)
        Assert.Equal(strNew, Hyper_V_Suite_Common.mGlob.CommonUserDataPath)
        Assert.Equal("task", File.ReadAllText(Path.Combine(strNew, "Settings", "Task.xml")))
        ' Backup lies inside the source. A copy that took it along would create Backup\<long
        ' name>\Backup\<long name>.
        Assert.False(Directory.Exists(Path.Combine(strNew, "Backup", LONG_NAME)))
    End Sub

    ''' <summary>
    ''' The pasted block has the right BEGIN and END lines around text that is not a key.
    ''' </summary>
    <Fact>
    Public Sub RegisterRefusesAKeyThatIsNotForThisProduct()
        InstallEvaluation()
        Dim arrBefore As Byte()() = LicenceFiles()
        Dim lstMessages As List(Of String) = ApplyKey("----- BEGIN LICENSE KEY (COPY BELOW THIS LINE) -----" & vbCrLf & "this text is not a licence key" & vbCrLf & "----- END LICENSE KEY (COPY ABOVE THIS LINE) -----")
        ' The invalid-key message: the product prefix, then a line asking the user to contact
        ' support.
        Assert.Equal({LONG_NAME & ": Invalid license key." & vbCrLf & "Contact technical support (support@vendor.example) with product name and version to receive the correct license key."}, lstMessages)
        ' A refused key leaves both licence files byte for byte as they were.
        Assert.Equal(arrBefore, LicenceFiles())
    End Sub

    <Fact>
    Public Sub RegisterRefusesAnEmptyKey()
        InstallEvaluation()
        Dim arrBefore As Byte()() = LicenceFiles()
        ' Text of spaces only counts as empty and gets the "enter" message, not the invalid-key
        ' one.
        Assert.Equal({LONG_NAME & ": Enter a valid license key."}, ApplyKey("   "))
        Assert.Equal(arrBefore, LicenceFiles())
    End Sub

    ''' <summary>A request form filled in as a customer fills it in.</summary>
    Private Function NewRequest() As frmRegister
        ' Fresh evaluation files for each request; the mail body expects "<long name> v2.0.0".
        InstallEvaluation()
        Dim frm As New frmRegister()
        frm.Show()
        ' Lets whatever the form does on showing finish before the fields are set.
        Application.DoEvents()
        frm.ContactNameTextBox.Text = "Ann Buyer"
        frm.CompanyNameTextBox.Text = "Customer Ltd"
        frm.EmailTextBox.Text = "ann@customer.example.com"
        ' The three phone parts reach the mail body as "44 - 20 - 5550100".
        frm.CountryCodeTextBox.Text = "44"
        frm.AreaCodeTextBox.Text = "20"
        frm.PhoneNumberTextBox.Text = "5550100"
        frm.TransactionTextBox.Text = "ORD-1001"
        frm.LicenseTypeTextBox.Text = "Single License"
        Return frm
    End Function

    ''' <summary>Presses Submit on a request the form refuses; returns "control - title: text" of the tip shown.</summary>
    Private Function RefusedRequest(ByVal frm As frmRegister) As String
        Dim strTip As String = Nothing
        ' With OwnerDraw on, the ToolTip raises Draw with the control and the text. The handler
        ' captures them instead of drawing.
        frm.ToolTipHelper.OwnerDraw = True
        AddHandler frm.ToolTipHelper.Draw, Sub(s, e) strTip = e.AssociatedControl.Name & " - " & frm.ToolTipHelper.ToolTipTitle & ": " & e.ToolTipText
        ' A refused request shows a tooltip and no message box, so the list must be empty.
        Assert.Empty(AnswerMessageBoxes(Sub() frm.SubmitButton.PerformClick()))
        ' Lets the tooltip's Draw run before strTip is read.
        Application.DoEvents()
        Assert.True(frm.Visible)
        Return strTip
    End Function

    ''' <summary>Presses Submit; the e-mail window that opens (modally) is handed to onMailWindow.</summary>
    Private Function SubmitRequest(ByVal frm As frmRegister, ByVal onMailWindow As Action(Of EmailWindow)) As List(Of String)
        ' blnSeen keeps the handler to one run and afterwards proves that the window appeared.
        Dim blnSeen As Boolean = False
        Dim tmr As New Timer With {.Interval = 100}
        AddHandler tmr.Tick, Sub()
                                 Dim frmMail As EmailWindow = Application.OpenForms.OfType(Of EmailWindow)().FirstOrDefault()
                                 ' The window can be listed in OpenForms before it is shown, so
                                 ' the handler waits until it is Visible.
                                 If Not blnSeen AndAlso frmMail IsNot Nothing AndAlso frmMail.Visible Then
                                     blnSeen = True
                                     ' Stopped before onMailWindow runs, because a Send there can
                                     ' show message boxes whose loops would fire further ticks.
                                     tmr.Stop()
                                     RaiseActivated(frmMail)
                                     onMailWindow(frmMail)
                                     ' Closing the modal window ends its ShowDialog, which lets
                                     ' PerformClick return.
                                     frmMail.Close()
                                 End If
                             End Sub
        tmr.Start()
        Dim lstMessages As List(Of String)
        Try
            lstMessages = AnswerMessageBoxes(Sub() frm.SubmitButton.PerformClick())
        Finally
            tmr.Dispose()
        End Try
        Assert.True(blnSeen, "the e-mail window did not open")
        ' After handing the request to the mail window, the request form is no longer visible.
        Assert.False(frm.Visible)
        Return lstMessages
    End Function

    <Fact>
    Public Sub RequestWithoutMailHandlerOpensMailWindowFilledFromTheRequest()
        Dim frm As frmRegister = NewRequest()
        Dim strTo As String = Nothing, strSubject As String = Nothing, strBody As String = Nothing
        Assert.Empty(SubmitRequest(frm, Sub(frmMail)
                                            strTo = frmMail.ToAddressBox.Text
                                            strSubject = frmMail.EmailSubjectBox.Text
                                            strBody = frmMail.EmailBodyBox.Text
                                        End Sub))
        Assert.Equal("sales@licensing.example.com", strTo)
        Assert.Equal("Request License Key", strSubject)
        ' CRs are stripped, so the comparison holds whether the body uses CRLF or LF. The body
        ' starts and ends with a line break.
        Assert.Equal(vbLf & "Product Name: " & LONG_NAME & " v2.0.0" & vbLf & "Transaction#: ORD-1001" & vbLf & "Contact Name: Ann Buyer" & vbLf & "Email: ann@customer.example.com" & vbLf &
                     "Phone Number: 44 - 20 - 5550100" & vbLf & "Company Name: Customer Ltd" & vbLf & "License Type: Single License" & vbLf, strBody.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub MailWindowSendsTheRequestThroughTheServerNamedInIt()
        Dim strSinkLog As String = Environment.GetEnvironmentVariable("SMTP_SINK_LOG")
        Assert.False(String.IsNullOrEmpty(strSinkLog), "SMTP_SINK_LOG is not set: tests/run starts the SMTP sink")
        ' Log length before the send. Only the text after it is examined, so messages already in
        ' the log cannot satisfy the checks.
        Dim lngSeen As Long = New FileInfo(strSinkLog).Length
        Dim frm As frmRegister = NewRequest()
        Assert.Empty(SubmitRequest(frm, Sub(frmMail)
                                            frmMail.SmtpServerNameBox.Text = "localhost"
                                            frmMail.FromAddressBox.Text = "ann@customer.example.com"
                                            frmMail.SendButton.PerformClick()
                                        End Sub))
        ' The sink (smtpd's DebuggingServer) prints each line of a received message as a Python bytes literal.
        Dim lstReceived As List(Of String) = File.ReadAllText(strSinkLog).Substring(CInt(lngSeen)).Split({vbLf}, StringSplitOptions.None).ToList()
        Assert.Contains("b'To: sales@licensing.example.com'", lstReceived)
        ' The From line carries the address both as its display name and as its address.
        Assert.Contains("b'From: ""ann@customer.example.com"" <ann@customer.example.com>'", lstReceived)
        Assert.Contains("b'Subject: Request License Key'", lstReceived)
        Assert.Contains("b'Product Name: " & LONG_NAME & " v2.0.0'", lstReceived)
        Assert.Contains("b'Contact Name: Ann Buyer'", lstReceived)
        Assert.Contains("b'Transaction#: ORD-1001'", lstReceived)
    End Sub

    <Fact>
    Public Sub MailWindowRefusesANameTheDirectoryCannotResolve()
        Dim frm As frmRegister = NewRequest()
        Dim strTip As String = Nothing, blnOpen As Boolean
        ' A name without "@" is looked up in Active Directory, which is not there.
        Dim lstMessages As List(Of String) = SubmitRequest(frm, Sub(frmMail)
                                                                    frmMail.ToolTipHelper.OwnerDraw = True
                                                                    ' The same OwnerDraw capture as in RefusedRequest,
                                                                    ' here on the mail window's tooltip.
                                                                    AddHandler frmMail.ToolTipHelper.Draw, Sub(s, e) strTip = e.AssociatedControl.Name & ": " & e.ToolTipText
                                                                    frmMail.SmtpServerNameBox.Text = "localhost"
                                                                    frmMail.FromAddressBox.Text = "ann@customer.example.com"
                                                                    frmMail.ToAddressBox.Text = "Sales Team"
                                                                    frmMail.SendButton.PerformClick()
                                                                    ' Lets the tooltip draw before blnOpen and strTip
                                                                    ' are read.
                                                                    Application.DoEvents()
                                                                    blnOpen = frmMail.Visible
                                                                End Sub)
        ' Each failed directory lookup shows a "Connect Error" box; four are expected, in this
        ' order.
        Assert.Equal({LONG_NAME & "GDNCEX: Connect Error", LONG_NAME & " - GMADO: Connect Error", LONG_NAME & "GDNCEX: Connect Error", LONG_NAME & " - SN: Connect Error"}, lstMessages)
        Assert.Equal("txtToAddress: Enter a valid To address in someone@example.com format.", strTip)
        ' The refused send leaves the mail window open; SubmitRequest then closes it.
        Assert.True(blnOpen)
    End Sub

    <Fact>
    Public Sub RequestRefusesAMalformedMailAddress()
        Using frm As frmRegister = NewRequest()
            ' The domain has no dot, so the address is malformed.
            frm.EmailTextBox.Text = "ann@customer"
            Assert.Equal("EmailTextBox - " & PRODUCT & ": Enter a valid Email in someone@example.com format.", RefusedRequest(frm))
        End Using
    End Sub

    <Fact>
    Public Sub RequestRefusesABlankField()
        Using frm As frmRegister = NewRequest()
            ' A field of spaces only counts as blank.
            frm.CompanyNameTextBox.Text = "   "
            Assert.Equal("CompanyNameTextBox - " & PRODUCT & ": Enter Your Company Name.", RefusedRequest(frm))
        End Using
    End Sub
End Class
