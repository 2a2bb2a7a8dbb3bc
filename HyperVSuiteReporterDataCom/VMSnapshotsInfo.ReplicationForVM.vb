' Collects snapshot and replication details for one virtual machine on one Hyper-V host and
' appends them as rows to the snapshot replication table of the current backend database. It first
' pings the host, confirms it hosts Hyper-V, picks the WMI virtualization namespace from the
' host's Windows version and connects. It then opens a database connection and an empty recordset
' and writes one row per snapshot, or a single row with an empty snapshot name when no snapshot
' data came back. Host, domain, VM name and credentials come from the class's module fields,
' progress goes to objProcessingDlg, and exceptions are logged through WriteToLog instead of being
' rethrown.
Imports System.Management
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.clsWMIHypervRoot
Imports Hyper_V_Suite_Common.clsWMIHypervRootv2
Imports HyperVCommonUtilities
Imports System.Linq


Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

#Region "Private methods related to specific Hyper-V Report"

    ''' <summary>
    ''' Connection is the connection string given to OpenConnection for SQL Server or to
    ''' OpenDBConnectionEx otherwise, chosen by ADConnectionManager.BackEndDatabase.
    ''' </summary>
    Private Sub GetSnapshotsReplicationReportForVM(ByVal Connection As String)
        Dim objCon As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnDBConnected As Boolean = False
        Dim intProcessedVMs As Integer
        ' Assigning Nothing to an Integer gives 0, and VMNum becomes 1 only once the host's VM
        ' list is non-empty. It is the maximum and total for the progress bar, since exactly one
        ' VM (mstrVMName) is processed.
        Dim VMNum As Integer = Nothing
        Dim blnRSOpen As Boolean = False
        Dim strVMStatus As String = String.Empty

        Dim strHostName, strDomainName, strVMName, strQuery, strSnapshotName As String
        strVMName = String.Empty
        strSnapshotName = String.Empty
        Dim VMDict As New Dictionary(Of String, String)
        Dim SnapshotReplicationInfo() As ManagementBaseObject = Nothing
        Dim strReplicationHealth As String = String.Empty
        Dim strSupressedHealth As String = String.Empty
        Dim strCurrentPrimaryServer As String = String.Empty
        Dim strSupressedPrimaryServer As String = String.Empty
        Dim strReplicationState As String = String.Empty
        Dim strReplicationType As String = String.Empty
        Dim strLastSynchronised As String = String.Empty
        Dim strCurrentReplicaServer As String = String.Empty
        Dim strWindowsVersion As String = String.Empty
        Dim ScopeHyperV As ManagementScope = Nothing
        Dim ScopeHyperV_v2 As ManagementScope = Nothing
        Dim oMgmtObj As ManagementPath = Nothing
        Dim objMgmt As ManagementBaseObject
        Dim lngTimoutVal As Long = 0
        Dim blnIsV2Ver As Boolean
        Try
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            strVMName = mstrVMName


            '' First check to see if the hypervisor Host is on the network else Try next Host
            If (IsHostPinging(strHostName, lngTimoutVal)) = True Then

                '' Next check to see if the Hypervisor Host on the level is actually a Hyper-V installed computer
                If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    '' Present Hyper-V is a role now
                    '' Hyper-V can exist in both windows 2008 Core And Full
                    strWindowsVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    ' Versions beginning with 6.0 or 6.1 use the older root\virtualization
                    ' namespace and all others use root\virtualization\v2. For example, "6.1.7601"
                    ' selects root\virtualization and "6.3.9600" selects v2.
                    If (strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1")) Then
                        ScopeHyperV = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnIsV2Ver = False
                    Else
                        ScopeHyperV = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnIsV2Ver = True
                    End If
                    ' Explicit credentials are set only when both user name and password are
                    ' non-empty and the host is not this machine (compared case-insensitively with
                    ' MachineName), because WMI refuses user credentials on local connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        ScopeHyperV.Options.Username = mstrUserName
                        ScopeHyperV.Options.Password = mstrPassword
                    End If
                    ' A failed Connect throws and is handled by the outer Catch. If IsConnected is
                    ' still false without an exception, the VM check is skipped and processing
                    ' continues with VMNum at 0.
                    ScopeHyperV.Connect()
                    If ScopeHyperV.IsConnected Then
                        ' The dictionary is used only to confirm that the host reports at least
                        ' one VM. The VM actually processed below is always mstrVMName.
                        VMDict = GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                        If Not VMDict Is Nothing AndAlso VMDict.Count > 0 Then
                            VMNum = 1
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                            Exit Sub
                        End If
                    End If
                Else
                    WriteToLog(Err.Number, "Not a Hyper-V host -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                    Exit Sub
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                Exit Sub
            End If


            ' The progress bar is sized to VMNum and starts at zero processed, because
            ' intProcessedVMs has not yet been assigned.
            objProcessingDlg.SetMaxProgressBarValue(VMNum)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(intProcessedVMs, VMNum)

            '''''  Initializing the connection
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypes.SQLServer Then
                ' Connection is open SQL Server Database
                blnDBConnected = OpenConnection(objCon, Connection)
                ' The "where 1=2" condition returns no rows, so the recordset carries only the
                ' table's columns and serves as an updatable target for AddNew. The table name is
                ' prefixed by GetSQLTablesPrefixName for the Snapshots report and the current
                ' TimeStamp.
                blnRSOpen = OpenRecordSet(objRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2", objCon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                ' Connection opens an Access Database
                blnDBConnected = OpenDBConnectionEx(objCon, Connection)
                ' The non-SQL Server path opens the same empty, column-only query through the Ex
                ' helpers.
                blnRSOpen = OpenRecordsetEx(objCon, objRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2")
            End If


            '############################################## SUCCESSFULY ESTABLISHED A CONNECTION##################################################'            

            If (blnDBConnected) Then

                ' Recordset has been opened
                If blnRSOpen Then

                    Try

                        ' DoEvents runs only when GetInputState reports pending input in the
                        ' thread's queue, which keeps the dialog responsive without pumping
                        ' messages every time.
                        If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                        strVMName = mstrVMName
                        ' Nothing is written when the VM name equals the host name, compared
                        ' case-insensitively, or when collection was canceled. intProcessedVMs is still
                        ' advanced below.
                        If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) And mblnReportCollectionCanceled = False Then
                            ' This is reset so that, if GetSnapshotsInformation throws before
                            ' assigning a value, the Nothing branch below still writes one row for
                            ' the VM.
                            SnapshotReplicationInfo = Nothing
                            strVMStatus = ""
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))
                            Try
                                ' An exception here is logged and processing continues, so a
                                ' failed lookup still produces a row rather than aborting the VM.
                                VMSummaryInformation.GetSnapshotsInformation(strVMName, ScopeHyperV, SnapshotReplicationInfo)

                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message & " " & "Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                            End Try

                            Dim AvgCPUUse As String = ""
                            Dim AvgMemUtilization As UShort = 0
                            If Not IsNothing(SnapshotReplicationInfo) Then
                                ' These are cleared once before the loop, not once per snapshot.
                                ' If the replication calls below throw for a snapshot, that row
                                ' keeps whatever values the variables already held.
                                strReplicationHealth = String.Empty
                                strReplicationState = String.Empty
                                strSupressedHealth = String.Empty
                                strSupressedPrimaryServer = String.Empty
                                strLastSynchronised = String.Empty
                                strReplicationType = String.Empty
                                strCurrentPrimaryServer = String.Empty
                                strCurrentReplicaServer = String.Empty

                                ' Each snapshot object produces its own row. An array that is
                                ' non-Nothing but empty writes no row at all, unlike the Nothing
                                ' case.
                                For Each objMgmt In SnapshotReplicationInfo

                                    objRs.AddNew()
                                    objRs("Domain Name") = strDomainName
                                    objRs("Host Name") = strHostName
                                    objRs("VM Name") = strVMName
                                    ' ElementName is the snapshot's display name in WMI.
                                    objRs("Snapshot Name") = objMgmt("ElementName")
                                    strSnapshotName = CStr(objMgmt("ElementName"))

                                    Try
                                        ' Replication data belongs to the VM, not the snapshot, so
                                        ' the same two lookups run again for every snapshot with
                                        ' identical arguments. All rows for this VM therefore get
                                        ' the same replication columns unless a call fails partway
                                        ' through.
                                        GetReplicationInfo(strHostName, strVMName, mstrUserName, mstrPassword, strReplicationState, strReplicationHealth, strReplicationType, strLastSynchronised)
                                        GetReplicationSettings(strHostName, strVMName, mstrUserName, mstrPassword, strCurrentPrimaryServer, strCurrentReplicaServer)
                                    Catch ex As Exception
                                        WriteToLog(Err.Number, ex.Message & " " & "Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                                    End Try


                                    objRs("Replication Type") = strReplicationType
                                    objRs("Replication State") = strReplicationState
                                    objRs("Replication Health") = strReplicationHealth
                                    objRs("Current Primary Server") = strCurrentPrimaryServer
                                    objRs("Current Replica Server") = strCurrentReplicaServer

                                    ' The exact text "1/1/1601" is treated as never synchronized
                                    ' and stored as an empty string. Any other text, including an
                                    ' empty one, is stored unchanged.
                                    If strLastSynchronised = "1/1/1601" Then
                                        objRs("Last synchronized at") = ""
                                    Else
                                        objRs("Last synchronized at") = strLastSynchronised
                                    End If

                                    ' Each row is stamped with the local time at which it is
                                    ' written, so rows for several snapshots can differ slightly.
                                    objRs("Status Recorded as on") = DateTime.Now
                                    ' Update commits each row on its own, so rows written before a
                                    ' later failure stay in the table.
                                    objRs.Update()
                                Next

                            Else
                                ' With no snapshot data, one row is written with an empty snapshot
                                ' name. The replication lookups are never called on this path, so
                                ' those columns hold the empty strings they were declared with.
                                objRs.AddNew()
                                objRs("Domain Name") = strDomainName
                                objRs("Host Name") = strHostName
                                objRs("VM Name") = strVMName
                                objRs("Snapshot Name") = ""
                                objRs("Replication Type") = strReplicationType
                                objRs("Replication State") = strReplicationState
                                objRs("Replication Health") = strReplicationHealth
                                objRs("Current Primary Server") = strCurrentPrimaryServer
                                objRs("Current Replica Server") = strCurrentReplicaServer

                                If strLastSynchronised = "1/1/1601" Then
                                    objRs("Last synchronized at") = ""
                                Else
                                    objRs("Last synchronized at") = strLastSynchronised
                                End If


                                objRs("Status Recorded as on") = DateTime.Now
                                objRs.Update()
                            End If

                        End If

                        ' intProcessedVMs reaches 1 for the single VM even when the name check above skipped
                        ' writing, so the bar completes.
                        intProcessedVMs = intProcessedVMs + 1
                        ' Progress is reported after the single VM, bringing the bar to its
                        ' maximum of VMNum.
                        objProcessingDlg.SetProgress(intProcessedVMs, VMNum)

                    Catch ex As Exception
                        ' Failures while writing rows are logged here so that the recordset and
                        ' connection below are still closed in the normal way.
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                    End Try

                    ' The recordset is closed with the helper that matches the backend that opened
                    ' it.
                    If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypes.SQLServer Then
                        CloseRecordset(objRs, True)
                    Else
                        CloseRecordsetEx(objRs)
                    End If

                End If

                ' The connection is closed whenever it was opened, even if the recordset failed to
                ' open.
                If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypes.SQLServer Then
                    CloseConnection(objCon)
                Else
                    CloseDBConnectionEx(objCon)
                End If

            End If


        Catch ex As Exception
            ' This catches everything not handled by the inner handlers, including a failed WMI
            ' Connect and errors from the host checks.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
        Finally
            ' The Finally block runs on every exit: after the normal closes above, after the early
            ' Exit Sub returns when nothing was opened, and after any exception. In each case it
            ' calls the backend-matching close helpers with whatever objRs and objCon hold at that
            ' point.
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypes.SQLServer Then
                CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypes.SQLServer Then
                CloseConnection(objCon)
            Else
                CloseDBConnectionEx(objCon)
            End If
        End Try
    End Sub

#End Region

End Class
