' Collects processor settings for each snapshot of one virtual machine on a Hyper-V host and
' appends one row per snapshot to the prefixed tblSnapshotProcessorInfo table.
' GetSnapshotsProcessorReportForVM first confirms that the host answers a ping and hosts virtual
' machines. It then connects a WMI scope, reads VM states, opens an empty recordset on whichever
' back end is configured, writes the rows and closes everything. Host, VM, credentials, the
' progress dialog and the cancel flag all come from fields shared with the rest of the partial
' class. The connected scope must exist before any snapshot query uses it.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common.mGlob
Imports System.Management
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region "Private Methods"

    ''' <summary>
    ''' Reports on the single VM named by mstrVMName. intTotalVMs doubles as a success flag: it
    ''' becomes 1 only when every host check passes and VM states were read, and zero makes the
    ''' method log and return before touching the database.
    ''' </summary>
    Private Sub GetSnapshotsProcessorReportForVM(ByVal strConnectionString As String)
        Dim dbConnection As Object = Nothing
        Dim objTempRS As Object = Nothing
        Dim objSnapshotsInfoRS As Object = Nothing
        Dim blnDbConnOpen As Boolean = False
        Dim blnRsOpen As Boolean = False
        Dim intCurrVM As Integer
        Dim intTotalVMs As Integer
        Dim dicVMState As New Dictionary(Of String, String)
        Dim strVMName As String = String.Empty
        Dim strSnapID As String = String.Empty
        Dim strArr() As String = Nothing
        Dim strSnapshotName As String = String.Empty
        Dim strwmiTime As String = String.Empty
        Dim strwmiData As String = String.Empty
        Dim strwmiMinimum As String = String.Empty
        Dim strwmiMaximum As String = String.Empty
        Dim strOsServicePack As String = String.Empty
        Dim intVMState As Integer = 0
        Dim intSnapshotCount As UShort = 0
        Dim intProcessorCount As UShort = 0
        Dim intStorage As UShort = 0
        Dim strwmiAverage As String = String.Empty
        Dim strConvertedVal As String = String.Empty
        Dim strProcessorId As String = String.Empty
        Dim strValueReserve As String = String.Empty
        Dim strValueLimit As String = String.Empty
        Dim strRelativeWeight As String = String.Empty
        Dim strVMTypeStatus As String = String.Empty
        Dim dblVmLimit As UInt64 = 0
        Dim dblVmReserve As UInt64 = 0
        Dim lngRelWeight As UInt32 = 0
        Dim OSVersion As String = String.Empty
        Dim strHostName As String
        Dim strDomainName As String
        Dim strCurrentVMName As String
        Dim arrSnapshots() As ManagementBaseObject
        Dim SnapInfo As ManagementBaseObject
        Dim objPWMIService As ManagementScope
        Dim objWMIConnPath As ManagementPath
        Dim threadID As Boolean
        Dim strAppName As String
        Dim listKey As Dictionary(Of String, LoggedOnUsersDetails)
        Dim VMState As UShort
        Try
            objPWMIService = Nothing
            objWMIConnPath = Nothing
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            strCurrentVMName = mstrVMName
            Dim responseTime As Long = 0
            ' The Else that logs and exits pairs only with this ping check. A host that answers
            ' the ping but fails the later checks leaves intTotalVMs at 0 and exits below.
            If WMIHostHelper.IsHostPinging(strHostName, responseTime) Then
                If WMIHostHelper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then

                    OSVersion = WMIHostHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    ' Versions starting with "6.0" or "6.1" use the older root\virtualization
                    ' namespace, and every other version uses root\virtualization\v2. For example,
                    ' "6.1.7601" selects the old namespace and "10.0.17763" selects v2.
                    If OSVersion.StartsWith("6.0") = True Or OSVersion.StartsWith("6.1") Then
                        objPWMIService = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        threadID = False
                    Else
                        objPWMIService = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        threadID = True
                    End If

                    ' Credentials are set only when both are non-empty and the target is not the
                    ' local machine, because WMI rejects explicit credentials on local
                    ' connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And _
                       Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objPWMIService.Options.Username = mstrUserName
                        objPWMIService.Options.Password = mstrPassword
                    End If

                    ' A failed Connect throws. The outer Catch logs it and the Finally block still
                    ' runs the close calls.
                    objPWMIService.Connect()
                    If objPWMIService.IsConnected Then
                        ' The dictionary maps VM names to state strings and is read again per
                        ' snapshot with mstrVMName as the key. A VM missing from it makes that
                        ' lookup throw inside the inner Try.
                        dicVMState = WMIHostHelper.GetVMState(strHostName, mstrUserName, mstrPassword, OSVersion, "", Nothing)
                        If dicVMState IsNot Nothing AndAlso dicVMState.Count > 0 Then
                            ' Only one VM is reported, so the progress total is fixed at 1.
                            intTotalVMs = 1
                        Else
                            mGlob.WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForVM")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                mGlob.WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForVM")
                Exit Sub
            End If
            ' This also catches a host that passed the ping but failed the Hyper-V check, or a
            ' scope that did not report IsConnected.
            If intTotalVMs = 0 Then
                mGlob.WriteToLog(Err.Number, "Unable to connect to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForVM")
                Exit Sub
            End If
            objProcessingDlg.SetMaxProgressBarValue(intTotalVMs)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(intCurrVM, intTotalVMs)

            ' A BackEndDatabase of 0 selects the cursor-based open and close helpers. Any other
            ' value selects the Ex variants, and the same test guards every later close so each
            ' pair matches.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnDbConnOpen = OpenConnection(dbConnection, strConnectionString)
                ' The "where 1=2" filter returns no rows, giving an empty recordset that carries
                ' the table's columns for AddNew to append to.
                blnRsOpen = OpenRecordSet(objSnapshotsInfoRS, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotProcessorInfo where 1=2", dbConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnDbConnOpen = OpenDBConnectionEx(dbConnection, strConnectionString)
                blnRsOpen = OpenRecordsetEx(dbConnection, objSnapshotsInfoRS, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotProcessorInfo where 1=2")
            End If
            ' When the connection or recordset fails to open, no rows are written and the matching
            ' close steps are skipped here. The Finally block still calls them.
            If (blnDbConnOpen) Then
                If (blnRsOpen) Then
                    Try
                        ' GetInputState reports pending mouse or keyboard input, so DoEvents runs
                        ' only when the UI has something to process.
                        If (GetInputState() <> 0) Then
                            Application.DoEvents()
                        End If

                        listKey = Nothing
                        strVMName = mstrVMName

                        ' A VM name equal to the host name, compared case-insensitively, or a
                        ' cancelled collection writes nothing. The progress step below still runs.
                        If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) And Not mblnReportCollectionCanceled Then

                            arrSnapshots = Nothing
                            strSnapID = ""
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))
                            ' A failed snapshot query is only logged. arrSnapshots stays Nothing,
                            ' so the Else branch writes a placeholder row instead.
                            Try
                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objPWMIService, arrSnapshots)
                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message + " Collecting data for " + strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForVM")
                            End Try

                            strAppName = ""
                            VMState = 0
                            If Not IsNothing(arrSnapshots) Then
                                For Each SnapInfo In arrSnapshots
                                    ' Each snapshot adds and commits its own row, so rows already
                                    ' updated remain written if a later snapshot throws.
                                    objSnapshotsInfoRS.AddNew()
                                    objSnapshotsInfoRS("Domain Name") = strDomainName
                                    objSnapshotsInfoRS("Host Name") = strHostName
                                    objSnapshotsInfoRS("VM Name") = strVMName
                                    objSnapshotsInfoRS("Snapshot Name") = SnapInfo("ElementName")
                                    strSnapshotName = CStr(SnapInfo("ElementName"))
                                    ' The helpers take the snapshot name wrapped in a one-element
                                    ' array.
                                    strArr = {strSnapshotName}

                                    ' These values are reset for each snapshot, so a helper that
                                    ' leaves one unassigned records 0 or an empty string rather
                                    ' than the previous snapshot's value.
                                    strwmiTime = ""
                                    strwmiData = ""
                                    strwmiMinimum = ""
                                    strwmiMaximum = ""
                                    strOsServicePack = ""
                                    intVMState = 0
                                    intSnapshotCount = 0
                                    intStorage = 0
                                    strwmiAverage = ""
                                    strConvertedVal = ""
                                    intProcessorCount = 0
                                    dblVmLimit = 0
                                    dblVmReserve = 0
                                    lngRelWeight = 0

                                    ' Processor columns are filled only when the VM's state string
                                    ' is exactly "Running". For any other state those four columns
                                    ' keep whatever AddNew gives them, while the name and
                                    ' timestamp columns are still written.
                                    If dicVMState(mstrVMName).ToString() = "Running" Then

                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapshotProcessInfo(strArr, objPWMIService, strwmiTime, strwmiAverage, strwmiData, strwmiMinimum, strwmiMaximum, strOsServicePack, intVMState, intSnapshotCount, intStorage, strConvertedVal)

                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapShotProcessorInformation(strArr(0), objPWMIService, dblVmLimit, dblVmReserve, lngRelWeight)

                                        ' All four values are stored as text through ToString. The
                                        ' processor count column takes the count returned by
                                        ' GetSnapshotProcessInfo.
                                        objSnapshotsInfoRS("Number of Processors") = intSnapshotCount.ToString
                                        objSnapshotsInfoRS("Virtual machine limit (Percentage)") = dblVmLimit.ToString
                                        objSnapshotsInfoRS("Virtual machine reserve (Percentage)") = dblVmReserve.ToString
                                        objSnapshotsInfoRS("Relative weight") = lngRelWeight.ToString
                                    End If

                                    ' Each row gets its own timestamp at the moment it is written,
                                    ' so rows for one run can differ slightly.
                                    objSnapshotsInfoRS("Status Recorded as on") = Date.Now
                                    objSnapshotsInfoRS.Update()

                                Next
                            Else

                                ' A VM with no snapshot array still gets one row, with empty
                                ' strings in the snapshot and processor columns, so it appears in
                                ' the report.
                                objSnapshotsInfoRS.AddNew()
                                objSnapshotsInfoRS("Domain Name") = strDomainName
                                objSnapshotsInfoRS("Host Name") = strHostName
                                objSnapshotsInfoRS("VM Name") = strVMName
                                objSnapshotsInfoRS("Snapshot Name") = ""
                                objSnapshotsInfoRS("Number of Processors") = ""
                                objSnapshotsInfoRS("Virtual machine limit (Percentage)") = ""
                                objSnapshotsInfoRS("Virtual machine reserve (Percentage)") = ""
                                objSnapshotsInfoRS("Relative weight") = ""
                                objSnapshotsInfoRS("Status Recorded as on") = Date.Now
                                objSnapshotsInfoRS.Update()
                            End If
                        End If

                        ' Progress advances once for the single VM, whether rows were written,
                        ' skipped or interrupted by an exception.
                        intCurrVM = intCurrVM + 1
                        objProcessingDlg.SetProgress(intCurrVM, intTotalVMs)
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForVM")
                    End Try

                    ' The recordset is closed before its connection. The same close pair runs
                    ' again in the Finally block.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objSnapshotsInfoRS, True)
                    Else
                        CloseRecordsetEx(objSnapshotsInfoRS)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(dbConnection)
                Else
                    CloseDBConnectionEx(dbConnection)
                End If
            End If

        Catch ex As Exception
            ' Logs failures from the host checks, WMI connection and database open. Early Exit Sub
            ' paths also pass through Finally.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForVM")
        Finally
            ' Finally runs on every exit, including the early returns, when the recordset and
            ' connection may still be Nothing.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objSnapshotsInfoRS, True)
            Else
                CloseRecordsetEx(objSnapshotsInfoRS)
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(dbConnection)
            Else
                CloseDBConnectionEx(dbConnection)
            End If
        End Try
    End Sub

#End Region

End Class

'*************** End of VB Code ***************
