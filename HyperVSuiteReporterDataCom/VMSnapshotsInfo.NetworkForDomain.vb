' Collects the network settings of Hyper-V snapshots for every host listed in a per-scan table and
' stores one row per snapshot in tblSnapshotNetworkInfo. One recordset reads the host list, chosen
' by the scan option and filtered by domain. A second recordset, opened empty, receives the new
' rows. For each reachable Hyper-V host, the code connects to the host's WMI virtualization
' namespace and asks GetVMState for its VMs and their states. It then lists each VM's snapshots
' and fetches adapter, switch and guard settings only while the VM is "Running". Per-host failures
' are recorded with SetErrorInfo and the loop moves on; Finally closes whatever was opened.
Imports System
Imports System.Math
Imports System.Management
Imports ComTypes = System.Runtime.InteropServices.ComTypes
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.Global_Collections
Imports Hyper_V_Suite_Common.HostComputerSettings
Imports ReporterCore
Imports ReporterCore.DataCollectionFunctions
Imports ReporterCore.NativeMethods
Imports HyperVCommonUtilities.Report_Structures
Imports HyperVCommonUtilities.Global_Definitions
Imports System.Runtime.InteropServices
Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase
    ''' <summary>
    ''' Fetch the details about Network Connectivity details for Snapshots
    ''' </summary>
    ''' <param name="intScanOption">intScanOption=0 for all snapshots in selected AD containers, intScanOption=1 for all snapshots in selected domains and snapshots for selected servers and its child VMs intScanOption=2 for all snapshots of the profile added computers and its child VMs</param>
    ''' <remarks></remarks>
    Private Sub GetSnapshotsNetworkReport(ByVal intScanOption As Int16, ByVal strReportDBName As String)

        ' Never assigned before the loop, so it starts at 0; it counts processed host rows for the
        ' progress bar.
        Dim lngStep As Integer
        Dim lngCount As Integer

        ' objMapiDB and objRs form the writing side, which adds snapshot rows; objMapiDBW and
        ' objRsW below read the host list.
        Dim objMapiDB As Object = Nothing
        Dim bMapiDBOpen As Boolean = False
        Dim objRs As Object = Nothing

        Dim objMapiDBW As Object = Nothing
        Dim bMapiDBWOpen As Boolean = False
        Dim objRsW As Object = Nothing

        ' These flags record which opens succeeded, so Finally closes only the objects that were
        ' actually opened.
        Dim bIsRecordSetOpen As Boolean = False
        Dim bIsRecordSetWOpen As Boolean = False

        Dim strSQLStmt As String
        Dim strSQLTable As String = ""
        Dim strADMainTable As String
        Dim strMachineName As String
        Dim strOSVersion As String
        Dim strParentPartition As String = String.Empty
        Dim strChildPartition As String
        Dim lngPingStatus As Long

        Dim objCollOfVirtualMachines As ManagementBaseObject()
        Dim objCollOfVirtualMachine As ManagementBaseObject
        Dim StrDomain As String
        Dim objScopeForProcessTrace As ManagementScope = Nothing
        Dim objScopeForVirtualizaationNs As ManagementScope = Nothing
        Dim objPath As ManagementPath = Nothing
        Dim objParentPartition As Collections.Generic.Dictionary(Of String, LoggedOnUsersDetails)
        ' This starting dictionary is replaced by the GetVMState result for each connected host.
        Dim objProcessStartTrace As Collections.Generic.Dictionary(Of String, String) = New Collections.Generic.Dictionary(Of String, String)
        Dim currentKvp As KeyValuePair(Of String, String)
        Dim strVMState As String = String.Empty
        ' True when the v2 namespace is used; it selects the v2 helper calls in the snapshot loop.
        Dim blnIsWin8 As Boolean

        Dim strAdapter As String
        Dim strConnectionName As String
        Dim strConnectionType As String
        ' These five feature strings start empty and are cleared again for each snapshot, so a VM
        ' that is not running gets blank values.
        Dim strMACAddSpe As String = ""
        Dim strDHCPGuard As String = ""
        Dim strRouterGuard As String = ""
        Dim strPortMirroringMode As String = ""
        Dim strNICTeaming As String = ""
        Try

            ' Base filter used both for the host query and for the record count, so the progress
            ' maximum matches the rows read.
            StrDomain = "[Domain Name] = " & Quotes(mstrDomainName)

            If intScanOption = 0 Then
                ' GetComputersInDomain is called first only when EnumMode is 0, and that mode
                ' reads tblServers; any other EnumMode reads tblADServers directly.
                If EnumMode = 0 Then
                    GetComputersInDomain(mstrDomainName, strReportDBName, "Snapshots", TimeStamp)
                    strADMainTable = strReportDBName
                    strSQLTable = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strADMainTable = strReportDBName
                    strSQLTable = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf intScanOption = 1 Then
                'Process computers in the selected domains 
                strADMainTable = strReportDBName
                strSQLTable = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf intScanOption = 2 Then
                'Process computers in the profile
                strADMainTable = strReportDBName
                strSQLTable = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                ' Profile mode narrows the domain filter to the profile named in
                ' mstrScanProfileName, for example [Domain Name] = "X" AND [Profile Name] = "P".
                StrDomain = StrDomain & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If

            ' The host query shares its table and filter with GetRecordCount on the next line, so
            ' lngCount is the number of loop iterations unless the scan is cancelled.
            strSQLStmt = "SELECT * from " & strSQLTable & " WHERE " & StrDomain
            lngCount = GetRecordCount(strSQLTable, strReportDBName, "Snapshots", StrDomain)
            objProcessingDlg.SetMaxProgressBarValue(lngCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            ' Shows 0 of lngCount before any host is processed.
            objProcessingDlg.SetProgress(lngStep, lngCount)

            ' The backend decides which helper family opens the objects, and Finally repeats the
            ' same test to pick the matching close helpers.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.eBackEndDatabase.AccessDB Then

                'open the database connection for writing the snapshot network info
                bMapiDBOpen = OpenConnection(objMapiDB, strReportDBName)
                ' The condition 1=2 matches no rows, so this returns an empty recordset with the
                ' table's columns, ready for AddNew, without loading existing data.
                bIsRecordSetOpen = OpenRecordSet(objRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2", objMapiDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                'open the database connection for reading each computer info from the Servers table
                bMapiDBWOpen = OpenConnection(objMapiDBW, strReportDBName)
                ' The host list is read forward-only and read-only, because the loop only moves
                ' forward with MoveNext.
                bIsRecordSetWOpen = OpenRecordSet(objRsW, strSQLStmt, objMapiDBW, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) 'open a record set

            Else
                'open the database connection for writing the snapshot network info
                bMapiDBOpen = OpenDBConnectionEx(objMapiDB, strReportDBName)
                ' Same empty-schema trick as the Access branch, through the Ex helpers.
                bIsRecordSetOpen = OpenRecordsetEx(objMapiDB, objRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2")

                'open the database connection for reading each computer info from the Servers table
                bMapiDBWOpen = OpenDBConnectionEx(objMapiDBW, strReportDBName)
                bIsRecordSetWOpen = OpenRecordsetEx(objMapiDBW, objRsW, strSQLStmt)  'open a record set

            End If
            'process the resultset
            If bMapiDBOpen Then
                If bIsRecordSetOpen Then

                    If bMapiDBWOpen Then
                        If bIsRecordSetWOpen Then
                            ' Cancellation is checked once per host, so a cancel request takes
                            ' effect only after the current host's snapshots are finished.
                            Do While Not mblnReportCollectionCanceled And Not objRsW.EOF
                                Try
                                    ' GetInputState reports pending keyboard or mouse input, so
                                    ' DoEvents pumps messages only when the user acted. This keeps
                                    ' the dialog responsive without pumping on every host.
                                    If (GetInputState()) Then Application.DoEvents()
                                    ' These are cleared for each host so that no scope from the
                                    ' previous host survives a failure on this one.
                                    objScopeForVirtualizaationNs = Nothing
                                    objScopeForProcessTrace = Nothing
                                    objPath = Nothing
                                    objParentPartition = Nothing
                                    strMachineName = objRsW("Host Name").Value
                                    ' From here on, StrDomain holds the row's domain value for the
                                    ' output rows instead of the SQL filter; the filter is no
                                    ' longer needed once the query is open.
                                    StrDomain = objRsW("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strMachineName))
                                    ' Reset so that the status passed to SetErrorInfo for an
                                    ' unreachable host comes from this host's ping.
                                    lngPingStatus = 0
                                    'Check to see if the machine is pingable
                                    If IsHostPinging(strMachineName, lngPingStatus) = True Then
                                        ' A host that answers the ping but fails this check is
                                        ' skipped silently: it gets no rows and no error entry.
                                        If IsHostingComputerSystem(strMachineName, mstrUserName, mstrPassword, StrDomain) = True Then
                                            strOSVersion = GetWindowsVersion(strMachineName, mstrUserName, mstrPassword)
                                            strOSVersion = GetWindowsVersion(strMachineName, mstrUserName, mstrPassword)
                                            ' Versions starting "6.0" or "6.1" use the v1
                                            ' namespace root\virtualization; any other version
                                            ' string uses root\virtualization\v2. Or evaluates
                                            ' both sides, and a Nothing version throws into the
                                            ' per-host Catch.
                                            If (strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1")) Then
                                                objScopeForVirtualizaationNs = New ManagementScope("\\" & strMachineName & "\root\virtualization")
                                            Else
                                                objScopeForVirtualizaationNs = New ManagementScope("\\" & strMachineName & "\root\virtualization\v2")
                                            End If

                                            ' Explicit credentials are set only when both user
                                            ' name and password are non-empty and the target is
                                            ' not the local computer. WMI rejects credentials on
                                            ' local connections, so a host named like
                                            ' Environment.MachineName (case-insensitive) connects
                                            ' as the current user.
                                            If String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False And strMachineName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                                                objScopeForVirtualizaationNs.Options.Username = mstrUserName
                                                objScopeForVirtualizaationNs.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws when the host refuses the connection,
                                            ' which ends this host in the per-host Catch and
                                            ' records an error against it.
                                            objScopeForVirtualizaationNs.Connect()

                                            If objScopeForVirtualizaationNs.IsConnected Then
                                                ' The returned dictionary maps each VM name (Key) to
                                                ' its state text (Value); the state is later
                                                ' compared with "Running".
                                                objProcessStartTrace = GetVMState(strMachineName, mstrUserName, mstrPassword, strOSVersion, "", Nothing)
                                                ' A Nothing or empty result gives this host no rows
                                                ' and no error entry.
                                                If objProcessStartTrace IsNot Nothing Then
                                                    If objProcessStartTrace.Count > 0 Then
                                                        For Each currentKvp In objProcessStartTrace
                                                            strParentPartition = currentKvp.Key

                                                            ' An entry whose key equals the host name is
                                                            ' skipped, so only other entries produce snapshot
                                                            ' rows.
                                                            If Not String.Equals(strParentPartition, strMachineName, StringComparison.InvariantCultureIgnoreCase) Then

                                                                ' Cleared before the call, so if
                                                                ' GetSnapshotsInformation throws, the array stays
                                                                ' Nothing and the placeholder branch below writes
                                                                ' one row for the VM.
                                                                objCollOfVirtualMachines = Nothing
                                                                strVMState = ""
                                                                Try
                                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strParentPartition, objScopeForVirtualizaationNs, objCollOfVirtualMachines)
                                                                Catch ex As Exception
                                                                    ' This failure only goes to the log, not to the
                                                                    ' report's error table; the VM still appears through
                                                                    ' the placeholder row.
                                                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strParentPartition, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                                End Try

                                                                'Paremts loop starts here
                                                                If Not IsNothing(objCollOfVirtualMachines) Then
                                                                    strAdapter = ""
                                                                    For Each objCollOfVirtualMachine In objCollOfVirtualMachines

                                                                        strChildPartition = ""
                                                                        'Now add a new record to the databse and add Servers table info
                                                                        objRs.AddNew()
                                                                        objRs("Domain Name") = StrDomain
                                                                        objRs("Host Name") = strMachineName

                                                                        objRs("VM Name") = strParentPartition
                                                                        ' The snapshot's ElementName is both the stored
                                                                        ' Snapshot Name and the key the network helpers use
                                                                        ' to find the snapshot.
                                                                        objRs("Snapshot Name") = objCollOfVirtualMachine("ElementName")
                                                                        'Now Get the required data and update the VM Info table
                                                                        strChildPartition = objCollOfVirtualMachine("ElementName")
                                                                        ' A new scope is built and connected for every
                                                                        ' snapshot, using the same v1/v2 version split as
                                                                        ' above; blnIsWin8 records which one was picked.
                                                                        If (strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1")) Then
                                                                            objScopeForProcessTrace = New ManagementScope("\\" & strMachineName & "\root\virtualization")
                                                                            blnIsWin8 = False
                                                                        Else
                                                                            objScopeForProcessTrace = New ManagementScope("\\" & strMachineName & "\root\virtualization\v2")
                                                                            blnIsWin8 = True
                                                                        End If

                                                                        ' Same credential rule as the namespace scope, plus
                                                                        ' privileges and impersonation, which apply only to
                                                                        ' this scope.
                                                                        If String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False And strMachineName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                                                                            objScopeForProcessTrace.Options.Username = mstrUserName
                                                                            objScopeForProcessTrace.Options.Password = mstrPassword
                                                                            objScopeForProcessTrace.Options.EnablePrivileges = True
                                                                            objScopeForProcessTrace.Options.Impersonation = System.Management.ImpersonationLevel.Impersonate
                                                                        End If
                                                                        objScopeForProcessTrace.Connect()
                                                                        ' Cleared per snapshot so that values from the
                                                                        ' previous snapshot never reach this row, for
                                                                        ' example when this VM is not running.
                                                                        strAdapter = ""
                                                                        strConnectionName = ""
                                                                        strConnectionType = ""
                                                                        strMACAddSpe = ""
                                                                        strDHCPGuard = ""
                                                                        strNICTeaming = ""
                                                                        strRouterGuard = ""
                                                                        strPortMirroringMode = ""

                                                                        ' The test uses the parent VM's state from
                                                                        ' GetVMState, not the snapshot's, and is an exact
                                                                        ' case-sensitive match. A VM reported as "Off" still
                                                                        ' gets a row, with only the names filled in and
                                                                        ' blank network columns.
                                                                        If currentKvp.Value = "Running" Then

                                                                            Try
                                                                                ' The v2 path gets features and the switch through
                                                                                ' the non-V helpers, and the switch lookup receives
                                                                                ' both scopes. The v1 path uses the V-suffixed
                                                                                ' helpers with only the per-snapshot scope. Both
                                                                                ' paths share the adapter call.
                                                                                If blnIsWin8 Then
                                                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetSnapshotNetworkAdapter(strChildPartition, objScopeForProcessTrace, strAdapter)
                                                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetSnapShotNetworkAdvancedFeatures(strChildPartition, objScopeForProcessTrace, strMACAddSpe, strDHCPGuard, strRouterGuard, strPortMirroringMode, strNICTeaming)
                                                                                    'Call GetSnapVirtualSwitch to get the Virtual Switch associated with the VSI
                                                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetSnapVirtualSwitch(strChildPartition, objScopeForVirtualizaationNs, objScopeForProcessTrace, strConnectionName, strConnectionType)
                                                                                Else
                                                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetSnapshotNetworkAdapter(strChildPartition, objScopeForProcessTrace, strAdapter)
                                                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetSnapShotNetworkAdvancedFeaturesV(strChildPartition, objScopeForProcessTrace, strMACAddSpe, strDHCPGuard, strRouterGuard, strPortMirroringMode, strNICTeaming)
                                                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualSwitchForV(strChildPartition, objScopeForProcessTrace, strConnectionName, strConnectionType)
                                                                                End If
                                                                            Catch ex As Exception
                                                                                ' A failed lookup is recorded against the VM name
                                                                                ' under the Networking category. The row is still
                                                                                ' written below, with whatever values were set
                                                                                ' before the failure and blanks for the rest.
                                                                                Call SetErrorInfo(strReportDBName, strParentPartition, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetNetworkingStatusReport", "Networking", TimeStamp)
                                                                            End Try

                                                                        End If
                                                                        objRs("Adapter") = strAdapter
                                                                        objRs("Connection") = strConnectionName
                                                                        ' Connection Type is assigned only when a connection
                                                                        ' name was found; with an empty name the column
                                                                        ' keeps the new row's default instead of being set
                                                                        ' to an empty string.
                                                                        If Not String.IsNullOrWhiteSpace(strConnectionName) Then
                                                                            objRs("Connection Type") = strConnectionType
                                                                        End If
                                                                        objRs("MAC Address Spoofing") = strMACAddSpe
                                                                        objRs("DHCP Guard") = strDHCPGuard
                                                                        objRs("Router Guard") = strRouterGuard
                                                                        objRs("Port Mirroring Mode") = strPortMirroringMode
                                                                        objRs("NIC Teaming") = strNICTeaming
                                                                        ' Each row is stamped with the local time at which
                                                                        ' it was written, so rows from one run carry
                                                                        ' different times.
                                                                        objRs("Status Recorded as on") = DateTime.Now
                                                                        objRs.Update()
                                                                    Next
                                                                Else
                                                                    ' Placeholder row for a VM whose snapshot list could
                                                                    ' not be read: it keeps the domain, host and VM
                                                                    ' names and sets every snapshot and network column
                                                                    ' to an empty string.
                                                                    objRs.AddNew()
                                                                    objRs("Domain Name") = StrDomain
                                                                    objRs("Host Name") = strMachineName
                                                                    objRs("VM Name") = strParentPartition
                                                                    objRs("Snapshot Name") = ""
                                                                    objRs("Adapter") = ""
                                                                    objRs("Connection") = ""
                                                                    objRs("Connection Type") = ""
                                                                    objRs("MAC Address Spoofing") = ""
                                                                    objRs("DHCP Guard") = ""
                                                                    objRs("Router Guard") = ""
                                                                    objRs("Port Mirroring Mode") = ""
                                                                    objRs("NIC Teaming") = ""
                                                                    objRs("Status Recorded as on") = DateTime.Now
                                                                    objRs.Update()
                                                                End If

                                                            End If
                                                        Next
                                                    End If
                                                End If

                                            End If
                                        End If

                                    Else

                                        ' Reached only when the ping fails; the ping status is
                                        ' passed as the error number.
                                        SetErrorInfo(strReportDBName, strMachineName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReport", "Snapshots", TimeStamp)

                                    End If

                                Catch ex As Exception
                                    ' Any other exception for this host is recorded against the
                                    ' host name, and the loop continues with the next host.
                                    SetErrorInfo(strReportDBName, strMachineName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReport", "Snapshots", TimeStamp)
                                End Try
                                ' These steps sit outside the per-host Try, so progress and
                                ' MoveNext advance even for failed hosts. Without this, a host
                                ' that throws would be read again endlessly.
                                lngStep = lngStep + 1
                                objProcessingDlg.SetProgress(lngStep, lngCount)
                                objRsW.MoveNext()
                            Loop

                        End If

                    End If

                End If
            End If

        Catch ex As Exception
            ' Catches failures outside the per-host loop, such as the record count or opening the
            ' recordsets; these are only logged.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReport")
        Finally
            ' Reading objects are closed before writing objects, and each close is guarded by its
            ' open flag.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.eBackEndDatabase.AccessDB Then
                If bIsRecordSetWOpen Then CloseRecordset(objRsW, True)
                If bMapiDBWOpen Then CloseConnection(objMapiDBW)
                If bIsRecordSetOpen Then CloseRecordset(objRs, True)
                If bMapiDBOpen Then CloseConnection(objMapiDB)
            Else
                If bIsRecordSetWOpen Then CloseRecordsetEx(objRsW)
                If bMapiDBWOpen Then CloseDBConnectionEx(objMapiDBW)
                If bIsRecordSetOpen Then CloseRecordsetEx(objRs)
                If bMapiDBOpen Then CloseDBConnectionEx(objMapiDB)
            End If
        End Try

    End Sub


End Class
