Imports System.IO
Imports Activation

Namespace ZalvaVik
''' <summary>
''' Evaluates and reports the license state of a product or of one of its modules. The public entry
''' points Evaluation and EvaluationForModule follow the same path. They load license fields from
''' the decoded config file into private fields, then classify the stored state with CheckState or
''' CheckStateForModule. Next they read the evaluation period and recorded run dates from the
''' license file through EvalPeriod, and finally decide through IsWithinEvalPeriod and Exceed
''' whether this run is allowed, stamping a new run date with WriteFile. The read-only properties
''' only return cached fields, so they hold data only after one of the loading methods has run. Many
''' methods call IsModuleBased, which rereads the license file on every call.
''' </summary>
Public Class Fennodex_LicEvaluation
    ''' <summary>
    ''' Evaluation period in days, as last returned by EvalPeriod. Exceed compares every recorded
    ''' run date against it, so callers must assign it before IsWithinEvalPeriod runs; with 0 no
    ''' date can pass.
    ''' </summary>
    Private i As Int16
    ''' <summary>
    ''' Day count from the first recorded run date to now. IsWithinEvalPeriod fills it and turns it
    ''' into the current day number as j + 1. The full-load branch of UpdateLicenseInfo resets it to
    ''' 0.
    ''' </summary>
    Private j As Int16
    ''' <summary>
    ''' Set by EvalPeriod: True after an EVALUATIONPERIOD entry and False again after an
    ''' ALWAYSRUN=YES entry, so whichever comes later in file order wins. It is copied to gbDateFlag
    ''' only when the whole parse succeeds.
    ''' </summary>
    Private blodone As Boolean
    ''' <summary>
    ''' Run dates read from the [DATE] entries of the license file, stored from index 1 upward.
    ''' Index 0 stays unused so that the last used index always equals intNumDays.
    ''' </summary>
    Private edate() As String
    ''' <summary>
    ''' Number of dates held in edate. EvalPeriod only increments it and does not reset it; the
    ''' full-load branch of UpdateLicenseInfo sets it back to 0. At 25000 or more, date collection
    ''' stops and IsWithinEvalPeriod and SameDayCheck skip their checks.
    ''' </summary>
    Private intNumDays As Int16
    ''' <summary>
    ''' True when the license file marks the copy [ORIGINAL]=[YES] or gives a perpetual evaluation
    ''' period. Evaluation then skips the date checks and returns the evaluation flag directly.
    ''' Nothing in this class sets it back to False once it is True.
    ''' </summary>
    Private blnLicState As Boolean
    ''' <summary>
    ''' Holds the first non-empty title supplied either by SetProductTitle or by a PRODUCTNAME entry
    ''' in the license file; later values are ignored while it is non-empty. CheckStateForModule
    ''' treats an empty title as a product mismatch (code 5).
    ''' </summary>
    Private gstrProductTitle As String
    Private gstrModuleShortName As String
    Private gstrCustomerName As String
    Private intNumsleft As Int16
    Private blnIsModuleBased As Boolean
    Private gstrAppCopyright As String
    Public strMsg As String
    Private strbLicensePath As String
    Private gstrLicenseType As String
    Private gstrLicenseDisplayName As String
    Private gstrLicenseDescription As String
    Private gstrCurNumLicense As String
    Private gstrLicenseEdition As String
    Private gstrNumberOfUnits As String
    Private gstrOrgInstallingDate As String
    Private gstrLicenseKey As String
    Private gstrModuleShortVersion As String
    Private gstrErrorSource As String
    Private gstrCompanyName As String
    Private gnNumDaysForversion As Int16
    Private gstrTransactionID As String
    Private gstrCustomerEmail As String
    Private gstrPurchaseDate As String
    Private gstrValidUntil As String
    Private gstrPurchasedType As String
    Private gstrValidFrom As String
    Private gstrValidUntilDisplayName As String
    Private gstrValidFromDisplayName As String
    Private gstrUnitDisplayName As String
    Private gstrTotalNumberOfUnits As String
    ''' <summary>
    ''' Name of the last helper that completed. WarnMe appends it to its message as " in
    ''' &lt;name&gt;", which is why callers clear it before warning when no suffix is wanted.
    ''' </summary>
    Private gstrCalledFunction As String
    ''' <summary>
    ''' Module details exposed through ModuleDetails; this class only stores and returns the
    ''' dictionary, and a setter call replaces it by reference.
    ''' </summary>
    Private m_ModuleDetails As New Dictionary(Of String, String)
    ''' <summary>
    ''' Registration form created by the latest RegisterProduct call; it is kept after the dialog
    ''' closes.
    ''' </summary>
    Private m_RegisterForm As LicenseForm
    ''' <summary>
    ''' Raised only through OnActivationComplete, so code outside this class signals a finished
    ''' activation by calling that method.
    ''' </summary>
    Public Event ActivationComplete()
    ''' <summary>
    ''' Map from module key to module detail, built by the load methods from the parallel key and
    ''' value lists. The first value stored for a key is kept on later loads. LicenseLimit returns
    ''' this map.
    ''' </summary>
    Private gmapModuleDetail As New Dictionary(Of String, String)
    ''' <summary>
    ''' Module keys from the latest full load, paired by index with gstrModuleDetails. Both lists
    ''' are replaced by reference on each load.
    ''' </summary>
    Private GbModules As New List(Of String)
    Private gstrModuleDetails As New List(Of String)

    Private Sub initFENNODEX_VARS(ByVal blnValue As Boolean)
        gbOkFlag = blnValue
    End Sub

    ''' <summary>
    ''' Marks the license as not date-limited. EvalPeriod calls this when it meets [ORIGINAL]=[YES],
    ''' and Evaluation then skips IsWithinEvalPeriod.
    ''' </summary>
    Private Sub initLIC_VARS()
        blnLicState = True
    End Sub

    ''' <summary>
    ''' Reads and writes the shared purchase address without any check. The constructor puts in a
    ''' default value first.
    ''' </summary>
    Public Property PurchaseUrl() As Object
        Get
            PurchaseUrl = strPurchaseUrl
        End Get
        Set(ByVal vNewValue As Object)
            strPurchaseUrl = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' An empty string is ignored, so the default name set by the constructor stays until a
    ''' non-empty name is given.
    ''' </summary>
    Public Property ConfigFile() As Object
        Get
            ConfigFile = strConfigFileName
        End Get
        Set(ByVal vNewValue As Object)
            If vNewValue <> "" Then
                strConfigFileName = vNewValue
            End If
        End Set
    End Property

    ''' <summary>
    ''' An empty string is ignored here too, keeping the constructor's default activation-info file
    ''' name.
    ''' </summary>
    Public Property ActinfoFile() As Object
        Get
            ActinfoFile = strActInfoFileName
        End Get
        Set(ByVal vNewValue As Object)
            If vNewValue <> "" Then
                strActInfoFileName = vNewValue
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter assigns only while the current name is non-empty. SetAppPath builds
    ''' strbLicensePath from this name at the moment it runs, so a new name only reaches EvalPeriod
    ''' and IsModuleBased after SetAppPath is called again.
    ''' </summary>
    Public Property LicenseFile() As Object
        Get
            LicenseFile = strLicenseFile
        End Get
        Set(ByVal vNewValue As Object)
            If Not strLicenseFile = "" Then
                strLicenseFile = vNewValue
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the shared lstModules list itself, not a copy, so a list obtained earlier reflects
    ''' later LoadModules calls that clear and refill it. Assigning replaces the shared list.
    ''' </summary>
    Public Property Modules() As List(Of String)
        Get
            Modules = lstModules
        End Get
        Set(ByVal vNewValue As List(Of String))
            lstModules = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' Gives direct access to m_ModuleDetails; changes made by the caller to the returned
    ''' dictionary are seen by every later reader.
    ''' </summary>
    Public Property ModuleDetails() As Dictionary(Of String, String)
        Get
            ModuleDetails = m_ModuleDetails
        End Get
        Set(ByVal vNewValue As Dictionary(Of String, String))
            m_ModuleDetails = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' The write-only setters feed shared fields read elsewhere. gstrProductLongName titles every
    ''' message box shown by this class.
    ''' </summary>
    Public WriteOnly Property ProductLongName() As Object
        Set(ByVal vNewValue As Object)
            gstrProductLongName = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' On a module-based license this must be set before Evaluation. Otherwise Evaluation shows a
    ''' message and returns without a result, which is 0 (AppCancel). The value also selects the
    ''' [MODULE name START] block in every module lookup.
    ''' </summary>
    Public WriteOnly Property ModuleName() As Object
        Set(ByVal vNewValue As Object)
            gstrModuleName = vNewValue
        End Set
    End Property

    Public WriteOnly Property ProductShortName() As Object
        Set(ByVal vNewValue As Object)
            gstrProductShortName = vNewValue
        End Set
    End Property

    Public WriteOnly Property ProductVersion() As Object
        Set(ByVal vNewValue As Object)
            gstrProductVersion = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' The module version is passed to CheckStateForModule. There only the part before the first
    ''' dot is compared with the stored version.
    ''' </summary>
    Public WriteOnly Property ModuleVersion() As Object
        Set(ByVal vNewValue As Object)
            gstrModuleVersion = vNewValue
        End Set
    End Property

    Public WriteOnly Property CurrentNumberOfUnits() As Object
        Set(ByVal vNewValue As Object)
            gstrCurrentNumberOfUnits = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' Every WriteToLogFile call in this class passes this path, so set it before calling any
    ''' method that can fail.
    ''' </summary>
    Public WriteOnly Property ProductLogFilePath() As Object
        Set(ByVal vNewValue As Object)
            gstrProductLogFilePath = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' Default names and flags. With gbActivateFullVersion False, the activation loops in
    ''' Evaluation and EvaluationForModule take their non-activation branch on the first pass.
    ''' </summary>
    Private Sub initConfig_UseFiles()
        gbActivateFullVersion = False
        strPurchaseUrl = "www.pelvera.com"
        strConfigFileName = "Fennodex.cfg"
        strActInfoFileName = "Actinfo.txt"
        strLicenseFile = "Fennodex.lic"
    End Sub
    ''' <summary>
    ''' The constructor only applies defaults. SetAppPath, or a gszAppPath set by other code, is
    ''' still needed before the license and config files can be found.
    ''' </summary>
    Sub New()
        initConfig_UseFiles()
    End Sub

    ''' <summary>
    ''' The first non-empty title wins; once a title is set, later calls change nothing.
    ''' </summary>
    Public Sub SetProductTitle(ByVal strProductTitle As String, Optional ByRef bSpace As Boolean = False)
        If gstrProductTitle = "" Then
            gstrProductTitle = strProductTitle
        End If
    End Sub

    ''' <summary>
    ''' gstrAppCopyright keeps the first non-empty string ever passed, while gstrCopyright follows
    ''' the latest argument and falls back to a fixed default text when the argument is empty.
    ''' Evaluation re-applies gstrAppCopyright through this method on each loop pass.
    ''' </summary>
    Public Sub SetCopyrightString(ByVal strCopyright As String)
        If gstrAppCopyright = "" Then
            gstrAppCopyright = strCopyright
        End If
        If strCopyright = "" Then
            gstrCopyright = "Pelvera Software Systems Private Limited. All rights reserved."
        Else
            gstrCopyright = strCopyright
        End If
    End Sub

    ''' <summary>
    ''' Derives the license file path and the License.txt path from the application folder and
    ''' stores the folder in gszAppPath. A null or empty folder leaves all three unchanged.
    ''' </summary>
    Public Sub SetAppPath(ByVal szAppPath As String)
        If Not String.IsNullOrEmpty(szAppPath) Then
            ' A separator is added only when missing. For example, "C:\App" gives "C:\App\" plus
            ' the license file name and "C:\App\License.txt", while "C:\App\" gives the same
            ' results without doubling the backslash.
            If Not szAppPath.EndsWith("\") Then
                strbLicensePath = szAppPath & "\" & strLicenseFile
                gstrLicenseFileName = szAppPath & "\License.txt"
            Else
                strbLicensePath = szAppPath & strLicenseFile
                gstrLicenseFileName = szAppPath & "License.txt"
            End If
            gszAppPath = szAppPath
        End If
    End Sub

    ''' <summary>
    ''' Shows the About dialog modally over the owner. It passes this instance so the dialog can
    ''' read license details, with empty user-data path and folder name and no callbacks.
    ''' </summary>
    Public Sub ShowAboutDialog(ByVal objOwnerForm As Object, ByVal loadAtStartup As Boolean, ByVal productLogo As Object, ByVal programFilesPath As String, ByVal appDataPath As String)

        Dim objAboutForm As New Dialogs.AboutDialog(Me, loadAtStartup, productLogo, programFilesPath, appDataPath, "", "", False, Nothing, Nothing, Nothing)
        objAboutForm.ShowDialog(objOwnerForm)
        objAboutForm = Nothing
    End Sub

    ''' <summary>
    ''' Full overload. The three handlers follow the delegate signatures declared at the end of this
    ''' class and are passed on to the dialog unchanged.
    ''' </summary>
    Public Sub ShowAboutDialog(ByVal objOwnerForm As Object, ByVal loadAtStartup As Boolean, ByVal productLogo As Object, ByVal programFilesPath As String, ByVal appDataPath As String, ByVal userDataPath As String, ByVal appDataFolderName As String, _
                               ByVal showAppDataFolderChangeTooltip As Boolean, ByVal handler As AppDataFolderChangeCallback, ByVal licenseActivationHandler As LicenseActivatedCallback, ByVal UpgradeHandler As UpgradeCallback)

        Dim objAboutForm As New Dialogs.AboutDialog(Me, loadAtStartup, productLogo, programFilesPath, appDataPath, userDataPath, appDataFolderName, showAppDataFolderChangeTooltip, handler, licenseActivationHandler, UpgradeHandler)
        objAboutForm.ShowDialog(objOwnerForm)
        objAboutForm = Nothing

    End Sub

    ''' <summary>
    ''' Shows a license form modally and closes it when the result is OK. Unlike RegisterProduct, it
    ''' does not reload the cached license fields afterwards.
    ''' </summary>
    Public Sub ShowRegisterDialog()
        Dim dlgResult As System.Windows.Forms.DialogResult
        Dim objRegdForm As New LicenseForm()
        objRegdForm = New LicenseForm()
        dlgResult = objRegdForm.ShowDialog()
        If dlgResult = Windows.Forms.DialogResult.OK Then
            objRegdForm.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reads the license record from the chosen source and either hands six values back to the
    ''' caller or refreshes all cached fields. Module-based licenses are looked up by the shared
    ''' module name and version; other licenses are looked up by the source product name and version
    ''' passed in. The locals passed to the reader are read back afterwards as the license values.
    ''' Any failure is logged and swallowed.
    ''' </summary>
    Public Sub UpdateLicenseInfo(ByVal iOption As Int16, ByVal strReadFromOption As String, ByVal szConfigFileName As String, _
                                         ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, _
                                         Optional ByRef szProductName As String = "", Optional ByRef szMajorVersion As String = "", Optional ByRef szMinorVersion As String = "", Optional ByRef szLicenseType As String = "", _
                                         Optional ByRef iEvalPeriod As Int16 = 0, Optional ByRef szActivationID As String = "")

        Dim szCurrentNumberOfUnits As String = String.Empty
        Dim szOrgInstallDate As String = String.Empty
        Dim szLicenseProductName As String = String.Empty
        Dim szLicenseKey As String = String.Empty
        Dim szMajorVersionInfo As String = String.Empty
        Dim szMinorVersionInfo As String = String.Empty
        Dim szPurchasedType As String = String.Empty
        Dim szLicenseDisplayName As String = String.Empty
        Dim szLicenseDescription As String = String.Empty
        Dim iNumDaysForversion As Int16
        Dim szTransactionID As String = String.Empty
        Dim szCustomerName As String = String.Empty
        Dim szCustomerEmail As String = String.Empty
        Dim szCurNumLicense As String = String.Empty
        Dim szPurchaseDate As String = String.Empty
        Dim szValidUntil As String = String.Empty
        Dim szLicenseActivationID As String = String.Empty
        Dim szValidFrom As String = String.Empty
        Dim szValidUntilDisplayName As String = String.Empty
        Dim szValidFromDisplayName As String = String.Empty
        Dim szUnitDisplayName As String = String.Empty
        Dim szTotalNumberOfUnits As String = String.Empty
        Dim szEditonType As String = String.Empty
        Dim szModuleInfo() As String

        Dim lstKey As New List(Of String)
        Dim lstValue As New List(Of String)

        Try
            ' For module-based licenses szSrcProductName and szSrcProductVersion are not used;
            ' gstrModuleName and gstrModuleVersion select the record instead.
            If IsModuleBased() Then
                GetORPutModuleLicenseInfo(strReadFromOption, "GET", szConfigFileName, gstrModuleName, gstrModuleVersion, szCurrentNumberOfUnits, szOrgInstallDate, szLicenseProductName, szLicenseKey,
                                    szMajorVersionInfo, szMinorVersionInfo, szPurchasedType, szLicenseDisplayName, szLicenseDescription, iNumDaysForversion,
                                   szTransactionID, szCustomerName, szCustomerEmail, szCurNumLicense, szPurchaseDate, szValidUntil, szLicenseActivationID, szValidFrom, szValidUntilDisplayName, szValidFromDisplayName,
                                   lstKey, lstValue, szEditonType)
            Else
                GetORPutLicenseInfo(strReadFromOption, "GET", szConfigFileName, szSrcProductName, szSrcProductVersion, szCurrentNumberOfUnits, szOrgInstallDate, szLicenseProductName, szLicenseKey,
                                    szMajorVersionInfo, szMinorVersionInfo, szPurchasedType, szLicenseDisplayName, szLicenseDescription, iNumDaysForversion,
                                   szTransactionID, szCustomerName, szCustomerEmail, szCurNumLicense, szPurchaseDate, szValidUntil, szLicenseActivationID, szValidFrom, szValidUntilDisplayName, szValidFromDisplayName,
                                   lstKey, lstValue, szEditonType)
            End If

            ' Options 1 and 2 only return values through the ByRef arguments and leave the cached
            ' fields alone. Any other option, which callers here pass as 3, overwrites the cached
            ' fields and also returns the activation ID.
            If iOption = 1 Or iOption = 2 Then
                szProductName = szLicenseProductName
                szMajorVersion = szMajorVersionInfo
                szMinorVersion = szMinorVersionInfo
                szLicenseType = szPurchasedType
                szActivationID = szLicenseActivationID
                iEvalPeriod = iNumDaysForversion
            Else
                gstrNumberOfUnits = szCurrentNumberOfUnits
                gstrOrgInstallingDate = szOrgInstallDate
                gstrLicenseKey = szLicenseKey
                gstrLicenseType = szPurchasedType
                gstrLicenseDisplayName = szLicenseDisplayName
                gstrLicenseDescription = szLicenseDescription
                ' gnTotal takes the stored evaluation day count here. Evaluation later replaces it
                ' with the value parsed by EvalPeriod.
                gnTotal = iNumDaysForversion
                gstrTransactionID = szTransactionID
                gstrCustomerName = szCustomerName
                gstrCustomerEmail = szCustomerEmail
                gstrCurNumLicense = szCurNumLicense
                gstrPurchaseDate = szPurchaseDate
                gstrValidUntil = szValidUntil
                szActivationID = szLicenseActivationID
                gstrValidFrom = szValidFrom
                gstrValidUntilDisplayName = szValidUntilDisplayName
                gstrValidFromDisplayName = szValidFromDisplayName

                ' The lists are kept by reference, not copied, so GbModules and gstrModuleDetails
                ' stay paired by index as the reader produced them.
                gstrModuleDetails = lstValue
                GbModules = lstKey
                gstrLicenseEdition = szEditonType
                ' This branch starts a fresh evaluation: the expiry flag is cleared, and the date
                ' count and day counter are zeroed, so the next EvalPeriod starts collecting dates
                ' at index 1.
                gbExceed = False
                intNumDays = 0
                j = 0
                Dim count As Int32 = 0

                ' The map is filled only when the key and value lists have equal length, pairing
                ' them by index. A key already present keeps its first value, because
                ' Dictionary.Add would throw on a duplicate key.
                If gstrModuleDetails.Count = lstKey.Count Then

                    count = gstrModuleDetails.Count

                    For l As Int32 = 0 To count - 1
                        If Not gmapModuleDetail.ContainsKey(lstKey(l).ToString) Then
                            gmapModuleDetail.Add(lstKey(l).ToString, lstValue(l).ToString)
                        End If

                    Next
                End If
            End If

        Catch ex As Exception
            ' Errors are logged and swallowed. Fields assigned before the failing step keep their
            ' new values, so a partial load is possible.
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "UpdateLicenseinfo")
        Finally
            szCurrentNumberOfUnits = Nothing
            szOrgInstallDate = Nothing
            szLicenseProductName = Nothing
            szLicenseKey = Nothing
            szMajorVersionInfo = Nothing
            szMinorVersionInfo = Nothing
            szPurchasedType = Nothing
            szLicenseDisplayName = Nothing
            szLicenseDescription = Nothing
            iNumDaysForversion = Nothing
            szTransactionID = Nothing
            szCustomerName = Nothing
            szCustomerEmail = Nothing
            szCurNumLicense = Nothing
            szPurchaseDate = Nothing
            szValidUntil = Nothing
            szLicenseActivationID = Nothing
            szValidFrom = Nothing
            szValidUntilDisplayName = Nothing
            szValidFromDisplayName = Nothing
            szUnitDisplayName = Nothing
            szTotalNumberOfUnits = Nothing
            szEditonType = Nothing
            szModuleInfo = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Lets code outside the class raise ActivationComplete; handlers run synchronously on the
    ''' caller's thread.
    ''' </summary>
    Public Sub OnActivationComplete()
        RaiseEvent ActivationComplete()
    End Sub

    ''' <summary>
    ''' Fills the shared module list from the first non-empty MODULESLIST entry of the decoded
    ''' config text. The text is split on LICENSEINFO_SEPARATOR into entries, and each entry is
    ''' checked with Contains.
    ''' </summary>
    Public Sub LoadModules(ByVal szConfigFileName As String)

        Dim i As Int16
        Dim j As Int16
        Dim szConfigText As String = GetConfigFileText()

        Dim szArrText As String = szConfigText
        Dim arrText() As String
        Dim szText As String
        Dim arrConvert() As String
        arrText = szArrText.Split(LICENSEINFO_SEPARATOR)
        For j = arrText.GetLowerBound(0) To arrText.GetUpperBound(0)
            szText = arrText(j)
            If szText.Contains("MODULESLIST=") Then
                ' Strips the 12-character "MODULESLIST=" prefix. For example,
                ' "MODULESLIST=Sales,Stock" yields "Sales,Stock", which is split into "Sales" and
                ' "Stock". Names are not trimmed, so a space after a comma stays part of the next
                ' name.
                szText = szText.Substring(12, szText.Length - 12)
                If Not szText = "" Then

                    arrConvert = szText.Split(",")

                    ' The list is cleared only once a non-empty value has been found. If no such
                    ' entry exists, lstModules keeps its previous contents.
                    lstModules.Clear()
                    For i = arrConvert.GetLowerBound(0) To arrConvert.GetUpperBound(0)
                        lstModules.Add(arrConvert(i))
                    Next
                    Exit For
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same reading as UpdateLicenseInfo, but always for a non-module license. Its full-load branch
    ''' does not reset gbExceed, intNumDays or j, so it can refresh fields in the middle of an
    ''' evaluation without disturbing the date state. Nothing assigns the Int16 result, so it is 0,
    ''' and callers here ignore it.
    ''' </summary>
    Private Function GetLicenseInfo(ByVal iOption As Int16, ByVal strReadFromOption As String, ByVal szConfigFileName As String, _
                                    ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, _
                                    Optional ByRef szProductName As String = "", Optional ByRef szMajorVersion As String = "", Optional ByRef szMinorVersion As String = "", Optional ByRef szLicenseType As String = "", _
                                    Optional ByRef iEvalPeriod As Int16 = 0, Optional ByRef szActivationID As String = "") As Int16

        Dim szCurrentNumberOfUnits As String = String.Empty
        Dim szOrgInstallDate As String = String.Empty
        Dim szLicenseProductName As String = String.Empty
        Dim szLicenseKey As String = String.Empty
        Dim szMajorVersionInfo As String = String.Empty
        Dim szMinorVersionInfo As String = String.Empty
        Dim szPurchasedType As String = String.Empty
        Dim szLicenseDisplayName As String = String.Empty
        Dim szLicenseDescription As String = String.Empty
        Dim iNumDaysForversion As Int16
        Dim szTransactionID As String = String.Empty
        Dim szCustomerName As String = String.Empty
        Dim szCustomerEmail As String = String.Empty
        Dim szCurNumLicense As String = String.Empty
        Dim szPurchaseDate As String = String.Empty
        Dim szValidUntil As String = String.Empty
        Dim szLicenseActivationID As String = String.Empty
        Dim szValidFrom As String = String.Empty
        Dim szValidUntilDisplayName As String = String.Empty
        Dim szValidFromDisplayName As String = String.Empty
        Dim szUnitDisplayName As String = String.Empty
        Dim szTotalNumberOfUnits As String = String.Empty
        Dim szEditonType As String = String.Empty
        Dim szModuleInfo() As String

        Dim lstKey As New List(Of String)
        Dim lstValue As New List(Of String)

        Try
            GetORPutLicenseInfo(strReadFromOption, "GET", szConfigFileName, szSrcProductName, szSrcProductVersion, szCurrentNumberOfUnits, szOrgInstallDate, szLicenseProductName, szLicenseKey,
                                szMajorVersionInfo, szMinorVersionInfo, szPurchasedType, szLicenseDisplayName, szLicenseDescription, iNumDaysForversion,
                               szTransactionID, szCustomerName, szCustomerEmail, szCurNumLicense, szPurchaseDate, szValidUntil, szLicenseActivationID, szValidFrom, szValidUntilDisplayName, szValidFromDisplayName,
                               lstKey, lstValue, szEditonType)

            ' Options 1 and 2 return values to the caller only; any other option refreshes the
            ' cached fields and the module map.
            If iOption = 1 Or iOption = 2 Then
                szProductName = szLicenseProductName
                szMajorVersion = szMajorVersionInfo
                szMinorVersion = szMinorVersionInfo
                szLicenseType = szPurchasedType
                szActivationID = szLicenseActivationID
                iEvalPeriod = iNumDaysForversion
            Else
                gstrNumberOfUnits = szCurrentNumberOfUnits
                gstrOrgInstallingDate = szOrgInstallDate
                gstrLicenseKey = szLicenseKey
                gstrLicenseType = szPurchasedType
                gstrLicenseDisplayName = szLicenseDisplayName
                gstrLicenseDescription = szLicenseDescription
                gnTotal = iNumDaysForversion
                gstrTransactionID = szTransactionID
                gstrCustomerName = szCustomerName
                gstrCustomerEmail = szCustomerEmail
                gstrCurNumLicense = szCurNumLicense
                gstrPurchaseDate = szPurchaseDate
                gstrValidUntil = szValidUntil
                szActivationID = szLicenseActivationID
                gstrValidFrom = szValidFrom
                gstrValidUntilDisplayName = szValidUntilDisplayName
                gstrValidFromDisplayName = szValidFromDisplayName
                GbModules = lstKey
                gstrModuleDetails = lstValue
                gstrLicenseEdition = szEditonType
                Dim count As Int32 = 0

                ' The key and value lists are paired by index only when their lengths match. Keys
                ' already present in gmapModuleDetail keep their earlier value.
                If gstrModuleDetails.Count = lstKey.Count Then

                    count = gstrModuleDetails.Count

                    For l As Int32 = 0 To count - 1
                        If Not gmapModuleDetail.ContainsKey(lstKey(l).ToString) Then
                            gmapModuleDetail.Add(lstKey(l).ToString, lstValue(l).ToString)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "GetLicenseInfo")
        Finally
            szCurrentNumberOfUnits = Nothing
            szOrgInstallDate = Nothing
            szLicenseProductName = Nothing
            szLicenseKey = Nothing
            szMajorVersionInfo = Nothing
            szMinorVersionInfo = Nothing
            szPurchasedType = Nothing
            szLicenseDisplayName = Nothing
            szLicenseDescription = Nothing
            iNumDaysForversion = Nothing
            szTransactionID = Nothing
            szCustomerName = Nothing
            szCustomerEmail = Nothing
            szCurNumLicense = Nothing
            szPurchaseDate = Nothing
            szValidUntil = Nothing
            szLicenseActivationID = Nothing
            szValidFrom = Nothing
            szValidUntilDisplayName = Nothing
            szValidFromDisplayName = Nothing
            szUnitDisplayName = Nothing
            szTotalNumberOfUnits = Nothing
            szEditonType = Nothing
            szModuleInfo = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Module counterpart of GetLicenseInfo. It reads the record for the module name and version
    ''' given as source arguments, and like GetLicenseInfo it leaves gbExceed, intNumDays and j
    ''' untouched.
    ''' </summary>
    Private Function GetModuleLicenseInfo(ByVal iOption As Int16, ByVal strReadFromOption As String, ByVal szConfigFileName As String, _
                           ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, _
                           Optional ByRef szProductName As String = "", Optional ByRef szMajorVersion As String = "", Optional ByRef szMinorVersion As String = "", Optional ByRef szLicenseType As String = "", _
                           Optional ByRef iEvalPeriod As Int16 = 0, Optional ByRef szActivationID As String = "") As Int16

        Dim szCurrentNumberOfUnits As String = String.Empty
        Dim szOrgInstallDate As String = String.Empty
        Dim szLicenseProductName As String = String.Empty
        Dim szLicenseKey As String = String.Empty
        Dim szMajorVersionInfo As String = String.Empty
        Dim szMinorVersionInfo As String = String.Empty
        Dim szPurchasedType As String = String.Empty
        Dim szLicenseDisplayName As String = String.Empty
        Dim szLicenseDescription As String = String.Empty
        Dim iNumDaysForversion As Int16
        Dim szTransactionID As String = String.Empty
        Dim szCustomerName As String = String.Empty
        Dim szCustomerEmail As String = String.Empty
        Dim szCurNumLicense As String = String.Empty
        Dim szPurchaseDate As String = String.Empty
        Dim szValidUntil As String = String.Empty
        Dim szLicenseActivationID As String = String.Empty
        Dim szValidFrom As String = String.Empty
        Dim szValidUntilDisplayName As String = String.Empty
        Dim szValidFromDisplayName As String = String.Empty
        Dim szUnitDisplayName As String = String.Empty
        Dim szTotalNumberOfUnits As String = String.Empty
        Dim szEditonType As String = String.Empty
        Dim szModuleInfo() As String

        Dim lstKey As New List(Of String)
        Dim lstValue As New List(Of String)

        Try

            GetORPutModuleLicenseInfo(strReadFromOption, "GET", szConfigFileName, szSrcProductName, szSrcProductVersion, szCurrentNumberOfUnits, szOrgInstallDate, szLicenseProductName, szLicenseKey,
                                szMajorVersionInfo, szMinorVersionInfo, szPurchasedType, szLicenseDisplayName, szLicenseDescription, iNumDaysForversion,
                               szTransactionID, szCustomerName, szCustomerEmail, szCurNumLicense, szPurchaseDate, szValidUntil, szLicenseActivationID, szValidFrom, szValidUntilDisplayName, szValidFromDisplayName,
                               lstKey, lstValue, szEditonType)

            If iOption = 1 Or iOption = 2 Then
                szProductName = szLicenseProductName
                szMajorVersion = szMajorVersionInfo
                szMinorVersion = szMinorVersionInfo
                szLicenseType = szPurchasedType
                szActivationID = szLicenseActivationID
                iEvalPeriod = iNumDaysForversion
            Else
                gstrNumberOfUnits = szCurrentNumberOfUnits
                gstrOrgInstallingDate = szOrgInstallDate
                ' Here the value read into the license-key slot is stored in
                ' gstrModuleShortVersion rather than gstrLicenseKey, so gstrLicenseKey keeps
                ' whatever an earlier load left in it.
                gstrModuleShortVersion = szLicenseKey
                gstrLicenseType = szPurchasedType
                gstrLicenseDisplayName = szLicenseDisplayName
                gstrLicenseDescription = szLicenseDescription
                gnTotal = iNumDaysForversion
                gstrTransactionID = szTransactionID
                gstrCustomerName = szCustomerName
                gstrCustomerEmail = szCustomerEmail
                gstrCurNumLicense = szCurNumLicense
                gstrPurchaseDate = szPurchaseDate
                gstrValidUntil = szValidUntil
                szActivationID = szLicenseActivationID
                gstrValidFrom = szValidFrom
                gstrValidUntilDisplayName = szValidUntilDisplayName
                gstrValidFromDisplayName = szValidFromDisplayName
                GbModules = lstKey
                gstrModuleDetails = lstValue
                gstrLicenseEdition = szEditonType
                Dim count As Int32 = 0

                If gstrModuleDetails.Count = lstKey.Count Then

                    count = gstrModuleDetails.Count

                    For l As Int32 = 0 To count - 1
                        If Not gmapModuleDetail.ContainsKey(lstKey(l).ToString) Then
                            gmapModuleDetail.Add(lstKey(l).ToString, lstValue(l).ToString)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "GetModuleLicenseInfo")
        Finally
            szCurrentNumberOfUnits = Nothing
            szOrgInstallDate = Nothing
            szLicenseProductName = Nothing
            szLicenseKey = Nothing
            szMajorVersionInfo = Nothing
            szMinorVersionInfo = Nothing
            szPurchasedType = Nothing
            szLicenseDisplayName = Nothing
            szLicenseDescription = Nothing
            iNumDaysForversion = Nothing
            szTransactionID = Nothing
            szCustomerName = Nothing
            szCustomerEmail = Nothing
            szCurNumLicense = Nothing
            szPurchaseDate = Nothing
            szValidUntil = Nothing
            szLicenseActivationID = Nothing
            szValidFrom = Nothing
            szValidUntilDisplayName = Nothing
            szValidFromDisplayName = Nothing
            szUnitDisplayName = Nothing
            szTotalNumberOfUnits = Nothing
            szEditonType = Nothing
            szModuleInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Parses the decoded license file and returns the evaluation period in days. It returns 0 when
    ''' the file is missing, the value is empty or perpetual, or parsing fails before the period is
    ''' read. Along the way it sets blnLicState, blodone, gbDateFlag and gstrProductTitle, and
    ''' appends every [DATE] entry to edate.
    ''' </summary>
    Private Function EvalPeriod() As Int16

        Dim k As Int16
        Dim cnt As Int16
        Dim strBuffer As String = ""
        Dim szProductNames As String = ""
        Dim strActName As String = ""
        Dim szDeencryptInfo As String = ""
        Dim szArrText() As String

        Try

            ' Both flags are cleared first, so a missing file or an early failure leaves
            ' gbDateFlag False.
            blodone = False
            gbDateFlag = False
            ' A missing license file returns 0 at once, which callers treat as a period of zero
            ' days.
            If Not File.Exists(strbLicensePath) Then Exit Function
            Dim aStream As FileStream = File.OpenRead(strbLicensePath) 'Open the file passed as the argument
            Dim reader As New StreamReader(aStream)                 'Read the contents of the file into a stream
            Dim contents As String = reader.ReadToEnd()
            strBuffer = contents
            reader.Close()                                          'Close the io streams
            aStream.Close()
            ' The file is decoded with mode 1 of Deentinf, the same mode GetConfigFileText uses
            ' for the config file.
            szDeencryptInfo = Deentinf(1, strBuffer)

            ' For module-based licenses the product name is taken from the whole file first. The
            ' text is then cut down to this module's block, so the later loop only sees that
            ' module's entries.
            If IsModuleBased() Then
                szArrText = szDeencryptInfo.Split(LICENSEINFO_SEPARATOR)
                For k = szArrText.GetLowerBound(0) To szArrText.GetUpperBound(0)
                    szProductNames = szArrText(k)
                    If (szProductNames.Contains("[PRODUCTNAME]=[")) Then
                        ' Removes the 15-character "[PRODUCTNAME]=[" prefix and the closing
                        ' bracket. For example, "[PRODUCTNAME]=[Abc]" (19 characters) gives
                        ' Substring(15, 3), which is "Abc".
                        szProductNames = szProductNames.Substring(15, szProductNames.Length - 16)
                        If (Not szProductNames = "") And (gstrProductTitle = "") Then
                            gstrProductTitle = szProductNames.Trim()
                        End If

                    End If
                    szProductNames = ""
                Next
                szArrText = Nothing
                ' The second string lacks the space before START, so its length is one less than
                ' the marker's, and the + 1 makes up for it. For module "AB", "[MODULE AB START]"
                ' has 17 characters and "[MODULE ABSTART]" has 16, so start = marker index + 17,
                ' just past the marker. If either marker is missing, Substring throws and the
                ' Catch handles it.
                Dim start As Int32 = szDeencryptInfo.IndexOf("[MODULE " & gstrModuleName & " START]") + ("[MODULE " & gstrModuleName & "START]").Length + 1
                Dim [End] As Int32 = szDeencryptInfo.LastIndexOf("[MODULE " & gstrModuleName & " END]")

                szDeencryptInfo = szDeencryptInfo.Substring(start, [End] - start)
                ' Pipe characters left at the block's edges are trimmed so the split does not
                ' yield empty first or last entries.
                szDeencryptInfo = szDeencryptInfo.Trim("|"c)
            End If

            szArrText = szDeencryptInfo.Split(LICENSEINFO_SEPARATOR)
            For k = szArrText.GetLowerBound(0) To szArrText.GetUpperBound(0)
                szProductNames = szArrText(k)
                ' [ORIGINAL]=[YES] marks the copy as not date-limited through initLIC_VARS; the
                ' stripped substring is not used afterwards.
                If (szProductNames.Contains("[ORIGINAL]=[YES]")) Then
                    szProductNames = szProductNames.Substring(12, szProductNames.Length - 13)
                    initLIC_VARS()
                ElseIf (szProductNames.Contains("[EVALUATIONPERIOD]=[")) Then
                    ' Removes the 20-character "[EVALUATIONPERIOD]=[" prefix and the closing
                    ' bracket, so "[EVALUATIONPERIOD]=[30]" gives "30", which becomes the return
                    ' value. "perpetual" in any letter case sets blnLicState instead. A
                    ' non-numeric value makes CType throw, and the Catch leaves the result as
                    ' parsed so far.
                    szProductNames = szProductNames.Substring(20, szProductNames.Length - 21)
                    If szProductNames.ToLower() = "perpetual" Then
                        blnLicState = True
                    Else
                        If Not szProductNames = "" Then
                            EvalPeriod = CType(szProductNames, Int16)
                        End If
                    End If

                    blodone = True
                ElseIf (szProductNames.Contains("[ALWAYSRUN]=[YES]")) Then
                    blodone = False
                ElseIf (szProductNames.Contains("[PRODUCTNAME]=[")) Then
                    szProductNames = szProductNames.Substring(15, szProductNames.Length - 16)
                    If (Not szProductNames = "") And (gstrProductTitle = "") Then
                        gstrProductTitle = szProductNames.Trim()
                    End If
                ElseIf ((szProductNames.Contains("[DATE]=[")) And (intNumDays < 25000)) Then
                    intNumDays += 1
                    ' ReDim Preserve grows the array by one slot per date while keeping earlier
                    ' entries, so edate(intNumDays) is always the newest date.
                    ReDim Preserve edate(intNumDays)
                    edate(intNumDays) = szProductNames.Substring(8, szProductNames.Length - 9)
                End If
                szProductNames = ""
            Next
            ' gbDateFlag is updated only when the whole parse succeeds; an exception leaves it
            ' False from the reset at the start.
            gbDateFlag = blodone
        Catch ex As Exception
            ' Errors are logged and also shown to the user. The returned period keeps whatever
            ' value was set before the failure.
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "GetEvalPeriod")
            MessageBox.Show(ex.Message, gstrProductLongName & " - GEP", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            cnt = Nothing
            strBuffer = Nothing
            szProductNames = Nothing
            k = Nothing
            strActName = Nothing
            szDeencryptInfo = Nothing
            szArrText = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records the current run by sending a [DATE] entry for the license file to the PUT call. It
    ''' returns True only after the entry has been sent. While blnInPriorActivationDate is True
    ''' nothing is written and the result is False, which makes both IsWithinEvalPeriod and the else
    ''' branch of Exceed report failure.
    ''' </summary>
    Private Function WriteFile() As Boolean

        Dim szDateTime As DateTime = New DateTime()
        Dim szSysDate As String = String.Empty
        Dim szAFileDataWithDate As String = String.Empty

        Try

            If Not blnInPriorActivationDate Then

                szDateTime = Date.Now
                ' The "G" pattern with invariant format info gives month/day/year followed by
                ' 24-hour time. Stored entries therefore share one layout whatever the user's
                ' regional settings.
                szSysDate = szDateTime.ToString("G", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                szAFileDataWithDate = "[DATE]=[" & szSysDate & "]"
                ' Module-based licenses take the entry under the module short name, which
                ' EvaluationForModule copies from gstrModuleName. Other licenses pass an empty
                ' product name.
                If IsModuleBased() Then
                    GetORPutModuleLicenseInfo("USE_LICENSE_FILE", "PUT", strbLicensePath, gstrModuleShortName, "", _
                       szAFileDataWithDate, "", "", "", "", "", "", "", "", 0, _
                       "", "", "", "", "", "", "", "", "", "", _
                       Nothing, Nothing, "")
                Else
                    GetORPutLicenseInfo("USE_LICENSE_FILE", "PUT", strbLicensePath, "", "", _
                       szAFileDataWithDate, "", "", "", "", "", "", "", "", 0, _
                       "", "", "", "", "", "", "", "", "", "", _
                       Nothing, Nothing, "")

                End If
                WriteFile = True
            End If
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "WriteFile")
            MessageBox.Show(ex.Message, gstrProductLongName & " - WF", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            szAFileDataWithDate = Nothing
            szSysDate = Nothing
            szDateTime = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when every recorded run date lies inside the evaluation period and today's date
    ''' has been written. On the way it sets gnStart, the day number reported by GetNthDay. Exceed
    ''' reads the field i, so EvalPeriod's result must be stored there first.
    ''' </summary>
    Private Function IsWithinEvalPeriod() As Boolean

        Dim index As Int16
        Dim nCount As Int32
        Dim szOrgInstallDate As Date

        ' With 25000 or more dates nothing is checked, and the result stays False.
        If (intNumDays < 25000) Then

            If Not intNumDays = 0 Then
                If intNumDays >= 1 Then
                    ' Every recorded date must pass Exceed. The first date that fails returns
                    ' False at once, skipping both the gnStart update and the new date write.
                    For index = 1 To intNumDays
                        If Not Exceed(edate(index)) Then
                            Exit Function
                        End If
                    Next
                End If
                ' j receives the day difference between the first recorded date and now. With no
                ' dates, j keeps its earlier value, which is 0 after a full load.
                GetDateDiffValues(edate(1), "NOW_LAST", j, 0, 0, 0, 0)
            End If

            If Not gstrValidFrom = "" Then

                szOrgInstallDate = CType(GetDateinCurrentCultureFormat(gstrValidFrom), DateTime)
                ' For these three license types the day number counts from ValidFrom: 1 on that
                ' day, 0 before it, and otherwise the difference plus one. For example, if the
                ' helper reports 9 days since ValidFrom, gnStart is 10. Other types use j + 1, so
                ' 4 days since the first run gives day 5.
                If gstrLicenseType = "Consulting License" Or gstrLicenseType = "NFR License" Or gstrLicenseType = "Free License" Then
                    If DateTime.Now.Date = szOrgInstallDate.Date Then
                        gnStart = 1
                    ElseIf DateTime.Now.Date < szOrgInstallDate.Date Then
                        gnStart = 0
                    Else
                        GetDateDiffValues(gstrValidFrom, "NOW_LAST", nCount, 0, 0, 0, 0)
                        gnStart = nCount + 1
                    End If
                Else
                    gnStart = j + 1
                End If
            Else
                gnStart = j + 1
            End If

            ' The date is written only after the checks pass. A failed or skipped write, including
            ' during prior activation, makes the result False.
            If Not WriteFile() Then Exit Function
            IsWithinEvalPeriod = True
        End If
    End Function

    ''' <summary>
    ''' Tests one recorded date against the evaluation period held in i. With i = 30, a date the
    ''' helper reports as 29 days before now passes, while 30 days, or a future date giving a
    ''' negative count, does not. A failing date triggers a fresh date write and then returns False.
    ''' </summary>
    Private Function Exceed(ByVal s2 As String) As Boolean
        Dim daystart As Int16
        Dim DaysBetween As Int16
        Dim Months As Int16
        Dim YearsBetween As Int32
        Dim MonthsBetween As Int32
        GetDateDiffValues(s2, "NOW_LAST", daystart, DaysBetween, Months, YearsBetween, MonthsBetween)
        ' The valid range is 0 up to i - 1 days. Negative values, which come from dates later than
        ' now, fall outside it.
        If daystart < i And daystart >= 0 Then
            Exceed = True
        Else
            'we r on the last day of eval but the write date failed so rewrite again
            'regardless of eval found or not
            If Not WriteFile() Then
                Exit Function
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps each character of the ID to one digit through the case-insensitive Select table and
    ''' returns the digits as a String inside an Object. Characters outside every Case add nothing,
    ''' so the output can be shorter than the input, and an empty input gives an empty result. A
    ''' failure is logged and returns "".
    ''' </summary>
    Private Function ConvertAlphabetToNumeric(ByVal strID As String) As Object

        Dim sLicenseID As String = ""
        Dim index As Int16

        Try
            For index = 1 To strID.ToString.Length
                Select Case strID.ToString.Substring(index - 1, 1).ToLower
                    Case "m", "c", "y"
                        sLicenseID = sLicenseID & "0"
                    Case "a", "f", "u"
                        sLicenseID = sLicenseID & "1"
                    Case "n", "g", "t"
                        sLicenseID = sLicenseID & "2"
                    Case "i", "d", "q"
                        sLicenseID = sLicenseID & "3"
                    Case "v", "b", "o"
                        sLicenseID = sLicenseID & "4"
                    Case "s", "z", "l"
                        sLicenseID = sLicenseID & "5"
                    Case "r", "j"
                        sLicenseID = sLicenseID & "6"
                    Case "e", "w"
                        sLicenseID = sLicenseID & "7"
                    Case "h", "x"
                        sLicenseID = sLicenseID & "8"
                    Case "k", "p"
                        sLicenseID = sLicenseID & "9"
                End Select
            Next index
            ConvertAlphabetToNumeric = sLicenseID
            ' Recording the function name lets a later WarnMe call append " in
            ' ConvertAlphabetToNumeric" to its message.
            gstrCalledFunction = "ConvertAlphabetToNumeric"
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "ConvertAlphabetToNumeric")
            ConvertAlphabetToNumeric = ""
        Finally
            sLicenseID = Nothing
            index = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Derives the comparison string that IsItFirstTime checks against szPassword. The steps are:
    ''' pick five characters of the ID, turn them into digits with ConvertAlphabetToNumeric, map
    ''' each digit to a letter, replace each upper-case letter with its character code, and reorder
    ''' the result. Any failure, such as a too-short intermediate string, is logged and gives "",
    ''' which then cannot equal a non-empty password.
    ''' </summary>
    Private Function GeneratePassword(ByVal sLicenseID As String) As String
        Dim index As Int16
        Dim strPassword As String = ""
        Dim strtempPassword As String = ""
        Dim FinalPassword As String = ""
        Dim strID As Object

        Try
            Dim strTemp As String() = New String(4) {}
            strTemp(0) = ExtractSubstring(sLicenseID, 0, 1)
            strTemp(1) = ExtractSubstring(sLicenseID, 2, 1)
            strTemp(2) = ExtractSubstring(sLicenseID, 4, 1)
            strTemp(3) = ExtractSubstring(sLicenseID, 6, 1)
            strTemp(4) = ExtractSubstring(sLicenseID, 8, 1)
            strPassword = String.Concat(strTemp)
            strID = ConvertAlphabetToNumeric(strPassword)

            For index = 1 To strID.ToString.Length
                ' Every character here is a digit because ConvertAlphabetToNumeric emits only
                ' digits, so the Int16 conversion cannot fail on letters.
                Select Case CType(strID.ToString.Substring(index - 1, 1), Int16)
                    Case 0 : strtempPassword = strtempPassword & "v"
                    Case 1 : strtempPassword = strtempPassword & "g"
                    Case 2 : strtempPassword = strtempPassword & "o"
                    Case 3 : strtempPassword = strtempPassword & "u"
                    Case 4 : strtempPassword = strtempPassword & "m"
                    Case 5 : strtempPassword = strtempPassword & "a"
                    Case 6 : strtempPassword = strtempPassword & "n"
                    Case 7 : strtempPassword = strtempPassword & "s"
                    Case 8 : strtempPassword = strtempPassword & "r"
                    Case 9 : strtempPassword = strtempPassword & "i"
                End Select
            Next index
            'Now convert to ASCII numbers
            For index = 1 To strtempPassword.Length
                ' Asc on an upper-case letter gives a two-digit code, so each letter adds two
                ' digits to FinalPassword.
                FinalPassword = FinalPassword & Asc(strtempPassword.Substring(index - 1, 1).ToUpper)
            Next index
            ' Moves the last character to the front, followed by characters 1 through length minus
            ' 2, so the original first and last characters leave their places. For example,
            ' "1234567890" becomes "0" followed by "23456789". Strings shorter than two characters
            ' make Substring throw.
            FinalPassword = FinalPassword.Substring(FinalPassword.Length - 1) & FinalPassword.Substring(1, FinalPassword.Length - 2)
            GeneratePassword = FinalPassword
            gstrCalledFunction = "GeneratePassword"
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "GeneratePassword")
            GeneratePassword = ""
        Finally
            strID = Nothing
            strPassword = Nothing
            strtempPassword = Nothing
            FinalPassword = Nothing
            index = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shows a message box with the message and any recorded function name, then returns the button
    ''' result as Int16. A non-empty gstrCalledFunction is rewritten with " in " in front before it
    ''' is appended, which is why callers clear it first to show the bare message.
    ''' </summary>
    Private Function WarnMe(ByVal szMessage As String, Optional ByRef szMsgBoxTitle As String = "", Optional ByRef MsgBoxIcon As System.Windows.Forms.MessageBoxIcon = MessageBoxIcon.Exclamation) As Int16
        Dim vAns As Int16

        If gstrCalledFunction <> "" Then gstrCalledFunction = " in " & gstrCalledFunction
        If IsNothing(MsgBoxIcon) And IsNothing(szMsgBoxTitle) Then
            vAns = MessageBox.Show(szMessage & gstrCalledFunction)
        ElseIf IsNothing(MsgBoxIcon) And Not IsNothing(szMsgBoxTitle) Then
            vAns = MessageBox.Show(szMessage & gstrCalledFunction, szMsgBoxTitle, MessageBoxButtons.OK)
        ElseIf Not IsNothing(MsgBoxIcon) And IsNothing(szMsgBoxTitle) Then
            vAns = MessageBox.Show(szMessage & gstrCalledFunction, szMsgBoxTitle, MessageBoxButtons.OK, MsgBoxIcon)
        Else
            vAns = MessageBox.Show(szMessage & gstrCalledFunction, szMsgBoxTitle, MessageBoxButtons.OK, MsgBoxIcon)
        End If
        WarnMe = vAns

    End Function

    ''' <summary>
    ''' Returns True when no recorded run date lies after today, meaning the clock has not gone back
    ''' behind a stored run; it returns False at the first future date. With no dates the result is
    ''' True, and at 25000 or more dates the function returns the default False.
    ''' </summary>
    Private Function SameDayCheck() As Boolean
        If (intNumDays < 25000) Then
            If intNumDays <> 0 Then
                If intNumDays >= 1 Then
                    For i As Int16 = 1 To intNumDays
                        If Not CheckDateAlreadyExist(edate(i)) Then
                            Return False
                        End If
                    Next
                End If
            End If
            Return True
        End If

    End Function

    ''' <summary>
    ''' True when today is on or after the given date, comparing whole days only; a date later than
    ''' today gives False. The string is converted through GetDateinCurrentCultureFormat before the
    ''' comparison.
    ''' </summary>
    Private Function CheckDateAlreadyExist(ByVal strDate As String) As Boolean
        Dim dtDate As Date = CType(GetDateinCurrentCultureFormat(strDate), DateTime)
        If DateTime.Now.Date >= dtDate.Date Then
            CheckDateAlreadyExist = True
        Else
            CheckDateAlreadyExist = False
        End If
    End Function


    ''' <summary>
    ''' Gets the remaining days for activation. 
    ''' </summary>
    ''' <returns></returns>
    Public Function GetRemainingLicenseDays() As Int16
        ' CDate parses gstrValidUntil with the current culture and throws when the field is empty,
        ' and nothing here catches that. Before the valid-until moment, the result is the helper's
        ' day difference plus one; at or after it, the result is 0.
        Dim remainingPeriod As Int16
        Dim comparisonValue As Int32 = 0

        comparisonValue = DateTime.Compare(DateTime.Now, CDate(gstrValidUntil))

        If comparisonValue < 0 Then
            GetDateDiffValues(gstrValidUntil, "NOW_FIRST", remainingPeriod, 0, 0, 0, 0)
            remainingPeriod = remainingPeriod + 1
        Else
            remainingPeriod = 0
        End If

        Return remainingPeriod

    End Function

    ''' <summary>
    ''' Shows the registration form modally, then returns gcrRegdReturnValue as it stands after the
    ''' dialog. The license fields are reloaded afterwards so that the properties reflect any new
    ''' license; the returned value is read before that reload.
    ''' </summary>
    Public Function RegisterProduct() As CReturn
        m_RegisterForm = New LicenseForm()
        m_RegisterForm.ShowDialog()
        m_RegisterForm.Close()
        RegisterProduct = gcrRegdReturnValue

        ' Option 3 refreshes the cached fields from the config file using the shared product name
        ' and version.
        GetLicenseInfo(3, "USE_CONFIG_FILE", _
                      gstrConfigFileName, gstrProductShortName, gstrProductVersion, "", "", _
                      "", "", 0, "")
    End Function

    ''' <summary>
    ''' Returns gnTotal, set either from the stored count on a full load or from EvalPeriod during
    ''' Evaluation, whichever ran last.
    ''' </summary>
    Public Function GetTotalPeriod() As Int16
        GetTotalPeriod = gnTotal
    End Function

    ''' <summary>
    ''' Returns gnStart as set by the last IsWithinEvalPeriod call; before any such call it holds
    ''' whatever other code left in it.
    ''' </summary>
    Public Function GetNthDay() As Int16
        GetNthDay = gnStart
    End Function

    ''' <summary>
    ''' Counts days from ValidFrom to today, inclusive of the first day: ValidFrom today gives 1,
    ''' three days ago gives 4, and a future date gives 0 or less. An empty ValidFrom, or any
    ''' exception, which is swallowed, returns 0.
    ''' </summary>
    Public Function GetNthDayforConsultingLicense() As Int16
        Try
            Dim ValidFromDate As String = Me.ValidFromDate
            Dim ValidFrom As Date

            If String.IsNullOrEmpty(ValidFromDate) = False Then
                ValidFrom = CType(GetDateinCurrentCultureFormat(ValidFromDate), DateTime)
                GetNthDayforConsultingLicense = DateTime.Now.Date.Subtract(ValidFrom).TotalDays
                GetNthDayforConsultingLicense = GetNthDayforConsultingLicense + 1
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the license count from the latest full load, or empty before one.
    ''' </summary>
    Public Function GetNumLicense() As String
        GetNumLicense = gstrCurNumLicense
    End Function
    ''' <summary>
    ''' Decides how the product may run and returns a CReturn flag. Module-based licenses go to
    ''' EvaluationForModule. Otherwise the method loads the cached fields, classifies the stored
    ''' state with CheckState, and reports errors for codes 3 to 6. Multi or Single licenses, and a
    ''' working activation state, are returned at once; in every other case the evaluation period
    ''' and run dates decide. The license fields are reloaded at the end, and any result other than
    ''' AppCancel becomes the evaluation flag for the refreshed license type.
    ''' </summary>
    Public Function Evaluation(ByVal szProductName As String, ByVal szVersion As String, ByVal iCallerId As Int16) As CReturn

        If IsModuleBased() Then
            ' Without a module name no module block can be found, so the user is told and the
            ' function returns its default of 0, which is AppCancel.
            If String.IsNullOrEmpty(gstrModuleName) Then
                MessageBox.Show("Enter the respective modules in the " & gstrProductLongName & " product.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Function
            End If
            Return EvaluationForModule(szProductName, szVersion, iCallerId)
        Else

            ' The shared paths must be set before GetLicenseInfo reads the config file.
            SetAppPath_common(gszAppPath)

            GetLicenseInfo(3, "USE_CONFIG_FILE", _
                         gstrConfigFileName, szProductName, szVersion, "", "", _
                         "", "", 0, "")

            ' A ValidFrom later than today marks the prior-activation period, during which
            ' WriteFile writes nothing and returns False.
            If Not String.IsNullOrEmpty(gstrValidFrom) Then
                Dim ExpiryDate As Date = CType(GetDateinCurrentCultureFormat(gstrValidFrom), DateTime)

                If DateTime.Now.Date < ExpiryDate.Date Then

                    blnInPriorActivationDate = True

                End If

            Else
                blnInPriorActivationDate = False
            End If
            Dim nState As Int16
            nState = CheckState(szProductName, szVersion)
            ' Codes 3 to 6 are CheckState's error results; each logs and shows its own message and
            ' returns 0 (AppCancel). CheckState as shown does not produce 3.
            If nState = 3 Or nState = 4 Or nState = 5 Or nState = 6 Then
                Evaluation = 0
                Select Case nState
                    Case 3
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, "System has not been configured properly", "Fennodex_LicEvaluation", "Evaluation")
                        MessageBox.Show("System has not been configured properly", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Case 4
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, "Unable to retrieve license type." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with the product name and version to obtain the correct license file.", "Fennodex_LicEvaluation", "Evaluation")
                        MessageBox.Show("Unable to retrieve license type." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with the product name and version to obtain the correct license file.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Case 5
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, "The current product and license file mismatch." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with the product name and version to obtain the correct license file.", "Fennodex_LicEvaluation", "Evaluation")
                        MessageBox.Show("The current product and license file mismatch." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with the product name and version to obtain the correct license file.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Case 6
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, "The current product version and license file version mismatch." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with product name and version to obtain the correct license file.", "Fennodex_LicEvaluation", "Evaluation")
                        MessageBox.Show("The current product version and license file version mismatch." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with product name and version to obtain the correct license file.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Select
            Else
                gstrProductLicenseType = gstrLicenseType
                ' State 2 (AppFull) covers Multi and Single licenses and the working activation
                ' state; the evaluation-period logic is skipped.
                If nState = 2 Then   ' for Muilti and single license type
                    Evaluation = GetEvalFlag_common(gstrLicenseType, EvalFlag.AppFull)
                Else
                    ' State 0 comes from the yestrue activation state, from an unrecognised state,
                    ' or from a failed read. The machine is then registered in the config file
                    ' before continuing.
                    If nState = 0 Then
                        SetAppPath_common(gszAppPath)
                        ConfigureMechine(szProductName, szVersion)
                    End If
                    gszActivationID = GetIDFromCFG(szProductName, szVersion)
                    'Now check if we have NOW eval periods.
                    i = EvalPeriod()
                    ' The period is also stored in gnTotal for GetTotalPeriod. i must hold it
                    ' before IsWithinEvalPeriod runs, because Exceed compares each date against
                    ' it.
                    gnTotal = i
                    ' Original or perpetual copies (blnLicState True) skip the date checks and go
                    ' to the evaluation flag further down.
                    If Not blnLicState = True Then
                        If IsWithinEvalPeriod() Then
                            ' The loop only runs while gbActivateFullVersion is False. Inside it
                            ' the first test sees False, sets the evaluation flag and leaves, so
                            ' within this method the loop makes a single pass.
                            While Not gbActivateFullVersion
                                If Not gstrAppCopyright = "" Then
                                    SetCopyrightString(gstrAppCopyright)
                                End If
                                If Not gbActivateFullVersion Then
                                    Evaluation = GetEvalFlag_common(gstrLicenseType, EvalFlag.Appeval)
                                    Exit While
                                Else
                                    If gbActivateFullVersion Then
                                        ' IsItFirstTime returning True means activation did not
                                        ' complete: the result becomes AppCancel and the
                                        ' activation flag is cleared, which ends the loop.
                                        If Not IsItFirstTime(szProductName, szVersion, gszAppPath) Then
                                            Evaluation = GetEvalFlag_common(gstrLicenseType, EvalFlag.AppFull)
                                            Exit While
                                        Else
                                            Evaluation = CReturn.AppCancel
                                            gbActivateFullVersion = False
                                        End If
                                    Else
                                        Evaluation = CReturn.AppCancel
                                        Exit While
                                    End If
                                End If
                            End While
                        Else
                            ' Outside the evaluation period gbExceed is set, and with activation
                            ' not requested the loop returns AppCancel on its first pass.
                            gbExceed = True
                            While Not gbActivateFullVersion
                                If Not gstrAppCopyright = "" Then
                                    SetCopyrightString(gstrAppCopyright)
                                End If

                                If gbActivateFullVersion Then
                                    If Not IsItFirstTime(szProductName, szVersion, gszAppPath) Then
                                        Evaluation = GetEvalFlag_common(gstrLicenseType, EvalFlag.AppFull)
                                        Exit While
                                    Else
                                        Evaluation = CReturn.AppCancel
                                        gbActivateFullVersion = False
                                    End If
                                Else
                                    Evaluation = CReturn.AppCancel

                                    Exit While

                                End If

                            End While
                        End If

                    Else
                        ' Original or perpetual copies get the evaluation flag for the current
                        ' license type without any date check.
                        Evaluation = GetEvalFlag_common(gstrLicenseType, EvalFlag.Appeval)
                    End If


                    ' The fields are reloaded so that the type used for the final flag reflects
                    ' anything changed during this call.
                    GetLicenseInfo(3, "USE_CONFIG_FILE", _
                                      gstrConfigFileName, szProductName, szVersion, "", "", _
                                      "", "", 0, "")

                    ' Any result other than AppCancel, including AppFull from the loops, is
                    ' replaced by the evaluation flag for the refreshed license type.
                    If Not Evaluation = CReturn.AppCancel Then
                        Evaluation = GetEvalFlag_common(gstrLicenseType, EvalFlag.Appeval)
                    End If
                End If

            End If
        End If
        Return Evaluation

    End Function
    ''' <summary>
    ''' Classifies the stored license against the running product. It returns 4 when no license type
    ''' is stored, 5 when the product name is missing or differs, and 6 when the stored version is
    ''' missing or differs from the major part of szVersion. Otherwise it returns a CReturn value:
    ''' AppFull for Multi or Single licenses, or a value chosen by the stored activation state.
    ''' </summary>
    Public Function CheckState(ByVal szProductName As String, ByVal szVersion As String) As Int16
        Dim szIsActivated As String = ""
        Dim szLicenseType As String
        Dim szProdVersion As String
        Dim szProdName As String = ""
        szProdVersion = ""
        szLicenseType = ""
        Dim arrVersionSplit() As String
        Try

            ' SetAppPath refreshes strbLicensePath and the License.txt path from gszAppPath before
            ' the config read.
            SetAppPath(gszAppPath)
            GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, szProductName, szVersion, "", szIsActivated, szProdName, "", szProdVersion, "", szLicenseType, "", "", 0, _
                                "", "", "", "", "", "", "", "", "", "", Nothing, Nothing, "")
            If Not szLicenseType = "" Then
                If Not szProdName = "" Then
                    If szProductName = szProdName Then
                        If Not szProdVersion = "" Then
                            ' Only the part before the first dot is compared, so "7.2" matches a
                            ' stored "7". Product names must match exactly, including letter case.
                            arrVersionSplit = szVersion.Split(".")
                            If arrVersionSplit.GetUpperBound(0) >= 0 Then
                                If arrVersionSplit(0) = szProdVersion Then
                                    If szLicenseType = "Multi License" Or szLicenseType = "Single License" Then
                                        CheckState = CReturn.AppFull
                                    Else
                                        ' The activation state is compared in lower case: yestrue
                                        ' gives AppCancel (0), nofalse gives Appeval (1), and
                                        ' workingstate gives AppFull (2). Any other text leaves
                                        ' the default 0.
                                        Select Case (szIsActivated.ToLower)
                                            Case "yestrue"
                                                CheckState = CReturn.AppCancel
                                            Case "nofalse"
                                                CheckState = CReturn.Appeval
                                            Case "workingstate"
                                                CheckState = CReturn.AppFull
                                        End Select
                                    End If
                                Else
                                    CheckState = 6
                                End If
                            End If
                        Else
                            CheckState = 6
                        End If
                    Else
                        CheckState = 5
                    End If
                Else
                    CheckState = 5
                End If
            Else
                CheckState = 4
            End If

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "CheckState")
            ' A failed read also gives AppCancel, numerically 0, so Evaluation handles it like an
            ' unconfigured machine and calls ConfigureMechine.
            CheckState = CReturn.AppCancel
        Finally
            szIsActivated = Nothing
            szProdName = Nothing
            szProdVersion = Nothing
            szLicenseType = Nothing
            arrVersionSplit = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reports whether activation is still pending for the product: True means not activated, and
    ''' False means the stored state is, or has just become, the working state. When the supplied
    ''' password matches the value GeneratePassword derives from the stored ID, the FIRSTTIME entry
    ''' is updated to WORKINGSTATE. Any exception, including the raised error 100, is logged and
    ''' gives True.
    ''' </summary>
    Public Function IsItFirstTime(ByVal szProductName As String, ByVal szVersion As String, ByVal szPath As String) As Boolean
        Dim nReturn As Int32
        Dim szIsFirstTime As String
        Dim sBuffer As String = String.Empty
        szIsFirstTime = String.Empty
        Try
            ' SetAppPath first updates the shared paths from the given folder, so this call also
            ' changes gszAppPath for later methods.
            SetAppPath(szPath)
            sBuffer = sBuffer.PadRight(255)

            ''Open the file Fennodex.cfg and see if the key [FIRSTTIME] is in it 
            If System.IO.File.Exists(gstrConfigFileName) Then
                GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, szProductName, szVersion, "", _
                                   sBuffer, "", "", "", "", "", "", "", 0, _
                                   "", "", "", "", "", "", "", "", "", "", _
                                   Nothing, Nothing, "")
            Else
                Error 100
            End If

            If nReturn > 0 Then
                If sBuffer.Length > nReturn Then
                    szIsFirstTime = Deentinf(1, sBuffer.Substring(0, nReturn))
                Else
                    szIsFirstTime = Deentinf(1, sBuffer)
                End If

            Else
                Error 100
            End If

            ' In the yestrue state the machine is registered again before the password is checked.
            ' A password mismatch shows an "Invalid Password" warning and keeps the result True.
            If (szIsFirstTime.ToLower = "yestrue") Then

                ConfigureMechine(szProductName, szVersion)
                IsItFirstTime = True
                If bPasswordOk Then
                    If GeneratePassword(GetIDFromCFG(szProductName, szVersion)) = szPassword Then

                        GetORPutLicenseInfo("USE_CONFIG_FILE", "UPDATE", _
                                       gstrConfigFileName, szProductName, szVersion, "FIRSTTIME=YESTRUE", "FIRSTTIME=WORKINGSTATE", _
                                       "", "", "", "", "", "", "", 0, _
                                       "", "", "", "", "", "", "", "", "", "", _
                                       Nothing, Nothing, "")
                        IsItFirstTime = False
                    Else
                        gstrCalledFunction = ""
                        WarnMe("Invalid Password", "Warning", MessageBoxIcon.Exclamation)
                        IsItFirstTime = True
                    End If
                Else
                    IsItFirstTime = True
                End If
            ElseIf (szIsFirstTime.ToLower = "nofalse") Then

                ' In the nofalse state a matching password moves the entry from NOFALSE to
                ' WORKINGSTATE; otherwise the result stays True.
                If bPasswordOk Then
                    If GeneratePassword(GetIDFromCFG(szProductName, szVersion)) = szPassword Then
                        GetORPutLicenseInfo("USE_CONFIG_FILE", "UPDATE", _
                                       gstrConfigFileName, szProductName, szVersion, "FIRSTTIME=NOFALSE", "FIRSTTIME=WORKINGSTATE", _
                                       "", "", "", "", "", "", "", 0, _
                                       "", "", "", "", "", "", "", "", "", "", _
                                       Nothing, Nothing, "")
                        IsItFirstTime = False
                    Else
                        gstrCalledFunction = ""
                        WarnMe("Invalid Password", "Warning", MessageBoxIcon.Exclamation)
                        IsItFirstTime = True
                    End If
                Else
                    IsItFirstTime = True
                End If

            ElseIf (szIsFirstTime.ToLower = "workingstate") Then
                ' An already working state needs no password and returns False.
                IsItFirstTime = False
            End If
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "IsItFirstTime")
            ' Failures report True, which the activation loops in Evaluation turn into AppCancel.
            IsItFirstTime = True
        Finally
            nReturn = Nothing
            sBuffer = Nothing
            szIsFirstTime = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored activation ID for the product or module from the config file. Module-based
    ''' licenses use the module reader; other licenses use the product reader. The twenty-second
    ''' argument receives the ID. Failures are logged and give "".
    ''' </summary>
    Public Function GetIDFromCFG(ByVal szProductName As String, ByVal szVersion As String) As String
        Dim szID As String = String.Empty
        Try
            If IsModuleBased() Then
                GetORPutModuleLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, szProductName, szVersion, _
                                          "", "", "", "", "", "", "", "", "", 0, _
                                          "", "", "", "", "", "", szID, "", "", "", _
                                          Nothing, Nothing, "")
            Else
                GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, szProductName, szVersion, _
                                    "", "", "", "", "", "", "", "", "", 0, _
                                    "", "", "", "", "", "", szID, "", "", "", _
                                    Nothing, Nothing, "")

            End If

            ' Clearing the recorded function name keeps later WarnMe messages from showing a stale
            ' suffix.
            gstrCalledFunction = ""
            GetIDFromCFG = szID
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "GetIDFromCFG")
            GetIDFromCFG = ""
        Finally
            szID = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Registers this machine in the config file. It first stores the machine name in the same
    ''' argument position that GetIDFromCFG reads, then moves the FIRSTTIME entry from YESTRUE to
    ''' NOFALSE. It returns True when both calls complete; on failure it logs, warns the user and
    ''' returns False.
    ''' </summary>
    Public Function ConfigureMechine(ByVal szProductName As String, ByVal szVersion As String) As Boolean
        Dim szMachineName As String
        Try
            szMachineName = System.Environment.MachineName
            If IsModuleBased() Then
                GetORPutModuleLicenseInfo("USE_CONFIG_FILE", "PUT", gstrConfigFileName, szProductName, szVersion, _
                "", "", "", "", "", "", "", "", "", 0, _
                "", "", "", "", "", "", szMachineName, "", "", "", _
                Nothing, Nothing, "")
                ' Order matters: the machine entry is written before FIRSTTIME changes, so a
                ' failure in the first call leaves the state at YESTRUE and the next Evaluation
                ' tries again.
                GetORPutModuleLicenseInfo("USE_CONFIG_FILE", "UPDATE", gstrConfigFileName, szProductName, szVersion, _
                "FIRSTTIME=YESTRUE", "FIRSTTIME=NOFALSE", "", "", "", "", "", "", "", 0, _
                "", "", "", "", "", "", "", "", "", "", _
                Nothing, Nothing, "")
            Else
                GetORPutLicenseInfo("USE_CONFIG_FILE", "PUT", gstrConfigFileName, szProductName, szVersion, _
                "", "", "", "", "", "", "", "", "", 0, _
                "", "", "", "", "", "", szMachineName, "", "", "", _
                Nothing, Nothing, "")

                GetORPutLicenseInfo("USE_CONFIG_FILE", "UPDATE", gstrConfigFileName, szProductName, szVersion, _
                "FIRSTTIME=YESTRUE", "FIRSTTIME=NOFALSE", "", "", "", "", "", "", "", 0, _
                "", "", "", "", "", "", "", "", "", "", _
                Nothing, Nothing, "")
            End If

            gstrCalledFunction = ""
            ConfigureMechine = True
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message & "- System has not been configured properly", "Fennodex_LicEvaluation", "ConfigureMechine")
            WarnMe("System has not been configured properly", "CM", MessageBoxIcon.Exclamation)
            ConfigureMechine = False
        Finally
            szMachineName = Nothing
        End Try
    End Function

    ''' <summary>
    ''' These read-only properties return values cached by the last full load (option 3); before any
    ''' load they are empty.
    ''' </summary>
    Public ReadOnly Property CustomerName() As String
        Get
            Return gstrCustomerName
        End Get
    End Property

    Public ReadOnly Property LicenseType() As String
        Get
            Return gstrLicenseType
        End Get
    End Property

    Public ReadOnly Property LicenseDisplayName() As String
        Get
            Return gstrLicenseDisplayName
        End Get
    End Property

    Public ReadOnly Property LicenseDescription() As String
        Get
            Return gstrLicenseDescription
        End Get
    End Property

    ''' <summary>
    ''' Recomputes expiry on every read, which has side effects: EvalPeriod refreshes i and gnTotal
    ''' and appends dates, and IsWithinEvalPeriod may write a new date entry. Later rules override
    ''' earlier ones in this order: the evaluation-date result; Multi or Single licenses are never
    ''' expired; a reached ValidUntil is expired; a Free License without ValidUntil is not expired;
    ''' and a ValidFrom still in the future is not expired.
    ''' </summary>
    Public ReadOnly Property IsEvalPeriodExpired() As Boolean
        Get
            Dim blnExpired As Boolean

            i = EvalPeriod()
            gnTotal = i

            ' Once gbExceed is set by an earlier failed evaluation, the date checks are skipped
            ' and expiry is assumed.
            If Not gbExceed Then
                If IsWithinEvalPeriod() Then
                    If Not gbExceed Then
                        blnExpired = False
                    Else
                        blnExpired = True
                    End If
                Else
                    blnExpired = True
                End If
            Else
                blnExpired = True
            End If

            If gstrLicenseType = "Multi License" Or gstrLicenseType = "Single License" Then
                blnExpired = False
            End If

            If Not String.IsNullOrEmpty(gstrValidUntil) Then
                If IsValidUntilReached(gstrValidUntil) Then
                    blnExpired = True
                End If

            End If

            ' For Free License a missing ValidUntil clears the expiry set by the evaluation-date
            ' checks above.
            If gstrLicenseType = "Free License" Then
                If Not String.IsNullOrEmpty(gstrValidUntil) Then
                    If IsValidUntilReached(gstrValidUntil) Then
                        blnExpired = True
                    End If
                Else
                    blnExpired = False
                End If
            End If

            ' Last rule: during the prior-activation period the license is reported as not
            ' expired, whatever the earlier rules decided.
            If gstrValidFrom <> "" Then
                Dim ValidFromDate As Date
                ValidFromDate = CType(GetDateinCurrentCultureFormat(gstrValidFrom), DateTime)

                If DateTime.Now.Date < ValidFromDate.Date Then

                    blnExpired = False

                End If

            End If

            Return blnExpired
        End Get

    End Property

    Public ReadOnly Property TransactionID() As String
        Get
            Return gstrTransactionID
        End Get
    End Property

    Public ReadOnly Property CustomerEmail() As String
        Get
            Return gstrCustomerEmail
        End Get
    End Property

    Public ReadOnly Property PurchasedDate() As String
        Get
            Return gstrPurchaseDate
        End Get
    End Property

    ''' <summary>
    ''' True only when a ValidFrom is stored and IsValidFromStarted accepts it. For Multi or Single
    ''' licenses without ValidFrom the result stays False.
    ''' </summary>
    Public ReadOnly Property IsEvalPeriodStarted() As Boolean
        Get
            Dim blnStarted As Boolean

            If gstrLicenseType = "Multi License" Or gstrLicenseType = "Single License" Then
                blnStarted = False
            End If

            If Not String.IsNullOrEmpty(gstrValidFrom) Then
                If IsValidFromStarted(gstrValidFrom) Then
                    blnStarted = True
                End If
            End If

            Return blnStarted
        End Get
    End Property

    ''' <summary>
    ''' An empty label is replaced by "Valid Until" and stored, so later reads return the default
    ''' directly.
    ''' </summary>
    Public ReadOnly Property ValidUntilDisplayName() As String
        Get
            If gstrValidUntilDisplayName = "" Then
                gstrValidUntilDisplayName = "Valid Until"
            End If
            Return gstrValidUntilDisplayName
        End Get

    End Property

    ''' <summary>
    ''' Converts the stored valid-until text on each read; an empty field is passed to the converter
    ''' as is.
    ''' </summary>
    Public ReadOnly Property ValidUntilDate() As String
        Get
            Return GetDateinCurrentCultureFormat(gstrValidUntil)
        End Get
    End Property


    ''' <summary>
    ''' An empty label is replaced by "Valid From" and stored in the field.
    ''' </summary>
    Public ReadOnly Property ValidFromDisplayName() As String
        Get
            If gstrValidFromDisplayName = "" Then
                gstrValidFromDisplayName = "Valid From"
            End If
            Return gstrValidFromDisplayName
        End Get

    End Property

    Public ReadOnly Property ValidFromDate() As String
        Get
            Return GetDateinCurrentCultureFormat(gstrValidFrom)
        End Get
    End Property


    ''' <summary>
    ''' The edition is taken from the last full load of the license fields.
    ''' </summary>
    Public ReadOnly Property LicenseEdition() As String
        Get
            Return gstrLicenseEdition
        End Get

    End Property

    Public ReadOnly Property UnitDisplayName() As String
        Get
            Return gstrUnitDisplayName
        End Get
    End Property

    Public ReadOnly Property TotalNumberOfUnits() As String
        Get
            Return gstrTotalNumberOfUnits
        End Get

    End Property

    ''' <summary>
    ''' Multi and Single licenses qualify when VALIDFORUPGRADE is "YES" (any letter case) and
    ''' maintenance has not expired. NFR, Consulting and Free licenses qualify under the same flag
    ''' when the subscription has not expired. Any other type, or a flag other than YES, returns the
    ''' default False.
    ''' </summary>
    Public ReadOnly Property IsEligibleforUpgrade() As Boolean
        Get

            If gstrLicenseType = "Multi License" Or gstrLicenseType = "Single License" Then
                Dim validForUpgrade As String = ""
                ' Module-based licenses look the flag up inside the current module's block; others
                ' search the whole config text.
                If IsModuleBased() = True Then
                    validForUpgrade = IsUpgradeEligible(gstrModuleName)
                Else
                    validForUpgrade = IsUpgradeEligible()
                End If

                If String.Equals(validForUpgrade, "YES", StringComparison.InvariantCultureIgnoreCase) Then

                    If IsModuleBased() = True Then
                        If IsMaintenanceExpired(gstrModuleName) = True Then

                            Return False
                        Else
                            Return True
                        End If
                    Else
                        If IsMaintenanceExpired() Then
                            Return False
                        Else
                            Return True
                        End If
                    End If

                End If
            ElseIf gstrLicenseType = "NFR License" Or gstrLicenseType = "Consulting License" Or gstrLicenseType = "Free License" Then
                ' These three types use the subscription end date instead of the maintenance end
                ' date.
                Dim validForUpgrade As String = ""
                If IsModuleBased() = True Then
                    validForUpgrade = IsUpgradeEligible(gstrModuleName)
                Else
                    validForUpgrade = IsUpgradeEligible()
                End If

                If String.Equals(validForUpgrade, "YES", StringComparison.InvariantCultureIgnoreCase) Then

                    If IsModuleBased() = True Then
                        If IsSubscriptionExpired(gstrModuleName) = True Then
                            Return False
                        Else
                            Return True
                        End If
                    Else
                        If IsSubscriptionExpired() = True Then
                            Return False
                        Else
                            Return True
                        End If
                    End If

                End If

            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the live map built from the module key and value lists, not a copy, so callers see
    ''' later additions.
    ''' </summary>
    Public ReadOnly Property LicenseLimit() As Dictionary(Of String, String)

        Get
            Return gmapModuleDetail
        End Get

    End Property

    ''' <summary>
    ''' True while today is earlier than ValidFrom. An empty ValidFrom gives False.
    ''' </summary>
    Public ReadOnly Property IsPriorActivated() As Boolean
        Get
            If Not String.IsNullOrEmpty(gstrValidFrom) Then
                Dim ValidFrom As Date = CType(GetDateinCurrentCultureFormat(gstrValidFrom), DateTime)

                If DateTime.Now.Date < ValidFrom.Date Then

                    Return True

                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Module version of Evaluation. It copies the module name and version into the short-name
    ''' fields used by WriteFile, loads the module list, and reads the module's license fields. It
    ''' then classifies the state with CheckStateForModule and applies the same error, full-license
    ''' and evaluation-period branches as Evaluation. It does not return explicitly, so its result
    ''' is the last value assigned to its own name.
    ''' </summary>
    Public Function EvaluationForModule(ByVal szProductName As String, ByVal szVersion As String, ByVal iCallerId As Int16) As CReturn

        gstrModuleShortName = gstrModuleName
        gstrModuleShortVersion = gstrModuleVersion


        SetAppPath_common(gszAppPath)

        ' LoadModules reads the config through GetConfigFileText, so the shared paths must be set
        ' first, as the line above does.
        LoadModules(gstrConfigFileName)

        GetModuleLicenseInfo(3, "USE_CONFIG_FILE", _
                     gstrConfigFileName, gstrModuleName, gstrModuleVersion, "", "", _
                     "", "", 0, "")

        If Not String.IsNullOrEmpty(gstrValidFrom) Then
            Dim ExpiryDate As Date = CType(GetDateinCurrentCultureFormat(gstrValidFrom), DateTime)

            If DateTime.Now.Date < ExpiryDate.Date Then

                blnInPriorActivationDate = True

            End If

        Else
            blnInPriorActivationDate = False
        End If

        Dim nState As Int16
        ' The module is checked by the shared module name and version, not by the product name and
        ' version passed in.
        nState = CheckStateForModule(gstrModuleName, gstrModuleVersion)

        If nState = 3 Or nState = 4 Or nState = 5 Or nState = 6 Then
            ' Error codes give 0, which is AppCancel, after logging and showing the matching
            ' message.
            EvaluationForModule = 0


            Select Case nState
                Case 3
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, "System has not been configured properly", "Fennodex_LicEvaluation", "EvaluationForModule")
                    MessageBox.Show("System has not been configured properly", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Case 4
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, "Unable to retrieve license type." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with the product name and version to obtain the correct license file.", "Fennodex_LicEvaluation", "EvaluationForModule")
                    MessageBox.Show("Unable to retrieve license type." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with the product name and version to obtain the correct license file.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Case 5
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, "The current product and license file mismatch." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with the product name and version to obtain the correct license file.", "Fennodex_LicEvaluation", "EvaluationForModule")
                    MessageBox.Show("The current product and license file mismatch." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with the product name and version to obtain the correct license file.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Case 6
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, "The current product version and license file version mismatch." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with product name and version to obtain the correct license file.", "Fennodex_LicEvaluation", "EvaluationForModule")
                    MessageBox.Show("The current product version and license file version mismatch." & Environment.NewLine & "Contact technical support at support@pelvera.com " & Environment.NewLine & "with product name and version to obtain the correct license file.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Select
        Else
            gstrProductLicenseType = gstrLicenseType
            If nState = 2 Then   ' for Muilti and single license type
                EvaluationForModule = GetEvalFlag_common(gstrLicenseType, EvalFlag.AppFull)
            Else
                If nState = 0 Then
                    SetAppPath_common(gszAppPath)
                    ConfigureMechine(gstrModuleName, gstrModuleVersion)
                End If
                ' The activation ID is read from the module's entry.
                gszActivationID = GetIDFromCFG(gstrModuleName, gstrModuleVersion)
                'Now check if we have NOW eval periods.
                i = EvalPeriod()
                gnTotal = i
                If Not blnLicState = True Then
                    If IsWithinEvalPeriod() Then
                        ' Within the period gbExceed is cleared so IsEvalPeriodExpired does not
                        ' keep reporting an earlier expiry.
                        gbExceed = False
                        While Not gbActivateFullVersion
                            If Not gstrAppCopyright = "" Then
                                SetCopyrightString(gstrAppCopyright)
                            End If

                            If Not gbActivateFullVersion Then
                                EvaluationForModule = GetEvalFlag_common(gstrLicenseType, EvalFlag.Appeval)
                                Exit While
                            Else
                                If gbActivateFullVersion Then
                                    ' IsItFirstTime receives the product name and version passed
                                    ' to this method, while the checks above used the module name
                                    ' and version.
                                    If Not IsItFirstTime(szProductName, szVersion, gszAppPath) Then
                                        EvaluationForModule = GetEvalFlag_common(gstrLicenseType, EvalFlag.AppFull)
                                        Exit While
                                    Else
                                        EvaluationForModule = CReturn.AppCancel
                                        gbActivateFullVersion = False
                                    End If
                                Else
                                    EvaluationForModule = CReturn.AppCancel
                                    Exit While
                                End If
                            End If
                        End While
                    Else
                        gbExceed = True
                        While Not gbActivateFullVersion
                            If Not gstrAppCopyright = "" Then
                                SetCopyrightString(gstrAppCopyright)
                            End If
                            If gbActivateFullVersion Then
                                If Not IsItFirstTime(szProductName, szVersion, gszAppPath) Then
                                    EvaluationForModule = GetEvalFlag_common(gstrLicenseType, EvalFlag.AppFull)
                                    Exit While
                                Else
                                    EvaluationForModule = CReturn.AppCancel
                                    gbActivateFullVersion = False
                                End If
                            Else
                                EvaluationForModule = CReturn.AppCancel
                                Exit While
                            End If
                        End While
                    End If
                Else
                    EvaluationForModule = GetEvalFlag_common(gstrLicenseType, EvalFlag.Appeval)


                End If

                ' The module's fields are reloaded before the final flag, so the license type used
                ' is current.
                GetModuleLicenseInfo(3, "USE_CONFIG_FILE", _
                               gstrConfigFileName, gstrModuleName, gstrModuleVersion, "", "", _
                               "", "", 0, "")

                ' As in Evaluation, every result except AppCancel is replaced by the evaluation
                ' flag for the current license type.
                If Not EvaluationForModule = CReturn.AppCancel Then
                    EvaluationForModule = GetEvalFlag_common(gstrLicenseType, EvalFlag.Appeval)

                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Same classification as CheckState but for a module record. Codes 4, 5 and 6 mean no license
    ''' type, a name mismatch or an empty product title, and a version mismatch. The activation
    ''' state decides among AppCancel, Appeval and AppFull, and read failures give AppCancel.
    ''' </summary>
    Public Function CheckStateForModule(ByVal szModuleName As String, ByVal szVersion As String) As Int16
        Dim szIsActivated As String = ""
        Dim szLicenseType As String
        Dim szProdVersion As String
        Dim szProdName As String = ""
        szProdVersion = ""
        szLicenseType = ""
        Dim arrVersionSplit() As String

        Try

            SetAppPath(gszAppPath)

            GetORPutModuleLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, szModuleName, szVersion, "", szIsActivated, szProdName, "", szProdVersion, "", szLicenseType, "", "", 0, _
                                "", "", "", "", "", "", "", "", "", "", Nothing, Nothing, "")

            If Not szLicenseType = "" Then
                ' The module name must match the stored name exactly, and a product title must
                ' already be known; it is set by SetProductTitle or by EvalPeriod.
                If Not gstrProductTitle = "" Then
                    If szModuleName = szProdName Then
                        If Not szProdVersion = "" Then
                            arrVersionSplit = szVersion.Split(".")
                            If arrVersionSplit.GetUpperBound(0) >= 0 Then
                                If arrVersionSplit(0) = szProdVersion Then

                                    If szLicenseType = "Multi License" Or szLicenseType = "Single License" Then
                                        CheckStateForModule = CReturn.AppFull
                                    Else
                                        Select Case (szIsActivated.ToLower)
                                            Case "yestrue"
                                                CheckStateForModule = CReturn.AppCancel
                                            Case "nofalse"
                                                CheckStateForModule = CReturn.Appeval
                                            Case "workingstate"
                                                CheckStateForModule = CReturn.AppFull
                                        End Select
                                    End If
                                Else
                                    CheckStateForModule = 6
                                End If
                            End If
                        Else
                            CheckStateForModule = 6
                        End If
                    Else
                        CheckStateForModule = 5
                    End If

                Else
                    CheckStateForModule = 5
                End If
            Else
                CheckStateForModule = 4
            End If

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "CheckStateForModule")
            CheckStateForModule = CReturn.AppCancel
        Finally
            szIsActivated = Nothing
            szProdName = Nothing
            szProdVersion = Nothing
            szLicenseType = Nothing
            arrVersionSplit = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the license file declares itself module-based. The file is reread and
    ''' decoded on every call, and the first [IsModuleBased] entry with YES or NO decides. A missing
    ''' file, no such entry, or an error all give the default False; an error is also logged and
    ''' shown.
    ''' </summary>
    Public Function IsModuleBased() As Boolean

        Dim i As Int16
        Dim sBuffer As String = String.Empty
        Dim KeyValuePair As String = String.Empty
        Dim szDeencryptedInfo As String = String.Empty
        Dim keyValuePairs() As String

        Try
            ' SetAppPath refreshes strbLicensePath from gszAppPath so the correct file is read.
            SetAppPath(gszAppPath)

            If Not File.Exists(strbLicensePath) Then Exit Function
            Dim aStream As FileStream = File.OpenRead(strbLicensePath) 'Open the file passed as the argument
            Dim reader As New StreamReader(aStream)                 'Read the contents of the file into a stream
            Dim contents As String = reader.ReadToEnd()
            sBuffer = contents
            reader.Close()                                          'Close the io streams
            aStream.Close()

            szDeencryptedInfo = Deentinf(1, sBuffer) 'decrypt the informations
            keyValuePairs = szDeencryptedInfo.Split(LICENSEINFO_SEPARATOR)
            For i = keyValuePairs.GetLowerBound(0) To keyValuePairs.GetUpperBound(0)
                KeyValuePair = keyValuePairs(i)
                If KeyValuePair.Contains("[IsModuleBased]=[YES]") Then
                    Return True
                ElseIf KeyValuePair.Contains("[IsModuleBased]=[NO]") Then
                    Return False
                End If
                KeyValuePair = ""

            Next
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "ModuleBased")
            MessageBox.Show(ex.Message, gstrProductLongName & " - MB", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            sBuffer = Nothing
            KeyValuePair = Nothing
            i = Nothing
            szDeencryptedInfo = Nothing
            keyValuePairs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first non-empty MODULEVERSION value inside the named module's block of the
    ''' decoded config text, or "" when there is none or the block is missing. The 14-character
    ''' "MODULEVERSION=" prefix is removed, so "MODULEVERSION=3.1" gives "3.1".
    ''' </summary>
    Public Function GetModuleVersion(ByVal szSrcModuleName As String) As String

        Dim i As Int16
        Dim strConfigFileContents As String
        Dim szText As String
        Dim arrText() As String

        Try
            strConfigFileContents = GetConfigFileText()

            ' The marker arithmetic matches EvalPeriod's: the shorter second string plus one
            ' equals the marker length, so start points just past "[MODULE name START]".
            Dim start As Int32 = strConfigFileContents.IndexOf("[MODULE " & szSrcModuleName & " START]") + ("[MODULE " & szSrcModuleName & "START]").Length + 1
            Dim [End] As Int32 = strConfigFileContents.LastIndexOf("[MODULE " & szSrcModuleName & " END]")

            strConfigFileContents = strConfigFileContents.Substring(start, [End] - start)
            strConfigFileContents = strConfigFileContents.Trim("|"c)

            arrText = strConfigFileContents.Split(LICENSEINFO_SEPARATOR)
            For i = arrText.GetLowerBound(0) To arrText.GetUpperBound(0)
                szText = arrText(i)
                If szText.Contains("MODULEVERSION=") Then
                    szText = szText.Substring(14, szText.Length - 14)
                    If Not szText = "" Then
                        Return szText
                    End If
                End If
            Next

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "GetModuleVersion")
            MessageBox.Show(ex.Message, gstrProductLongName & " - GMV", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strConfigFileContents = Nothing
            arrText = Nothing
            i = Nothing
            szText = Nothing
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns True when the stored VALIDUNTIL date is before today, or when a recorded run date
    ''' lies in the future. Without any VALIDUNTIL entry it returns the default False. Module-based
    ''' licenses are searched only inside the given module's block.
    ''' </summary>
    Public Function IsSubscriptionExpired(Optional ByVal ModuleName As String = "") As Boolean
        Dim m_EndDate As Date
        Dim flags As Boolean = False
        Dim index As Int16
        Dim configContents As String
        Dim keyValuePair As String
        Dim keyValuePairs() As String

        Try

            configContents = GetConfigFileText()

            If IsModuleBased() Then
                Dim start As Int32 = configContents.IndexOf("[MODULE " & ModuleName & " START]") + ("[MODULE " & ModuleName & "START]").Length + 1
                Dim [end] As Int32 = configContents.LastIndexOf("[MODULE " & ModuleName & " END]")
                configContents = configContents.Substring(start, [end] - start)
                configContents = configContents.Trim("|"c)
            End If
            keyValuePairs = configContents.Split(LICENSEINFO_SEPARATOR)
            For index = keyValuePairs.GetLowerBound(0) To keyValuePairs.GetUpperBound(0)
                keyValuePair = keyValuePairs(index)
                ' The loop does not stop at a match, so the last non-empty VALIDUNTIL entry wins.
                ' The 11-character prefix is removed before conversion.
                If (keyValuePair.Contains("VALIDUNTIL=")) Then
                    keyValuePair = keyValuePair.Substring(11, keyValuePair.Length - 11)
                    If Not keyValuePair = "" Then
                        m_EndDate = CType(GetDateinCurrentCultureFormat(keyValuePair), DateTime)
                        flags = True

                    End If
                End If
            Next
            If Not flags Then
                Exit Function
            Else
                ' EvalPeriod refreshes i and the recorded dates so that SameDayCheck can catch a
                ' clock set back behind a stored run.
                i = EvalPeriod()
                If SameDayCheck() Then
                    IsSubscriptionExpired = False
                Else
                    IsSubscriptionExpired = True
                    Exit Function
                End If
            End If
            ' Whole days are compared, so the subscription is still valid on its end date and
            ' expires the day after.
            If Date.Now.Date > m_EndDate.Date Then
                IsSubscriptionExpired = True
            Else
                IsSubscriptionExpired = False
            End If

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "IsSubscriptionExpired")
            MessageBox.Show(ex.Message, gstrProductLongName & " - ISE", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            configContents = Nothing
            keyValuePairs = Nothing
            m_EndDate = Nothing
            index = Nothing
            keyValuePair = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw text of the first non-empty VALIDUNTIL entry, unconverted, or "" when none
    ''' exists or reading fails.
    ''' </summary>
    Public Function GetSubscriptionExpiryDate(Optional ByVal ModuleName As String = "") As String

        Dim m_Date As String = ""
        Dim index As Int16
        Dim configContents As String
        Dim keyValuePair As String
        Dim keyValuePairs() As String

        Try

            configContents = GetConfigFileText()

            If IsModuleBased() Then
                Dim start As Int32 = configContents.IndexOf("[MODULE " & ModuleName & " START]") + ("[MODULE " & ModuleName & "START]").Length + 1
                Dim [end] As Int32 = configContents.LastIndexOf("[MODULE " & ModuleName & " END]")
                configContents = configContents.Substring(start, [end] - start)
                configContents = configContents.Trim("|"c)
            End If
            keyValuePairs = configContents.Split(LICENSEINFO_SEPARATOR)
            For index = keyValuePairs.GetLowerBound(0) To keyValuePairs.GetUpperBound(0)
                keyValuePair = keyValuePairs(index)
                If (keyValuePair.Contains("VALIDUNTIL=")) Then
                    keyValuePair = keyValuePair.Substring(11, keyValuePair.Length - 11)
                    If Not keyValuePair = "" Then
                        Return keyValuePair
                    End If
                End If
            Next

            Return m_Date

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "GetSubscriptionExpiryDate")
            MessageBox.Show(ex.Message, gstrProductLongName & " - GSED", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            configContents = Nothing
            keyValuePairs = Nothing
            index = Nothing
            keyValuePair = Nothing
        End Try
        Return m_Date
    End Function

    ''' <summary>
    ''' Same flow as IsSubscriptionExpired, but based on the MAINTENANCEENDDATE entry. It returns
    ''' True after the end date or when a recorded run date lies in the future, and False without
    ''' any such entry.
    ''' </summary>
    Public Function IsMaintenanceExpired(Optional ByVal ModuleName As String = "") As Boolean
        Dim m_EndDate As Date
        Dim flags As Boolean = False
        Dim index As Int16
        Dim configContents As String
        Dim attributeValuePair As String
        Dim attributeKey As String
        Dim attributeValuePairs As String()

        Try

            configContents = GetConfigFileText()

            If IsModuleBased() Then
                Dim start As Int32 = configContents.IndexOf("[MODULE " & ModuleName & " START]") + ("[MODULE " & ModuleName & "START]").Length + 1
                Dim [end] As Int32 = configContents.LastIndexOf("[MODULE " & ModuleName & " END]")
                configContents = configContents.Substring(start, [end] - start)
                configContents = configContents.Trim("|"c)
            End If

            attributeValuePairs = configContents.Split(LICENSEINFO_SEPARATOR)

            For index = attributeValuePairs.GetLowerBound(0) To attributeValuePairs.GetUpperBound(0)
                attributeValuePair = attributeValuePairs(index)

                If attributeValuePair.Contains("MAINTENANCEENDDATE=") Then
                    ' The key is the text before the last "=", and it must equal
                    ' MAINTENANCEENDDATE exactly. Longer keys that merely contain it, and values
                    ' that themselves contain "=", fail this test and are skipped.
                    attributeKey = attributeValuePair.Substring(0, attributeValuePair.LastIndexOf("="))
                    If attributeKey.Equals("MAINTENANCEENDDATE") Then
                        ' Removes the 19-character "MAINTENANCEENDDATE=" prefix; later matching
                        ' entries override earlier ones because the loop continues.
                        attributeValuePair = attributeValuePair.Substring(19, attributeValuePair.Length - 19)
                        If Not attributeValuePair = "" Then
                            m_EndDate = CType(GetDateinCurrentCultureFormat(attributeValuePair), DateTime)
                            flags = True
                        End If
                    End If
                End If

            Next
            If Not flags Then
                Exit Function
            Else
                i = EvalPeriod()
                If SameDayCheck() Then
                    IsMaintenanceExpired = False
                Else
                    IsMaintenanceExpired = True
                    Exit Function
                End If
            End If
            If Date.Now.Date > m_EndDate.Date Then
                IsMaintenanceExpired = True
            Else
                IsMaintenanceExpired = False
            End If

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "IsMaintenanceExpired")
            MessageBox.Show(ex.Message, gstrProductLongName & " - IME", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            configContents = Nothing
            attributeValuePairs = Nothing
            m_EndDate = Nothing
            index = Nothing
            attributeValuePair = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw text of the first MAINTENANCEENDDATE entry whose key matches exactly and
    ''' whose value is non-empty, or "" otherwise.
    ''' </summary>
    Public Function GetMaintenanceExpiryDate(Optional ByVal ModuleName As String = "") As String
        Dim index As Int16
        Dim configContents As String
        Dim attributeValuePair As String
        Dim attributeKey As String = String.Empty
        Dim strDate As String = ""
        Dim attributeValuePairs As String()

        Try

            configContents = GetConfigFileText()

            If IsModuleBased() Then
                Dim start As Int32 = configContents.IndexOf("[MODULE " & ModuleName & " START]") + ("[MODULE " & ModuleName & "START]").Length + 1
                Dim [end] As Int32 = configContents.LastIndexOf("[MODULE " & ModuleName & " END]")
                configContents = configContents.Substring(start, [end] - start)
                configContents = configContents.Trim("|"c)
            End If

            attributeValuePairs = configContents.Split(LICENSEINFO_SEPARATOR)

            For index = attributeValuePairs.GetLowerBound(0) To attributeValuePairs.GetUpperBound(0)
                attributeValuePair = attributeValuePairs(index)

                If attributeValuePair.Contains("MAINTENANCEENDDATE=") Then
                    attributeKey = attributeValuePair.Substring(0, attributeValuePair.LastIndexOf("="))
                    If attributeKey.Equals("MAINTENANCEENDDATE") Then
                        attributeValuePair = attributeValuePair.Substring(19, attributeValuePair.Length - 19)
                        If Not attributeValuePair = "" Then
                            strDate = attributeValuePair
                            Return strDate
                        End If
                    End If
                End If

            Next

            Return strDate
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "GetMaintenanceExpiryDate")
            MessageBox.Show(ex.Message, gstrProductLongName & " - GMED", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            configContents = Nothing
            attributeValuePairs = Nothing
            index = Nothing
            attributeValuePair = Nothing
        End Try
        Return strDate
    End Function

    ''' <summary>
    ''' Returns the raw text of the first MAINTENANCESTARTDATE entry with an exact key and a
    ''' non-empty value. The prefix is 21 characters, so "MAINTENANCESTARTDATE=x" gives "x".
    ''' </summary>
    Public Function GetMaintenanceStartDate(Optional ByVal ModuleName As String = "") As String
        Dim strDate As String = ""
        Dim index As Int16
        Dim configContents As String
        Dim attributeValuePair As String
        Dim attributeKey As String
        Dim attributeValuePairs As String()

        Try

            configContents = GetConfigFileText()

            If IsModuleBased() Then
                Dim start As Int32 = configContents.IndexOf("[MODULE " & ModuleName & " START]") + ("[MODULE " & ModuleName & "START]").Length + 1
                Dim [end] As Int32 = configContents.LastIndexOf("[MODULE " & ModuleName & " END]")
                configContents = configContents.Substring(start, [end] - start)
                configContents = configContents.Trim("|"c)
            End If

            attributeValuePairs = configContents.Split(LICENSEINFO_SEPARATOR)

            For index = attributeValuePairs.GetLowerBound(0) To attributeValuePairs.GetUpperBound(0)
                attributeValuePair = attributeValuePairs(index)
                If attributeValuePair.Contains("MAINTENANCESTARTDATE=") Then
                    attributeKey = attributeValuePair.Substring(0, attributeValuePair.LastIndexOf("="))
                    If attributeKey.Equals("MAINTENANCESTARTDATE") Then
                        attributeValuePair = attributeValuePair.Substring(21, attributeValuePair.Length - 21)
                        If Not attributeValuePair = "" Then
                            strDate = attributeValuePair
                            Return strDate
                        End If
                    End If
                End If

            Next

            Return strDate
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "GetMaintenanceStartDate")
            MessageBox.Show(ex.Message, gstrProductLongName & " - GMSD", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            configContents = Nothing
            attributeValuePairs = Nothing
            index = Nothing
            attributeValuePair = Nothing
        End Try
        Return strDate
    End Function

    ''' <summary>
    ''' Returns the raw VALIDFORUPGRADE text, with its 16-character prefix removed, from the first
    ''' non-empty entry, or "" when none exists. IsEligibleforUpgrade compares the result with YES
    ''' ignoring case.
    ''' </summary>
    Public Function IsUpgradeEligible(Optional ByVal ModuleName As String = "") As String
        Dim i As Int16
        Dim ValidForUpgrade As String = ""
        Dim configContents As String
        Dim keyValuePair As String
        Dim keyValuePairs() As String

        Try

            configContents = GetConfigFileText()

            If IsModuleBased() Then
                Dim start As Int32 = configContents.IndexOf("[MODULE " & ModuleName & " START]") + ("[MODULE " & ModuleName & "START]").Length + 1
                Dim [end] As Int32 = configContents.LastIndexOf("[MODULE " & ModuleName & " END]")
                configContents = configContents.Substring(start, [end] - start)
                configContents = configContents.Trim("|"c)
            End If

            keyValuePairs = configContents.Split(LICENSEINFO_SEPARATOR)

            For i = keyValuePairs.GetLowerBound(0) To keyValuePairs.GetUpperBound(0)
                keyValuePair = keyValuePairs(i)
                If keyValuePair.Contains("VALIDFORUPGRADE=") Then
                    keyValuePair = keyValuePair.Substring(16, keyValuePair.Length - 16)
                    If Not keyValuePair = "" Then
                        ValidForUpgrade = keyValuePair
                        Return ValidForUpgrade
                    End If
                End If
            Next

            Return ValidForUpgrade

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "IsUpgradeEligible")
            MessageBox.Show(ex.Message, gstrProductLongName & " - IUE", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            configContents = Nothing
            keyValuePairs = Nothing
            i = Nothing
            keyValuePair = Nothing
        End Try
        Return ValidForUpgrade
    End Function

    ''' <summary>
    ''' Whole days from today to the given expiry date: tomorrow gives 1, today gives 0, and a past
    ''' date gives a negative count. A conversion failure is logged and the function returns its
    ''' default of 0.
    ''' </summary>
    Public Function GetRemainingMaintenanceOrSubscriptionPeriod(ByVal strDate As String) As Integer
        Try
            Dim dtExpiryDate As Date

            dtExpiryDate = CType(GetDateinCurrentCultureFormat(strDate), DateTime)
            Dim ValuesBetween As Integer = dtExpiryDate.Date.Subtract(DateTime.Now.Date).TotalDays
            Return ValuesBetween
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message & "Date: " & strDate, "Fennodex_LicEvaluation", "GetRemainingMaintenanceOrSubscriptionPeroid")
        End Try
    End Function


    ''' <summary>
    ''' Returns the decoded text of the config file named by gstrConfigFileName after refreshing the
    ''' shared paths. It returns "" when the file is missing; on an error it logs, shows a message
    ''' and also returns "". Every config lookup in this class goes through here, so each call
    ''' rereads the file.
    ''' </summary>
    Public Function GetConfigFileText() As String
        Dim configFileContents As String = ""
        Dim szDecryptInfo As String
        Try
            SetAppPath_common(gszAppPath)
            If System.IO.File.Exists(gstrConfigFileName) Then
                Dim aStream As FileStream = File.OpenRead(gstrConfigFileName) 'Open the file passed as the argument
                Dim reader As New StreamReader(aStream)
                'Read the contents of the file into a stream
                Dim contents As String = reader.ReadToEnd()
                reader.Close()  'Close the io streams
                aStream.Close()
                szDecryptInfo = Deentinf(1, contents)
                Return szDecryptInfo

            End If
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, "Fennodex_LicEvaluation", "GetConfigFileText")
            MessageBox.Show(ex.Message, gstrProductLongName & " - GCFT", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            szDecryptInfo = Nothing
        End Try
        Return configFileContents

    End Function

    ''' <summary>
    ''' Results returned by the evaluation methods. The numeric values 0 to 5 overlap CheckState's
    ''' error codes 3 to 5, so CheckState's Int16 result has to be tested for those codes before it
    ''' is treated as a CReturn value.
    ''' </summary>
    Public Enum CReturn
        AppCancel
        Appeval
        AppFull
        AppNFRLicense
        AppMultiServer
        AppConsultingLicense
    End Enum

    ''' <summary>
    ''' Callback signatures handed to the About dialog: a data-folder change, a finished license
    ''' activation with the new type and a reset flag, and an upgrade decision.
    ''' </summary>
    Public Delegate Sub AppDataFolderChangeCallback(ByVal oldAppDataPath As String, ByVal newAppDataPath As String)
    Public Delegate Sub LicenseActivatedCallback(ByVal activatedLicenseType As CReturn, ByVal blnIsNeedToResetEvalLimit As Boolean)
    Public Delegate Sub UpgradeCallback(ByVal blnCanUpgrade As Boolean)

End Class
End Namespace
