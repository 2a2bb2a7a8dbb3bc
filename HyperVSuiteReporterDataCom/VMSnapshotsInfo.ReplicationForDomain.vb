' Collects Hyper-V snapshot and replication details for each host in a domain's host list and
' writes them as rows to a report table. Host names are read through one recordset, and new rows
' are appended through a second, empty recordset opened on tblSnapshotReplicationInfo. For each
' reachable host it connects a WMI scope in the virtualization namespace and walks the VMs
' returned by mGeneral.GetVMState. It writes one row per snapshot, or a single row with an empty
' snapshot name when none come back. Per-host failures are recorded through SetErrorInfo and the
' loop moves on, with progress updated after every host and cancellation checked before each one.
Imports System.Management
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' Builds one report row per snapshot for every host listed in the source table selected by
    ''' intScanOption: 0 uses the server list, 1 the domain summary hosts and 2 the profile
    ''' computer list. Any other value leaves the table name empty, so the query has no table to
    ''' read.
    ''' </summary>
    Private Sub GetSnapshotsReplicationReport(ByVal intScanOption As Short, ByVal strReportDBName As String)
        ' Despite the Source and Dest names, adoCN and adoRSSource receive the new report rows,
        ' while adoCN_2 and adoRSDest supply the hosts to scan.
        Dim adoCN As Object = Nothing
        Dim adoCN_2 As Object = Nothing
        Dim adoRSSource As Object = Nothing
        Dim adoRSDest As Object = Nothing
        Dim lRowCount As Integer = 0
        ' Each flag records whether one connection or recordset opened, so the Finally block
        ' closes only what actually opened.
        Dim bOpenADO_Source As Boolean = False
        Dim bOpenADO_Source2 As Boolean = False
        Dim bOpenADO_Dest As Boolean = False
        Dim bOpenADO_Dest2 As Boolean = False
        Dim dbCnStatus As cDatabaseConnectionStatus
        Dim strVMName As String = String.Empty
        Dim objSnapshots As ManagementBaseObject()
        Dim objSnapshot As ManagementBaseObject
        Dim strSnapshotsList As String = String.Empty
        Dim replicationHealth As String = String.Empty
        Dim state As String = String.Empty
        Dim replicationMode As String = String.Empty
        Dim lastApplied As String = String.Empty
        Dim currentPrimaryServer As String = String.Empty
        Dim currentReplicaServer As String = String.Empty
        Dim sDomainName As String = ""
        Dim sHostName As String = ""
        Dim sSQLTableName As String = ""
        Dim sWhereClause As String = ""
        Dim sSourceServer As String = ""
        Dim nRecCount As Integer = 0
        ' Replaced for every host by the dictionary from GetVMState, keyed by VM name; entries are
        ' only read by key, never by value.
        Dim objSnapshotVMstates As New Dictionary(Of String, String)
        Dim objSnapshotmgmntScopeSource As ManagementScope = Nothing
        Dim objSnapshotmgmntScopeDestination As ManagementScope = Nothing
        Dim objSnapshotsMgmntPath As ManagementPath = Nothing
        Dim objSnapshotHosts As Dictionary(Of String, LoggedOnUsersDetails)
        Dim objSnapshotVMstates_Enumerator As Dictionary(Of String, String).Enumerator
        Dim objSnapshotVMstates_KeyValuePair As KeyValuePair(Of String, String)
        Dim nPing As Long
        Dim sWinosVersion As String = String.Empty
        Try
            dbCnStatus = cDatabaseConnectionStatus.ConMGRConnectionStatusNotConnected

            ' Every scan option filters the list by mstrDomainName; option 2 narrows it further by
            ' profile name.
            sWhereClause = "[Domain Name] = " & Quotes(mstrDomainName)
            If intScanOption = 0 Then
                ' GetComputersInDomain is called only when EnumMode is 0, and then tblServers is
                ' read. Any other EnumMode reads tblADServers without that call.
                If EnumMode = 0 Then
                    GetComputersInDomain(mstrDomainName, strReportDBName, "Snapshots", TimeStamp)
                    sSourceServer = strReportDBName
                    sSQLTableName = CStr(GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers")
                Else
                    sSourceServer = strReportDBName
                    sSQLTableName = CStr(GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers")
                End If
            ElseIf intScanOption = 1 Then
                sSourceServer = strReportDBName
                sSQLTableName = CStr(GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList")
            ElseIf intScanOption = 2 Then
                sSourceServer = strReportDBName
                sSQLTableName = CStr(GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList")
                sWhereClause = sWhereClause & " AND [Profile Name] = " & Quotes(mstrProfileName)
            End If

            Dim strSelectQuery As String = "SELECT * from " & sSQLTableName & " WHERE " & sWhereClause
            ' GetRecordCount gets the same table and where clause as the select, so the progress
            ' maximum is meant to match the number of hosts the loop visits.
            nRecCount = GetRecordCount(sSQLTableName, strReportDBName, "Snapshots", sWhereClause)
            objProcessingDlg.SetMaxProgressBarValue((nRecCount))
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            ' Progress starts at zero of nRecCount and advances by one after each host.
            objProcessingDlg.SetProgress((lRowCount), (nRecCount))

            ' Each recordset gets its own connection, one for appending report rows and one for
            ' reading the host list.
            If ADConnectionManager.BackEndDatabase = DBType.SQL Then
                bOpenADO_Source = OpenConnection(adoCN, strReportDBName)
                ' The where 1=2 condition returns no rows, giving an empty recordset with the
                ' table's columns. It is used only for AddNew and Update, which is why it has an
                ' optimistic lock and a client-side cursor.
                bOpenADO_Source2 = OpenRecordSet(adoRSSource, CStr("select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2"), adoCN, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                bOpenADO_Dest = OpenConnection(adoCN_2, strReportDBName)
                ' The host list is only read forward, once, so a forward-only, read-only cursor is
                ' enough.
                bOpenADO_Dest2 = OpenRecordSet(adoRSDest, strSelectQuery, adoCN_2, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                ' Non-SQL back ends use the Ex helpers, which take no cursor or lock options.
                bOpenADO_Source = OpenDBConnectionEx(adoCN, strReportDBName)
                bOpenADO_Source2 = OpenRecordsetEx(adoCN, adoRSSource, CStr("select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2"))
                bOpenADO_Dest = OpenDBConnectionEx(adoCN_2, strReportDBName)
                bOpenADO_Dest2 = OpenRecordsetEx(adoCN_2, adoRSDest, strSelectQuery)
            End If

            ' If any of the four opens failed, no host is scanned, and the Finally block closes
            ' whichever ones did open.
            If bOpenADO_Source Then
                If bOpenADO_Source2 Then
                    If bOpenADO_Dest Then
                        If bOpenADO_Dest2 Then
                            ' Cancellation is checked only here, so a host already being processed
                            ' runs to the end before the loop stops.
                            While Not mblnReportCollectionCanceled And Not adoRSDest.EOF

                                Try
                                    ' GetInputState is nonzero when mouse or keyboard input is
                                    ' waiting. DoEvents then keeps the dialog responsive and lets
                                    ' a cancel request set mblnReportCollectionCanceled.
                                    If ((GetInputState() <> 0)) Then
                                        ' Process the pending Windows messages.
                                        Application.DoEvents()
                                    End If
                                    ' Cleared for each host, so a failure cannot leave the
                                    ' previous host's scope in use.
                                    objSnapshotmgmntScopeSource = Nothing
                                    objSnapshotmgmntScopeDestination = Nothing
                                    objSnapshotsMgmntPath = Nothing
                                    objSnapshotHosts = Nothing

                                    ' The domain name written to each report row comes from the
                                    ' list row, not from mstrDomainName.
                                    sHostName = CStr(adoRSDest("Host Name").Value)
                                    sDomainName = CStr(adoRSDest("Domain Name").Value)
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, sHostName))
                                    ' Reset before the ping, so the value passed to SetErrorInfo
                                    ' on failure belongs to this host.
                                    nPing = 0
                                    If (mGeneral.IsHostPinging(sHostName, nPing)) Then
                                        ' Hosts that answer the ping but fail this check are
                                        ' skipped, with no error row and no report row.
                                        If (mGeneral.IsHostingComputerSystem(sHostName, mstrUserName, mstrPassword, sDomainName)) Then
                                            sWinosVersion = mGeneral.GetWindowsVersion(sHostName, mstrUserName, mstrPassword)

                                            ' Version strings starting with 6.0 or 6.1 use the
                                            ' root\virtualization namespace. Every other version
                                            ' uses root\virtualization\v2.
                                            If (sWinosVersion.StartsWith("6.0") Or sWinosVersion.StartsWith("6.1")) Then
                                                objSnapshotmgmntScopeSource = New ManagementScope("\\" & sHostName & "\root\virtualization")
                                            Else
                                                objSnapshotmgmntScopeSource = New ManagementScope("\\" & sHostName & "\root\virtualization\v2")
                                            End If

                                            ' Credentials are set only when both user name and
                                            ' password are given and the host is not the local
                                            ' machine, because WMI rejects explicit credentials on
                                            ' local connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not sHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objSnapshotmgmntScopeSource.Options.Username = mstrUserName
                                                objSnapshotmgmntScopeSource.Options.Password = mstrPassword
                                            End If

                                            ' A failed Connect throws. The per-host Catch then
                                            ' records the error, and the loop moves to the next
                                            ' host.
                                            objSnapshotmgmntScopeSource.Connect()

                                            If objSnapshotmgmntScopeSource.IsConnected Then
                                                ' Besides the host name, this passes the user,
                                                ' password and Windows version used for the scope.
                                                objSnapshotVMstates = mGeneral.GetVMState(sHostName, mstrUserName, mstrPassword, sWinosVersion, "", Nothing)
                                                If Not (objSnapshotVMstates Is Nothing) Then
                                                    If objSnapshotVMstates.Count > 0 Then
                                                        Try
                                                            objSnapshotVMstates_Enumerator = objSnapshotVMstates.GetEnumerator()
                                                            While (objSnapshotVMstates_Enumerator.MoveNext())
                                                                objSnapshotVMstates_KeyValuePair = objSnapshotVMstates_Enumerator.Current
                                                                strVMName = objSnapshotVMstates_KeyValuePair.Key
                                                                ' A dictionary entry whose name equals the host name
                                                                ' is skipped, so the host itself never gets a report
                                                                ' row.
                                                                If Not String.Equals(strVMName, sHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                                                    ' Cleared before the call, so a VM whose lookup
                                                                    ' fails cannot reuse the previous VM's snapshot
                                                                    ' array.
                                                                    objSnapshots = Nothing
                                                                    strSnapshotsList = ""
                                                                    Try
                                                                        ' A lookup failure is only logged. The VM then still
                                                                        ' gets a row, through the branch for a missing
                                                                        ' snapshot array.
                                                                        VMSummaryInformation.GetSnapshotsInformation(strVMName, objSnapshotmgmntScopeSource, objSnapshots)
                                                                    Catch ex1 As Exception
                                                                        WriteToLog(Err.Number, ex1.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport")
                                                                    End Try

                                                                    Dim strSample As String = ""
                                                                    Dim nIndexOfSnapshot As UInt16 = 0

                                                                    ' Reset for each VM, so replication values from the
                                                                    ' previous VM never appear in this VM's rows.
                                                                    replicationHealth = String.Empty
                                                                    state = String.Empty
                                                                    replicationMode = String.Empty
                                                                    lastApplied = String.Empty
                                                                    currentPrimaryServer = String.Empty
                                                                    currentReplicaServer = String.Empty
                                                                    If Not (IsNothing(objSnapshots)) Then

                                                                        ' Replication info is queried again for every
                                                                        ' snapshot. A VM with three snapshots therefore
                                                                        ' makes three pairs of replication calls and gets
                                                                        ' three rows.
                                                                        For Each objSnapshot In objSnapshots
                                                                            adoRSSource.AddNew()
                                                                            adoRSSource("Domain Name") = sDomainName
                                                                            adoRSSource("Host Name") = sHostName
                                                                            adoRSSource("VM Name") = strVMName
                                                                            ' The snapshot's ElementName property becomes the
                                                                            ' Snapshot Name column.
                                                                            adoRSSource("Snapshot Name") = objSnapshot("ElementName")
                                                                            strSnapshotsList = CStr(objSnapshot("ElementName"))
                                                                            Try
                                                                                ' If either call throws, the error is logged and the
                                                                                ' row is still written. It keeps whatever values the
                                                                                ' variables held, which are empty strings or those
                                                                                ' from an earlier snapshot of the same VM.
                                                                                Call mGeneral.GetReplicationInfo(sHostName, strVMName, mstrUserName, mstrPassword, state, replicationHealth, replicationMode, lastApplied)
                                                                                Call mGeneral.GetReplicationSettings(sHostName, strVMName, mstrUserName, mstrPassword, currentPrimaryServer, currentReplicaServer)
                                                                            Catch ex As Exception
                                                                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport")
                                                                            End Try
                                                                            adoRSSource("Replication Type") = replicationMode
                                                                            adoRSSource("Replication State") = state
                                                                            adoRSSource("Replication Health") = replicationHealth
                                                                            adoRSSource("Current Primary Server") = currentPrimaryServer
                                                                            adoRSSource("Current Replica Server") = currentReplicaServer
                                                                            ' A last-applied value equal to 1/1/1601 is stored
                                                                            ' as an empty string, so no sync time is shown. Any
                                                                            ' other string is stored unchanged.
                                                                            If lastApplied = "1/1/1601" Then
                                                                                adoRSSource("Last synchronized at") = ""
                                                                            Else
                                                                                adoRSSource("Last synchronized at") = lastApplied
                                                                            End If
                                                                            ' Each row is stamped with the local time it was
                                                                            ' written, so rows within one run carry slightly
                                                                            ' different times.
                                                                            adoRSSource("Status Recorded as on") = Date.Now
                                                                            ' Update commits each row as it is built, so rows
                                                                            ' written before a later failure stay in the table.
                                                                            adoRSSource.Update()
                                                                        Next

                                                                    Else
                                                                        ' With no snapshot array, no replication query runs
                                                                        ' for this VM. Its single row therefore carries the
                                                                        ' empty strings set just above.
                                                                        adoRSSource.AddNew()
                                                                        adoRSSource("Domain Name") = sDomainName
                                                                        adoRSSource("Host Name") = sHostName
                                                                        adoRSSource("VM Name") = strVMName
                                                                        adoRSSource("Snapshot Name") = ""

                                                                        adoRSSource("Replication Type") = replicationMode
                                                                        adoRSSource("Replication State") = state
                                                                        adoRSSource("Replication Health") = replicationHealth

                                                                        adoRSSource("Current Primary Server") = currentPrimaryServer
                                                                        adoRSSource("Current Replica Server") = currentReplicaServer

                                                                        If lastApplied = "1/1/1601" Then
                                                                            adoRSSource("Last synchronized at") = ""
                                                                        Else
                                                                            adoRSSource("Last synchronized at") = lastApplied
                                                                        End If
                                                                        adoRSSource("Status Recorded as on") = Date.Now
                                                                        adoRSSource.Update()
                                                                    End If

                                                                End If
                                                            End While
                                                        Finally
                                                            ' The enumerator is disposed even when a row write
                                                            ' throws. That exception then reaches the per-host
                                                            ' Catch, and the host's remaining VMs are skipped.
                                                            objSnapshotVMstates_Enumerator.Dispose()
                                                        End Try
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Only a failed ping is recorded here, together with the
                                        ' measured ping value.
                                        SetErrorInfo(strReportDBName, sHostName, mstrTabName, mstrTabName, CInt(nPing), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any other failure for this host is recorded with Err.Number
                                    ' and Err.Description, and scanning continues with the next
                                    ' host.
                                    SetErrorInfo(strReportDBName, sHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport", "Snapshots", TimeStamp)
                                End Try
                                ' Progress advances once per host, whether it succeeded, failed or
                                ' was skipped.
                                lRowCount = lRowCount + 1
                                objProcessingDlg.SetProgress((lRowCount), (nRecCount))
                                ' MoveNext sits outside the per-host Try, so the list always
                                ' advances. If it were skipped after a failure, the loop would
                                ' retry the same host until cancelled.
                                adoRSDest.MoveNext()

                            End While
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Failures outside the per-host block, such as counting records or opening recordsets,
            ' are only logged, and no error row is written.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport")
        Finally
            ' Each back end closes with the helpers that match its open calls, in reverse order of
            ' opening: recordsets before their connections.
            If ADConnectionManager.BackEndDatabase = DBType.SQL Then
                If bOpenADO_Dest2 Then CloseRecordset(adoRSDest, True)
                If bOpenADO_Dest Then CloseConnection(adoCN_2)
                If bOpenADO_Source2 Then CloseRecordset(adoRSSource, True)
                If bOpenADO_Source Then CloseConnection(adoCN)
            Else
                If bOpenADO_Dest2 Then CloseRecordsetEx(adoRSDest)
                If bOpenADO_Dest Then CloseDBConnectionEx(adoCN_2)
                If bOpenADO_Source2 Then CloseRecordsetEx(adoRSSource)
                If bOpenADO_Source Then CloseDBConnectionEx(adoCN)
            End If
        End Try
    End Sub

End Class
