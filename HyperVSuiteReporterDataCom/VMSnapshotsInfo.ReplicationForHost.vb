' Writes a snapshot-and-replication report for one Hyper-V host into the backend database, one row
' per VM snapshot. It checks that the host answers a ping and is a hosting system, then picks the
' WMI virtualization namespace by Windows version and connects. Next it gets the VM list, opens an
' empty recordset on the timestamp-prefixed tblSnapshotReplicationInfo table, and appends rows VM
' by VM while advancing the progress dialog. It reads the host, domain, credentials, tab name,
' progress dialog and TimeStamp from class state, so these must be set before the call. Exceptions
' in the body are logged through WriteToLog rather than rethrown.
Imports System.Management
Imports System.Windows.Forms

Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

#Region "Collects snapshot replication details of the host"

    ''' <summary>
    ''' The connection string goes to either the Access or the Ex open helpers, chosen by
    ''' ADConnectionManager.BackEndDatabase; every later close step branches on that same setting.
    ''' </summary>
    Private Sub GetSnapshotsReplicationReportForHost(ByVal pstrConnectionString As String)
        Dim blnRetValue As Boolean
        Dim intCtr As Integer = 0
        Dim intMaxCount As Integer = 0
        Dim objDBConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim objVMSnapshotsRecordset As Object = Nothing
        Dim blnCloseResult As Boolean
        Dim blnNewConnection As Boolean = False
        Dim strVMName As String = String.Empty
        Dim strSnapshotNames As String = String.Empty
        Dim strVMSnapshotName As String = String.Empty
        Dim strReplicationHealth As String = String.Empty
        Dim strReplicationState As String = String.Empty
        Dim strReplicationLastSyncTime As String = String.Empty
        Dim strReplicationType As String = String.Empty
        Dim strCurrentPrimaryServer As String = String.Empty
        Dim strCurrentReplicaServer As String = String.Empty
        Dim strCurrentReplicationPath As String = String.Empty
        Dim strCurrentReplicationPort As String = String.Empty

        Dim strHostName As String
        Dim strWindowsVersion As String = String.Empty
        Dim strDomainName As String
        Dim objScope As ManagementScope = Nothing
        Dim objHostscope As ManagementScope = Nothing
        Dim objPath As ManagementPath = Nothing
        Dim ulngPingStatus As Long
        ' Only the keys (VM names) of this dictionary are read. It starts empty, so if the host
        ' check or the connect check fails without throwing, intMaxCount stays 0 and the database
        ' is opened and closed with no rows written.
        Dim colVMs As New Dictionary(Of String, String)
        Try
            strHostName = mstrHostName
            strDomainName = mstrDomainName

            Dim blnIsNew8 As Boolean
            ulngPingStatus = 0
            If WMIConnection.IsHostPinging(strHostName, ulngPingStatus) Then
                If WMIConnection.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    strWindowsVersion = WMIConnection.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' Versions starting with "6.0" or "6.1" use root\virtualization; any other
                    ' string, for example "6.3" or "10.0", uses root\virtualization\v2. The scope
                    ' chosen here is later passed to GetSnapshotsInformation.
                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        objHostscope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnIsNew8 = False

                    Else
                        objHostscope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnIsNew8 = True
                    End If

                    ' Credentials are set only when both user name and password are non-empty and
                    ' the target is not this machine, because WMI refuses explicit credentials on
                    ' local connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        objHostscope.Options.Username = mstrUserName : objHostscope.Options.Password = mstrPassword
                    End If
                    ' Connect throws on an unreachable or denied host; that exception skips
                    ' everything below and is logged by the outer Catch.
                    objHostscope.Connect()
                    If objHostscope.IsConnected Then
                        colVMs = WMIConnection.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                        ' With no VMs the method logs and returns before any database work, but
                        ' the Finally block still runs its close calls.
                        If Not colVMs Is Nothing AndAlso colVMs.Count > 0 Then
                            intMaxCount = colVMs.Count
                        Else
                            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")
                Exit Sub
            End If

            ' The bar's maximum is the full dictionary count. intCtr rises for every entry,
            ' including skipped ones, so the bar ends exactly at the maximum.
            objProcessingDlg.SetMaxProgressBarValue(intMaxCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Hyper_V_Suite_Common.mGlob.Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(intCtr, intMaxCount)
            'open a database, command and recordset
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DBMS.MSAccess Then
                blnRetValue = Hyper_V_Suite_Common.mGlob.OpenConnection(objDBConnection, pstrConnectionString)
                ' The "where 1=2" filter matches no rows, so the recordset carries only the
                ' table's columns and serves as a target for AddNew. The helper's return value is
                ' kept in blnNewConnection and gates the whole insert block.
                blnNewConnection = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objVMSnapshotsRecordset, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) _
                    & "tblSnapshotReplicationInfo where 1=2" _
                                                             , objDBConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                blnRetValue = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objDBConnection, pstrConnectionString)
                blnNewConnection = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objDBConnection, objVMSnapshotsRecordset, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) _
                    & "tblSnapshotReplicationInfo where 1=2")
            End If

            ' blnRetValue is the connection-open result; when false, neither rows nor close calls
            ' happen here, and only the Finally block closes.
            If blnRetValue Then
                If blnNewConnection Then
                    Try
                        ' Messages are pumped once before the loop, and only when input is
                        ' pending; the loop itself does not yield to the UI.
                        If UserInput.GetInputState() <> 0 Then Application.DoEvents()


                        For Each KVPair As KeyValuePair(Of String, String) In colVMs
                            strVMName = KVPair.Key()

                            ' An entry whose name equals the host name, ignoring case, gets no row
                            ' but still counts toward progress.
                            If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                Dim objSnapshots As ManagementBaseObject() = Nothing

                                strSnapshotNames = ""
                                Try
                                    ' A failure here is only logged, so one bad VM does not stop
                                    ' the others; if objSnapshots is still Nothing, the VM falls
                                    ' to the single empty-snapshot row below.
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objHostscope, objSnapshots)
                                Catch ex As Exception
                                    Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")
                                End Try
                                Dim strVMNotes As String = ""
                                Dim uint16Number As UInt16 = 0


                                ' These are cleared per VM so one VM's replication values cannot
                                ' carry into the next VM's rows. They are not cleared between
                                ' snapshots of the same VM.
                                strReplicationHealth = String.Empty
                                strReplicationState = String.Empty
                                strReplicationLastSyncTime = String.Empty
                                strReplicationType = String.Empty
                                strCurrentPrimaryServer = String.Empty
                                strCurrentReplicaServer = String.Empty
                                strCurrentReplicationPath = String.Empty
                                strCurrentReplicationPort = String.Empty
                                If Not IsNothing(objSnapshots) Then
                                    ' Replication data is fetched again for each snapshot of the
                                    ' same VM, so a VM with 3 snapshots produces 3 rows and 3
                                    ' calls to each WMI helper. If a later call throws, that row
                                    ' keeps the values from the previous snapshot.
                                    For Each strSnapshot As ManagementBaseObject In objSnapshots

                                        objVMSnapshotsRecordset.AddNew()
                                        objVMSnapshotsRecordset("Domain Name") = strDomainName
                                        objVMSnapshotsRecordset("Host Name") = strHostName
                                        objVMSnapshotsRecordset("VM Name") = strVMName
                                        objVMSnapshotsRecordset("Snapshot Name") = strSnapshot("ElementName")
                                        strVMSnapshotName = CStr(strSnapshot("ElementName"))

                                        Try
                                            'Get replication health
                                            WMIConnection.GetReplicationInfo(strHostName, strVMName, mstrUserName, mstrPassword, strReplicationState, strReplicationHealth, strReplicationType, strReplicationLastSyncTime)
                                            'Gets replication information about the servers
                                            WMIConnection.GetReplicationSettings(strHostName, strVMName, mstrUserName, mstrPassword, strCurrentPrimaryServer, strCurrentReplicaServer)

                                        Catch ex As Exception
                                            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")
                                        End Try
                                        ' These columns are written even when the WMI calls above
                                        ' threw, in which case they hold whatever the strings held
                                        ' before.
                                        objVMSnapshotsRecordset("Replication Type") = strReplicationType
                                        objVMSnapshotsRecordset("Replication State") = strReplicationState
                                        objVMSnapshotsRecordset("Replication Health") = strReplicationHealth
                                        objVMSnapshotsRecordset("Current Primary Server") = strCurrentPrimaryServer
                                        objVMSnapshotsRecordset("Current Replica Server") = strCurrentReplicaServer

                                        ' The comparison is an exact string match, so a
                                        ' differently formatted never-synced value would pass
                                        ' through unchanged.
                                        If strReplicationLastSyncTime = "1/1/1601" Then 'If replication never happened LastSyncTime field comes as "1/1/1601"
                                            objVMSnapshotsRecordset("Last synchronized at") = ""
                                        Else
                                            objVMSnapshotsRecordset("Last synchronized at") = strReplicationLastSyncTime
                                        End If
                                        ' Date.Now is taken per row, so rows from one run can
                                        ' carry slightly different times.
                                        objVMSnapshotsRecordset("Status Recorded as on") = Date.Now

                                        ' Each row is committed on its own, so rows saved before a
                                        ' later failure stay in the table.
                                        objVMSnapshotsRecordset.Update()
                                    Next
                                Else
                                    ' With no snapshot list, replication info is never queried for
                                    ' this VM, so its replication columns are written as the empty
                                    ' strings set above and the snapshot name is empty.
                                    objVMSnapshotsRecordset.AddNew()
                                    objVMSnapshotsRecordset("Domain Name") = strDomainName
                                    objVMSnapshotsRecordset("Host Name") = strHostName
                                    objVMSnapshotsRecordset("VM Name") = strVMName
                                    objVMSnapshotsRecordset("Snapshot Name") = ""
                                    objVMSnapshotsRecordset("Replication Type") = strReplicationType
                                    objVMSnapshotsRecordset("Replication State") = strReplicationState
                                    objVMSnapshotsRecordset("Replication Health") = strReplicationHealth
                                    objVMSnapshotsRecordset("Current Primary Server") = strCurrentPrimaryServer
                                    objVMSnapshotsRecordset("Current Replica Server") = strCurrentReplicaServer

                                    If strReplicationLastSyncTime = "1/1/1601" Then 'If replication never happened LastSyncTime field comes as "1/1/1601"
                                        objVMSnapshotsRecordset("Last synchronized at") = ""
                                    Else
                                        objVMSnapshotsRecordset("Last synchronized at") = strReplicationLastSyncTime
                                    End If
                                    objVMSnapshotsRecordset("Status Recorded as on") = Date.Now

                                    objVMSnapshotsRecordset.Update()
                                End If
                            End If
                            ' The counter sits outside the host-name check so skipped entries
                            ' still move the bar.
                            intCtr = intCtr + 1

                            objProcessingDlg.SetProgress(intCtr, intMaxCount)
                        Next
                    Catch ex As Exception
                        ' An exception from the recordset or progress calls ends the loop for all
                        ' remaining VMs; execution then continues to the close steps below.
                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")

                    End Try
                    'close the command, recordset and connection
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DBMS.MSAccess Then
                        blnCloseResult = True
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(objVMSnapshotsRecordset, blnCloseResult)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objVMSnapshotsRecordset)
                    End If
                End If


                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DBMS.MSAccess Then

                    Hyper_V_Suite_Common.mGlob.CloseConnection(objDBConnection)
                Else

                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objDBConnection)

                End If
            End If
        Catch ex As Exception
            ' This catches failures outside the inner handlers, such as a failed WMI connect or a
            ' failed database open.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")

        Finally
            ' Finally runs after the early returns as well, when the recordset and connection
            ' variables may still be Nothing.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DBMS.MSAccess Then
                blnCloseResult = True
                Hyper_V_Suite_Common.mGlob.CloseRecordset(objVMSnapshotsRecordset, blnCloseResult)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objVMSnapshotsRecordset)
            End If

            ' The connection is closed last, after the recordset, using the helper that matches
            ' the backend type chosen at open time.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DBMS.MSAccess Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(objDBConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objDBConnection)
            End If
        End Try
    End Sub

#End Region

End Class
