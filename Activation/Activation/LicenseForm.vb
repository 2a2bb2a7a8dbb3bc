' Dialog that takes a pasted license key and activates either the whole product or, when the
' license is module based, each module found in the key. On load it fills the read-only info box
' from the activation info file and shows the current license type, per module or for the product.
' It also lays out its controls differently for the two modes and shows an ID read from the
' config. Apply strips the copy banners from the key, checks it, then calls the shared activation
' routines, and a nonzero result closes the form with OK. Cancel and load clear bPasswordOk, and a
' processed key sets it.
Namespace Activation
Friend Class LicenseForm

  ''' <summary>
  ''' Rebuilt on every load and on every Apply click. Only its IsModuleBased and GetModuleVersion
  ''' calls are used here.
  ''' </summary>
  Private objLicenseActvn As ZalvaVik.Fennodex_LicEvaluation

#Region "Sub Events"

  Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
    ' Cancel leaves bPasswordOk False, so anything reading the flag sees that no key was accepted.
    bPasswordOk = False
    Me.Close()
  End Sub

  Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
    Dim sModule, vModule As String
    Dim strLicKey As String
    Dim nRes As Integer
    Dim nActRes As DialogResult = DialogResult.None
    Try
      strLicKey = txtFirst.Text.Trim()
      If String.IsNullOrEmpty(strLicKey) Then
        MessageBox.Show("Enter a valid license key.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Setting DialogResult to None keeps the modal dialog open so the user can correct the
        ' key.
        Me.DialogResult = Windows.Forms.DialogResult.None
      Else
        ' Users may paste the whole block including the banner lines; removing them and trimming
        ' leaves just the key text. Each banner is removed on its own, so a paste containing only
        ' one of them still works.
        If strLicKey.Contains("----- BEGIN LICENSE KEY (COPY BELOW THIS LINE) -----") Then
          strLicKey = strLicKey.Replace("----- BEGIN LICENSE KEY (COPY BELOW THIS LINE) -----", "").Trim()
        End If
        If strLicKey.Contains("----- END LICENSE KEY (COPY ABOVE THIS LINE) -----") Then
          strLicKey = strLicKey.Replace("----- END LICENSE KEY (COPY ABOVE THIS LINE) -----", "").Trim()
        End If
        objLicenseActvn = New ZalvaVik.Fennodex_LicEvaluation
        ' Module-based licenses go through per-module checks with a Yes/No prompt for each module.
        ' Otherwise the key is handed to the product activation in one call.
        If objLicenseActvn.IsModuleBased() Then
          If IsValidPassword(strLicKey) Then
            'Activate all the modules that are present in the license key
            For Each sModule In lstModules
              If Not String.IsNullOrEmpty(sModule) Then
                vModule = objLicenseActvn.GetModuleVersion(sModule)
                If IsValidModulePassword(strLicKey, sModule, vModule) Then
                  'Display a message for the current module
                  nActRes = MessageBox.Show("Do you want to register " & sModule & " module?", gstrProductLongName, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                  If nActRes = Windows.Forms.DialogResult.Yes Then
                    Call ActivateModules_common(gstrProductShortName, gstrProductVersion, strLicKey, sModule, vModule, nRes)
                  End If
                End If
              End If
            Next
          Else
            MessageBox.Show("Invalid license key." & vbCrLf & "Contact technical support (support@vendor.example) with module name and version to receive the correct license key.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
          End If
        Else
          Call ActivateProduct_common(gstrProductShortName, gstrProductVersion, strLicKey, nRes)
        End If
        ' nRes is tested as a Boolean: any nonzero value closes with OK, and zero keeps the dialog
        ' open. In the module loop it holds the result of the last activation call made, and it
        ' stays 0 if the user declined every module.
        If nRes Then
          Me.DialogResult = Windows.Forms.DialogResult.OK
          Me.Close()
        Else
          Me.DialogResult = Windows.Forms.DialogResult.None
        End If
        bPasswordOk = True
      End If
    Catch excp As Exception
      WriteToLogFile(gstrProductLogFilePath, Err.Number, excp.Message, "fPassword", "CmdOk_Click")
      MessageBox.Show(excp.Message, gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Information)
    Finally
      strLicKey = Nothing : sModule = Nothing : nRes = Nothing
    End Try
  End Sub

  Private Sub lblSampleLicenseKey_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblSampleLicenseKey.Click
    Dim objfrmSampleLicenseKey As New SampleKeyForm
    ' The option string is set before ShowDialog so SampleKeyForm can see it while shown, and it
    ' is reset to "NONE" after the dialog returns.
    objfrmSampleLicenseKey.gstrShowOption = "SHOW_SAMPLELICENSEKEY"
    objfrmSampleLicenseKey.ShowDialog()
    objfrmSampleLicenseKey.Close()
    objfrmSampleLicenseKey.gstrShowOption = "NONE"
    objfrmSampleLicenseKey = Nothing

  End Sub

  Private Sub frmPassword_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    Dim sLicType As String = ""
    Dim sLciKey, strActDatekey, sMod, sModVer, strLicType1 As String

    Me.Text = "Register " & gstrProductLongName
    Me.cmdOk.Text = "&Apply"

    ' Reset on every load so an earlier acceptance does not carry over.
    bPasswordOk = False

    'Read the license information file and display it in the user interface's textbox
    Call LoadActivateInfoFile(gstrActivateInfoFileName)

    Call SetAppPath_common(gszAppPath)
    sLciKey = "" : strActDatekey = ""
    sMod = ""
    sModVer = ""
    strLicType1 = ""

    objLicenseActvn = New ZalvaVik.Fennodex_LicEvaluation
    If objLicenseActvn.IsModuleBased() Then
      'Get all licensed module details
      'and display each one in a textbox for informational purposes
      LicenseTypeBox.Text = "License Type: "
      ' Builds one summary line such as "License Type: Reports - Trial, Export - Full", with ", "
      ' inserted only before the second and later entries.
      For Each sModule In lstModules
        sMod = sModule

        sModVer = objLicenseActvn.GetModuleVersion(sModule)

        Call GetORPutModuleLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, _
            sMod, sModVer, _
            "", "", "", "", "", "", sLicType, sLciKey, "", _
            0, "", "", "", "", "", "", "", "", "", "", _
            Nothing, Nothing, strActDatekey)
        If strLicType1 <> "" Then
          strLicType1 = strLicType1 & ", "
        End If
        strLicType1 = strLicType1 & sMod & " - " & sLicType
      Next
      LicenseTypeBox.Text = LicenseTypeBox.Text & strLicType1
      ' The module layout gives the type box a height of 28, room for a longer module list, and
      ' moves the other controls down to match. The product layout below uses a height of 15.
      LicenseTypeBox.Top = 6
      LicenseTypeBox.Left = 3
      LicenseTypeBox.Width = 411
      LicenseTypeBox.Height = 28
      lblRegisterDesc.Top = 36
      lblRegisterDesc.Left = 3
      lblSampleLicenseKey.Top = 52
      lblSampleLicenseKey.Left = 160
      lblPassword.Top = 75
      lblPassword.Left = 3
      txtFirst.Top = 75
      txtFirst.Left = 6
      cmdOk.Top = 228
      cmdOk.Left = 275
      cmdCancel.Top = 228
      cmdCancel.Left = 347
    Else
      'Call function to read the license type and display it in a textbox
      Call GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, _
          gstrProductShortName, gstrProductVersion, _
          "", "", "", "", "", "", _
          sLicType, sLciKey, _
          "", 0, "", "", "", _
          "", "", "", "", "", "", "", _
          Nothing, Nothing, strActDatekey)

      LicenseTypeBox.Text = "License Type: "
      LicenseTypeBox.Text = LicenseTypeBox.Text & sLciKey
      LicenseTypeBox.Top = 6
      LicenseTypeBox.Left = 3
      LicenseTypeBox.Width = 411
      LicenseTypeBox.Height = 15
      lblRegisterDesc.Top = 25
      lblRegisterDesc.Left = 3
      lblSampleLicenseKey.Top = 40
      lblSampleLicenseKey.Left = 160
      lblPassword.Top = 65
      lblPassword.Left = 3
      txtFirst.Top = 65
      txtFirst.Left = 7
      cmdOk.Top = 220
      cmdOk.Left = 275
      cmdCancel.Top = 220
      cmdCancel.Left = 347
    End If
    ' In module mode sLciKey holds whatever the last module lookup in the loop left in it.
    If sLciKey = "" Then
      lblRegisterDesc.Text = "To register the software or to extend the evaluation period, enter or browse a valid path that contains the license file."
    Else
      lblRegisterDesc.Text = "To register the software, enter or browse a valid path that contains the license file."
    End If

    ' Multi License shows no ID. Otherwise the ID is read from the config for the current module
    ' or for the product.
    If sLicType = "Multi License" Then
      lblPID.Text = "Not applicable"
    Else
      If objLicenseActvn.IsModuleBased() Then
        lblPID.Text = GetIDFromCFG_common(gstrModuleName, gstrModuleVersion)
      Else
        lblPID.Text = GetIDFromCFG_common(gstrProductShortName, gstrProductVersion)
      End If
    End If
    ' The label is hidden and its text moved into txtPID at the same left position, so the ID
    ' appears in a text box instead.
    lblPID.Visible = False
    txtPID.Text = lblPID.Text
    txtPID.Left = lblPID.Left

    ' This assignment runs last, so in both modes it is the description the user sees.
    Me.lblRegisterDesc.Text = "To register the software, copy and paste the license key in the textbox below:"

  End Sub

  Public Sub LoadActivateInfoFile(ByVal strFileName As String)
    Dim strActivateInfo As String = String.Empty
    Try
      ' The box is made editable and cleared first. If the file is missing it stays empty and
      ' editable, because the early exit skips the read-only step.
      txtActivateInfo.ReadOnly = False
      txtActivateInfo.Text = ""

      If Not System.IO.File.Exists(strFileName) Then
        Exit Sub
      End If
      'open license information file
      Dim oFs As System.IO.FileStream = System.IO.File.OpenRead(strFileName)
      Dim oSr As System.IO.StreamReader = New System.IO.StreamReader(oFs)
      strActivateInfo = oSr.ReadToEnd
      'read file contents into text box
      txtActivateInfo.Text = strActivateInfo

      oSr.Close()
      oFs.Close()
      ' Read-only with the form's back color makes the loaded text blend into the form while it
      ' can still be selected.
      txtActivateInfo.ReadOnly = True
      txtActivateInfo.BackColor = Me.BackColor
    Catch excep As Exception
      WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "fPassword", "LoadActivateInfoFile")
      MessageBox.Show(excep.Message, gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Information)
    Finally
      strActivateInfo = Nothing
    End Try
  End Sub

#End Region

#Region "Functions"

  ''' <summary>
  ''' Returns True only when the key, read through Deentinf(1, ...), contains both the START and END
  ''' markers for sMod, e.g. "[MODULE Reports START]" and "[MODULE Reports END]". Before that check,
  ''' the module's entry is read from the config file and from the key itself. An empty module type
  ''' from the key returns False at once. On an exception the error is logged and shown, and the
  ''' function returns its default, False.
  ''' </summary>
  Private Function IsValidModulePassword(ByVal sLicKey As String, ByVal sMod As String, ByVal sModVer As String) As Boolean
    Dim nRes As Short
    Dim sCfgStatus, sStatus, sCfgLicType, sLicType, sCfgLicKey, sLicKeyInfo, sCfgModType, sModType, sCfgEndDate, sEndDate As String
    Dim sModuleInfEntData As String = String.Empty

    sCfgStatus = ""
    sStatus = ""
    sCfgLicType = ""
    sLicType = ""
    sCfgLicKey = ""
    sLicKeyInfo = ""
    sCfgModType = ""
    sModType = ""
    sCfgEndDate = ""
    sEndDate = ""

    Try
      Call GetORPutModuleLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, _
          sMod, sModVer, _
          "", "", sCfgStatus, "", sCfgLicType, sCfgLicKey, sCfgModType, "", "", _
          0, "", "", "", "", "", "", sCfgEndDate, "", "", "", _
          Nothing, Nothing, "")
      Call GetORPutModuleLicenseInfo("USE_CONFIG_PASSWORD", "GET", sLicKey, _
          sMod, sModVer, _
          "", "", sStatus, "", sLicType, sLicKeyInfo, sModType, "", "", _
          nRes, "", "", "", "", "", "", sEndDate, "", "", "", _
          Nothing, Nothing, "")
      If sModType = "" Then
        IsValidModulePassword = False
        Exit Function
      End If
      ' Both markers must be present; one without the other fails the check.
      sModuleInfEntData = Deentinf(1, sLicKey)

      If (sModuleInfEntData.Contains("[MODULE " & sMod & " START]") And sModuleInfEntData.Contains("[MODULE " & sMod & " END]")) Then
        IsValidModulePassword = True
      Else
        IsValidModulePassword = False
      End If
    Catch excp As Exception
      WriteToLogFile(gstrProductLogFilePath, Err.Number, excp.Message, "fPassword", "ActivateModule")
      MessageBox.Show(excp.Message, gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Information)
    Finally
      sModuleInfEntData = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Accepts the key if any non-empty name in lstModules has its START and END markers in the
  ''' decoded key, and the first match returns True. An empty list, no match or an exception gives
  ''' False. Module versions are checked later, module by module, in IsValidModulePassword.
  ''' </summary>
  Private Function IsValidPassword(ByVal sLicKey As String) As Boolean
    Dim sModuleInfEntData As String = String.Empty
    Try
      IsValidPassword = False
      For Each sModule In lstModules
        If Not String.IsNullOrEmpty(sModule) Then
          ' The same key is decoded again for each module tried.
          sModuleInfEntData = Deentinf(1, sLicKey)

          'Check whether the module is present and if yes - return success
          'The version chacking will be done when activating each module
          If (sModuleInfEntData.Contains("[MODULE " & sModule & " START]") And sModuleInfEntData.Contains("[MODULE " & sModule & " END]")) Then
            IsValidPassword = True
            Exit Function
          End If
        End If
      Next
    Catch excp As Exception
      WriteToLogFile(gstrProductLogFilePath, Err.Number, excp.Message, "fPassword", "IsValidPassword")
      IsValidPassword = False
    Finally
      sModuleInfEntData = Nothing
    End Try
  End Function

#End Region

End Class
End Namespace
