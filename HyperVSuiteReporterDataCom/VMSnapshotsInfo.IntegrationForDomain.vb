' Gathers, for each host listed in a report database table, the integration-service settings of
' every VM snapshot and appends them to the tblSnapshotIntegrationInfo table. The single method
' reads host rows through one connection and recordset, and appends results through a second
' connection and an empty recordset opened on the target table. For each host that answers a ping
' and passes the hosting check, it connects to the Hyper-V WMI namespace chosen by the Windows
' version, lists the VMs with their states, and then queries the snapshots of each VM. Progress
' and cancellation go through the class-level objProcessingDlg and mblnReportCollectionCanceled.
' Failures for a single host are recorded with SetErrorInfo, while failures outside the host loop
' are only written to the log.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Management
Imports System.Runtime.InteropServices
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports System.Data.SqlClient

Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' strReportDBName is both the database the host list is read from and the one results are
    ''' written to. intScanOption picks the source table as described below.
    ''' </summary>
    Private Sub GetSnapshotsIntegrationReport(ByVal intScanOption As Short, ByVal strReportDBName As String)
        Dim strDBName As String
        Dim blnBlank As Boolean
        Dim blnOpened As Boolean
        Dim BackEndConnection As NativeMethods.ConMGRConnectionStatus
        Dim rsCommon1 As Object = Nothing
        Dim lngRowCount1 As Integer
        Dim lngCurrentRow As Integer
        Dim cmdOutput2 As Object = Nothing
        Dim rsCommon2 As Object = Nothing
        Dim rsCommon3 As Object = Nothing
        Dim strQuery1 As String, strQuery2 As String
        Dim strTableName As String = ""
        Dim cmdOutput As Object = Nothing
        Dim blnOpened1 As Boolean = False
        Dim blnOpen1 As Boolean = False
        Dim blnOpen As Boolean = False
        Dim VMList1 As New Dictionary(Of String, String)
        Dim VMName1 As String = String.Empty
        Dim strHostComputerName As String = String.Empty
        Dim strVM As String = String.Empty
        Dim strWmiVersion As String = String.Empty
        Dim SnapshotOSshutdown As String = String.Empty
        Dim SnapshotTimeSynchronization As String = String.Empty
        Dim SnapshotDataExchange As String = String.Empty
        Dim SnapshotHeartbeat As String = String.Empty
        Dim SnaphotBackup As String = String.Empty
        Dim SnaphotIntegrationInfoString As String = String.Empty
        Dim colLogicalDisks As System.Collections.Generic.Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails)
        Dim objPath As Management.ManagementPath, lngPingTime As Long
        Dim objScope1 As Management.ManagementScope
        Dim collVMSnapshotIntegrationInfo As Management.ManagementBaseObject()

        Dim enumQueryResult As KeyValuePair(Of String, String), mstrTempString As String
        Dim uInt16Val As UInt16, strIPAddress As String
        Dim hostName As String, HostComputerManagedObj As Management.ManagementBaseObject
        Dim strTemp As String
        Try
            BackEndConnection = NativeMethods.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            ' This filter limits every source table to the current domain's rows. The row count
            ' and the SELECT both use it, so they count and read the same set of rows.
            strQuery1 = "[Domain Name] = " & Quotes(mstrDomainName)
            ' Scan type 0 reads tblServers, or tblADServers when EnumMode is not 0. Type 1 reads
            ' tblDomainSummaryHostsList, and type 2 reads tblProfileComputerList restricted to the
            ' profile in mstrScanProfileName.
            If intScanOption = 0 Then
                If EnumMode = 0 Then
                    ' This runs before the count and the SELECT below, so anything it writes for
                    ' this domain, report tab and TimeStamp is in place when tblServers is read.
                    DataCollectionUtils.GetComputersInDomain(mstrDomainName, strReportDBName, "Snapshots", TimeStamp)
                    strDBName = strReportDBName
                    ' Every table name in this method uses the same "Snapshots"/TimeStamp prefix,
                    ' which ties the source list and the result table to one collection run.
                    strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strDBName = strReportDBName
                    strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf intScanOption = 1 Then

                strDBName = strReportDBName
                strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf intScanOption = 2 Then

                strDBName = strReportDBName
                strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strQuery1 = strQuery1 & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If
            strQuery2 = "SELECT * from " & strTableName & " WHERE " & strQuery1
            ' The count only sizes the progress bar. lngCurrentRow starts at its default of 0, so
            ' the bar first shows 0 of N.
            lngRowCount1 = DataCollectionUtils.GetRecordCount(strTableName, strReportDBName, "Snapshots", strQuery1)
            objProcessingDlg.SetMaxProgressBarValue(lngRowCount1)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngCurrentRow, lngRowCount1)
            If ADConnectionManager.BackEndDatabase = BackEndDatabase.MicrosoftAccessFile Then
                blnOpened = mGlob.OpenConnection(cmdOutput, strReportDBName)
                ' "where 1=2" matches no rows, so this opens an empty, updatable recordset with
                ' the target table's columns, used only for AddNew and Update.
                blnOpen = mGlob.OpenRecordSet(rsCommon3, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo where 1=2", cmdOutput, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ' The host list is read through its own connection as a read-only recordset, so
                ' reading and inserting never share one connection.
                blnOpened1 = mGlob.OpenConnection(cmdOutput2, strReportDBName)
                blnOpen1 = mGlob.OpenRecordSet(rsCommon2, strQuery2, cmdOutput2, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                ' Non-Access backends use the Ex helpers, which take no cursor or lock options
                ' here.
                blnOpened = mGlob.OpenDBConnectionEx(cmdOutput, strReportDBName)
                blnOpen = mGlob.OpenRecordsetEx(cmdOutput, rsCommon3, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo where 1=2")
                blnOpened1 = mGlob.OpenDBConnectionEx(cmdOutput2, strReportDBName)
                blnOpen1 = mGlob.OpenRecordsetEx(cmdOutput2, rsCommon2, strQuery2)
            End If
            ' The checks are nested so that each object is closed only when its own open
            ' succeeded: the source recordset needs blnOpen1, the second connection blnOpened1,
            ' the target recordset blnOpen, and the first connection blnOpened.
            If blnOpened Then
                If blnOpen Then
                    If blnOpened1 Then
                        If blnOpen1 Then
                            ' Cancellation is checked once per host, so a cancel request takes
                            ' effect only after the current host has finished.
                            Do While Not mblnReportCollectionCanceled And Not rsCommon2.EOF
                                Try
                                    ' DoEvents runs only when input is pending, which keeps the
                                    ' dialog responsive, for example to a cancel click, without
                                    ' pumping messages on every host.
                                    If NativeMethods.GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    objScope1 = Nothing
                                    objPath = Nothing
                                    colLogicalDisks = Nothing
                                    strHostComputerName = rsCommon2("Host Name").Value
                                    ' The Domain Name column is held in strIPAddress. It is passed
                                    ' as the address argument of the hosting check and written
                                    ' back to each result row's Domain Name.
                                    strIPAddress = rsCommon2("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostComputerName))

                                    ' The ping time is reset for each host, so the value passed to
                                    ' SetErrorInfo on failure belongs to this host and not the one
                                    ' before.
                                    lngPingTime = 0
                                    If DataCollectionUtils.IsHostPinging(strHostComputerName, lngPingTime) Then

                                        ' A host that fails this check is skipped silently, with
                                        ' no error record.
                                        If DataCollectionUtils.IsHostingComputerSystem(strHostComputerName, mstrUserName, mstrPassword, strIPAddress) Then
                                            strWmiVersion = DataCollectionUtils.GetWindowsVersion(strHostComputerName, mstrUserName, mstrPassword)
                                            ' Versions beginning with 6.0 or 6.1 use the
                                            ' root\virtualization namespace. For example,
                                            ' "6.1.7601" maps there, while "6.3.9600" or
                                            ' "10.0.17763" map to root\virtualization\v2.
                                            If strWmiVersion.StartsWith("6.0") Or strWmiVersion.StartsWith("6.1") Then
                                                objScope1 = New ManagementScope("\\" & strHostComputerName & "\root\virtualization")
                                            Else
                                                objScope1 = New ManagementScope("\\" & strHostComputerName & "\root\virtualization\v2")
                                            End If
                                            ' Credentials are set only when both the user name and
                                            ' the password are non-empty and the target is not the
                                            ' local machine, because WMI refuses explicit
                                            ' credentials on local connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostComputerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objScope1.Options.Username = mstrUserName
                                                objScope1.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws when it fails. The per-host Catch
                                            ' then records the error and the loop moves on to the
                                            ' next host.
                                            objScope1.Connect()
                                            If objScope1.IsConnected Then
                                                ' The dictionary maps each VM name to its state
                                                ' text. The key is used for the snapshot lookup, and
                                                ' the value decides below whether integration
                                                ' settings are queried.
                                                VMList1 = DataCollectionUtils.GetVMState(strHostComputerName, mstrUserName, mstrPassword, strWmiVersion, "", Nothing)
                                                If VMList1 IsNot Nothing AndAlso VMList1.Count > 0 Then
                                                    For Each enumQueryResult In VMList1
                                                        VMName1 = enumQueryResult.Key
                                                        ' An entry whose name matches the host name,
                                                        ' ignoring case, is skipped so the host is not
                                                        ' reported as one of its own VMs.
                                                        If Not String.Equals(VMName1, strHostComputerName, StringComparison.InvariantCultureIgnoreCase) Then
                                                            ' Resetting here means that if the lookup below
                                                            ' fails before assigning, this VM gets a blank row
                                                            ' rather than the previous VM's snapshots.
                                                            collVMSnapshotIntegrationInfo = Nothing : strVM = ""
                                                            Try
                                                                ' A failure is only logged, not recorded with
                                                                ' SetErrorInfo, and processing still goes on to the
                                                                ' row writing below for this VM.
                                                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(VMName1, objScope1, collVMSnapshotIntegrationInfo)
                                                            Catch ex As Exception
                                                                mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & VMName1, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport")
                                                            End Try
                                                            mstrTempString = "" : uInt16Val = Nothing : hostName = ""

                                                            ' A non-Nothing result writes one row per snapshot,
                                                            ' while Nothing writes a single placeholder row. A
                                                            ' non-Nothing array with zero elements writes no row
                                                            ' at all.
                                                            If Not IsNothing(collVMSnapshotIntegrationInfo) Then
                                                                For Each HostComputerManagedObj In collVMSnapshotIntegrationInfo
                                                                    rsCommon3.AddNew()
                                                                    rsCommon3("Domain Name") = strIPAddress
                                                                    rsCommon3("Host Name") = strHostComputerName
                                                                    rsCommon3("VM Name") = VMName1
                                                                    rsCommon3("Snapshot Name") = HostComputerManagedObj("ElementName")
                                                                    ' The snapshot's ElementName is the key passed to
                                                                    ' the integration lookup below.
                                                                    SnaphotIntegrationInfoString = CStr(HostComputerManagedObj("ElementName"))
                                                                    ' These five values are cleared before every
                                                                    ' snapshot, so a VM that is not running never
                                                                    ' carries over values from the previous snapshot.
                                                                    SnapshotOSshutdown = ""
                                                                    SnapshotTimeSynchronization = ""
                                                                    SnapshotDataExchange = ""
                                                                    SnapshotHeartbeat = ""
                                                                    SnaphotBackup = ""
                                                                    ' Integration settings are queried only when the
                                                                    ' state text equals "Running". For example, a VM
                                                                    ' whose state is "Off" with two snapshots yields two
                                                                    ' rows that carry snapshot names but empty
                                                                    ' integration columns.
                                                                    If enumQueryResult.Value = "Running" Then

                                                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapShotIntegration(SnaphotIntegrationInfoString, objScope1, SnapshotOSshutdown, SnapshotTimeSynchronization, SnapshotDataExchange, SnapshotHeartbeat, SnaphotBackup)
                                                                    End If
                                                                    rsCommon3("Operating system shutdown") = SnapshotOSshutdown
                                                                    rsCommon3("Time synchronization") = SnapshotTimeSynchronization
                                                                    rsCommon3("Data Exchange") = SnapshotDataExchange
                                                                    rsCommon3("Heartbeat") = SnapshotHeartbeat
                                                                    rsCommon3("Backup (Volume snapshot)") = SnaphotBackup
                                                                    ' Each row takes its own local timestamp, so rows
                                                                    ' from one run can differ by the time spent on WMI
                                                                    ' calls.
                                                                    rsCommon3("Status Recorded as on") = Date.Now
                                                                    ' Each row is committed as soon as it is complete,
                                                                    ' so rows written before a later exception stay in
                                                                    ' the table.
                                                                    rsCommon3.Update()
                                                                    strTemp = ""
                                                                Next
                                                            Else
                                                                ' This placeholder row keeps the VM in the report
                                                                ' with an empty snapshot name and empty integration
                                                                ' columns when no snapshot data came back.
                                                                rsCommon3.AddNew()
                                                                rsCommon3("Domain Name") = strIPAddress
                                                                rsCommon3("Host Name") = strHostComputerName
                                                                rsCommon3("VM Name") = VMName1
                                                                rsCommon3("Snapshot Name") = ""
                                                                SnapshotOSshutdown = "" : SnapshotTimeSynchronization = "" : SnapshotDataExchange = "" : SnapshotHeartbeat = "" : SnaphotBackup = ""
                                                                rsCommon3("Operating system shutdown") = SnapshotOSshutdown
                                                                rsCommon3("Time synchronization") = SnapshotTimeSynchronization
                                                                rsCommon3("Data Exchange") = SnapshotDataExchange
                                                                rsCommon3("Heartbeat") = SnapshotHeartbeat
                                                                rsCommon3("Backup (Volume snapshot)") = SnaphotBackup
                                                                rsCommon3("Status Recorded as on") = Date.Now
                                                                rsCommon3.Update()
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' An unreachable host gets an error record with the ping
                                        ' time in the numeric slot and a fixed message.
                                        DataCollectionUtils.SetErrorInfo(strReportDBName, strHostComputerName, mstrTabName, mstrTabName, CInt(lngPingTime), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any exception while processing a host is recorded against
                                    ' that host. The progress update and MoveNext sit outside this
                                    ' Try, so a failing host never stalls the loop.
                                    DataCollectionUtils.SetErrorInfo(strReportDBName, strHostComputerName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport", "Snapshots", TimeStamp)
                                End Try
                                lngCurrentRow = lngCurrentRow + 1
                                objProcessingDlg.SetProgress(lngCurrentRow, lngRowCount1)
                                ' Moving the cursor is the only thing that advances the loop,
                                ' apart from cancellation.
                                rsCommon2.MoveNext()
                            Loop
                            ' Each object is closed by the helper that matches the backend that
                            ' opened it. The Access path passes blnBlank set to True.
                            If ADConnectionManager.BackEndDatabase = BackEndDatabase.MicrosoftAccessFile Then
                                blnBlank = True
                                mGlob.CloseRecordset(rsCommon2, blnBlank)
                            Else
                                mGlob.CloseRecordsetEx(rsCommon2)
                            End If
                        End If
                        ' This runs whether or not the source recordset opened, as long as its
                        ' connection did.
                        If ADConnectionManager.BackEndDatabase = BackEndDatabase.MicrosoftAccessFile Then
                            mGlob.CloseConnection(cmdOutput2)
                        Else
                            mGlob.CloseDBConnectionEx(cmdOutput2)
                        End If
                    End If
                    ' The target recordset is closed after the host loop, once all AddNew/Update
                    ' calls are done.
                    If ADConnectionManager.BackEndDatabase = BackEndDatabase.MicrosoftAccessFile Then
                        blnBlank = True
                        mGlob.CloseRecordset(rsCommon3, blnBlank)
                    Else
                        mGlob.CloseRecordsetEx(rsCommon3)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = BackEndDatabase.MicrosoftAccessFile Then
                    mGlob.CloseConnection(cmdOutput)
                Else
                    mGlob.CloseDBConnectionEx(cmdOutput)
                End If
            End If

        Catch ex As Exception
            ' Errors outside the host loop, such as in building queries or opening and closing the
            ' database objects, are only logged, with no SetErrorInfo record.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport")
        End Try
    End Sub

End Class
