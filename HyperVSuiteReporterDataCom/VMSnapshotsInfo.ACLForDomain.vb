' Builds a snapshot access-control report for Hyper-V hosts. It reads a host list from a
' report-database table chosen by the scan option. For each host that answers a ping and hosts
' VMs, it connects to the host's virtualization WMI namespace, lists the guests and their
' snapshots, and reads the NTFS access rules of the snapshot folder through the host's
' administrative share. Each rule becomes one row in tblSnapshotsACLInfo. Two separate connections
' are used, one to read the host list forward-only and one to append result rows. A failure on one
' host is recorded through SetErrorInfo and the loop moves on to the next host.
Imports System.Management
Imports HyperVPlugins
Imports Hyper_V_Suite_Common
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal

Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase
    ''' <summary>
    ''' Extra filter applied to the host list only when the scan option is 2.
    ''' </summary>
    Dim mstrProfileName As String
    ''' <summary>
    ''' Scan option 0 reads tblServers, which is first filled from the domain when EnumMode is 0, or
    ''' tblADServers otherwise. Option 1 reads tblDomainSummaryHostsList, and option 2 reads
    ''' tblProfileComputerList filtered by profile. Every table name carries the Snapshots prefix
    ''' for this TimeStamp.
    ''' </summary>
    Private Overloads Sub GetSnapshotsACLReport(ByVal intScanOption As Short, ByVal strReportDBName As String)
        ' cn and rs2 append result rows, while cn2 and rs read the host list, so writes never
        ' disturb the open read cursor.
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim rs2 As Object = Nothing
        Dim cn2 As Object = Nothing
        Dim strDomainName As String
        ' Each flag records whether its connection or recordset opened, and the Finally block
        ' closes only those that did.
        Dim blnstatus As Boolean = False
        Dim blnstatus2 As Boolean = False
        Dim blnstatus3 As Boolean = False
        Dim blnstatus4 As Boolean = False
        Dim objConMgr As modConMgr.ConMGRConnectionStatus
        Dim strTableName As String = ""
        Dim strSql As String
        Dim strCnCriteria As String
        Dim strVMName As String
        Dim strPermissions As String
        Dim strAccessType As String
        Dim strUserName As String
        Dim strIsInherited As String
        Dim strExportedPath As String
        Try
            Dim intLoopVar As Integer
            objConMgr = modConMgr.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Limits the host list to the domain being scanned, and the same criteria drive both
            ' the row count and the query.
            strCnCriteria = "[Domain Name] = " & mGlob.Quotes(mstrDomainName)
            If intScanOption = 0 Then
                If Me.EnumMode = 0 Then
                    ' Fills tblServers with the domain's computers before it is counted and read
                    ' below.
                    Call modHyperVFunctions.GetComputersInDomain(mstrDomainName, strReportDBName, "Snapshots", Me.TimeStamp)
                    ' Only a starting value, because each host row later overwrites it with that
                    ' row's Domain Name.
                    strDomainName = strReportDBName
                    strTableName = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strDomainName = strReportDBName
                    strTableName = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf intScanOption = 1 Then
                strDomainName = strReportDBName
                strTableName = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf intScanOption = 2 Then
                strDomainName = strReportDBName
                strTableName = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strCnCriteria = strCnCriteria & " AND [Profile Name] = " & mGlob.Quotes(mstrProfileName)
            End If
            strSql = "SELECT * from " & strTableName & " WHERE " & strCnCriteria
            ' Counting with the same table and criteria as strSql makes the progress maximum equal
            ' the number of loop iterations.
            Dim intRecordCount As Integer = modHyperVFunctions.GetRecordCount(strTableName, strReportDBName, "Snapshots", strCnCriteria)
            objProcessingDlg.SetMaxProgressBarValue(intRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            intLoopVar = 0
            objProcessingDlg.SetProgress(intLoopVar, intRecordCount)
            Dim strPrefix As String = Nothing
            Dim isProfile As Boolean = False
            Dim vmStates As Dictionary(Of String, String) = New Dictionary(Of String, String)
            strVMName = String.Empty
            strExportedPath = String.Empty
            strPermissions = String.Empty
            strAccessType = String.Empty
            strUserName = String.Empty
            strIsInherited = String.Empty
            Dim vmSnapDetail() As Management.ManagementBaseObject
            Dim winVersion As String = String.Empty
            ' Back end 0 uses the ADO-style open calls with explicit cursor and lock types, and
            ' any other value uses the Ex variants.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnstatus = mGlob.OpenConnection(cn, strReportDBName)
                ' The condition 1=2 returns no rows, giving an empty recordset that still has the
                ' table's columns so AddNew can append. The optimistic lock is what allows those
                ' inserts.
                blnstatus2 = mGlob.OpenRecordSet(rs2, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2", cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                blnstatus3 = mGlob.OpenConnection(cn2, strReportDBName)
                ' The host list is only read once, front to back, so it is opened forward-only and
                ' read-only.
                blnstatus4 = mGlob.OpenRecordSet(rs, strSql, cn2, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnstatus = mGlob.OpenDBConnectionEx(cn, strReportDBName)
                blnstatus2 = mGlob.OpenRecordsetEx(cn, rs2, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2")
                blnstatus3 = mGlob.OpenDBConnectionEx(cn2, strReportDBName)
                blnstatus4 = mGlob.OpenRecordsetEx(cn2, rs, strSql)
            End If
            ' The host loop runs only when all four objects opened, and otherwise the method falls
            ' straight through to cleanup.
            If blnstatus Then
                If blnstatus2 Then
                    If blnstatus3 Then
                        If blnstatus4 Then
                            ' The cancel flag is tested before each host, so cancelling stops
                            ' after the current host finishes. Because And does not short-circuit,
                            ' rs.EOF is evaluated either way.
                            Do While mblnReportCollectionCanceled = False And Not rs.EOF
                                ' This inner Try confines an exception to the current host, so the
                                ' rest of the list is still processed.
                                Try
                                    ' DoEvents runs only when input is pending, which lets the
                                    ' dialog repaint and receive a cancel during long WMI calls.
                                    If modConMgr.GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    Dim managementScope As ManagementScope = Nothing
                                    Dim managementPath As ManagementPath = Nothing

                                    Dim intErrCode As Long
                                    Dim dicVMs As Dictionary(Of String, LoggedOnUsersDetails) = Nothing

                                    strPrefix = rs("Host Name").Value
                                    strDomainName = rs("Domain Name").Value
                                    Me.objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", Me.mstrTabName, mGlob.Quotes(Me.mstrDomainName), vbNewLine, strPrefix))
                                    intErrCode = 0
                                    ' A host that does not answer is recorded in the Else branch
                                    ' with the ping error code, while a host that answers but
                                    ' fails the check below is skipped without any row or error.
                                    If modHyperVFunctions.IsHostPinging(strPrefix, intErrCode) Then
                                        If modHyperVFunctions.IsHostingComputerSystem(strPrefix, mstrUserName, mstrPassword, strDomainName) Then
                                            winVersion = modHyperVFunctions.GetWindowsVersion(strPrefix, mstrUserName, mstrPassword)
                                            ' Windows 6.0 and 6.1 expose the original
                                            ' root\virtualization namespace, and every other
                                            ' version string, for example "6.3.9600", gets
                                            ' root\virtualization\v2. isProfile then selects the
                                            ' matching snapshot-root lookup.
                                            If winVersion.StartsWith("6.0") Or winVersion.StartsWith("6.1") Then
                                                managementScope = New ManagementScope("\\" & strPrefix & "\root\virtualization")
                                                isProfile = False
                                            Else
                                                managementScope = New ManagementScope("\\" & strPrefix & "\root\virtualization\v2")
                                                isProfile = True
                                            End If
                                            ' Credentials are attached only when both are supplied
                                            ' and the target is not this machine, because WMI
                                            ' refuses explicit credentials on local connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strPrefix.Equals(System.Environment.MachineName, System.StringComparison.CurrentCultureIgnoreCase) Then
                                                managementScope.Options.Username = mstrUserName
                                                managementScope.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws if the host refuses, and the inner
                                            ' Catch then records the error for this host.
                                            managementScope.Connect()
                                            If managementScope.IsConnected = True Then
                                                ' The keys are VM names and the values are state
                                                ' text, which is copied into the State column of
                                                ' every row for that VM.
                                                vmStates = modHyperVFunctions.GetVMState(strPrefix, mstrUserName, mstrPassword, winVersion, "", Nothing)
                                                If vmStates IsNot Nothing AndAlso vmStates.Count > 0 Then
                                                    For Each vmState In vmStates
                                                        strVMName = vmState.Key
                                                        ' An entry whose name matches the host itself is
                                                        ' skipped, so only guests produce rows.
                                                        If Not String.Equals(strVMName, strPrefix, StringComparison.InvariantCultureIgnoreCase) Then
                                                            ' Resetting these per VM keeps values from the
                                                            ' previous VM out of this one's rows.
                                                            vmSnapDetail = Nothing
                                                            strExportedPath = ""
                                                            strPermissions = String.Empty
                                                            strAccessType = String.Empty
                                                            strUserName = String.Empty
                                                            strIsInherited = String.Empty
                                                            ' When the snapshot lookup throws, vmSnapDetail
                                                            ' stays Nothing, so the VM still gets the
                                                            ' placeholder row in the Else branch.
                                                            Try
                                                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, managementScope, vmSnapDetail)
                                                            Catch ex As Exception
                                                                mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                            End Try
                                                            If Not IsNothing(vmSnapDetail) Then
                                                                ' The snapshot root is looked up per VM, so every
                                                                ' snapshot of one VM resolves to the same folder and
                                                                ' the same rule set.
                                                                For Each m In vmSnapDetail
                                                                    If isProfile = True Then
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRootForV2(strVMName, managementScope, strExportedPath)
                                                                    Else
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRoot(strVMName, managementScope, strExportedPath)
                                                                    End If
                                                                    Dim intRetCode As Integer = 0
                                                                    ' Opens an authenticated session to the host so the
                                                                    ' administrative-share path below can be read with
                                                                    ' the supplied credentials.
                                                                    Utilities.EstablishSession(strPrefix, mstrUserName, mstrPassword, intRetCode, 0L)
                                                                    ' With no snapshot folder, the loop over snapshots
                                                                    ' ends and this VM writes no rows at all, not even
                                                                    ' the placeholder.
                                                                    If String.IsNullOrWhiteSpace(strExportedPath) Then
                                                                        Exit For
                                                                    End If
                                                                    Dim outString = strExportedPath
                                                                    ' Turns a local path into an administrative-share
                                                                    ' UNC path. For example, "D:\Hyper-V\Snapshots" on
                                                                    ' host HV01 becomes "\\HV01\D$\Hyper-V\Snapshots".
                                                                    outString = "\\" & strPrefix & "\" & outString.Replace(":", "$")
                                                                    Dim di As New DirectoryInfo(outString)
                                                                    ' If the share is unreachable or access is denied,
                                                                    ' this throws to the inner Catch, which abandons the
                                                                    ' remaining VMs of this host.
                                                                    Dim ds As DirectorySecurity = di.GetAccessControl()
                                                                    Dim ar As AuthorizationRuleCollection
                                                                    ' Both explicit and inherited rules are returned,
                                                                    ' with identities as security identifiers.
                                                                    ' GetPathPermissions then fills the four text fields
                                                                    ' from each rule.
                                                                    ar = ds.GetAccessRules(True, True, GetType(SecurityIdentifier))

                                                                    Dim rule As FileSystemAccessRule

                                                                    For Each rule In ar
                                                                        modHyperVFunctions.GetPathPermissions(strPrefix, rule, strPermissions, strAccessType, strUserName, strIsInherited)
                                                                        ' One row is written per rule per snapshot, so a VM
                                                                        ' with 3 snapshots whose folder holds 4 rules yields
                                                                        ' 12 rows that differ only in Snapshot Name.
                                                                        rs2.AddNew()
                                                                        rs2("Domain Name") = strDomainName
                                                                        rs2("Host Name") = strPrefix
                                                                        rs2("VM Name") = strVMName
                                                                        rs2("State") = vmState.Value
                                                                        ' ElementName is the snapshot's display name from
                                                                        ' the WMI object.
                                                                        rs2("Snapshot Name") = m("ElementName")
                                                                        rs2("Snapshot Path") = strExportedPath
                                                                        rs2("Permission") = strPermissions
                                                                        rs2("Access Type") = strAccessType
                                                                        rs2("User Name") = strUserName
                                                                        rs2("Is Inherited") = strIsInherited
                                                                        ' Every row carries the local time at which it was
                                                                        ' written.
                                                                        rs2("Status Recorded as on") = Date.Now
                                                                        rs2.Update()
                                                                    Next
                                                                Next
                                                            Else
                                                                ' When no snapshot details came back, a single row
                                                                ' with empty snapshot fields keeps the VM visible in
                                                                ' the report.
                                                                rs2.AddNew()
                                                                rs2("Domain Name") = strDomainName
                                                                rs2("Host Name") = strPrefix
                                                                rs2("VM Name") = strVMName
                                                                rs2("State") = vmState.Value
                                                                rs2("Snapshot Name") = ""
                                                                rs2("Snapshot Path") = ""
                                                                rs2("Permission") = ""
                                                                rs2("Access Type") = ""
                                                                rs2("User Name") = ""
                                                                rs2("Is Inherited") = ""
                                                                rs2("Status Recorded as on") = Date.Now
                                                                rs2.Update()
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Records the unreachable host with the error code from
                                        ' the ping attempt.
                                        modHyperVFunctions.SetErrorInfo(strReportDBName, strPrefix, Me.mstrTabName, Me.mstrTabName, CInt(intErrCode), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", Me.TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any exception raised while processing this host is recorded
                                    ' against it, using the VB Err values set by the exception.
                                    modHyperVFunctions.SetErrorInfo(strReportDBName, strPrefix, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", Me.TimeStamp)
                                End Try
                                ' Progress and MoveNext sit outside the inner Try, so a failed
                                ' host still advances the cursor and the loop cannot repeat the
                                ' same row forever.
                                intLoopVar += 1
                                objProcessingDlg.SetProgress(intLoopVar, intRecordCount)
                                rs.MoveNext()
                            Loop
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Catches failures outside the per-host loop, such as building the query or opening
            ' the database objects, and only logs them.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
        Finally
            ' Each connection and recordset is closed only when it was opened successfully.
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' Each recordset is closed before the connection it was opened on, rs before cn2
                ' and rs2 before cn.
                If blnstatus4 Then mGlob.CloseRecordset(rs, True)
                If blnstatus3 Then mGlob.CloseConnection(cn2)
                If blnstatus2 Then mGlob.CloseRecordset(rs2, True)
                If blnstatus Then mGlob.CloseConnection(cn)
            Else
                If blnstatus4 Then mGlob.CloseRecordsetEx(rs)
                If blnstatus3 Then mGlob.CloseDBConnectionEx(cn2)
                If blnstatus2 Then mGlob.CloseRecordsetEx(rs2)
                If blnstatus Then mGlob.CloseDBConnectionEx(cn)
            End If
        End Try
    End Sub

End Class
