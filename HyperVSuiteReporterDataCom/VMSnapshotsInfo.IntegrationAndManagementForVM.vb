' Collects per-snapshot data for a single VM on a Hyper-V host and appends it as rows to two
' time-stamped Snapshots tables: one holds integration service settings, the other holds automatic
' start and stop settings. Both methods follow the same path. They check that the host answers and
' is a hosting system, then pick the WMI virtualization namespace by Windows version, connect, and
' read the host's VM states. Next they open an empty recordset on the target table and write one
' row per snapshot, or a single placeholder row when no snapshot list is obtained. Finally they
' advance the processing dialog and close the recordset and connection through the helpers for the
' active backend. Both rely on shared class state (host, domain, VM name, credentials, tab name,
' TimeStamp, progress dialog), and every failure is written to the log rather than raised to the
' caller.
#Region "Imports"

Imports System.Management
Imports System.IO
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Imports Hyper_V_Suite_Common

#End Region

#Region "clsVMSnapshotsInfo"

Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

#Region " Get Snapshots Information "


    ''' <summary>
    ''' Writes one row per snapshot of mstrVMName into the Snapshots tblSnapshotIntegrationInfo
    ''' table, recording five integration service values read over the WMI scope built here.
    ''' Progress is counted as a single unit of work, and errors are logged instead of propagated.
    ''' </summary>
    Private Sub GetSnapshotsIntegrationReportForVM(ByVal strConString As String)
        Dim lngErrNo As Integer
        Dim lngFctReturn As Integer

        Dim oADODBConnection As Object = Nothing
        Dim oADODBRecordsetTable As Object = Nothing
        Dim oADODBRecordsetVM As Object = Nothing
        Dim blnConnectionOpen As Boolean = False
        Dim blnRecordsetOpen As Boolean = False

        Const strTable As String = "Snapshots"


        ' These are strings filled by GetSnapShotIntegration; they start empty, so the placeholder
        ' row written when no snapshots are obtained records empty integration values.
        Dim blnIsOSIntegrationEnabled As String = String.Empty
        Dim blnIsTimeSyncEnabled As String = String.Empty
        Dim blnIsDataExchangeEnabled As String = String.Empty
        Dim blnIsHeartbeatEnabled As String = String.Empty
        Dim blnIsFENNODEXEnabled As String = String.Empty
        Dim IsWin2012 As Boolean

        Dim strComputer As String
        Dim strDomainName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim inttotalVMs As Integer
        Dim inttotalSnapshots As Integer
        Dim strSnapshotId As String
        Dim strHyperVVersion As String = String.Empty
        ' Maps VM name to state text; it is replaced by Common.GetVMState once connected and later
        ' indexed by mstrVMName to decide whether a snapshot's integration settings are queried.
        Dim strGetVMState As System.Collections.Generic.Dictionary(Of String, String) = New System.Collections.Generic.Dictionary(Of String, String)
        Dim strMessage As String
        Try
            strComputer = mstrHostName
            strDomainName = mstrDomainName
            strVMName = mstrVMName
            Dim scope As ManagementScope = Nothing
            Dim VMpath As ManagementPath = Nothing
            Dim Connectionstatus As Int64 = 0
            'Connect to remote computer using WMI
            If Common.IsHostPinging(strComputer, Connectionstatus) Then
                ' If the host answers but is not confirmed as a hosting system, lngFctReturn stays
                ' 0 and the check further down logs a connection failure and exits.
                If Common.IsHostingComputerSystem(strComputer, mstrUserName, mstrPassword, strDomainName) Then
                    strHyperVVersion = Common.GetWindowsVersion(strComputer, mstrUserName, mstrPassword)
                    ' Versions starting with 6.0 or 6.1 use the root\virtualization namespace; any
                    ' other version string uses root\virtualization\v2.
                    If strHyperVVersion.StartsWith("6.0") Or strHyperVVersion.StartsWith("6.1") Then
                        scope = New ManagementScope("\\" + strComputer + "\root\virtualization")
                        IsWin2012 = False
                    Else
                        scope = New ManagementScope("\\" + strComputer + "\root\virtualization\v2")
                        IsWin2012 = True
                    End If
                    ' Credentials are applied only when both user name and password are given and
                    ' the target is not this machine, since WMI rejects explicit credentials on
                    ' local connections; otherwise the caller's own identity is used.
                    If (String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And (Not strComputer.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        scope.Options.Username = mstrUserName
                        scope.Options.Password = mstrPassword
                    End If
                    scope.Connect()
                    If scope.IsConnected = True Then
                        ' An empty or Nothing state dictionary means the host's VMs could not be
                        ' listed, so the method logs and exits before any table is opened.
                        strGetVMState = Common.GetVMState(strComputer, mstrUserName, mstrPassword, strHyperVVersion, "", Nothing)
                        If strGetVMState IsNot Nothing AndAlso strGetVMState.Count > 0 Then
                            ' lngFctReturn doubles as success flag and work count: it stays 0
                            ' unless states were read, and is 1 here because only one VM is
                            ' processed.
                            lngFctReturn = 1
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strComputer, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strComputer, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
                Exit Sub
            End If
            ' Reached with 0 when the host is not a hosting system or the scope did not report a
            ' connection.
            If lngFctReturn = 0 Then
                WriteToLog(Err.Number, "Unable to connect to computer -" & strComputer, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
                Exit Sub
            End If
            objProcessingDlg.SetMaxProgressBarValue(lngFctReturn)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(lngErrNo, lngFctReturn)
            '
            'Open a connection and recordsets
            '
            If ADConnectionManager.BackEndDatabase = BackEndType.CSV Then
                ' The WHERE 1=2 filter returns no rows, so the recordset only carries the table's
                ' columns and serves to append new rows; GetSQLTablesPrefixName builds the table
                ' prefix from the Snapshots base name and TimeStamp.
                blnConnectionOpen = OpenConnection(oADODBConnection, strConString)
                blnRecordsetOpen = OpenRecordSet(oADODBRecordsetTable, "select * from " & GetSQLTablesPrefixName(strTable, TimeStamp) & "tblSnapshotIntegrationInfo where 1=2", oADODBConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpen = OpenDBConnectionEx(oADODBConnection, strConString)
                blnRecordsetOpen = OpenRecordsetEx(oADODBConnection, oADODBRecordsetTable, "select * from " & GetSQLTablesPrefixName(strTable, TimeStamp) & "tblSnapshotIntegrationInfo where 1=2")
            End If
            If blnConnectionOpen Then
                If blnRecordsetOpen Then
                    Try
                        ' Pumps pending window messages only when the thread has input waiting,
                        ' keeping the processing dialog responsive without calling DoEvents on
                        ' every pass.
                        If Win32API.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        strVMName = mstrVMName
                        ' A VM name equal to the host name is skipped: no row is written, but the
                        ' jump still lands on the progress update.
                        If String.Equals(strVMName, strComputer, StringComparison.InvariantCultureIgnoreCase) Then GoTo NextVMResultinSnapshotsReport
                        Dim objVMSnapshots As ManagementBaseObject() = Nothing
                        strSnapshotId = ""
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))
                        'Getting Summary Information for Snapshots
                        Try
                            ' A failure here is logged and swallowed; objVMSnapshots then stays
                            ' Nothing and the placeholder row below is written instead.
                            HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, scope, objVMSnapshots)
                        Catch ex1 As Exception
                            WriteToLog(Err.Number, ex1.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
                        End Try
                        Dim strSnapshotElementName As String = ""
                        Dim strSnapshotinstanceID As UShort = 0
                        Dim strSnapshotInstancetype As String = ""

                        If IsNothing(objVMSnapshots) = False Then
                            For Each objClusterVMsnapshot In objVMSnapshots ' Loop for multiple snapshots
                                oADODBRecordsetTable.AddNew()
                                oADODBRecordsetTable("Domain Name") = strDomainName
                                oADODBRecordsetTable("Host Name") = strComputer
                                oADODBRecordsetTable("VM Name") = strVMName
                                ' ElementName is both stored as the snapshot name and passed on to
                                ' look up that snapshot's integration settings.
                                oADODBRecordsetTable("Snapshot Name") = objClusterVMsnapshot("ElementName")
                                strSnapshotElementName = objClusterVMsnapshot("ElementName")
                                ' Reset per snapshot so values from the previous snapshot never
                                ' carry into this row when the query below is skipped.
                                blnIsOSIntegrationEnabled = ""
                                blnIsTimeSyncEnabled = ""
                                blnIsDataExchangeEnabled = ""
                                blnIsHeartbeatEnabled = ""
                                blnIsFENNODEXEnabled = ""
                                ' Integration settings are read only while the VM state is
                                ' Running; for any other state the row stores empty strings.
                                ' mstrVMName must be a key of the state dictionary, otherwise the
                                ' indexer throws, the inner Catch logs it and the loop ends.
                                If strGetVMState(mstrVMName).ToString() = "Running" Then
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapShotIntegration(strSnapshotElementName, scope, blnIsOSIntegrationEnabled, blnIsTimeSyncEnabled, blnIsDataExchangeEnabled, blnIsHeartbeatEnabled, blnIsFENNODEXEnabled)
                                End If
                                oADODBRecordsetTable("Operating system shutdown") = blnIsOSIntegrationEnabled
                                oADODBRecordsetTable("Time synchronization") = blnIsTimeSyncEnabled
                                oADODBRecordsetTable("Data Exchange") = blnIsDataExchangeEnabled
                                oADODBRecordsetTable("Heartbeat") = blnIsHeartbeatEnabled
                                oADODBRecordsetTable("Backup (Volume snapshot)") = blnIsFENNODEXEnabled
                                oADODBRecordsetTable("Status Recorded as on") = Date.Now
                                oADODBRecordsetTable.Update()
                                strMessage = ""
                            Next
                        Else
                            ' Placeholder row for when no snapshot list was obtained, so the VM
                            ' still appears in the table with an empty snapshot name and empty
                            ' integration values.
                            oADODBRecordsetTable.AddNew()
                            oADODBRecordsetTable("Domain Name") = strDomainName
                            oADODBRecordsetTable("Host Name") = strComputer
                            oADODBRecordsetTable("VM Name") = strVMName
                            oADODBRecordsetTable("Snapshot Name") = ""
                            oADODBRecordsetTable("Operating system shutdown") = blnIsOSIntegrationEnabled
                            oADODBRecordsetTable("Time synchronization") = blnIsTimeSyncEnabled
                            oADODBRecordsetTable("Data Exchange") = blnIsDataExchangeEnabled
                            oADODBRecordsetTable("Heartbeat") = blnIsHeartbeatEnabled
                            oADODBRecordsetTable("Backup (Volume snapshot)") = blnIsFENNODEXEnabled
                            oADODBRecordsetTable("Status Recorded as on") = Date.Now
                            oADODBRecordsetTable.Update()
                        End If

' Target of the skip above; both the skip and the normal path advance progress by exactly one.
NextVMResultinSnapshotsReport:
                        'increment processing done so far
                        lngErrNo += 1
                        'set progress bar
                        objProcessingDlg.SetProgress(lngErrNo, lngFctReturn)

                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
                    End Try
                    ' The recordset is closed with the helper matching the backend that opened it,
                    ' and before the connection it depends on.
                    If ADConnectionManager.BackEndDatabase = BackEndType.CSV Then
                        CloseRecordset(oADODBRecordsetTable, True)
                    Else
                        CloseRecordsetEx(oADODBRecordsetTable)
                    End If
                End If
                '
                'Close connection
                '
                If ADConnectionManager.BackEndDatabase = BackEndType.CSV Then
                    CloseConnection(oADODBConnection)
                Else
                    CloseDBConnectionEx(oADODBConnection)
                End If
            End If 'connection open
        Catch ex As Exception
            ' Any exception outside the row-writing block, such as from the WMI connect or the
            ' version lookup, ends the method here after logging.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
        Finally
            '
            'Make sure table is closed
            '
            If ADConnectionManager.BackEndDatabase = BackEndType.CSV Then
                ' Runs on every exit, including the Exit Sub paths where the recordset and
                ' connection are still Nothing, so the close helpers receive Nothing there and are
                ' called a second time after the normal closes above.
                CloseRecordset(oADODBRecordsetTable, True)
            Else
                CloseRecordsetEx(oADODBRecordsetTable)
            End If

            If ADConnectionManager.BackEndDatabase = BackEndType.CSV Then
                CloseConnection(oADODBConnection)
            Else
                CloseDBConnectionEx(oADODBConnection)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Writes one row per snapshot of mstrVMName into the Snapshots tblSnapshotManagementInfo table
    ''' with its automatic start action, start delay, stop action and smart paging file location. It
    ''' shares the connection, table and cleanup path of GetSnapshotsIntegrationReportForVM, but
    ''' also stops when report collection was cancelled and sizes the progress bar by the host's VM
    ''' count.
    ''' </summary>
    Private Sub GetSnapshotsManagementReportForVM(ByVal strConString As String)
        Dim lngErrNo As Integer
        Dim lngFctReturn As Integer
        Dim DataGatheringinProgress As Boolean
        Dim oADODBConnection As Object = Nothing
        Dim oADODBRecordsetTable As Object = Nothing
        Dim oADODBRecordsetVM As Object = Nothing
        Dim blnConnectionOpen As Boolean = False
        Dim blnRecordsetOpen As Boolean = False
        Const strTable As String = "Snapshots"
        Dim strAutoStartActionName As String = ""
        Dim strAutoStartActionDelay As TimeSpan
        Dim strAutoStopActionName As String = ""
        Dim strSmartPagingFilePath As String = ""
        Dim strComputer As String
        Dim strDomainName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim inttotalVMs As Integer
        Dim inttotalSnapshots As Integer
        Dim strSnapshotId As String
        Dim strHyperVVersion As String = String.Empty
        Dim strGetVMState As System.Collections.Generic.Dictionary(Of String, String) = New System.Collections.Generic.Dictionary(Of String, String)
        Try
            strComputer = mstrHostName
            strDomainName = mstrDomainName
            strVMName = mstrVMName
            Dim scope As ManagementScope = Nothing
            Dim VMpath As ManagementPath = Nothing
            Dim Connectionstatus As Int64 = 0
            Dim ss As ManagementScope = Nothing
            Dim ListOfLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
            'Connect to remote computer using WMI
            If Common.IsHostPinging(strComputer, Connectionstatus) Then
                If Common.IsHostingComputerSystem(strComputer, mstrUserName, mstrPassword, strDomainName) Then
                    strHyperVVersion = Common.GetWindowsVersion(strComputer, mstrUserName, mstrPassword)
                    ' Same namespace choice as the integration report: 6.0 and 6.1 use
                    ' root\virtualization, all other versions use the v2 namespace.
                    If strHyperVVersion.StartsWith("6.0") Or strHyperVVersion.StartsWith("6.1") Then
                        scope = New ManagementScope("\\" + strComputer + "\root\virtualization")
                        DataGatheringinProgress = False
                    Else
                        scope = New ManagementScope("\\" + strComputer + "\root\virtualization\v2")
                        DataGatheringinProgress = True
                    End If
                    If (String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And (Not strComputer.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        scope.Options.Username = mstrUserName
                        scope.Options.Password = mstrPassword
                    End If
                    scope.Connect()
                    If scope.IsConnected = True Then
                        strGetVMState = Common.GetVMState(strComputer, mstrUserName, mstrPassword, strHyperVVersion, "", Nothing)
                        If strGetVMState IsNot Nothing AndAlso strGetVMState.Count > 0 Then
                            ' The progress maximum is the number of VMs the host reports, for
                            ' example 4 VMs give a maximum of 4, while this method advances the
                            ' counter once.
                            lngFctReturn = strGetVMState.Count
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strComputer, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strComputer, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
                Exit Sub
            End If
            ' Reached with 0 when the host is not a hosting system or the scope did not report a
            ' connection, so nothing is written.
            If lngFctReturn = 0 Then
                WriteToLog(Err.Number, "Unable to connect to computer -" & strComputer, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
                Exit Sub
            End If
            objProcessingDlg.SetMaxProgressBarValue(lngFctReturn)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(lngErrNo, lngFctReturn)
            '
            ' Open a connection and recordsets
            '
            If ADConnectionManager.BackEndDatabase = BackEndType.CSV Then
                blnConnectionOpen = OpenConnection(oADODBConnection, strConString)
                ' Same empty-schema recordset approach as the integration report, here on the
                ' management table.
                blnRecordsetOpen = OpenRecordSet(oADODBRecordsetTable, "select * from " & GetSQLTablesPrefixName(strTable, TimeStamp) & "tblSnapshotManagementInfo where 1=2", oADODBConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpen = OpenDBConnectionEx(oADODBConnection, strConString)
                blnRecordsetOpen = OpenRecordsetEx(oADODBConnection, oADODBRecordsetTable, "select * from " & GetSQLTablesPrefixName(strTable, TimeStamp) & "tblSnapshotManagementInfo where 1=2")
            End If
            If blnConnectionOpen Then
                If blnRecordsetOpen Then
                    Try
                        If Win32API.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ListOfLoggedOnUsers = Nothing
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))
                        strVMName = mstrVMName
                        ' The non-short-circuit And evaluates both tests. No row is written when
                        ' the VM name equals the host name or collection was cancelled, yet
                        ' progress still advances below.
                        If Not String.Equals(strVMName, strComputer, StringComparison.InvariantCultureIgnoreCase) And mblnReportCollectionCanceled = False Then
                            Dim objClusterVMs As ManagementBaseObject() = Nothing
                            strSnapshotId = ""
                            ' Collect data only if the current host is not identical to the VM name.
                            Try
                                ' A failure here is logged and swallowed; objClusterVMs then stays
                                ' Nothing and the placeholder row is written instead.
                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, scope, objClusterVMs)
                            Catch ex1 As Exception
                                WriteToLog(Err.Number, ex1.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
                            End Try
                            If IsNothing(objClusterVMs) = False Then
                                For Each objVMSnapshot In objClusterVMs
                                    strAutoStartActionName = ""

                                    strAutoStopActionName = ""
                                    ' Outputs are reset before each snapshot so one whose settings
                                    ' are not returned does not inherit the previous snapshot's
                                    ' values.
                                    strAutoStartActionDelay = TimeSpan.Parse("00000000000000:000000:000")
                                    strSmartPagingFilePath = ""
                                    strSnapshotId = ""

                                    oADODBRecordsetTable.AddNew()

                                    oADODBRecordsetTable("Domain Name") = strDomainName
                                    oADODBRecordsetTable("Host Name") = strComputer
                                    oADODBRecordsetTable("VM Name") = strVMName
                                    oADODBRecordsetTable("Snapshot Name") = objVMSnapshot("ElementName")

                                    strSnapshotId = objVMSnapshot("ElementName")

                                    ' Fills the start action, delay, stop action and paging path
                                    ' by reference for the snapshot named by ElementName; the two
                                    ' arguments passed as Nothing are not read back here.
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotManagementActionsForV(strSnapshotId, scope, strAutoStartActionName, strAutoStartActionDelay, strAutoStopActionName, Nothing, strSmartPagingFilePath, Nothing)

                                    oADODBRecordsetTable("Automatic Start Action") = strAutoStartActionName

                                    ' The delay is stored as whole-second text: a two-minute delay
                                    ' has TotalSeconds 120 and is written as "120 Seconds", with
                                    ' CLng rounding any fractional seconds.
                                    oADODBRecordsetTable("Automatic Start Delay") = CLng(strAutoStartActionDelay.TotalSeconds).ToString + " Seconds"
                                    oADODBRecordsetTable("Automatic Stop Action") = strAutoStopActionName
                                    oADODBRecordsetTable("Smart Paging File Location") = strSmartPagingFilePath
                                    oADODBRecordsetTable("Status Recorded as on") = Date.Now
                                    oADODBRecordsetTable.Update()
                                Next
                            Else
                                ' Placeholder row when no snapshot list was obtained. The delay
                                ' variable is never assigned on this path, so it holds the default
                                ' zero TimeSpan and stores "0 Seconds", while the other fields
                                ' stay empty.
                                oADODBRecordsetTable.AddNew()
                                oADODBRecordsetTable("Domain Name") = strDomainName
                                oADODBRecordsetTable("Host Name") = strComputer
                                oADODBRecordsetTable("VM Name") = strVMName
                                oADODBRecordsetTable("Snapshot Name") = ""
                                oADODBRecordsetTable("Automatic Start Action") = strAutoStartActionName
                                oADODBRecordsetTable("Automatic Start Delay") = CLng(strAutoStartActionDelay.TotalSeconds).ToString + " Seconds"
                                oADODBRecordsetTable("Automatic Stop Action") = strAutoStopActionName
                                oADODBRecordsetTable("Smart Paging File Location") = strSmartPagingFilePath
                                oADODBRecordsetTable("Status Recorded as on") = Date.Now
                                oADODBRecordsetTable.Update()
                            End If

                        End If
                        'increment processing done so far
                        lngErrNo += 1
                        'set progress bar
                        objProcessingDlg.SetProgress(lngErrNo, lngFctReturn)

                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
                    End Try
                    If ADConnectionManager.BackEndDatabase = BackEndType.CSV Then
                        CloseRecordset(oADODBRecordsetTable, True)
                    Else
                        CloseRecordsetEx(oADODBRecordsetTable)
                    End If
                End If
                ' The connection is closed only after its recordset, through the helper for the
                ' active backend.
                If ADConnectionManager.BackEndDatabase = BackEndType.CSV Then
                    CloseConnection(oADODBConnection)
                Else
                    CloseDBConnectionEx(oADODBConnection)
                End If
            End If 'connection open
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
        Finally

            ' Runs on every exit, so early exits pass Nothing to the close helpers and a normal
            ' run calls them a second time.
            If ADConnectionManager.BackEndDatabase = BackEndType.CSV Then
                CloseRecordset(oADODBRecordsetTable, True)
            Else
                CloseRecordsetEx(oADODBRecordsetTable)
            End If

            If ADConnectionManager.BackEndDatabase = BackEndType.CSV Then
                CloseConnection(oADODBConnection)
            Else
                CloseDBConnectionEx(oADODBConnection)
            End If
        End Try

    End Sub

#End Region

End Class

#End Region
