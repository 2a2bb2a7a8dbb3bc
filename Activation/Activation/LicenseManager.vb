Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Globalization

Namespace Activation
''' <summary>
''' Activates a product, or one module of it, from a license key, and supplies shared helpers for
''' dates, logging, e-mail checks, directory lookups and rich-text output. Callers set the file name
''' fields and call SetAppPath_common, then an activation function. That function reads the
''' installed configuration and the key through the GetORPut parsers and compares name, major
''' version, activation ID and valid-from date. It then writes the key through RegisterProduct or
''' RegisterModule and reports through ShowMismatchMsgBox and the optional callback. Every file here
''' is read through Deentinf mode 1 and written through mode 0, and most errors are logged by
''' WriteToLogFile rather than rethrown.
''' </summary>
Module LicenseManager

    Public gbOkFlag As Boolean
    Public gbActivateFullVersion As Boolean
    Public gbDateFlag As Boolean
    Public gnStart As Short
    Public gnTotal As Short
    Public gbExceed As Boolean

    Public gstrLicenseFileName As String
    ''' <summary>
    ''' Application folder, set only when SetAppPath_common receives a non-empty path;
    ''' RegisterProduct and RegisterModule always add a backslash and strLicenseFile after it to
    ''' locate the license file.
    ''' </summary>
    Public gszAppPath As String
    Public gszActivationID As String
    ''' <summary>
    ''' Full path built by SetAppPath_common from the folder and strActInfoFileName at the moment
    ''' that method runs.
    ''' </summary>
    Public gstrActivateInfoFileName As String
    ''' <summary>
    ''' Full path of the transformed configuration file. The activation functions read it as the
    ''' installed license state, and RegisterProduct or RegisterModule overwrite it, so it must be
    ''' set through SetAppPath_common before any activation call.
    ''' </summary>
    Public gstrConfigFileName As String

    Public bPasswordOk As Boolean 'password is verified
    Public szPassword As String
    Public strPurchaseUrl As String

    ''' <summary>
    ''' Bare file names that are joined to the application folder. They must already hold their
    ''' values when SetAppPath_common runs, because that method copies them into the full-path
    ''' fields at call time and does not track later changes.
    ''' </summary>
    Public strConfigFileName, strActInfoFileName, strLicenseFile As String
    ''' <summary>
    ''' Private and assigned only by the two activation functions, which replace it with a new
    ''' instance on every call; until one of them has run it is Nothing, and ShowMismatchMsgBox and
    ''' GetIDFromCFG_common call IsModuleBased on it.
    ''' </summary>
    Private uy As ZalvaVik.Fennodex_LicEvaluation

    Public gstrProductLongName As String, gstrProductShortName As String, gstrProductVersion As String
    Public gstrModuleName As String, gstrModuleVersion As String
    Public lstModules As New List(Of String)
    ''' <summary>
    ''' Last activation outcome, set by both activation functions on every exit path. It is the
    ''' returned EvalFlag converted by CType, which maps enumeration members by their numeric value.
    ''' </summary>
    Public gcrRegdReturnValue As ZalvaVik.Fennodex_LicEvaluation.CReturn
    ''' <summary>
    ''' Suffix appended to the key text before the activation functions transform it back and parse
    ''' it, so the key string and this suffix together form the input to Deentinf.
    ''' </summary>
    Public gstrProductDestConfigFileName As String
    Public gstrProductLicenseType As String
    Public gstrCurrentNumberOfUnits As String
    Public gstrCopyright As String
    ''' <summary>
    ''' Optional callback. When it is set, each activation attempt that passes the name and
    ''' major-version checks and is not stopped by a future valid-from date invokes it with the
    ''' resulting flag and blnInPriorActivationDate, whether or not the machine test succeeded.
    ''' </summary>
    Public gobjLicenseActivationHandler As ZalvaVik.Fennodex_LicEvaluation.LicenseActivatedCallback
    ''' <summary>
    ''' Target file of every WriteToLogFile call in this module; an empty or all-blank value makes
    ''' logging write nothing.
    ''' </summary>
    Public gstrProductLogFilePath As String


    ''' <summary>
    ''' Result of interpreting a license type. AppCancel is the first member and so has the value 0,
    ''' which is also what GetEvalFlag_common returns for an unrecognised type, because its local is
    ''' left at its default in that case.
    ''' </summary>
    Public Enum EvalFlag
        AppCancel
        Appeval
        AppFull
        AppNFRLicense
        AppMultiServer
        AppConsultingLicense
        AppFreeLicense
    End Enum

    Private Structure BrowseInfo
        ' Client shell structures.
        Dim hWndOwner As Integer
        Dim pIDLRoot As Integer
        Dim pszDisplayName As Integer
        Dim lpszTitle As Integer
        Dim ulFlags As Integer
        Dim lpfnCallback As Integer
        Dim lParam As Integer
        Dim iImage As Integer
    End Structure

    ''' <summary>
    ''' Computer-name formats in the Windows order. GetDiffNameFormatForComputer produces text only
    ''' for ComputerNameNetBIOS and ComputerNameDnsFullyQualified and returns an empty string for
    ''' every other member.
    ''' </summary>
    Public Enum ComputerNameFormat
        ComputerNameNetBIOS
        ComputerNameDnsHostname
        ComputerNameDnsDomain
        ComputerNameDnsFullyQualified
        ComputerNamePhysicalNetBIOS
        ComputerNamePhysicalDnsHostname
        ComputerNamePhysicalDnsDomain
        ComputerNamePhysicalDnsFullyQualified
        ComputerNameMax
    End Enum
    ''' <summary>
    ''' Win32 call that copies one locale setting into the StringBuilder, writing at most cchData
    ''' characters. The date helpers call it with LOCALE_SDATE and LOCALE_STIME to learn the current
    ''' user's date and time separators.
    ''' </summary>
    Public Declare Auto Function GetLocaleInfo Lib "kernel32.dll" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As System.Text.StringBuilder, ByVal cchData As Integer) As Integer


    ' Trailing separator
    Public LICENSEINFO_SEPARATOR As String = "|"
    ''' <summary>
    ''' WriteToLogFile subtracts the length of the module-and-function label from this width.
    ''' </summary>
    Public Const REPORT_FIELD_LEN As Short = 90 ' Max Field length in Reports

    Private MAX_PATH As Short = 260
    ''' <summary>
    ''' Windows locale-information identifiers for GetLocaleInfo: LOCALE_SDATE requests the date
    ''' separator and LOCALE_STIME the time separator, while LOCALE_USER_DEFAULT (1024, hex 400)
    ''' selects the current user's locale. They are widened from Short to the Integer parameters of
    ''' the declaration.
    ''' </summary>
    Private LOCALE_SDATE As Short = 29
    Private LOCALE_STIME As Short = 30
    Private LOCALE_USER_DEFAULT As Short = 1024
    ''' <summary>
    ''' Passed unchanged as the second argument of gobjLicenseActivationHandler by both activation
    ''' functions.
    ''' </summary>
    Public blnInPriorActivationDate As Boolean
    Private Const CREATE_NEW As Short = 1


    ''' <summary>
    ''' Fills both ByRef strings with fixed literals, which Deentinf turns into the key and seed
    ''' bytes. Every transform in this module uses this same pair, so text written with mode 0 can
    ''' be read back with mode 1 only while these literals stay unchanged.
    ''' </summary>
    Public Sub GetHomeServer(ByRef keysr As String, ByRef insr As String)
        keysr = "KEY_PLACEHOLDER_24_BYTES"
        insr = "IV_PLHDR"
    End Sub

    ' Sub and function definitions for the License Act module

    '------------------------------------------
    ' UPDATE PATH OF THE START MODULE
    '------------------------------------------
    Public Sub SetAppPath_common(ByVal szAppPath As String)
        ' An empty path leaves every path field untouched. Otherwise a backslash is inserted only
        ' when the folder does not already end with one, so a folder given with or without its
        ' trailing backslash yields the same full file paths.
        If szAppPath <> "" Then
            If Not szAppPath.EndsWith("\") Then
                gstrConfigFileName = szAppPath + "\" + strConfigFileName
                gstrActivateInfoFileName = szAppPath + "\" + strActInfoFileName
            Else
                gstrConfigFileName = szAppPath + strConfigFileName
                gstrActivateInfoFileName = szAppPath + strActInfoFileName
            End If
            ' Stored exactly as given, with any trailing backslash kept.
            gszAppPath = szAppPath
        End If
    End Sub

    '------------------------------------------
    ' DISPLAY ERROR MESSAGE FOR LICESE VERIFY
    '------------------------------------------
    Private Sub ShowMismatchMsgBox(ByVal iCheckType As Short, ByRef ActivationID As String, Optional ByVal InfoProductName As String = "", Optional ByVal InfoSerialNumber As String = "", Optional ByVal UserProductName As String = "", Optional ByVal UserProductVersion As String = "", Optional ByVal UserComputer As String = "", Optional ByVal UserSerialNumber As String = "")
        ' Check types as set by the activation functions: 0 already activated (logged only), 1
        ' success (returns at once), 2 key for another product or unreadable, 3 major-version
        ' mismatch, 4 activation ID not matching this computer; other values show a generic box.
        ' The callers fill the optional parameters positionally with key data: InfoSerialNumber
        ' gets the key's name, UserProductName and UserProductVersion the key's major and minor
        ' version, and UserComputer and UserSerialNumber the configuration's major and minor
        ' version.
        Dim strUserProductVersion As String
        Dim strInfoProductVersion As String
        Dim UserMessageProdName As String = String.Empty
        Dim ComputerName As String = String.Empty
        'TMSOT-7371
        'MODULE-BASED
        If (uy.IsModuleBased() And Not String.IsNullOrEmpty(ActivationID)) Then
            ' Module wording is used only when uy.IsModuleBased() is true and a non-empty
            ' ActivationID arrives. ActivateProduct_common passes an empty string here and
            ' ActivateModules_common passes the module name, which becomes the message box
            ' caption.
            UserMessageProdName = ActivationID
            Select Case iCheckType
                ' Case 0 only writes to the log; no dialog is shown.
                Case 0
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, "This module is already activated " & ActivationID & " ", "mMain-FennodexStartModule", "ShowMismatchMsgBox") 'TMSOT-11715
                Case 1
                    Exit Sub
                Case 2
                    ' InfoSerialNumber carries the name found in the key. When it is set, the text
                    ' tells the user which module the key belongs to; when it is empty, for
                    ' example because the key yielded no fields, the generic invalid-key text is
                    ' shown instead.
                    If Not String.IsNullOrEmpty(InfoSerialNumber) Then
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, "This license key is for the module '" & InfoSerialNumber & "' only." & vbCrLf & "Contact technical support (support@vendor.example) with the module name and version to receive a new license key", "mMain-FennodexStartModule", "ShowMismatchMsgBox") 'TMSOT-11715

                        MessageBox.Show("This license key is for the module '" & InfoSerialNumber & "' only." & vbCrLf & "Contact technical support (support@vendor.example) with the module name and version to receive a new license key.", UserMessageProdName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Else
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, "Invalid license key." & vbCrLf & "Contact technical support (support@vendor.example) with module name and version to receive the correct license key.", "mMain-FennodexStartModule", "ShowMismatchMsgBox") 'TMSOT-11715

                        MessageBox.Show("Invalid license key." & vbCrLf & "Contact technical support (support@vendor.example) with module name and version to receive the correct license key.", UserMessageProdName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                Case 3
                    ' Builds major.minor strings for both sides from the remapped parameters. A
                    ' key with major 5 and minor 2 against a configuration with 4 and 1 reports
                    ' module version (4.1) against license key version (5.2).
                    strInfoProductVersion = UserProductName & "." & UserProductVersion
                    strUserProductVersion = UserComputer & "." & UserSerialNumber
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, "The module version (" & strUserProductVersion & ") does not match with the one in the license key (" & strInfoProductVersion & "). Verify the module version and insert the correct license key." & vbCrLf & "For any other issues, contact technical support (support@vendor.example) with module name and version to receive the correct license key.", "mMain-FennodexStartModule", "ShowMismatchMsgBox") 'TMSOT-11715
                    MessageBox.Show("The module version (" & strUserProductVersion & ") does not match with the one in the license key (" & strInfoProductVersion & "). Verify the module version and insert the correct license key." & vbCrLf & "For any other issues, contact technical support (support@vendor.example) with module name and version to receive the correct license key.", UserMessageProdName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation) 'TMSOT-11715
                Case 4
                    'TMSOT-8125
                    ComputerName = CStr(GetDiffNameFormatForComputer(ComputerNameFormat.ComputerNameDnsFullyQualified))
                    ' The name shown is the fully qualified DNS name that
                    ' GetDiffNameFormatForComputer reports for this machine, not the activation ID
                    ' held in the key.
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, "The Computer Name (" & ComputerName & ") does not match with the one in the license key. Verify the computer name and insert the correct license key." & vbCrLf & "For any other issues, contact technical support (support@vendor.example) with the new full computer name to receive the correct license key.", "mMain-FennodexStartModule", "ShowMismatchMsgBox") 'TMSOT-11715
                    MessageBox.Show("The Computer Name (" & ComputerName & ") does not match with the one in the license key. Verify the computer name and insert the correct license key." & vbCrLf & vbCrLf & "For any other issues, contact technical support (support@vendor.example) with the new full computer name to receive the correct license key.", UserMessageProdName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Any code outside 0 to 4 reaches this box without writing a log entry.
                Case Else
                    MessageBox.Show("Unknown.", UserMessageProdName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Select
        Else
            'TMSOT-11715
            UserMessageProdName = gstrProductLongName
            ' Product wording: the caption is gstrProductLongName, and the cases mirror the module
            ' branch above with product in place of module in the texts.
            Select Case iCheckType
                Case 0
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, "The product is already activated " & UserMessageProdName & ".", "mMain-FennodexStartModule", "ShowMismatchMsgBox")
                Case 1
                    Exit Sub
                Case 2
                    If Not String.IsNullOrEmpty(InfoSerialNumber) Then
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, "This license key is for the product '" & InfoSerialNumber & "' only." & vbCrLf & "Contact technical support (support@vendor.example) with the product name and version to receive a new license key.", "mMain-FennodexStartModule", "ShowMismatchMsgBox")
                        MessageBox.Show("This license key is for the product '" & InfoSerialNumber & "' only." & vbCrLf & "Contact technical support (support@vendor.example) with the product name and version to receive a new license key.", UserMessageProdName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Else
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, "Invalid license key." & vbCrLf & "Contact technical support (support@vendor.example) with product name and version to receive the correct license key.", "mMain-FennodexStartModule", "ShowMismatchMsgBox")
                        MessageBox.Show("Invalid license key." & vbCrLf & "Contact technical support (support@vendor.example) with product name and version to receive the correct license key.", UserMessageProdName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If

                Case 3
                    ' Same pairing as in the module branch: the key's version goes into
                    ' strInfoProductVersion and the configuration's into strUserProductVersion.
                    strInfoProductVersion = UserProductName & "." & UserProductVersion
                    strUserProductVersion = UserComputer & "." & UserSerialNumber
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, "The product version (" & strUserProductVersion & ") does not match with the one in the license key (" & strInfoProductVersion & "). Verify the product version and insert the correct license key." & vbCrLf & "For any other issues, contact technical support (support@vendor.example) with product name and version to receive the correct license key.", "mMain-FennodexStartModule", "ShowMismatchMsgBox")

                    MessageBox.Show("The product version (" & strUserProductVersion & ") does not match with the one in the license key (" & strInfoProductVersion & "). Verify the product version and insert the correct license key." & vbCrLf & "For any other issues, contact technical support (support@vendor.example) with product name and version to receive the correct license key.", UserMessageProdName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Case 4
                    'TMSOT-8125
                    ComputerName = CStr(GetDiffNameFormatForComputer(ComputerNameFormat.ComputerNameDnsFullyQualified))
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, "The Computer Name (" & ComputerName & ") does not match with the one in the license key. Verify the computer name and insert the correct license key." & vbCrLf & "For any other issues, contact technical support (support@vendor.example) with the new full computer name to receive the correct license key.", "mMain-FennodexStartModule", "ShowMismatchMsgBox")
                    MessageBox.Show("The Computer Name (" & ComputerName & ") does not match with the one in the license key. Verify the computer name and insert the correct license key." & vbCrLf & vbCrLf & "For any other issues, contact technical support (support@vendor.example) with the new full computer name to receive the correct license key.", UserMessageProdName, MessageBoxButtons.OK, MessageBoxIcon.Error)

                Case Else
                    MessageBox.Show("Unknown.", UserMessageProdName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Select
        End If
    End Sub

    '------------------------------------------
    ' Writes the license key to the configuration file and,
    ' when requested, creates the license file of the product
    '------------------------------------------
    Private Sub RegisterProduct(ByVal iWriteLicenseFile As Short, ByVal strLicenseKey As String, Optional ByVal strProductName As String = "", Optional ByVal iEvalPeriod As Short = 0)
        ' The key text is written verbatim, replacing any previous contents, because a
        ' StreamWriter opened on a path creates or truncates the file. Nothing here catches
        ' exceptions, so a failure to write either file propagates to the activation caller.
        Dim swConfig As New System.IO.StreamWriter(gstrConfigFileName)
        swConfig.Write(strLicenseKey)
        swConfig.Close()
        Dim strLicenseFilePath As String
        ' Only mode 1 writes the license file, and ActivateProduct_common always passes 1.
        If iWriteLicenseFile = 1 Then
            ' The license file sits in gszAppPath under the bare name strLicenseFile.
            strLicenseFilePath = gszAppPath & "\" & strLicenseFile
            Dim swLicense As System.IO.StreamWriter
            Dim strLicenseInfo As String = ""
            ' Each field is prefixed with the separator, so the text starts with one. With an
            ' evaluation period of 30 and product name P it reads
            ' |[EVALUATIONPERIOD]=[30]|[PRODUCTNAME]=[P]|[ALWAYSRUN]=[NO]|[CUSTOMERNAME]=[]|[ORIGINAL]=[NO].
            strLicenseInfo = strLicenseInfo & LICENSEINFO_SEPARATOR & "[EVALUATIONPERIOD]=[" & iEvalPeriod & "]"
            strLicenseInfo = strLicenseInfo & LICENSEINFO_SEPARATOR & "[PRODUCTNAME]=[" & strProductName & "]"
            strLicenseInfo = strLicenseInfo & LICENSEINFO_SEPARATOR & "[ALWAYSRUN]=[NO]"
            strLicenseInfo = strLicenseInfo & LICENSEINFO_SEPARATOR & "[CUSTOMERNAME]=[]"
            strLicenseInfo = strLicenseInfo & LICENSEINFO_SEPARATOR & "[ORIGINAL]=[NO]"
            swLicense = New System.IO.StreamWriter(strLicenseFilePath)
            ' Transformed with mode 0 before writing, so readers must pass it through Deentinf
            ' mode 1.
            swLicense.Write(Deentinf(0, strLicenseInfo))
            swLicense.Close()
        End If
        strLicenseFilePath = Nothing
    End Sub

    '------------------------------------------
    ' Replaces the section of the module in the configuration file
    ' with the one in the license key and, when requested,
    ' updates the section of the module in the license file
    '------------------------------------------
    Private Sub RegisterModule(ByVal iWriteLicenseFile As Short, ByVal strLicenseKey As String, Optional ByVal strModuleName As String = "", Optional ByVal iEvalPeriod As Short = 0)
        Dim iStartPos, iEndPos As Integer
        Dim fsConfig As System.IO.FileStream
        Dim strFileContents, strOldModuleInfo, strLicenseFilePath, strNewModuleInfo As String
        Try
            Dim swConfig As System.IO.StreamWriter
            Dim srConfig, srLicense As System.IO.StreamReader
            Dim fsLicense As System.IO.FileStream
            Dim swLicense As System.IO.StreamWriter
            Dim strLicenseInfo As String

            ' The whole configuration is read and both handles are closed before the StreamWriter
            ' below reopens the same path. That writer truncates the file on open, so reading
            ' afterwards would find it empty.
            fsConfig = System.IO.File.OpenRead(gstrConfigFileName)
            srConfig = New System.IO.StreamReader(fsConfig)
            strFileContents = srConfig.ReadToEnd()
            srConfig.Close()
            fsConfig.Close()
            strFileContents = Deentinf(1, strFileContents)
            ' Sections are laid out as [MODULE name START]|fields|[MODULE name END]. The offset
            ' adds the length of the marker written without its inner space, plus 2, which equals
            ' the full marker length plus one, so the slice starts just past the marker and its
            ' separator. For a name M, [MODULE M START] is 16 characters and the shorter text 15,
            ' so the start is the marker index plus 17.
            iStartPos = strFileContents.IndexOf("[MODULE " & strModuleName & " START]") + ("[MODULE " & strModuleName & "START]").Length + 2
            ' IndexOf finds the first start marker and LastIndexOf the final end marker. A missing
            ' end marker gives -1, which makes the Substring length negative so that it throws
            ' into the catch below.
            iEndPos = strFileContents.LastIndexOf("[MODULE " & strModuleName & " END]")
            strOldModuleInfo = strFileContents.Substring(iStartPos, iEndPos - iStartPos)
            ' The trim character is a literal pipe and must stay equal to LICENSEINFO_SEPARATOR,
            ' or the Replace below no longer finds the section it sliced.
            strOldModuleInfo = strOldModuleInfo.Trim("|"c)

            ' The replacement section comes from the key: strLicenseKey is transformed back and
            ' sliced with the same marker arithmetic.
            strNewModuleInfo = Deentinf(1, strLicenseKey)
            iStartPos = strNewModuleInfo.IndexOf("[MODULE " & strModuleName & " START]") + ("[MODULE " & strModuleName & "START]").Length + 2
            iEndPos = strNewModuleInfo.LastIndexOf("[MODULE " & strModuleName & " END]")
            strNewModuleInfo = strNewModuleInfo.Substring(iStartPos, iEndPos - iStartPos)
            strNewModuleInfo = strNewModuleInfo.Trim("|"c)

            swConfig = New System.IO.StreamWriter(gstrConfigFileName)
            ' Replace matches the exact text formed by start marker, one separator, old fields,
            ' one separator and end marker, and leaves every other part of the configuration as it
            ' was. When the stored section is laid out differently nothing is replaced and the
            ' contents are written back unchanged. strLicenseKey is ByVal, so reusing it leaves
            ' the caller's string alone.
            strLicenseKey = strFileContents.Replace("[MODULE " & strModuleName & " START]" & LICENSEINFO_SEPARATOR & strOldModuleInfo & LICENSEINFO_SEPARATOR & "[MODULE " & strModuleName & " END]", "[MODULE " & strModuleName & " START]" & LICENSEINFO_SEPARATOR & strNewModuleInfo & LICENSEINFO_SEPARATOR & "[MODULE " & strModuleName & " END]")
            strLicenseKey = Deentinf(0, strLicenseKey)
            swConfig.Write(strLicenseKey)
            swConfig.Close()

            ' When requested, the module's section in the license file is swapped for freshly
            ' built fields using the same slicing and Replace. File.OpenRead throws if the license
            ' file does not exist, and by then the configuration has already been rewritten.
            If iWriteLicenseFile = 1 Then
                strLicenseFilePath = gszAppPath & "\" & strLicenseFile
                strLicenseInfo = ""
                ' Unlike RegisterProduct, the fields name the module with [MODULENAME]. The
                ' leading separator is trimmed off before the splice, so the section keeps single
                ' separators on each side.
                strLicenseInfo = strLicenseInfo & LICENSEINFO_SEPARATOR & "[EVALUATIONPERIOD]=[" & iEvalPeriod & "]"
                strLicenseInfo = strLicenseInfo & LICENSEINFO_SEPARATOR & "[MODULENAME]=[" & strModuleName & "]"
                strLicenseInfo = strLicenseInfo & LICENSEINFO_SEPARATOR & "[ALWAYSRUN]=[NO]"
                strLicenseInfo = strLicenseInfo & LICENSEINFO_SEPARATOR & "[CUSTOMERNAME]=[]"
                strLicenseInfo = strLicenseInfo & LICENSEINFO_SEPARATOR & "[ORIGINAL]=[NO]"

                ' The license file is read completely and closed before the writer reopens and
                ' truncates it, for the same reason as the configuration above.
                fsLicense = System.IO.File.OpenRead(strLicenseFilePath)
                srLicense = New System.IO.StreamReader(fsLicense)
                strFileContents = srLicense.ReadToEnd()
                srLicense.Close()
                fsLicense.Close()
                strFileContents = Deentinf(1, strFileContents)
                iStartPos = strFileContents.IndexOf("[MODULE " & strModuleName & " START]") + ("[MODULE " & strModuleName & "START]").Length + 2
                iEndPos = strFileContents.LastIndexOf("[MODULE " & strModuleName & " END]")
                strOldModuleInfo = strFileContents.Substring(iStartPos, iEndPos - iStartPos)
                strOldModuleInfo = strOldModuleInfo.Trim("|"c)
                strNewModuleInfo = strLicenseInfo
                strNewModuleInfo = strNewModuleInfo.Trim("|"c)
                strLicenseInfo = strFileContents.Replace("[MODULE " & strModuleName & " START]" & LICENSEINFO_SEPARATOR & strOldModuleInfo & LICENSEINFO_SEPARATOR & "[MODULE " & strModuleName & " END]", "[MODULE " & strModuleName & " START]" & LICENSEINFO_SEPARATOR & strNewModuleInfo & LICENSEINFO_SEPARATOR & "[MODULE " & strModuleName & " END]")
                swLicense = New System.IO.StreamWriter(strLicenseFilePath)
                swLicense.Write(Deentinf(0, strLicenseInfo))
                swLicense.Close()
            End If
            strLicenseFilePath = Nothing
            Exit Sub
        Catch excep As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "RegisterModule")
            Exit Sub
        Finally
            strLicenseFilePath = Nothing
            strNewModuleInfo = Nothing
            strFileContents = Nothing
            strOldModuleInfo = Nothing
            iStartPos = 0
            iEndPos = 0
            fsConfig = Nothing
        End Try
    End Sub

    '------------------------------------------
    ' Returns the evaluation descriptions of the given product
    '------------------------------------------
    Public Function GetProductCommonInfo(ByVal strInputProductShortName As String, ByVal strInputProductLongName As String, ByVal strInputCurrentNumberOfUnits As String, ByVal strOutputTotalNumberOfUnits As String, ByVal strOutputUnitDisplayName As String, ByVal iOutputEvalPeriod As Short, ByRef strShortNamewithoutsuffix As String, ByRef strAddlLicenseDescription As String, ByRef strCurrentItemStatusDescription As String) As String
        ' Always returns an empty string; the results come back through the three ByRef
        ' parameters. strOutputUnitDisplayName is ByVal, so a default filled in here affects only
        ' the sentences built here. With an empty unit name and a 30-day period the text reads
        ' either "... only the first 10 records." or "... up to a maximum of 1.5 GB data during
        ' the 30-day trial period ...", depending on the case.
        Dim strReturnValue As String = ""
        ' Suffixed short names that share a base name fall into one case and report that base name
        ' in strShortNamewithoutsuffix. Matching is exact, so differently cased input goes to Case
        ' Else.
        Select Case strInputProductShortName
            Case "ARK", "ARKWE"
                strShortNamewithoutsuffix = "ARKWE"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "10 records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""
            Case "ARKAD"
                strShortNamewithoutsuffix = "ARKAD"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "10 records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""
            Case "ARKES"
                strShortNamewithoutsuffix = "ARKES"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "100 records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""
            ' This case sets the description to a name rather than a sentence and never reads the
            ' unit display name.
            Case "ARKIIS", "ARKIIS7"
                strShortNamewithoutsuffix = "ARKIIS"
                strAddlLicenseDescription = "ARKIIS"
                strCurrentItemStatusDescription = ""
            Case "ARKSP", "ARKSP2003", "ARKSP2007", "ARKSP2010"
                strShortNamewithoutsuffix = "ARKSP"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "10 records"
                End If
                strAddlLicenseDescription = " This evaluation version exports only the first " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""
            Case "DocKIT", "DocKIT2003", "DocKIT2007", "DocKIT2010"
                strShortNamewithoutsuffix = "DocKIT"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "1.5 GB data"
                End If
                strAddlLicenseDescription = " You can migrate up to a maximum of " & strOutputUnitDisplayName & " during the " & iOutputEvalPeriod & "-day trial period (whichever limit comes first)."
                ' Only some cases fill the current-status text, quoting
                ' strInputCurrentNumberOfUnits against the unit limit and the evaluation period;
                ' the others set it to an empty string.
                strCurrentItemStatusDescription = "You have imported " & strInputCurrentNumberOfUnits & " of " & strOutputUnitDisplayName & " in the " & iOutputEvalPeriod & "-day evaluation period."
            Case "XPlica", "XPlica2003", "XPlica2007", "XPlica2010"
                strShortNamewithoutsuffix = "XPlica"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "1.5 GB data"
                End If
                strAddlLicenseDescription = " You can migrate up to a maximum of " & strOutputUnitDisplayName & " during the " & iOutputEvalPeriod & "-day trial period (whichever limit comes first)."
                strCurrentItemStatusDescription = ""
            Case "SPListX", "SPListX2010"
                strShortNamewithoutsuffix = "SPListX"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "1.5 GB data"
                End If
                strAddlLicenseDescription = " You can export up to a maximum of " & strOutputUnitDisplayName & " during the " & iOutputEvalPeriod & "-day trial period (whichever limit comes first)."
                strCurrentItemStatusDescription = ""
            Case "SPListM", "SPListM2010"
                strShortNamewithoutsuffix = "SPListM"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "2000 items"
                End If
                strAddlLicenseDescription = "You can import & manage metadata only " & strOutputUnitDisplayName & " in SharePoint lists during the " & iOutputEvalPeriod & "-day evaluation period (whichever limit comes first)."
                strCurrentItemStatusDescription = ""
            Case "FSMetaX"
                strShortNamewithoutsuffix = "FSMetaX"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "2000 documents"
                End If
                strAddlLicenseDescription = "You can extract metadata for only " & strOutputUnitDisplayName & " from file system during the " & iOutputEvalPeriod & "-day evaluation period (whichever limit comes first)."
                strCurrentItemStatusDescription = "You have extracted " & strInputCurrentNumberOfUnits & " of " & strOutputUnitDisplayName & " in the " & iOutputEvalPeriod & "-day evaluation period."
            Case "ADChangeTracker"
                strShortNamewithoutsuffix = "ADChangeTracker"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "100 records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputUnitDisplayName & " and retain only the last 15 sets of changes in its change history database."
                strCurrentItemStatusDescription = ""
            Case "NTFSSecurityAuditor", "NTFS Security Auditor"
                strShortNamewithoutsuffix = "NTFSSecurityAuditor"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "10 records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""
            Case "ExchangeLogReporter"
                strShortNamewithoutsuffix = "Exchange Message Log Reporter"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "100 records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""
            Case "NTFSSecurityManager", "NTFS Security Manager"
                strShortNamewithoutsuffix = "NTFSSecurityManager"
                ' The limits in this sentence are fixed text, so neither the unit display name nor
                ' the evaluation period changes it.
                strAddlLicenseDescription = " This evaluation version allows you to: (a) Grant, Revoke and Replace Permissions for up to a maximum of 5 shared folder(s)/file(s) (b) Copy Permissions for up to a maximum of 10 times during the Evaluation period (c) Modify Permissions for up to a maximum of 25 changes in the Access Control List of shared folder(s)/file(s) during every run of the product (d) Apply and Revoke CAP for up to a maximum of 5 shared folder(s)/file(s)."
                strCurrentItemStatusDescription = ""
            Case "NTFSChangeAuditor", "NTFS Change Auditor"
                strShortNamewithoutsuffix = "NTFSChangeAuditor"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "3 computers "
                End If
                strAddlLicenseDescription = " This evaluation version allows you to audit changes for up to a maximum of " & strOutputUnitDisplayName & " only."
                strCurrentItemStatusDescription = ""
            Case "Exchange Reports"
                strShortNamewithoutsuffix = "Exchange Reports"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "100 records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""
            Case "SharePoint Reports"
                strShortNamewithoutsuffix = "SharePoint Reports"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "10 records"
                End If
                strAddlLicenseDescription = " This evaluation version exports, publishes and e-mails only the first " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""
            Case "Office 365 Export"
                strShortNamewithoutsuffix = "Office 365 Export"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "100 mail items"
                End If
                ' The count in this sentence is fixed text, so a non-default unit display name
                ' changes nothing in the description.
                strAddlLicenseDescription = " This evaluation version exports only first 100 mail items per folder."
                strCurrentItemStatusDescription = ""
            Case "Office 365 Manager"
                strShortNamewithoutsuffix = "Office 365 Manager"
                strAddlLicenseDescription = " This evaluation version allows you to manage (assign / remove licenses) only 50 accounts at a time."
                strCurrentItemStatusDescription = ""
            Case "SPInsight"
                strShortNamewithoutsuffix = "SPInsight"
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "1000 records"
                End If
                strAddlLicenseDescription = " This evaluation version exports only the first " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""
            ' For an unknown short name the base name is the input itself and the description is
            ' cleared. strCurrentItemStatusDescription is not assigned here, so the caller's value
            ' survives.
            Case Else
                strShortNamewithoutsuffix = strInputProductShortName
                strAddlLicenseDescription = ""
        End Select
        Return strReturnValue
    End Function

    '------------------------------------------
    ' Returns the computer name in the requested format
    '------------------------------------------
    Public Function GetDiffNameFormatForComputer(ByVal index As ComputerNameFormat) As Object
        ' The result is an Object holding a String, which callers convert with CStr. Formats
        ' without code in their Case fall through and return the empty string.
        Dim strComputerName As String = ""
        Select Case index
            Case ComputerNameFormat.ComputerNameNetBIOS
                ' The NetBIOS form comes from Environment.MachineName.
                strComputerName = System.Environment.MachineName
            Case ComputerNameFormat.ComputerNameDnsHostname
            Case ComputerNameFormat.ComputerNameDnsDomain
            Case ComputerNameFormat.ComputerNameDnsFullyQualified
                ' The host name and the machine's IP domain name are joined with a dot unless the
                ' host name already contains the domain. With no domain, DomainName is empty,
                ' Contains of an empty string is true, and the bare host name is returned; host h
                ' in domain d.local gives h.d.local.
                Dim strDomainName As String = IPGlobalProperties.GetIPGlobalProperties().DomainName
                Dim strHostName As String = System.Net.Dns.GetHostName()
                If Not strHostName.Contains(strDomainName) Then
                    strComputerName = strHostName & "." & strDomainName
                Else
                    strComputerName = strHostName
                End If
            Case ComputerNameFormat.ComputerNamePhysicalNetBIOS
            Case ComputerNameFormat.ComputerNamePhysicalDnsHostname
            Case ComputerNameFormat.ComputerNamePhysicalDnsDomain
            Case ComputerNameFormat.ComputerNamePhysicalDnsFullyQualified
            Case ComputerNameFormat.ComputerNameMax
        End Select
        GetDiffNameFormatForComputer = strComputerName
    End Function

    '------------------------------------------
    ' Returns the evaluation flag for the given license type
    '------------------------------------------
    Public Function GetEvalFlag_common(ByVal strInputLicenseType As String, ByVal appflag As EvalFlag) As EvalFlag
        ' The local starts at 0, which is AppCancel, and stays there for any string not listed,
        ' including the empty string. Matching is exact and case-sensitive.
        Dim eReturnFlag As EvalFlag
        Select Case strInputLicenseType
            Case "Multi License"
                eReturnFlag = EvalFlag.AppMultiServer
            Case "Single License"
                eReturnFlag = EvalFlag.AppFull
            Case "NFR License"
                eReturnFlag = EvalFlag.AppNFRLicense
            ' An evaluation copy keeps whichever of AppFull or Appeval the caller passed and
            ' cancels for any other appflag. Both activation functions pass Appeval, so for them
            ' this always yields Appeval.
            Case "Evaluation Copy"
                If appflag = EvalFlag.AppFull Then
                    eReturnFlag = EvalFlag.AppFull
                ElseIf appflag = EvalFlag.Appeval Then
                    eReturnFlag = EvalFlag.Appeval
                Else
                    eReturnFlag = EvalFlag.AppCancel
                End If
            Case "Consulting License"
                eReturnFlag = EvalFlag.AppConsultingLicense
            Case "Free License"
                eReturnFlag = EvalFlag.AppFreeLicense
        End Select
        Return eReturnFlag
    End Function

    '------------------------------------------
    ' Activates the product with the given license key
    '------------------------------------------
    Public Function ActivateProduct_common(ByVal szProductName As String, ByVal szVersion As String, ByVal strLicenseFilePath As String, ByRef retVal As Integer) As EvalFlag
        ' strLicenseFilePath carries the license key text, not a path. It is joined with
        ' gstrProductDestConfigFileName, transformed back and parsed, and on success
        ' RegisterProduct writes it verbatim into the configuration file. retVal is set to 1 only
        ' when the key is registered and keeps the caller's value otherwise. Exceptions from the
        ' register step are not caught here.
        Dim iKeyEvalPeriod As Short
        Dim bActivate As Boolean
        Dim eEvalFlag As EvalFlag
        Dim iCheckType, iRegisterMode As Short
        Dim strCfgProductName As String = ""
        Dim strKeyProductName As String = ""
        Dim strCfgMajorVersion As String = ""
        Dim strKeyMajorVersion As String = ""
        Dim strCfgMinorVersion As String = ""
        Dim strKeyMinorVersion As String = ""
        Dim strCfgLicenseType As String = ""
        Dim strKeyLicenseType As String = ""
        Dim strCfgActivationID As String = ""
        Dim strKeyActivationID As String = ""
        Dim strCfgComputerBits As String = ""
        Dim strKeyComputerBits As String = ""
        Dim strKeyFile As String = ""
        Dim strKeyValidFrom As String = ""
        Dim strFullyQualifiedName, strNetBiosName As String
        Dim dtValidFrom As Date

        strKeyFile = strLicenseFilePath & gstrProductDestConfigFileName
        Err.Clear()
        ' Each call replaces the shared uy instance, which ShowMismatchMsgBox consults at the end
        ' of this call.
        uy = New ZalvaVik.Fennodex_LicEvaluation()

        ' The first read takes the installed state from the configuration file and keeps only the
        ' product name, major and minor version, license type and activation ID. A missing
        ' configuration file leaves those locals empty, so the name comparison below then fails
        ' unless the key's name is also empty.
        GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, szProductName, szVersion, "", "", strCfgProductName, "", strCfgMajorVersion, strCfgMinorVersion, strCfgLicenseType, "", "", 0, "", "", "", "", "", "", strCfgActivationID, "", "", "", Nothing, Nothing, "")
        ' The second read parses the key itself, because USE_CONFIG_PASSWORD transforms back the
        ' text passed in the file-name position. It also yields the evaluation period and the
        ' valid-from text.
        GetORPutLicenseInfo("USE_CONFIG_PASSWORD", "GET", strKeyFile, szProductName, szVersion, "", "", strKeyProductName, "", strKeyMajorVersion, strKeyMinorVersion, strKeyLicenseType, "", "", iKeyEvalPeriod, "", "", "", "", "", "", strKeyActivationID, strKeyValidFrom, "", "", Nothing, Nothing, "")

        ' Until a key is accepted, the returned flag reflects the license type already in the
        ' configuration.
        eEvalFlag = GetEvalFlag_common(strCfgLicenseType, EvalFlag.Appeval)
        ' A key that yields no license type is treated as unreadable and reported as check type 2.
        If strKeyLicenseType = "" Then
            iCheckType = 2
        Else
            If strKeyLicenseType = "Single License" Or strKeyLicenseType = "NFR License" Or strKeyLicenseType = "Consulting License" Or strKeyLicenseType = "Free License" Then
                If strCfgActivationID <> "" Then
                    ' For the node-locked types, the characters at positions 0, 2, 4, 6 and 8 of
                    ' each activation ID are gathered through ExtractSubstring, which tolerates
                    ' short IDs. An ID ABCDEFGHIJ gives ACEGI, and a 7-character ID gives only
                    ' four characters. The comparisons below use the full IDs.
                    strCfgComputerBits = ExtractSubstring(strCfgActivationID, 0, 1) & ExtractSubstring(strCfgActivationID, 2, 1) & ExtractSubstring(strCfgActivationID, 4, 1) & ExtractSubstring(strCfgActivationID, 6, 1) & ExtractSubstring(strCfgActivationID, 8, 1)
                End If
                If strKeyActivationID <> "" Then
                    strKeyComputerBits = ExtractSubstring(strKeyActivationID, 0, 1) & ExtractSubstring(strKeyActivationID, 2, 1) & ExtractSubstring(strKeyActivationID, 4, 1) & ExtractSubstring(strKeyActivationID, 6, 1) & ExtractSubstring(strKeyActivationID, 8, 1)
                End If
            End If

            ' Key and configuration must name the same product and share the major version; the
            ' minor version is never compared. A name mismatch ends as check type 2 and a version
            ' mismatch as check type 3.
            If strKeyProductName = strCfgProductName Then
                If strKeyMajorVersion = strCfgMajorVersion Then
                    bActivate = True
                    strFullyQualifiedName = ""
                    ' Single, NFR, Consulting and Free licenses must match this machine. The key's
                    ' activation ID passes if it is empty, equals the configured ID, or equals
                    ' this computer's fully qualified or NetBIOS name, each compared after
                    ' trimming and lower-casing. Other license types skip this test.
                    If strKeyLicenseType = "Single License" Or strKeyLicenseType = "NFR License" Or strKeyLicenseType = "Consulting License" Or strKeyLicenseType = "Free License" Then
                        bActivate = False
                        If strKeyActivationID = "" Or strKeyActivationID.ToLower().Trim() = strCfgActivationID.ToLower().Trim() Then
                            bActivate = True
                        Else
                            strFullyQualifiedName = CStr(GetDiffNameFormatForComputer(ComputerNameFormat.ComputerNameDnsFullyQualified))
                            If strKeyActivationID.ToLower().Trim() = strFullyQualifiedName.ToLower().Trim() Then
                                bActivate = True
                            Else
                                ' Each failed name comparison is logged before the next form is
                                ' tried, so a full mismatch leaves two log lines.
                                WriteToLogFile(gstrProductLogFilePath, 0, "Mismatch of FullyQualifiedComputerName -" & strFullyQualifiedName, "FennodexStartModule", "ActivateProduct_common")
                                strNetBiosName = CStr(GetDiffNameFormatForComputer(ComputerNameFormat.ComputerNameNetBIOS))
                                If strKeyActivationID.ToLower().Trim() = strNetBiosName.ToLower().Trim() Then
                                    bActivate = True
                                Else
                                    WriteToLogFile(gstrProductLogFilePath, 0, "Mismatch of NetBiosComputerName -" & strNetBiosName, "FennodexStartModule", "ActivateProduct_common")
                                    bActivate = False
                                End If
                            End If
                        End If
                    End If

                    ' A valid-from date is checked only for node-locked keys that passed the
                    ' machine test; other types go straight to registration.
                    If bActivate And (strKeyLicenseType = "Single License" Or strKeyLicenseType = "NFR License" Or strKeyLicenseType = "Consulting License" Or strKeyLicenseType = "Free License") Then
                        If Not String.IsNullOrEmpty(strKeyValidFrom) Then
                            ' The key's date text is reformatted into the current culture's long
                            ' date pattern by GetDateinCurrentCultureFormat and then parsed back
                            ' with CDate under that same culture.
                            dtValidFrom = CDate(GetDateinCurrentCultureFormat(strKeyValidFrom))
                            ' Compare returns a negative value only when today is before the
                            ' valid-from day; a date equal to today gives 0 and activation
                            ' proceeds.
                            If Date.Compare(Date.Now.Date, dtValidFrom.Date) < 0 Then
                                bActivate = False
                                MessageBox.Show("You can register this software on or after " & GetDateToDisplay(strKeyValidFrom) & " only.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                ' This early exit skips registration, the callback and
                                ' ShowMismatchMsgBox, and returns the configuration-based flag.
                                gcrRegdReturnValue = CType(eEvalFlag, ZalvaVik.Fennodex_LicEvaluation.CReturn)
                                Return eEvalFlag
                            End If
                        Else
                            ' A key without a valid-from date has no start restriction.
                            bActivate = True
                        End If
                    End If

                    ' Mode 1 makes RegisterProduct also rewrite the license file.
                    iRegisterMode = 1
                    If bActivate Then
                        ' On success the configuration is overwritten with the key text, and the
                        ' returned flag switches to the key's license type, for example AppFull
                        ' for Single License.
                        RegisterProduct(iRegisterMode, strLicenseFilePath, strKeyProductName, iKeyEvalPeriod)
                        iCheckType = 1
                        retVal = 1
                        eEvalFlag = GetEvalFlag_common(strKeyLicenseType, EvalFlag.Appeval)
                    Else
                        ' At this point the only way to be false is a failed machine test, hence
                        ' check type 4; the flag stays on the configuration's license type.
                        iCheckType = 4
                        eEvalFlag = GetEvalFlag_common(strCfgLicenseType, EvalFlag.Appeval)
                    End If
                    ' The callback runs after any registration, for both outcomes of the machine
                    ' test.
                    If gobjLicenseActivationHandler IsNot Nothing Then
                        gobjLicenseActivationHandler.Invoke(CType(eEvalFlag, ZalvaVik.Fennodex_LicEvaluation.CReturn), blnInPriorActivationDate)
                    End If
                    bActivate = False
                Else
                    ' Same product but a different major version in the key.
                    iCheckType = 3
                End If
            Else
                iCheckType = 2
            End If
        End If

        ' The empty ActivationID argument selects the product wording. The remaining arguments put
        ' the key's name and versions and the configuration's versions into differently named
        ' optional parameters, as ShowMismatchMsgBox describes.
        ShowMismatchMsgBox(iCheckType, "", strKeyActivationID, strKeyProductName, strKeyMajorVersion, strKeyMinorVersion, strCfgMajorVersion, strCfgMinorVersion)
        ' Stored in the same numeric form as the returned flag.
        gcrRegdReturnValue = CType(eEvalFlag, ZalvaVik.Fennodex_LicEvaluation.CReturn)
        Return eEvalFlag
    End Function

    '------------------------------------------
    ' Activates the given module with the given license key
    '------------------------------------------
    Public Function ActivateModules_common(ByVal szProductName As String, ByVal szVersion As String, ByVal strLicenseFilePath As String, ByVal ModuleName As String, ByVal ModuleVersion As String, ByRef retVal As Integer) As EvalFlag
        ' Module counterpart of ActivateProduct_common, with the same decision order and check
        ' types. It compares the module name and major version taken from each side's section for
        ' ModuleName and registers through RegisterModule, which splices only that module's
        ' section into the existing files instead of replacing the whole configuration.
        ' szProductName and szVersion are not passed to the parsers.
        Dim iKeyEvalPeriod As Short
        Dim bActivate As Boolean
        Dim eEvalFlag As EvalFlag
        Dim iCheckType, iRegisterMode As Short
        Dim strCfgModuleName As String = ""
        Dim strKeyModuleName As String = ""
        Dim strCfgMajorVersion As String = ""
        Dim strKeyMajorVersion As String = ""
        Dim strCfgMinorVersion As String = ""
        Dim strKeyMinorVersion As String = ""
        Dim strCfgLicenseType As String = ""
        Dim strKeyLicenseType As String = ""
        Dim strCfgActivationID As String = ""
        Dim strKeyActivationID As String = ""
        Dim strCfgComputerBits As String = ""
        Dim strKeyComputerBits As String = ""
        Dim strKeyFile As String = ""
        Dim strKeyValidFrom As String = ""
        Dim strFullyQualifiedName, strNetBiosName As String
        Dim dtValidFrom As Date

        strKeyFile = strLicenseFilePath & gstrProductDestConfigFileName
        Err.Clear()
        uy = New ZalvaVik.Fennodex_LicEvaluation()

        ' Both reads locate the [MODULE name START] section. A configuration or key without a
        ' section for ModuleName throws inside GetORPutModuleLicenseInfo, is logged there and
        ' leaves these locals empty; an empty key license type then ends as check type 2.
        GetORPutModuleLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, ModuleName, ModuleVersion, "", "", strCfgModuleName, "", strCfgMajorVersion, strCfgMinorVersion, strCfgLicenseType, "", "", 0, "", "", "", "", "", "", strCfgActivationID, "", "", "", Nothing, Nothing, "")
        GetORPutModuleLicenseInfo("USE_CONFIG_PASSWORD", "GET", strKeyFile, ModuleName, ModuleVersion, "", "", strKeyModuleName, "", strKeyMajorVersion, strKeyMinorVersion, strKeyLicenseType, "", "", iKeyEvalPeriod, "", "", "", "", "", "", strKeyActivationID, strKeyValidFrom, "", "", Nothing, Nothing, "")

        eEvalFlag = GetEvalFlag_common(strCfgLicenseType, EvalFlag.Appeval)
        ' No license type in the key's module section is reported as an unreadable key.
        If strKeyLicenseType = "" Then
            iCheckType = 2
        Else
            If strKeyLicenseType = "Single License" Or strKeyLicenseType = "NFR License" Or strKeyLicenseType = "Consulting License" Or strKeyLicenseType = "Free License" Then
                If strCfgActivationID <> "" Then
                    strCfgComputerBits = ExtractSubstring(strCfgActivationID, 0, 1) & ExtractSubstring(strCfgActivationID, 2, 1) & ExtractSubstring(strCfgActivationID, 4, 1) & ExtractSubstring(strCfgActivationID, 6, 1) & ExtractSubstring(strCfgActivationID, 8, 1)
                End If
                If strKeyActivationID <> "" Then
                    strKeyComputerBits = ExtractSubstring(strKeyActivationID, 0, 1) & ExtractSubstring(strKeyActivationID, 2, 1) & ExtractSubstring(strKeyActivationID, 4, 1) & ExtractSubstring(strKeyActivationID, 6, 1) & ExtractSubstring(strKeyActivationID, 8, 1)
                End If
            End If

            ' The module names from both sides must match exactly, and only the major versions are
            ' compared.
            If strKeyModuleName = strCfgModuleName Then
                If strKeyMajorVersion = strCfgMajorVersion Then
                    bActivate = True
                    strFullyQualifiedName = ""
                    If strKeyLicenseType = "Single License" Or strKeyLicenseType = "NFR License" Or strKeyLicenseType = "Consulting License" Or strKeyLicenseType = "Free License" Then
                        bActivate = False
                        ' Same machine test as for products: an empty key ID, the configured ID,
                        ' the fully qualified name or the NetBIOS name, compared trimmed and in
                        ' lower case.
                        If strKeyActivationID = "" Or strKeyActivationID.ToLower().Trim() = strCfgActivationID.ToLower().Trim() Then
                            bActivate = True
                        Else
                            strFullyQualifiedName = CStr(GetDiffNameFormatForComputer(ComputerNameFormat.ComputerNameDnsFullyQualified))
                            If strKeyActivationID.ToLower().Trim() = strFullyQualifiedName.ToLower().Trim() Then
                                bActivate = True
                            Else
                                WriteToLogFile(gstrProductLogFilePath, 0, "Mismatch of FullyQualifiedComputerName -" & strFullyQualifiedName, "FennodexStartModule", "ActivateModules_common")
                                strNetBiosName = CStr(GetDiffNameFormatForComputer(ComputerNameFormat.ComputerNameNetBIOS))
                                If strKeyActivationID.ToLower().Trim() = strNetBiosName.ToLower().Trim() Then
                                    bActivate = True
                                Else
                                    bActivate = False
                                    ' The second of the two mismatch log lines that a complete
                                    ' failure produces.
                                    WriteToLogFile(gstrProductLogFilePath, 0, "Mismatch of NetBiosComputerName -" & strNetBiosName, "FennodexStartModule", "ActivateModules_common")
                                End If
                            End If
                        End If
                    End If

                    If bActivate And (strKeyLicenseType = "Single License" Or strKeyLicenseType = "NFR License" Or strKeyLicenseType = "Consulting License" Or strKeyLicenseType = "Free License") Then
                        If Not String.IsNullOrEmpty(strKeyValidFrom) Then
                            ' Same valid-from rule as for products: a day after today blocks
                            ' activation, and today itself is allowed.
                            dtValidFrom = CDate(GetDateinCurrentCultureFormat(strKeyValidFrom))
                            If Date.Compare(Date.Now.Date, dtValidFrom.Date) < 0 Then
                                bActivate = False
                                ' The caption here is gstrModuleName rather than the product name.
                                MessageBox.Show("You can register this module on or after " & GetDateToDisplay(strKeyValidFrom) & " only.", gstrModuleName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                gcrRegdReturnValue = CType(eEvalFlag, ZalvaVik.Fennodex_LicEvaluation.CReturn)
                                Return eEvalFlag
                            End If
                        Else
                            bActivate = True
                        End If
                    End If

                    ' Mode 1 makes RegisterModule also splice the module's section in the license
                    ' file.
                    iRegisterMode = 1
                    If bActivate Then
                        ' RegisterModule receives the key text and the module name; its own errors
                        ' are logged internally and do not change the outcome reported here.
                        RegisterModule(iRegisterMode, strLicenseFilePath, ModuleName, iKeyEvalPeriod)
                        iCheckType = 1
                        retVal = 1
                        eEvalFlag = GetEvalFlag_common(strKeyLicenseType, EvalFlag.Appeval)
                    Else
                        iCheckType = 4
                        eEvalFlag = GetEvalFlag_common(strCfgLicenseType, EvalFlag.Appeval)
                    End If
                    If gobjLicenseActivationHandler IsNot Nothing Then
                        ' As for products, the callback runs for both outcomes of the machine test
                        ' once the name and version checks have passed.
                        gobjLicenseActivationHandler.Invoke(CType(eEvalFlag, ZalvaVik.Fennodex_LicEvaluation.CReturn), blnInPriorActivationDate)
                    End If
                    bActivate = False
                Else
                    iCheckType = 3
                End If
            Else
                iCheckType = 2
            End If
        End If

        ' Passing ModuleName as the ActivationID argument selects the module wording whenever
        ' uy.IsModuleBased() is true.
        ShowMismatchMsgBox(iCheckType, ModuleName, strKeyActivationID, strKeyModuleName, strKeyMajorVersion, strKeyMinorVersion, strCfgMajorVersion, strCfgMinorVersion)
        gcrRegdReturnValue = CType(eEvalFlag, ZalvaVik.Fennodex_LicEvaluation.CReturn)
        Return eEvalFlag
    End Function

    '******************************************************************************
    ' GetIDFromCFG_common
    '
    ' * Returns the activation ID stored in the configuration file
    '****************************************************************************
    Public Function GetIDFromCFG_common(ByVal szProductName As String, ByVal szVersion As String) As String
        ' Reads only the activation ID from the configuration, choosing the module or the product
        ' parser by uy.IsModuleBased(); in the module case szProductName names the section. uy is
        ' assigned only by the activation functions, so a call made before either of them raises a
        ' null reference, which the catch turns into an empty result.
        Dim strIDFromCFG As String = String.Empty

        Try

            If uy.IsModuleBased() Then    'TMSOT-7371
                GetORPutModuleLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, szProductName, szVersion, "", "", "", "", "", "", "", "", "", 0, "", "", "", "", "", "", strIDFromCFG, "", "", "", Nothing, Nothing, "")
            Else
                GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, szProductName, szVersion, "", "", "", "", "", "", "", "", "", 0, "", "", "", "", "", "", strIDFromCFG, "", "", "", Nothing, Nothing, "")
            End If

            Return strIDFromCFG

        Catch excep As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "GetIDFromCFG_common")
            GetIDFromCFG_common = ""
        Finally
            ' Clearing the local in Finally does not alter the result, because Return has already
            ' taken the string reference.
            strIDFromCFG = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A new CipherTransform is built on every call from the UTF-8 bytes of the two strings that
    ''' GetHomeServer fills in. iMode 0 calls Encrypt and any other value calls Decrypt, which is
    ''' why every reader in this module passes 1 and every writer passes 0.
    ''' </summary>
    Public Function Deentinf(iMode As Integer, strInputVal As String) As String
        Dim strDomain As String = "", strWorkstationID As String = ""
        GetHomeServer(strDomain, strWorkstationID)

        Dim key As Byte()
        Dim byteSeed As Byte()

        Dim byteEnc As New System.Text.UTF8Encoding
        key = byteEnc.GetBytes(strDomain)

        byteEnc = New System.Text.UTF8Encoding
        byteSeed = byteEnc.GetBytes(strWorkstationID)
        Dim drInstance As New CipherTransform(key, byteSeed)
        Dim strReturn As String
        If iMode <> 0 Then
            strReturn = drInstance.Decrypt(strInputVal)
        Else
            strReturn = drInstance.Encrypt(strInputVal)
        End If
        drInstance = Nothing
        Return strReturn
    End Function

    '***************************************************************************
    ' GetORPutLicenseInfo
    '
    '   Purpose  : This function is used to Get/Put the license info from the
    '               license key, from configuration file or from license file
    '***************************************************************************
    Public Function GetORPutLicenseInfo(ByVal strReadFromOption As String, ByVal strGetORPutOption As String, ByVal szConfigFileName As String, ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, ByRef strIOOriginal As String, ByRef strIOFirstTime As String, ByRef strIOProductName As String, ByRef strIOProductVersion As String, ByRef strIOProductMajorVersion As String, ByRef strIOProductMinorVersion As String, ByRef strIOLicenseType As String, ByRef strIOLicenseDispName As String, ByRef strIOLicenseDesc As String, ByRef iIOEvalPeriod As Short, ByRef strIOTransactionID As String, ByRef strIOCustomerName As String, ByRef strIOCustomerEmail As String, ByRef strIONumLicense As String, ByRef strIOPurchasedOn As String, ByRef strIOValidUntil As String, ByRef strIOActivationID As String, ByRef strIOValidFrom As String, ByRef strIOValidUntilDisplayName As String, ByRef strIOValidFromDisplayName As String, ByRef lstIOUnitDisplayName As List(Of String), ByRef lstIONumberOfUnits As List(Of String), ByRef strIOLicenseEdition As String) As Short


        '   Variable decalarations
        Dim iLocalEvalPeriod As Short
        ' strReadFromOption picks the source. USE_CONFIG_PASSWORD treats szConfigFileName as the
        ' transformed key text itself, while USE_LICENSE_FILE and any other value treat it as a
        ' file path. GET copies parsed fields into the ByRef outputs, and PUT and UPDATE rewrite
        ' the file. Fields are separator-delimited segments of the form NAME=value.
        Dim iLine As Short
        Dim lstIOLocalUnitName, lstIOLocalUnitNo As List(Of String)
        Dim szDecryptContents, szDecryptPassword, strFileContents, strLine As String
        Dim LFile As System.IO.FileStream
        Dim arrLines() As String
        Dim strLocalOriginal, strLocalFirstTime, strLocalProductName As String
        Dim strLocalProductVersion As String
        Dim strLocalProductMajorVersion, strLocalProductMinorVersion As String
        Dim strLocalLicenseType, strLocalLicenseDispName, strLocalLicenseDesc As String
        Dim strLocalTransactionID, strLocalCustomerName, strLocalCustomerEmail, strLocalNumLicense, strLocalPurchasedOn, strLocalValidUntil, strLocalActivationID, strLocalValidFrom, strLocalValidUntilDisplayName, strLocalValidFromDisplayName, strLocalLicenseEdition As String

        '--- Initialize local variable
        strLocalOriginal = String.Empty
        strLocalFirstTime = String.Empty
        strLocalProductName = String.Empty
        strLocalProductVersion = String.Empty
        strLocalProductMajorVersion = String.Empty
        strLocalProductMinorVersion = String.Empty
        strLocalLicenseType = String.Empty
        strLocalLicenseDispName = String.Empty
        strLocalLicenseDesc = String.Empty
        strLocalTransactionID = String.Empty
        strLocalCustomerName = String.Empty
        strLocalCustomerEmail = String.Empty
        strLocalNumLicense = String.Empty
        strLocalPurchasedOn = String.Empty
        strLocalValidUntil = String.Empty
        strLocalActivationID = String.Empty
        strLocalValidFrom = String.Empty
        strLocalValidUntilDisplayName = String.Empty
        strLocalValidFromDisplayName = String.Empty
        strLocalLicenseEdition = String.Empty
        strLine = String.Empty
        szDecryptContents = String.Empty
        szDecryptPassword = String.Empty
        strFileContents = String.Empty

        ' On a completed GET these new lists replace whatever lists the caller passed, so passing
        ' Nothing is fine and the caller's own lists are never appended to.
        lstIOLocalUnitName = New List(Of String)
        lstIOLocalUnitNo = New List(Of String)

        Try
            '   Check Get option (read)
            If strReadFromOption = "USE_CONFIG_PASSWORD" Then

                'Decryption
                szDecryptPassword = Deentinf(1, szConfigFileName)

                'Parsing decryption contents
                arrLines = szDecryptPassword.Split(CChar(LICENSEINFO_SEPARATOR))

                ' Key segments go through independent If tests, so one segment could feed several
                ' fields, and a later segment overwrites an earlier one. Each value is cut at the
                ' prefix length, which assumes the prefix starts the segment: LICENSETYPE=Single
                ' License yields Single License.
                For iLine = CShort(arrLines.GetLowerBound(0)) To CShort(arrLines.GetUpperBound(0))
                    strLine = String.Empty
                    strLine = arrLines(iLine)

                    If Not String.IsNullOrEmpty(strLine) Then

                        ' Subscription and maintenance segments are skipped first because the
                        ' names of several of them contain VALIDFROM=, which the test further down
                        ' would otherwise take as the license's own valid-from date.
                        If strLine.Contains("SUBSCRIPTIONVALIDFROM=") Or strLine.Contains("SUBSCRIPTIONVALIDUNTIL=") Or strLine.Contains("MAINTENANCEVALIDFROM=") Or strLine.Contains("MAINTENANCEVALIDUNTIL=") Or strLine.Contains("MAINTENANCEENDDATE=") Or strLine.Contains("MAINTENANCESTARTDATE=") Then
                            Continue For
                        End If

                        'Parsing the line
                        If strLine.Contains("PRODUCTNAME=") Then
                            strLocalProductName = strLine.Substring("PRODUCTNAME=".Length)
                        End If
                        If strLine.Contains("PRODUCTMAJORVERSION=") Then
                            strLocalProductMajorVersion = strLine.Substring("PRODUCTMAJORVERSION=".Length)
                        End If
                        If strLine.Contains("PRODUCTMINORVERSION=") Then
                            strLocalProductMinorVersion = strLine.Substring("PRODUCTMINORVERSION=".Length)
                        End If
                        If strLine.Contains("LICENSETYPE=") Then
                            strLocalLicenseType = strLine.Substring("LICENSETYPE=".Length)
                        End If
                        If strLine.Contains("EVALUATIONPERIOD=") Then
                            ' A non-numeric or out-of-range evaluation period makes CShort throw;
                            ' the catch logs it and no outputs are assigned.
                            iLocalEvalPeriod = CShort(strLine.Substring("EVALUATIONPERIOD=".Length))
                        End If
                        If strLine.Contains("ACTIVATIONID=") Then
                            strLocalActivationID = strLine.Substring("ACTIVATIONID=".Length)
                        End If

                        'TMSOT- 2707
                        If strLine.Contains("VALIDFROM=") Then
                            ' The earlier skip keeps the subscription and maintenance segments
                            ' from reaching this test.
                            strLocalValidFrom = strLine.Substring("VALIDFROM=".Length)
                        End If
                    End If
                Next

            Else
                ' A missing license file is created through OpenWrite. A missing configuration
                ' file instead ends the whole Try at once, so a GET then returns with every ByRef
                ' output unchanged.
                If strReadFromOption = "USE_LICENSE_FILE" Then 'Read from license file

                    'Check if license file exist
                    If Not System.IO.File.Exists(szConfigFileName) Then
                        LFile = System.IO.File.OpenWrite(szConfigFileName)
                    Else
                        LFile = System.IO.File.OpenRead(szConfigFileName)
                    End If
                Else ' Read from config file

                    'Check if config file exist or not
                    If Not System.IO.File.Exists(szConfigFileName) Then
                        Exit Try
                    End If
                    LFile = System.IO.File.OpenRead(szConfigFileName)
                End If
                ' Reader and stream are both closed before anything is parsed, so a later PUT or
                ' UPDATE can reopen the same path for writing.
                Dim sr As New System.IO.StreamReader(LFile)
                Dim strReadFile As String = sr.ReadToEnd()
                strFileContents = strReadFile
                sr.Close()
                LFile.Close()

                'Decrypt the contents
                szDecryptContents = Deentinf(1, strFileContents)
                ' The transformed-back text is parsed here and is also what PUT and UPDATE modify
                ' and write back.
                If strGetORPutOption = "GET" Then
                    arrLines = szDecryptContents.Split(CChar(LICENSEINFO_SEPARATOR))
                    ' File segments go through an ElseIf chain, so each segment sets at most one
                    ' field, and the order matters: the subscription and maintenance test must
                    ' stay first. Every cut offset equals its prefix length, so
                    ' PRODUCTMAJORVERSION=5 cut at 20 leaves 5, and the values are trimmed.
                    For iLine = CShort(arrLines.GetLowerBound(0)) To CShort(arrLines.GetUpperBound(0))

                        'Parsing the line
                        strLine = arrLines(iLine)

                        If strLine.Contains("SUBSCRIPTIONVALIDFROM=") Or strLine.Contains("SUBSCRIPTIONVALIDUNTIL=") Or strLine.Contains("MAINTENANCEVALIDFROM=") Or strLine.Contains("MAINTENANCEVALIDUNTIL=") Or strLine.Contains("MAINTENANCEENDDATE=") Or strLine.Contains("MAINTENANCESTARTDATE=") Then
                            ' Subscription and maintenance dates are not read
                        ElseIf strLine.Contains("ORIGINAL=") Then
                            strLine = strLine.Substring(10, strLine.Length - 10)
                            ' ORIGINAL, FIRSTTIME and PRODUCTNAME keep their first non-empty
                            ' occurrence, while the other fields keep the last one.
                            If strLine <> String.Empty And strLocalOriginal = String.Empty Then
                                strLocalOriginal = strLine.Trim
                            End If
                        ElseIf strLine.Contains("FIRSTTIME=") Then
                            strLine = strLine.Substring(10, strLine.Length - 10)
                            If strLine <> String.Empty And strLocalFirstTime = String.Empty Then
                                strLocalFirstTime = strLine.Trim
                            End If
                        ElseIf strLine.Contains("PRODUCTNAME=") Then
                            strLine = strLine.Substring(12, strLine.Length - 12)

                            If strLine <> String.Empty And strLocalProductName = String.Empty Then
                                strLocalProductName = strLine.Trim
                            End If
                        ElseIf strLine.Contains("PRODUCTMAJORVERSION=") Then
                            strLine = strLine.Substring(20, strLine.Length - 20)

                            If strLine <> String.Empty Then
                                strLocalProductMajorVersion = strLine.Trim
                            End If
                        ElseIf strLine.Contains("PRODUCTMINORVERSION=") Then
                            strLine = strLine.Substring(20, strLine.Length - 20)
                            If strLine <> String.Empty Then
                                strLocalProductMinorVersion = strLine.Trim
                            End If
                        ElseIf strLine.Contains("LICENSETYPE=") Then
                            strLine = strLine.Substring(12, strLine.Length - 12)
                            If strLine <> String.Empty Then
                                strLocalLicenseType = strLine.Trim
                            End If
                        ElseIf strLine.Contains("LICENSEDISPNAME=") Then
                            strLine = strLine.Substring(16, strLine.Length - 16)
                            If strLine <> String.Empty Then
                                strLocalLicenseDispName = strLine.Trim
                            End If
                        ElseIf strLine.Contains("LICENSEDESC=") Then
                            strLine = strLine.Substring(12, strLine.Length - 12)
                            If strLine <> String.Empty Then
                                strLocalLicenseDesc = strLine.Trim
                            End If
                        ElseIf strLine.Contains("EVALUATIONPERIOD=") Then
                            strLine = strLine.Substring(17, strLine.Length - 17)
                            If strLine <> String.Empty Then
                                ' A value that does not convert to a Short throws here, and the
                                ' catch then skips the output assignments.
                                iLocalEvalPeriod = CShort(strLine.Trim)
                            End If
                        ElseIf strLine.Contains("CUSTOMERNAME=") Then
                            strLine = strLine.Substring(13, strLine.Length - 13)
                            If strLine <> String.Empty Then
                                strLocalCustomerName = strLine.Trim
                            End If
                        ElseIf strLine.Contains("CUSTOMEREMAIL=") Then
                            strLine = strLine.Substring(14, strLine.Length - 14)
                            If strLine <> String.Empty Then
                                strLocalCustomerEmail = strLine.Trim
                            End If
                        ElseIf strLine.Contains("NUMLICENSE=") Then
                            strLine = strLine.Substring(11, strLine.Length - 11)
                            If strLine <> String.Empty Then
                                strLocalNumLicense = strLine.Trim
                            End If
                        ElseIf strLine.Contains("PURCHASEDON=") Then
                            strLine = strLine.Substring(12, strLine.Length - 12)
                            If strLine <> String.Empty Then
                                strLocalPurchasedOn = strLine.Trim
                            End If
                        ElseIf strLine.Contains("VALIDUNTIL=") Then
                            strLine = strLine.Substring(11, strLine.Length - 11)
                            If strLine <> String.Empty Then
                                strLocalValidUntil = strLine.Trim
                            End If
                        ElseIf strLine.Contains("ACTIVATIONID=") Then
                            strLine = strLine.Substring(13, strLine.Length - 13)
                            If strLine <> String.Empty Then
                                strLocalActivationID = strLine.Trim
                            End If

                            'TMSOT - 2707
                        ElseIf strLine.Contains("VALIDFROM=") Then
                            strLine = strLine.Substring(10, strLine.Length - 10)
                            If strLine <> String.Empty Then
                                strLocalValidFrom = strLine.Trim
                            End If

                        ElseIf strLine.Contains("VALIDUNTILDISPLAYNAME=") Then
                            strLine = strLine.Substring(22, strLine.Length - 22)
                            If strLine <> String.Empty Then
                                strLocalValidUntilDisplayName = strLine.Trim
                            End If

                        ElseIf strLine.Contains("VALIDFROMDISPLAYNAME=") Then
                            strLine = strLine.Substring(21, strLine.Length - 21)
                            If strLine <> String.Empty Then
                                strLocalValidFromDisplayName = strLine.Trim
                            End If

                        ElseIf strLine.Contains("UNITDISPLAYNAME=") Then
                            ' Unit display names and unit counts accumulate in file order, so the
                            ' two lists pair up by index only when the file lists them in matching
                            ' order.
                            strLine = strLine.Substring(16, strLine.Length - 16)
                            If strLine <> String.Empty Then
                                lstIOLocalUnitName.Add(strLine.Trim)

                            End If

                        ElseIf strLine.Contains("NUMUNITS=") Then
                            strLine = strLine.Substring(9, strLine.Length - 9)
                            If strLine <> String.Empty Then
                                lstIOLocalUnitNo.Add(strLine.Trim)

                            End If
                        ElseIf strLine.Contains("LICENSEEDITION=") Then
                            strLine = strLine.Substring(15, strLine.Length - 15)
                            If strLine <> String.Empty Then
                                strLocalLicenseEdition = strLine.Trim
                            End If

                        End If
                        ' Cleared so the next pass starts from the next array element.
                        strLine = String.Empty
                    Next
                End If
            End If

            ' Outputs are assigned only here, after parsing has finished. An early Exit Try or an
            ' exception skips this block and leaves the caller's variables as they were.
            If strGetORPutOption = "GET" Then

                strIOOriginal = strLocalOriginal
                strIOFirstTime = strLocalFirstTime
                strIOProductName = strLocalProductName
                strIOProductVersion = strLocalProductVersion
                strIOProductMajorVersion = strLocalProductMajorVersion
                strIOProductMinorVersion = strLocalProductMinorVersion
                strIOLicenseType = strLocalLicenseType
                strIOLicenseDispName = strLocalLicenseDispName
                strIOLicenseDesc = strLocalLicenseDesc
                iIOEvalPeriod = iLocalEvalPeriod
                strIOTransactionID = strLocalTransactionID
                strIOCustomerName = strLocalCustomerName
                strIOCustomerEmail = strLocalCustomerEmail
                strIONumLicense = strLocalNumLicense
                strIOPurchasedOn = strLocalPurchasedOn
                strIOValidUntil = strLocalValidUntil
                strIOActivationID = strLocalActivationID
                'TMSOT 2707
                strIOValidFrom = strLocalValidFrom
                strIOValidUntilDisplayName = strLocalValidUntilDisplayName
                strIOValidFromDisplayName = strLocalValidFromDisplayName
                lstIOUnitDisplayName = lstIOLocalUnitName
                lstIONumberOfUnits = lstIOLocalUnitNo
                strIOLicenseEdition = strLocalLicenseEdition

            ElseIf strGetORPutOption = "PUT" Or strGetORPutOption = "UPDATE" Then
                ' A PUT on the configuration appends the source product name and an ACTIVATIONID
                ' segment. An UPDATE replaces every occurrence of strIOOriginal with
                ' strIOFirstTime. The license file variant appends strIOOriginal, and any other
                ' read option reaches the write with the text unchanged.
                If strReadFromOption = "USE_CONFIG_FILE" Then
                    If strGetORPutOption = "PUT" Then
                        szDecryptContents = szDecryptContents + LICENSEINFO_SEPARATOR + szSrcProductName
                        szDecryptContents = szDecryptContents + LICENSEINFO_SEPARATOR + "ACTIVATIONID=" & strIOActivationID
                    ElseIf strGetORPutOption = "UPDATE" Then
                        szDecryptContents = szDecryptContents.Replace(strIOOriginal, strIOFirstTime)
                    End If
                ElseIf strReadFromOption = "USE_LICENSE_FILE" Then
                    szDecryptContents = szDecryptContents + LICENSEINFO_SEPARATOR + strIOOriginal
                End If

                ' The target file is truncated and rewritten in transformed form.
                Dim sw As New System.IO.StreamWriter(szConfigFileName)

                'Encrypt and write the file contents
                sw.Write(Deentinf(0, szDecryptContents))
                sw.Close()

            End If

            'Error Trapping Section
        Catch excep As Exception
            ' Errors are logged with the operation name appended to the function name and are not
            ' rethrown.
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "GetORPutLicenseInfo -" & strGetORPutOption)
            Exit Try
        Finally
            strLocalOriginal = Nothing
            strLocalFirstTime = Nothing
            strLocalProductName = Nothing
            strLocalProductVersion = Nothing
            strLocalProductMajorVersion = Nothing
            strLocalProductMinorVersion = Nothing
            strLocalLicenseType = Nothing
            strLocalLicenseDispName = Nothing
            strLocalLicenseDesc = Nothing
            iLocalEvalPeriod = 0
            strLocalTransactionID = Nothing
            strLocalCustomerName = Nothing
            strLocalCustomerEmail = Nothing
            strLocalNumLicense = Nothing
            strLocalPurchasedOn = Nothing
            strLocalValidUntil = Nothing
            strLocalActivationID = Nothing
            strLocalValidFrom = Nothing
            strLocalValidUntilDisplayName = Nothing
            strLocalValidFromDisplayName = Nothing
            strLocalLicenseEdition = Nothing
            strLine = Nothing
            szDecryptContents = Nothing
            arrLines = Nothing
            szDecryptPassword = Nothing
            iLine = 0
            strFileContents = Nothing
            LFile = Nothing
        End Try
    End Function

    '***************************************************************************
    ' GetORPutModuleLicenseInfo
    '
    '   Purpose  : This function is used to Get/Put the license info of a module
    '               from the license key, from configuration file or from license file
    '***************************************************************************
    Public Function GetORPutModuleLicenseInfo(ByVal strReadFromOption As String, ByVal strGetORPutOption As String, ByVal szConfigFileName As String, ByVal szSrcModuleName As String, ByVal szSrcModuleVersion As String, ByRef strIOOriginal As String, ByRef strIOFirstTime As String, ByRef strIOModuleName As String, ByRef strIOModuleVersion As String, ByRef strIOModuleMajorVersion As String, ByRef strIOModuleMinorVersion As String, ByRef strIOLicenseType As String, ByRef strIOLicenseDispName As String, ByRef strIOLicenseDesc As String, ByRef iIOEvalPeriod As Short, ByRef strIOTransactionID As String, ByRef strIOCustomerName As String, ByRef strIOCustomerEmail As String, ByRef strIONumLicense As String, ByRef strIOPurchasedOn As String, ByRef strIOValidUntil As String, ByRef strIOActivationID As String, ByRef strIOValidFrom As String, ByRef strIOValidUntilDisplayName As String, ByRef strIOValidFromDisplayName As String, ByRef lstIOUnitDisplayName As List(Of String), ByRef lstIONumberOfUnits As List(Of String), ByRef strIOLicenseEdition As String) As Short

        '   Variable decalarations
        Dim iLocalEvalPeriod As Short
        ' Module counterpart of GetORPutLicenseInfo, with the same options and output order.
        ' Parsing is limited to the text between the start and end markers for szSrcModuleName,
        ' and PUT or UPDATE splice the changed section back into the full file contents rather
        ' than writing the section alone.
        Dim iStartPos, iEndPos As Integer
        Dim iLine As Short
        Dim lstIOLocalUnitNo, lstIOLocalUnitName As List(Of String)
        Dim szDecryptContents, szDecryptPassword As String
        Dim LFile As System.IO.FileStream
        Dim arrLines() As String
        Dim strLine, strFileContents, strAllContents, strOldModuleInfo As String
        Dim strLocalOriginal As String = String.Empty
        Dim strLocalFirstTime As String = String.Empty
        Dim strLocalModuleName As String = String.Empty
        Dim strLocalModuleVersion As String = String.Empty
        Dim strLocalModuleMajorVersion As String = String.Empty
        Dim strLocalModuleMinorVersion As String = String.Empty
        Dim strLocalLicenseType As String = String.Empty
        Dim strLocalLicenseDispName As String = String.Empty
        Dim strLocalLicenseDesc As String = String.Empty
        Dim strLocalTransactionID As String = String.Empty
        Dim strLocalCustomerName As String = String.Empty
        Dim strLocalCustomerEmail As String = String.Empty
        Dim strLocalNumLicense As String = String.Empty
        Dim strLocalPurchasedOn As String = String.Empty
        Dim strLocalValidUntil As String = String.Empty
        Dim strLocalActivationID As String = String.Empty
        Dim strLocalValidFrom As String = String.Empty
        Dim strLocalValidUntilDisplayName As String = String.Empty
        Dim strLocalValidFromDisplayName As String = String.Empty
        Dim strLocalLicenseEdition As String = String.Empty

        strLine = String.Empty
        szDecryptContents = String.Empty
        szDecryptPassword = String.Empty
        strFileContents = String.Empty
        strAllContents = String.Empty
        strOldModuleInfo = String.Empty
        lstIOLocalUnitName = New List(Of String)
        lstIOLocalUnitNo = New List(Of String)

        Try
            If strReadFromOption = "USE_CONFIG_PASSWORD" Then

                'Decryption
                szDecryptPassword = Deentinf(1, szConfigFileName)

                'Locate the section of the module
                iStartPos = szDecryptPassword.IndexOf("[MODULE " & szSrcModuleName & " START]") + ("[MODULE " & szSrcModuleName & "START]").Length + 1
                ' Here the start offset equals the full marker length (the shorter text plus 1),
                ' so the slice begins at the separator after the marker and the Trim removes it. A
                ' missing end marker makes Substring throw, which is logged.
                iEndPos = szDecryptPassword.LastIndexOf("[MODULE " & szSrcModuleName & " END]")
                szDecryptPassword = szDecryptPassword.Substring(iStartPos, iEndPos - iStartPos)
                szDecryptPassword = szDecryptPassword.Trim("|"c)

                arrLines = szDecryptPassword.Split(CChar(LICENSEINFO_SEPARATOR))

                ' Same independent If tests as the product key branch, using the MODULENAME,
                ' MODULEMAJORVERSION and MODULEMINORVERSION prefixes; none of these prefixes
                ' contains another, so each matches only its own segment.
                For iLine = CShort(arrLines.GetLowerBound(0)) To CShort(arrLines.GetUpperBound(0))
                    strLine = String.Empty
                    strLine = arrLines(iLine)

                    If Not String.IsNullOrEmpty(strLine) Then

                        ' Skipped first so that subscription and maintenance dates never reach the
                        ' VALIDFROM test.
                        If strLine.Contains("SUBSCRIPTIONVALIDFROM=") Or strLine.Contains("SUBSCRIPTIONVALIDUNTIL=") Or strLine.Contains("MAINTENANCEVALIDFROM=") Or strLine.Contains("MAINTENANCEVALIDUNTIL=") Or strLine.Contains("MAINTENANCEENDDATE=") Or strLine.Contains("MAINTENANCESTARTDATE=") Then
                            Continue For
                        End If

                        'Parsing the line
                        If strLine.Contains("MODULENAME=") Then
                            strLocalModuleName = strLine.Substring("MODULENAME=".Length)
                        End If
                        If strLine.Contains("MODULEMAJORVERSION=") Then
                            strLocalModuleMajorVersion = strLine.Substring("MODULEMAJORVERSION=".Length)
                        End If
                        If strLine.Contains("MODULEMINORVERSION=") Then
                            strLocalModuleMinorVersion = strLine.Substring("MODULEMINORVERSION=".Length)
                        End If
                        If strLine.Contains("LICENSETYPE=") Then
                            strLocalLicenseType = strLine.Substring("LICENSETYPE=".Length)
                        End If
                        If strLine.Contains("EVALUATIONPERIOD=") Then
                            iLocalEvalPeriod = CShort(strLine.Substring("EVALUATIONPERIOD=".Length))
                        End If
                        If strLine.Contains("ACTIVATIONID=") Then
                            strLocalActivationID = strLine.Substring("ACTIVATIONID=".Length)
                        End If
                        If strLine.Contains("VALIDFROM=") Then
                            strLocalValidFrom = strLine.Substring("VALIDFROM=".Length)
                        End If
                    End If
                Next

            Else
                ' A missing file is handled as in the product parser: the license file is created,
                ' and a missing configuration ends the Try with outputs untouched.
                If strReadFromOption = "USE_LICENSE_FILE" Then 'Read from license file
                    If Not System.IO.File.Exists(szConfigFileName) Then
                        LFile = System.IO.File.OpenWrite(szConfigFileName)
                    Else
                        LFile = System.IO.File.OpenRead(szConfigFileName)
                    End If
                Else ' Read from config file
                    If Not System.IO.File.Exists(szConfigFileName) Then
                        Exit Try
                    End If
                    LFile = System.IO.File.OpenRead(szConfigFileName)
                End If
                Dim sr As New System.IO.StreamReader(LFile)
                Dim strReadFile As String = sr.ReadToEnd()
                strFileContents = strReadFile
                sr.Close()
                LFile.Close()

                'Decrypt the contents and locate the section of the module
                szDecryptContents = Deentinf(1, strFileContents)
                ' The whole transformed-back text is kept in strAllContents and the trimmed
                ' section in strOldModuleInfo, so a write can later find the old section inside
                ' the whole text.
                strAllContents = szDecryptContents
                iStartPos = szDecryptContents.IndexOf("[MODULE " & szSrcModuleName & " START]") + ("[MODULE " & szSrcModuleName & "START]").Length + 1
                iEndPos = szDecryptContents.LastIndexOf("[MODULE " & szSrcModuleName & " END]")
                szDecryptContents = szDecryptContents.Substring(iStartPos, iEndPos - iStartPos)
                strOldModuleInfo = szDecryptContents.Trim("|"c)
                szDecryptContents = szDecryptContents.Trim("|"c)

                If strGetORPutOption = "GET" Then
                    arrLines = szDecryptContents.Split(CChar(LICENSEINFO_SEPARATOR))
                    ' Same ElseIf chain and first-versus-last rules as the product parser, with
                    ' MODULENAME cut at 11 characters and the version prefixes at 19.
                    For iLine = CShort(arrLines.GetLowerBound(0)) To CShort(arrLines.GetUpperBound(0))

                        'Parsing the line
                        strLine = arrLines(iLine)

                        If strLine.Contains("SUBSCRIPTIONVALIDFROM=") Or strLine.Contains("SUBSCRIPTIONVALIDUNTIL=") Or strLine.Contains("MAINTENANCEVALIDFROM=") Or strLine.Contains("MAINTENANCEVALIDUNTIL=") Or strLine.Contains("MAINTENANCEENDDATE=") Or strLine.Contains("MAINTENANCESTARTDATE=") Then
                            ' Subscription and maintenance dates are not read
                        ElseIf strLine.Contains("ORIGINAL=") Then
                            strLine = strLine.Substring(10, strLine.Length - 10)
                            ' ORIGINAL, FIRSTTIME and MODULENAME keep their first non-empty value;
                            ' the others keep their last.
                            If strLine <> String.Empty And strLocalOriginal = String.Empty Then
                                strLocalOriginal = strLine.Trim
                            End If
                        ElseIf strLine.Contains("FIRSTTIME=") Then
                            strLine = strLine.Substring(10, strLine.Length - 10)
                            If strLine <> String.Empty And strLocalFirstTime = String.Empty Then
                                strLocalFirstTime = strLine.Trim
                            End If
                        ElseIf strLine.Contains("MODULENAME=") Then
                            strLine = strLine.Substring(11, strLine.Length - 11)
                            If strLine <> String.Empty And strLocalModuleName = String.Empty Then
                                strLocalModuleName = strLine.Trim
                            End If
                        ElseIf strLine.Contains("MODULEMAJORVERSION=") Then
                            strLine = strLine.Substring(19, strLine.Length - 19)
                            If strLine <> String.Empty Then
                                strLocalModuleMajorVersion = strLine.Trim
                            End If
                        ElseIf strLine.Contains("MODULEMINORVERSION=") Then
                            strLine = strLine.Substring(19, strLine.Length - 19)
                            If strLine <> String.Empty Then
                                strLocalModuleMinorVersion = strLine.Trim
                            End If
                        ElseIf strLine.Contains("LICENSETYPE=") Then
                            strLine = strLine.Substring(12, strLine.Length - 12)
                            If strLine <> String.Empty Then
                                strLocalLicenseType = strLine.Trim
                            End If
                        ElseIf strLine.Contains("LICENSEDISPNAME=") Then
                            strLine = strLine.Substring(16, strLine.Length - 16)
                            If strLine <> String.Empty Then
                                strLocalLicenseDispName = strLine.Trim
                            End If
                        ElseIf strLine.Contains("LICENSEDESC=") Then
                            strLine = strLine.Substring(12, strLine.Length - 12)
                            If strLine <> String.Empty Then
                                strLocalLicenseDesc = strLine.Trim
                            End If
                        ElseIf strLine.Contains("EVALUATIONPERIOD=") Then
                            strLine = strLine.Substring(17, strLine.Length - 17)
                            If strLine <> String.Empty Then
                                iLocalEvalPeriod = CShort(strLine.Trim)
                            End If
                        ElseIf strLine.Contains("CUSTOMERNAME=") Then
                            strLine = strLine.Substring(13, strLine.Length - 13)
                            If strLine <> String.Empty Then
                                strLocalCustomerName = strLine.Trim
                            End If
                        ElseIf strLine.Contains("CUSTOMEREMAIL=") Then
                            strLine = strLine.Substring(14, strLine.Length - 14)
                            If strLine <> String.Empty Then
                                strLocalCustomerEmail = strLine.Trim
                            End If
                        ElseIf strLine.Contains("NUMLICENSE=") Then
                            strLine = strLine.Substring(11, strLine.Length - 11)
                            If strLine <> String.Empty Then
                                strLocalNumLicense = strLine.Trim
                            End If
                        ElseIf strLine.Contains("PURCHASEDON=") Then
                            strLine = strLine.Substring(12, strLine.Length - 12)
                            If strLine <> String.Empty Then
                                strLocalPurchasedOn = strLine.Trim
                            End If
                        ElseIf strLine.Contains("VALIDUNTIL=") Then
                            strLine = strLine.Substring(11, strLine.Length - 11)
                            If strLine <> String.Empty Then
                                strLocalValidUntil = strLine.Trim
                            End If
                        ElseIf strLine.Contains("ACTIVATIONID=") Then
                            strLine = strLine.Substring(13, strLine.Length - 13)
                            If strLine <> String.Empty Then
                                strLocalActivationID = strLine.Trim
                            End If
                        ElseIf strLine.Contains("VALIDFROM=") Then
                            strLine = strLine.Substring(10, strLine.Length - 10)
                            If strLine <> String.Empty Then
                                strLocalValidFrom = strLine.Trim
                            End If
                        ElseIf strLine.Contains("VALIDUNTILDISPLAYNAME=") Then
                            strLine = strLine.Substring(22, strLine.Length - 22)
                            If strLine <> String.Empty Then
                                strLocalValidUntilDisplayName = strLine.Trim
                            End If
                        ElseIf strLine.Contains("VALIDFROMDISPLAYNAME=") Then
                            strLine = strLine.Substring(21, strLine.Length - 21)
                            If strLine <> String.Empty Then
                                strLocalValidFromDisplayName = strLine.Trim
                            End If
                        ElseIf strLine.Contains("UNITDISPLAYNAME=") Then
                            strLine = strLine.Substring(16, strLine.Length - 16)
                            If strLine <> String.Empty Then
                                lstIOLocalUnitName.Add(strLine.Trim)
                            End If
                        ElseIf strLine.Contains("NUMUNITS=") Then
                            strLine = strLine.Substring(9, strLine.Length - 9)
                            If strLine <> String.Empty Then
                                lstIOLocalUnitNo.Add(strLine.Trim)
                            End If
                        ElseIf strLine.Contains("LICENSEEDITION=") Then
                            strLine = strLine.Substring(15, strLine.Length - 15)
                            If strLine <> String.Empty Then
                                strLocalLicenseEdition = strLine.Trim
                            End If
                        End If
                        strLine = String.Empty
                    Next
                End If
            End If

            ' As in the product parser, an early exit or an exception skips these assignments
            ' entirely.
            If strGetORPutOption = "GET" Then
                strIOOriginal = strLocalOriginal
                strIOFirstTime = strLocalFirstTime
                strIOModuleName = strLocalModuleName
                strIOModuleVersion = strLocalModuleVersion
                strIOModuleMajorVersion = strLocalModuleMajorVersion
                strIOModuleMinorVersion = strLocalModuleMinorVersion
                strIOLicenseType = strLocalLicenseType
                strIOLicenseDispName = strLocalLicenseDispName
                strIOLicenseDesc = strLocalLicenseDesc
                iIOEvalPeriod = iLocalEvalPeriod
                strIOTransactionID = strLocalTransactionID
                strIOCustomerName = strLocalCustomerName
                strIOCustomerEmail = strLocalCustomerEmail
                strIONumLicense = strLocalNumLicense
                strIOPurchasedOn = strLocalPurchasedOn
                strIOValidUntil = strLocalValidUntil
                strIOActivationID = strLocalActivationID
                strIOValidFrom = strLocalValidFrom
                strIOValidUntilDisplayName = strLocalValidUntilDisplayName
                strIOValidFromDisplayName = strLocalValidFromDisplayName
                lstIOUnitDisplayName = lstIOLocalUnitName
                lstIONumberOfUnits = lstIOLocalUnitNo
                strIOLicenseEdition = strLocalLicenseEdition

            ElseIf strGetORPutOption = "PUT" Or strGetORPutOption = "UPDATE" Then
                ' Edits apply to the section only; for example, PUT adds the module name and an
                ' ACTIVATIONID segment at the end of the section, before its end marker.
                If strReadFromOption = "USE_CONFIG_FILE" Then
                    If strGetORPutOption = "PUT" Then
                        szDecryptContents = szDecryptContents & LICENSEINFO_SEPARATOR & szSrcModuleName
                        szDecryptContents = szDecryptContents & LICENSEINFO_SEPARATOR & "ACTIVATIONID=" & strIOActivationID
                    ElseIf strGetORPutOption = "UPDATE" Then
                        szDecryptContents = szDecryptContents.Replace(strIOOriginal, strIOFirstTime)
                    End If
                ElseIf strReadFromOption = "USE_LICENSE_FILE" Then
                    szDecryptContents = szDecryptContents & LICENSEINFO_SEPARATOR & strIOOriginal
                End If
                ' Edge separators are trimmed so that the splice writes exactly one separator on
                ' each side. The old section is found by the exact text start marker, separator,
                ' old section, separator, end marker. A section stored with extra separators is
                ' not matched, and the file is then rewritten unchanged; text outside the section
                ' is always kept.
                szDecryptContents = szDecryptContents.Trim("|"c)

                'Replace the section of the module in the whole contents
                szDecryptContents = strAllContents.Replace("[MODULE " & szSrcModuleName & " START]" & LICENSEINFO_SEPARATOR & strOldModuleInfo & LICENSEINFO_SEPARATOR & "[MODULE " & szSrcModuleName & " END]", "[MODULE " & szSrcModuleName & " START]" & LICENSEINFO_SEPARATOR & szDecryptContents & LICENSEINFO_SEPARATOR & "[MODULE " & szSrcModuleName & " END]")

                ' Truncates and rewrites the same path that was read earlier, transformed with
                ' mode 0.
                Dim sw As New System.IO.StreamWriter(szConfigFileName)

                'Encrypt and write the file contents
                sw.Write(Deentinf(0, szDecryptContents))
                sw.Close()
            End If

            'Error Trapping Section
        Catch excep As Exception
            ' Logged with the operation name and not rethrown.
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "GetORPutModuleLicenseInfo -" & strGetORPutOption)
            Exit Try
        Finally
            strLocalOriginal = Nothing
            strLocalFirstTime = Nothing
            strLocalModuleName = Nothing
            strLocalModuleVersion = Nothing
            strLocalModuleMajorVersion = Nothing
            strLocalModuleMinorVersion = Nothing
            strLocalLicenseType = Nothing
            strLocalLicenseDispName = Nothing
            strLocalLicenseDesc = Nothing
            iLocalEvalPeriod = 0
            strLocalTransactionID = Nothing
            strLocalCustomerName = Nothing
            strLocalCustomerEmail = Nothing
            strLocalNumLicense = Nothing
            strLocalPurchasedOn = Nothing
            strLocalValidUntil = Nothing
            strLocalActivationID = Nothing
            strLocalValidFrom = Nothing
            strLocalValidUntilDisplayName = Nothing
            strLocalValidFromDisplayName = Nothing
            strLocalLicenseEdition = Nothing
            iEndPos = 0
            strLine = Nothing
            szDecryptContents = Nothing
            arrLines = Nothing
            szDecryptPassword = Nothing
            iLine = 0
            strFileContents = Nothing
            LFile = Nothing
        End Try
    End Function

    '******************************************************************************
    '* IsValidUntilReached
    '*
    '*  Purpose:
    '*      Find whether the given valid until date has already passed
    '*
    '*   Outputs:
    '*           A boolean value indicating 'true' or 'false'
    '*************************************************************************
    Public Function IsValidUntilReached(ByVal strValidUntilDate As String) As Boolean
        ' An empty date means no expiry and returns False. Otherwise NOW_FIRST computes the date
        ' minus today into the positional outputs: cri receives the day difference, ddDate the
        ' month and mmDate the year. Any negative part means the date has passed: five days ago
        ' gives -5 and True, and today gives 0 everywhere and False. If parsing fails, the parts
        ' stay 0 and the result is False.
        Dim ddDate, mmDate As Short
        Dim cri As Short


        ' * Check if number of days is less than zero, if yes
        If strValidUntilDate = "" Then
            IsValidUntilReached = False ' A full ver may come with out till date
        Else
            Dim lngminutediff, lngHoursDiff As Integer
            GetDateDiffValues(strValidUntilDate, "NOW_FIRST", cri, ddDate, mmDate, lngminutediff, lngHoursDiff)

            If (CDbl(mmDate) < 0) Or (CDbl(ddDate)) < 0 Or (CDbl(cri) < 0) Then
                IsValidUntilReached = True
            Else
                IsValidUntilReached = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Uses NOW_LAST, which computes today minus the date, with iYearDiff in the day position,
    ''' iMonthDiff in the month position and iDayDiff in the year position. A negative part means
    ''' the start lies in the future and gives False. An empty string also gives False, while an
    ''' unparsable date leaves every part at 0 and gives True.
    ''' </summary>
    Public Function IsValidFromStarted(ByVal strValidFromDate As String) As Boolean
        Dim iDayDiff, iMonthDiff, iYearDiff As Short

        If strValidFromDate = "" Then
            IsValidFromStarted = False
        Else
            Dim lngminutediff, lngHoursDiff As Integer
            GetDateDiffValues(strValidFromDate, "NOW_LAST", iYearDiff, iMonthDiff, iDayDiff, lngminutediff, lngHoursDiff)

            If (CDbl(iDayDiff) < 0) Or (CDbl(iMonthDiff)) < 0 Or (CDbl(iYearDiff) < 0) Then
                IsValidFromStarted = False
            Else
                IsValidFromStarted = True
            End If
        End If
    End Function

    '***************************************************************************
    ' GetDateDiffValues
    '
    '   Inputs      : strInputDate,strDiffOrder
    '   Outputs     : lDateDiff,lMonthDiff,lYearDiff,lHourDiff,lMinuteDiff
    '   Purpose     : This function returns the number of days difference between the
    '                 given date and current date as well as the month, year, hour
    '                 and minute difference between the given and current date.
    '   Return Values:
    '                 True      Success
    '                 False     Failure
    '***************************************************************************
    Public Function GetDateDiffValues(ByVal strInputDate As String, ByVal strDiffOrder As String, ByRef lDateDiff As Short, ByRef lMonthDiff As Short, ByRef lYearDiff As Short, ByRef lHourDiff As Integer, ByRef lMinuteDiff As Integer) As Boolean


        '***** Variable declarations
        Dim InputDate As Date
        ' Input must be month/day/year, optionally followed by a space and hours:minutes. The
        ' month number becomes its invariant English month name, and the parts are rejoined with
        ' the user's own separators so that CDate can parse them. An empty input returns False
        ' with every output unchanged, and a parse failure is logged and returns False.
        Dim arrTimeParts() As String
        Dim arrDateParts() As String

        ' A capacity of 10 matches the character counts passed to GetLocaleInfo.
        Dim sbValue As New System.Text.StringBuilder(10)
        Dim sbLanguage As New System.Text.StringBuilder(10)
        Dim strToDateSeparator As String
        Dim strFromDateSeparator As String
        Dim arrStrings() As String
        Dim iSizeOfSeparator As Integer
        Dim iLanguage As Integer

        Try


            If Not String.IsNullOrEmpty(strInputDate) Then
                iSizeOfSeparator = 10
                iLanguage = 10

                'GetLocaleInfo is available in kernel32.dll check declaration on top.
                'Date separator of the user locale
                GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_SDATE, sbLanguage, iLanguage)

                'Time separator of the user locale
                GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_STIME, sbValue, iSizeOfSeparator)
                ' If GetLocaleInfo leaves a builder empty, Chars(0) throws and the catch returns
                ' False. strFromDateSeparator holds the time separator.
                strToDateSeparator = sbLanguage.Chars(0).ToString()
                strFromDateSeparator = sbValue.Chars(0).ToString()

                'First Check for date separator
                arrStrings = strInputDate.Split(" "c)
                ' The input is always split on slashes whatever the locale. A month field of 3
                ' becomes March, joined to the day and year with the locale's date separator
                ' before CDate parses it.
                arrDateParts = arrStrings(0).Split("/"c)
                'Check for Time Separator
                If arrStrings.GetUpperBound(0) > 0 Then
                    ' Only hours and minutes are used, so a seconds field is dropped.
                    arrTimeParts = arrStrings(1).Split(":"c)
                    'Create date variable
                    InputDate = CDate(CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(CInt(arrDateParts(0))) & strToDateSeparator & arrDateParts(1) & strToDateSeparator & arrDateParts(2) & " " & arrTimeParts(0) & strFromDateSeparator & arrTimeParts(1))
                Else
                    'Create date variable
                    InputDate = CDate(CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(CInt(arrDateParts(0))) & strToDateSeparator & arrDateParts(1) & strToDateSeparator & arrDateParts(2))
                End If


                If strDiffOrder = "NOW_FIRST" Then
                    ' The day difference compares dates only, so the time of day does not shift
                    ' it. The month difference counts calendar months, so the first day of next
                    ' month gives 1 even when it is only one day away. The hour and minute
                    ' differences include the time of day and are rounded by CInt. More than 32767
                    ' days, about 89 years, overflows CShort and returns False.
                    lDateDiff = CShort(InputDate.Date.Subtract(Date.Now.Date).TotalDays)
                    lMonthDiff = CShort(((InputDate.Year - Date.Now.Year) * 12) + InputDate.Month - Date.Now.Month)
                    lYearDiff = CShort(InputDate.Year - Date.Now.Year)
                    lHourDiff = CInt(InputDate.Subtract(Date.Now).TotalHours)
                    lMinuteDiff = CInt(InputDate.Subtract(Date.Now).TotalMinutes)
                Else
                    ' Same measures with the operands swapped, so every sign flips.
                    lDateDiff = CShort(Date.Now.Date.Subtract(InputDate.Date).TotalDays)
                    lMonthDiff = CShort(((Date.Now.Year - InputDate.Year) * 12) + Date.Now.Month - InputDate.Month)
                    lYearDiff = CShort(Date.Now.Year - InputDate.Year)
                    lHourDiff = CInt(Date.Now.Subtract(InputDate).TotalHours)
                    lMinuteDiff = CInt(Date.Now.Subtract(InputDate).TotalMinutes)
                End If
                Return True
            Else
                Exit Try
            End If


        Catch excep As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "GetDateDiffValues")
            ' Reached for malformed input as well, such as fewer than three date parts or a
            ' non-numeric month.
            Return False
        Finally
            sbValue = Nothing
            sbLanguage = Nothing
            iSizeOfSeparator = 0
            iLanguage = 0
            strToDateSeparator = Nothing
            strFromDateSeparator = Nothing
            arrStrings = Nothing
            arrDateParts = Nothing
            arrTimeParts = Nothing
            InputDate = Nothing
        End Try


    End Function
    Public Function ExtractSubstring(ByVal strInputString As String, ByVal iStartPosition As Integer, ByVal iExtractLength As Integer) As String
        ' purpose         : Used to get the small string from the given string specified by the start location and length.
        '                   Unlike Mid$ functions, this function checks if the input string length is more than given data length;
        '                   if that is not the case then this function returns String.Empty.
        ' inputs          String, Integer,Integer
        ' outputs         String
        ' assumptions     None
        ExtractSubstring = String.Empty

        If strInputString.Length > iStartPosition + iExtractLength Then
            ExtractSubstring = strInputString.Substring(iStartPosition, iExtractLength)
        ElseIf strInputString.Length > iStartPosition Then
            ExtractSubstring = strInputString.Substring(iStartPosition)
        End If
    End Function

    '***************************************************************************
    ' GetDateinCurrentCultureFormat
    '
    '   Inputs      : strInputDate
    '   Outputs     : Formatted date
    '   Purpose     : convert a date string into the long date format
    '                 of the current culture
    '***************************************************************************
    Public Function GetDateinCurrentCultureFormat(ByVal strInputDate As String) As String

        ' Reads the same locale separators as GetDateDiffValues, then parses the date part with
        ' the invariant culture and formats it with the current culture's long date pattern, so
        ' the result never includes a time. An empty input, or a failure that the catch logs,
        ' returns Nothing.
        Dim iToDateFormat, iFromDateFormat As Integer
        Dim dtTemp As Date
        Dim sbFromDateSeparator As New System.Text.StringBuilder(10)
        Dim sbToDateSeparator As New System.Text.StringBuilder(10)
        Dim strToDateSeparator, strFromDateSeparator As String
        Dim arrTimeDate() As String
        Dim arrTimeSeparator() As String
        Dim arrRegionalSpecificDates() As String
        Dim InputDate As Date

        Try
            If Not String.IsNullOrEmpty(strInputDate) Then
                iFromDateFormat = 10
                iToDateFormat = 10
                ' To get the date separator in regional settings
                GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_SDATE, sbToDateSeparator, iToDateFormat)
                ' To get the time separator in regional settings
                GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_STIME, sbFromDateSeparator, iFromDateFormat)


                ' An empty builder makes Chars(0) throw into the catch, which leaves the result
                ' Nothing.
                strToDateSeparator = sbToDateSeparator.Chars(0).ToString()
                strFromDateSeparator = sbFromDateSeparator.Chars(0).ToString()

                arrTimeDate = strInputDate.Split(" "c)
                arrRegionalSpecificDates = arrTimeDate(0).Split("/"c)
                ' A date part without slashes is first parsed with the current culture, which
                ' throws into the catch if that culture cannot read it; the result still comes
                ' from the invariant parse below.
                If arrRegionalSpecificDates.Length = 1 Then
                    InputDate = Convert.ToDateTime(arrTimeDate(0), CultureInfo.CurrentCulture)
                    arrRegionalSpecificDates = {CStr(InputDate.Month), CStr(InputDate.Day), CStr(InputDate.Year)}
                End If
                'Check for Time Separator
                If arrTimeDate.GetUpperBound(0) > 0 Then
                    arrTimeSeparator = arrTimeDate(1).Split(CChar(strFromDateSeparator))

                    ' Invariant parsing reads a slashed date as month/day/year, so the text keeps
                    ' the same meaning whatever the user's locale.
                    dtTemp = Convert.ToDateTime(arrTimeDate(0), CultureInfo.InvariantCulture)
                    GetDateinCurrentCultureFormat = dtTemp.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern)
                Else
                    dtTemp = Convert.ToDateTime(arrTimeDate(0), CultureInfo.InvariantCulture)
                    GetDateinCurrentCultureFormat = dtTemp.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern)
                End If

            End If
        Catch excep As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "GetDateinCurrentCultureFormat")
            Exit Try
        End Try
    End Function

    '***************************************************************************
    ' GetDateToDisplay
    '
    '   Inputs      : String
    '   Outputs     : String
    '   Purpose     : convert a m/d/yyyy string into a string in "January 1 2005" format
    '
    '   Return Values: String
    '***************************************************************************
    Public Function GetDateToDisplay(ByVal strInputDate As String) As String
        ' Builds month name, day and year separated by spaces from a month/day/year string, using
        ' invariant English month names, so a month field of 1 gives January. An empty input
        ' returns Nothing. A date part with fewer than three slash fields or a non-numeric month
        ' throws to the caller, since nothing here catches.
        Dim sbToDateSeparator As New System.Text.StringBuilder(10)

        Dim sbFromDateSeparator As New System.Text.StringBuilder(10)
        Dim arrTimeDate() As String
        Dim arrRegionalSpecificDates() As String
        If Not String.IsNullOrEmpty(strInputDate) Then
            arrTimeDate = strInputDate.Split(" "c)
            arrRegionalSpecificDates = arrTimeDate(0).Split("/"c)
            GetDateToDisplay = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(CInt(arrRegionalSpecificDates(0))) + " " + arrRegionalSpecificDates(1) + " " + arrRegionalSpecificDates(2)
        End If
    End Function

    '******************************************************************************
    ' OpenDirectoryEntryObject
    '
    ' Purpose:
    '   Create a Active Directory Directory Entry Object
    '
    ' Inputs:
    '   ADsPath - the value of the DirectoryEntry.Path property, format is LDAP://Server/DistinguishedName
    '   strUserName - the value of the Directory.Username property, format is domainName\UserName
    ' Outputs:
    '   objDirectoryEntry - The newly created directoryentry object
    '   OpenDirectoryEntryObject - Boolean, true indicates success
    '******************************************************************************
    Public Function OpenDirectoryEntryObject(ByVal ADsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByVal AuthenticationMode As System.DirectoryServices.AuthenticationTypes, ByRef objDirectoryEntry As System.DirectoryServices.DirectoryEntry) As Boolean
        ' An empty path skips creation and leaves the Try without a Return, so the result is the
        ' Boolean default False and objDirectoryEntry keeps its incoming value. Creating a
        ' DirectoryEntry does not contact the directory, so True does not prove that the path or
        ' the credentials work.
        Try

            If Not String.IsNullOrEmpty(ADsPath) Then
                If strUserName = String.Empty Then
                    ' With no user name the entry binds with the process's own credentials, and
                    ' the password and authentication flags are ignored.
                    objDirectoryEntry = New System.DirectoryServices.DirectoryEntry(ADsPath)
                Else
                    objDirectoryEntry = New System.DirectoryServices.DirectoryEntry(ADsPath, strUserName, strPassword, AuthenticationMode)
                End If
                Return True
            End If
        Catch excep As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "OpenDirectoryEntryObject")
            ' The caption suffix tells which helper raised the message.
            MessageBox.Show(excep.Message, gstrProductLongName & " - ODEO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End Try


    End Function

    '******************************************************************************
    ' OpenDirectorySearcher
    '
    ' Purpose:
    '   Create a Active Directory DirectorySearcher Object
    '
    ' Inputs:
    '   objDirectoryEntry - the ActiveDirectory object to attach the searcher to
    '   SearchScopeMode - the value of the DirectorySearcher.SearchScope property
    '   PropertiesToLoad - Values of the DirectorySearcher.PropertiesToLoad property
    '   FilterString - the value of the DirectorySearcher.Filter property
    '
    ' Outputs:
    '   objDirectorySearcher - the newly created directorysearcher
    '   OpenDirectorySearcher - Boolean, true indicates success
    '******************************************************************************
    Public Function OpenDirectorySearcher(ByVal objDirectoryEntry As System.DirectoryServices.DirectoryEntry, ByVal SearchScopeMode As System.DirectoryServices.SearchScope, ByVal PropertiesToLoad() As String, ByVal FilterString As String, ByRef objDirectorySearcher As System.DirectoryServices.DirectorySearcher) As Boolean
        Try

            ' A Nothing entry makes the searcher use its default search root.
            objDirectorySearcher = New System.DirectoryServices.DirectorySearcher(objDirectoryEntry)
            'Set the properties of the Directory Searcher
            With objDirectorySearcher
                .SearchScope = SearchScopeMode
                ' A Nothing array makes AddRange throw; the catch logs it, shows the message and
                ' returns False.
                .PropertiesToLoad.AddRange(PropertiesToLoad)
                ' A PageSize of 1000 turns on paged searching, so results beyond a server's size
                ' limit are still returned, one page at a time.
                .PageSize = 1000
                .Filter = FilterString
            End With
            Return True
        Catch excep As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "OpenDirectorySearcher")
            MessageBox.Show(excep.Message, gstrProductLongName & " - ODS", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End Try

    End Function

    '***************************************************************************
    ' IsValidMailAddress
    '
    '   Inputs      : EmailAddress,String
    '   Outputs     : Boolean
    '   Purpose     : This function is used to validate the email address
    '   Return Values:
    '                 True      ' Valid email address
    '                 False     ' Invalid email address
    '***************************************************************************
    Public Function IsValidMailAddress(ByVal EmailAddress As String) As Boolean

        '***** Variable declarations
        Dim bEmailVal As Boolean = False
        Dim aryParts() As String = {}
        Dim strRegexPattern As String

        '***** Immediate code to be executed
        Try

            ' The pattern accepts either a quoted local part or one that starts and ends with a
            ' letter or digit and never has two dots in a row, followed by @. The domain must be a
            ' bracketed four-part numeric address, or labels of at least two characters each,
            ' every one ending in a dot, followed by a 2- to 6-letter top-level name.
            strRegexPattern = "^(?(" & Chr(34) & ")(" & Chr(34) & ".+?" & Chr(34) & "@)|(([0-9a-zA-Z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-zA-Z])@))(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,6}))$"
            ' A Nothing address makes IsMatch throw, so the catch logs it, shows a message box and
            ' returns False.
            bEmailVal = System.Text.RegularExpressions.Regex.IsMatch(EmailAddress, strRegexPattern)

        Catch excep As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "IsValidMailAddress")
            MessageBox.Show(excep.Message, gstrProductLongName & " IVMA", MessageBoxButtons.OK, MessageBoxIcon.Information)
            bEmailVal = False
        Finally
            'Return value
            IsValidMailAddress = bEmailVal
        End Try

    End Function

    ''' <summary>
    ''' Reads defaultNamingContext from rootDSE and returns an LDAP path to it, with the server
    ''' placed before it when one is given. The result is whatever path was last built, assigned in
    ''' Finally. If the entry cannot be opened or the attribute is empty, the rootDSE path itself
    ''' comes back, and an exception is logged and shown before that same fallback.
    ''' </summary>
    Private Function GetDefaultNamingContextEx(ByVal ServerName As String, ByVal strDomainUsername As String, ByVal strPassword As String) As String
        Dim strDefNamingcontextpath, strDefNamingContext As String
        Dim objRootDSE As System.DirectoryServices.DirectoryEntry

        strDefNamingContext = String.Empty
        strDefNamingcontextpath = String.Empty
        objRootDSE = Nothing

        Try
            'Verify the input server name and open up the server
            If String.IsNullOrEmpty(ServerName) = True Then
                ' Handles the cases where either server name is empty
                strDefNamingcontextpath = "LDAP://rootDSE"
            Else
                'Format the input server name appropriately to suit the case and open up the server
                strDefNamingcontextpath = "LDAP://" & ServerName & "/rootDSE"
            End If

            ' Secure authentication is requested, but with an empty user name
            ' OpenDirectoryEntryObject ignores the credentials and flags.
            If OpenDirectoryEntryObject(strDefNamingcontextpath, strDomainUsername, strPassword, System.DirectoryServices.AuthenticationTypes.Secure, objRootDSE) Then


                ' Reading Properties is where the bind actually happens, so a failed connection or
                ' refused credentials surface here as an exception.
                strDefNamingContext = objRootDSE.Properties("defaultNamingContext")(0).ToString()
                'If we get the NamingContext, then form the first node of the Path of the naming context and return it
                If Not String.IsNullOrEmpty(strDefNamingContext) Then
                    If String.IsNullOrEmpty(ServerName) = True Then
                        ' Handles the cases where either server name is empty
                        strDefNamingcontextpath = "LDAP://" & strDefNamingContext
                    Else
                        'Format the input server name appropriately to suit the case and open up the server

                        strDefNamingcontextpath = "LDAP://" & ServerName & "/" & strDefNamingContext
                    End If
                    ' The entry is closed only once a naming context has been found.
                    objRootDSE.Close()
                    objRootDSE = Nothing
                End If
            End If


            Exit Try

            'Error Trapping Section
        Catch excep As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "GetDefaultNamingContextEx")
            MessageBox.Show(excep.Message, gstrProductLongName & "GDNCEX", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Try
        Finally
            GetDefaultNamingContextEx = strDefNamingcontextpath

        End Try
    End Function
    ''' <summary>
    ''' Empty credentials make the rootDSE lookup run as the current user. On Error Resume Next
    ''' ignores any error that escapes the call, and the function then returns Nothing.
    ''' </summary>
    Public Function GetDefalutNamingContext(ByVal ServerName As String) As String
        On Error Resume Next
        'Does not prompt for username and password. This helps in scenarios where scope is 'Current computer'.
        GetDefalutNamingContext = GetDefaultNamingContextEx(ServerName, String.Empty, String.Empty)
    End Function

    '***************************************************************************
    ' GetLDAPFilterString
    '
    '   Inputs      : RecipientObjectClassName,String
    '   Outputs     : String
    '   Purpose     : Returns the LDAP Query String for the given RecipientObjectClassName
    '                 eg: (objectClass=user)(objectClass=inetorgPerson)
    '
    '   Return Values: String
    '                   One of the Valid LDAP Filter Strings, otherwise empty string
    '***************************************************************************
    Public Function GetLDAPFilterString(ByVal RecipientObjectClassName As String) As String
        ' Kind names are compared without regard to case, except Public Folder, which uses the
        ' two-argument Compare and must match case exactly. Any other input, including Nothing,
        ' gets the combined filter, which requires a mail nickname and matches users, contacts,
        ' groups and public folders.
        Dim strReturnString As String
        strReturnString = String.Empty

        Try
            If String.Compare(RecipientObjectClassName, "Mailbox-Enabled User", True) = 0 Then
                ' Mailbox users are person objects of class user with homeMDB or
                ' msExchHomeServerName set.
                strReturnString = "(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))"
            ElseIf String.Compare(RecipientObjectClassName, "Mail-Enabled User", True) = 0 Then
                ' Mail-enabled users need a mail nickname and must have neither homeMDB nor
                ' msExchHomeServerName, which keeps them apart from mailbox users.
                strReturnString = "(&(mailnickname=*)(|(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))))"
            ElseIf String.Compare(RecipientObjectClassName, "Mail-Enabled Group", True) = 0 Then
                ' Groups qualify when they have a mail nickname and no home mailbox attributes.
                strReturnString = "(&(mailnickname=*)(|(&(objectCategory=group)(!(homeMDB=*))(!(msExchHomeServerName=*)))))"
            ElseIf String.Compare(RecipientObjectClassName, "Contact", True) = 0 Then
                strReturnString = "(&(objectCategory=person)(objectClass=contact))"
            ElseIf String.Compare(RecipientObjectClassName, "Public Folder") = 0 Then
                ' Public folders must match both category and class and carry one of the home
                ' attributes.
                strReturnString = "(&(objectCategory=publicFolder)(objectClass=publicFolder)(|(homeMDB=*)(msExchHomeServerName=*)))"
            Else
                strReturnString = "(&(&(& (mailnickname=*) (|(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))(&(objectCategory=person)(objectClass=contact))(objectCategory=group)(objectCategory=publicFolder)))))"
            End If

            Return strReturnString

        Catch excep As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "GetLDAPFilterString")
            MessageBox.Show(excep.Message, gstrProductLongName & "GLDAP", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return String.Empty
        End Try


    End Function
    ''' <summary>
    ''' Appends text at the end of the box in 10-point Tahoma, regular and black. Moving the
    ''' selection to the end and then setting SelectedText inserts rather than replaces, and the
    ''' second SelectionStart leaves the caret after the new text. A new Font object is created on
    ''' every call.
    ''' </summary>
    Public Sub MakeNormal(ByVal inputtext As String, ByVal item As System.Windows.Forms.RichTextBox)
        Dim display As System.Windows.Forms.RichTextBox
        display = item
        With display
            .SelectionStart = Len(.Text)
            .SelectionFont = New System.Drawing.Font("Tahoma", 10, System.Drawing.FontStyle.Regular)
            .SelectionColor = System.Drawing.Color.Black
            .SelectedText = inputtext
            .SelectionStart = Len(.Text)
        End With
        display = Nothing
    End Sub
    ''' <summary>
    ''' A lighter check than IsValidMailAddress. After trimming, the address needs exactly one @,
    ''' not at either end, no dot at either end, no two dots in a row, a dot in the domain, a domain
    ''' not starting with a hyphen and a local part not ending with a dot. Each failed rule leaves
    ''' through Exit Try, and Finally returns the flag, so an empty or Nothing address returns
    ''' False.
    ''' </summary>
    Public Function IsValidMailID(ByVal EmailAddress As String) As Boolean

        '***** Variable declarations
        Dim bEmailVal As Boolean = False
        Dim aryParts() As String = {}

        '***** Immediate code to be executed
        Try
            If Not String.IsNullOrEmpty(EmailAddress) Then
                EmailAddress = EmailAddress.Trim
                ' Every failed rule keeps the flag False and leaves through Exit Try; Finally
                ' still assigns the return value.
                If Not EmailAddress.Contains("@") Then Exit Try
                If EmailAddress.StartsWith(".") Then Exit Try
                If EmailAddress.EndsWith(".") Then Exit Try
                If EmailAddress.Contains("..") Then Exit Try
                If EmailAddress.StartsWith("@") Then Exit Try
                If EmailAddress.EndsWith("@") Then Exit Try

                aryParts = EmailAddress.Split("@"c)

                ' Two @ signs split into three parts with upper bound 2 and are rejected; a single
                ' @ gives upper bound 1.
                If aryParts.GetUpperBound(0) > 1 Then Exit Try
                ' Only the part after the @ must contain a dot, so a dotless local part is
                ' accepted.
                If Not aryParts(1).Contains(".") Then Exit Try
                If aryParts(1).StartsWith("-") Then Exit Try
                If aryParts(0).EndsWith(".") Then Exit Try
                bEmailVal = True


            End If
        Catch excep As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excep.Message, "mMain-FennodexStartModule", "IsValidMailID")
            bEmailVal = False
        Finally
            'Return value
            IsValidMailID = bEmailVal
        End Try

    End Function
    ''' <summary>
    ''' Same as MakeNormal, but the appended text is bold.
    ''' </summary>
    Public Sub MakeBold(ByVal inputtext As String, ByVal item As System.Windows.Forms.RichTextBox)

        Dim display As System.Windows.Forms.RichTextBox

        display = item

        With display
            .SelectionStart = Len(.Text)
            .SelectionFont = New System.Drawing.Font("Tahoma", 10, System.Drawing.FontStyle.Bold)
            .SelectionColor = System.Drawing.Color.Black
            .SelectedText = inputtext
            .SelectionStart = Len(.Text)
        End With

        display = Nothing
    End Sub

    '***************************************************************************
    ' WriteToLogFile
    '
    '   Inputs      : strLogFilePathName, Integer, String, String, String
    '   Outputs     : None
    '   Purpose     : Appends an error entry to the log file
    '***************************************************************************
    Public Sub WriteToLogFile(ByVal strLogFilePathName As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String)
        ' Appends one line: month-day-year, hour:minute:second, three spaces, module-function, a
        ' tab, the error number, a tab and the message. At 9:05:03 the time prints as 09:05:03
        ' because of the 0# format. A blank path writes nothing. InitializeLogFile runs first, so
        ' a new file gets its header before the first entry.
        Dim iFileHandle As Short

        On Error GoTo Err_Handler

        If ISEmpty(strLogFilePathName) = False Then
            InitializeLogFile(strLogFilePathName)

            ' FreeFile gives the next unused VB file number. The handle stays 0 when the path is
            ' blank, which is how the exit block knows not to close anything.
            iFileHandle = CShort(FreeFile())
            FileOpen(iFileHandle, strLogFilePathName, OpenMode.Append)

            Dim iSpaceFill As Short
            ' The label width is measured against REPORT_FIELD_LEN.
            iSpaceFill = CShort(REPORT_FIELD_LEN - Len(strModuleName & "-" & strFunctionName))
            '  Write date and inforamtion that needs to be spooled in log file
            Print(iFileHandle, Format(DateAndTime.Month(Now), "0#") & "-" & Format(DateAndTime.Day(Now), "0#") & "-" & Format(DateAndTime.Year(Now), "####"))
            Print(iFileHandle, " " & Format(DateAndTime.Hour(Now), "0#") & ":" & Format(DateAndTime.Minute(Now), "0#") & ":" & Format(DateAndTime.Second(Now), "0#"))
            ' PrintLine ends the entry begun by the two Print calls, so the date, time and message
            ' share one line.
            PrintLine(iFileHandle, Space(3) & strModuleName & "-" & strFunctionName & vbTab & lngErrorNumber & vbTab & strErrorMessage)

        End If

' Reached both normally and through the error handler, so an opened handle is closed on either
' path.
Exit_Function:
        ' close file
        If iFileHandle <> 0 Then FileClose(iFileHandle)

        Exit Sub

' Errors are routed here and resume at the exit block, so no logging error reaches the caller.
Err_Handler:
        Resume Exit_Function
    End Sub

    '***************************************************************************
    ' InitializeLogFile
    '
    '   Inputs      : strLogFilePathName,String
    '   Purpose     : Writes the header of the log file when the file is new
    '***************************************************************************
    Public Sub InitializeLogFile(ByRef strLogFilePathName As String)
        ' bFileExist is True when Dir finds nothing at the path, even among system, hidden or
        ' read-only files, so the header is written only when the file is new. Opening in Append
        ' mode creates a missing file, and On Error Resume Next lets every step fail silently.
        Dim iFileHandle As Short
        Dim bFileExist As Boolean

        On Error Resume Next

        iFileHandle = CShort(FreeFile())

        bFileExist = (Len(Dir(strLogFilePathName, FileAttribute.System Or FileAttribute.Hidden Or FileAttribute.ReadOnly)) = 0)

        FileOpen(iFileHandle, strLogFilePathName, OpenMode.Append)
        If (bFileExist) Then
            ' The header lists gstrProductLongName with gstrProductVersion, then gstrCopyright,
            ' the COMPUTERNAME environment variable and the operating system's full name, with
            ' dashed rulers between the blocks.
            PrintLine(iFileHandle, Space(24) & gstrProductLongName & Space(1) & "v" & gstrProductVersion & Space(1))
            PrintLine(iFileHandle, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(iFileHandle, gstrCopyright)
            PrintLine(iFileHandle, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(iFileHandle, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(iFileHandle, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(iFileHandle, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(iFileHandle)
        End If
        ' close file
        FileClose(iFileHandle)
    End Sub

    '********************************************************************************************
    'ISEmpty
    '
    '   Inputs      : strName, String
    '   Outputs     : Boolean
    '   Purpose     : This function checks if the input string value is empty
    '********************************************************************************************
    Public Function ISEmpty(ByVal strName As String) As Boolean

        '***** Immediate code to be executed
        If Trim(strName) = "" Then
            'Return value
            ISEmpty = True
        Else
            'Return value
            ISEmpty = False
        End If
    End Function
End Module
End Namespace
