' Builds two per-host snapshot reports for Hyper-V virtual machines, one of integration-service
' values and one of automatic start and stop settings, and appends rows to a database table. Both
' methods take the same path: ping the host, confirm it hosts virtual machines, choose the WMI
' virtualization namespace from the host's Windows version, connect, then fetch a dictionary of VM
' names and states. They then open an empty recordset on a timestamp-prefixed table and walk the
' VMs, advancing the shared processing dialog and writing rows through AddNew and Update. Host
' name, domain, credentials, tab name and timestamp come from class fields, and every open and
' close picks its helper from the back-end database setting.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.clsHyper_V_Objects
Imports Hyper_V_Suite_Common.clsRDA
Imports Microsoft.Win32
Imports Hyper_V_Suite_Common.mGlob.gConst
Imports Hyper_V_Suite_Common.mGlob.gENums
Imports System.Management
Imports System.Data.OleDb

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' Writes tblSnapshotIntegrationInfo rows for the host in mstrHostName, using the connection
    ''' string pstrCon. Exceptions raised in the body are caught and passed to WriteToLog rather
    ''' than rethrown, and a host that does not answer the ping leaves the table untouched.
    ''' </summary>
    Private Sub GetSnapshotsIntegrationReportForHost(ByVal pstrCon As String)

        Dim lngTotRecCnt As Long
        ' Counts the VM entries handled so far and drives the progress bar; it starts at 0.
        Dim lngI As Integer
        Dim strDomainName As String
        Dim blnOutput As Boolean
        Dim objtmpCn As Object = Nothing
        Dim objtmpRs As Object = Nothing
        Dim objtmpLogRs As Object = Nothing
        Dim blnLogOutPut As Boolean
        Dim lngTotVM As Int32
        Dim currVMNameCnt As UShort
        Dim strHostName As String
        Dim strIPAddress As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim IsUseNewWMI As Boolean
        Dim strVMStatus As String
        Dim strIntegrationStatus As String
        Dim strSnapshotStatus As String
        Dim objHVVMSummaryInfo As HyperVCommonUtilities.VMSummaryInformation
        Dim bsucc As Boolean
        Dim strOperatingSystemShutdown As String = String.Empty
        Dim strTimeSynchronization As String = String.Empty
        Dim strDataExchange As String = String.Empty
        Dim strHeartBeat As String = String.Empty
        Dim strBackUP As String = String.Empty
        Dim strSnapshotname As String = String.Empty
        Dim snapshotsCollection As ManagementBaseObject()
        Dim strWindowsVersion As String = String.Empty
        Dim cnVM As New Dictionary(Of String, String)
        Dim objScope As ManagementScope
        Dim objPath As ManagementPath
        Dim lngPingStatusCode As Long

        Try
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            objScope = Nothing
            objPath = Nothing
            lngPingStatusCode = Nothing
            ' An unreachable host ends the method here, and Exit Sub inside the Try still runs the
            ' Finally block below.
            If IsHostPinging(strHostName, lngPingStatusCode) = True Then
                ' If the host answers the ping but fails this check, or the connection below is
                ' not made, cnVM stays the empty dictionary created at its declaration. The loop
                ' then writes no rows, and the progress maximum stays 0.
                If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    strWindowsVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' Version strings starting with 6.0 or 6.1 use root\virtualization, and any
                    ' other string, for example 6.3, uses root\virtualization\v2. IsUseNewWMI
                    ' records which namespace was chosen.
                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        IsUseNewWMI = False
                    Else
                        objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        IsUseNewWMI = True
                    End If
                    ' Credentials are attached only when both user name and password are given and
                    ' the target is not the local machine, because WMI rejects explicit
                    ' credentials on a local connection.
                    If String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False And strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If
                    objScope.Connect()
                    If objScope.IsConnected = True Then
                        ' The keys of the returned dictionary are used as VM names, and each value
                        ' is compared with "Running" below to decide whether integration values
                        ' are queried.
                        cnVM = GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                        If cnVM IsNot Nothing AndAlso cnVM.Count > 0 Then
                            lngTotVM = cnVM.Count
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForHost")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForHost")
                Exit Sub
            End If
            ' The bar is sized to the full VM count, including any entry skipped below because it
            ' matches the host name, since the counter advances for every entry.
            objProcessingDlg.SetMaxProgressBarValue(lngTotVM)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(lngI, lngTotVM)
            ' A BackEndDatabase value of 0 uses OpenConnection and OpenRecordSet with a
            ' forward-only, optimistic, client-side cursor, and any other value uses the Ex
            ' helpers. The same test selects the matching close helpers later.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnOutput = OpenConnection(objtmpCn, pstrCon)
                ' The where 1=2 filter matches no rows, so the recordset carries only the table's
                ' columns and is used only for appending new rows.
                blnLogOutPut = OpenRecordSet(objtmpLogRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo where 1=2", objtmpCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else
                blnOutput = OpenDBConnectionEx(objtmpCn, pstrCon)
                blnLogOutPut = OpenRecordsetEx(objtmpCn, objtmpLogRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo where 1=2")
            End If
            ' Rows are written only when both the connection and the recordset opened. If only the
            ' recordset failed, the connection is still closed below.
            If blnOutput = True Then
                If blnLogOutPut = True Then
                    Try
                        ' Pending input is pumped once, before the loop starts, when GetInputState
                        ' reports any.
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        For Each tmpVM In cnVM
                            strVMName = tmpVM.Key
                            ' An entry whose name equals the host name, compared
                            ' case-insensitively, gets no row.
                            If String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) = False Then
                                snapshotsCollection = Nothing
                                strIPAddress = ""
                                ' A failed snapshot lookup is logged and leaves
                                ' snapshotsCollection as Nothing. That VM then falls through to
                                ' the placeholder row below instead of stopping the loop.
                                Try
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objScope, snapshotsCollection)
                                Catch ex As Exception
                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForHost")
                                End Try
                                strVMStatus = ""
                                currVMNameCnt = 0
                                strIntegrationStatus = ""
                                ' A collection of Nothing yields one row with an empty snapshot
                                ' name, while an empty array yields no row at all. A VM with three
                                ' snapshots yields three rows.
                                If Not IsNothing(snapshotsCollection) Then
                                    For Each Snapshot As ManagementBaseObject In snapshotsCollection
                                        objtmpLogRs.AddNew()
                                        objtmpLogRs("Domain Name") = strDomainName
                                        objtmpLogRs("Host Name") = strHostName
                                        objtmpLogRs("VM Name") = strVMName
                                        ' Both the Snapshot Name column and strSnapshotname come
                                        ' from the snapshot's ElementName property, and the
                                        ' integration lookup receives that name rather than the
                                        ' WMI object.
                                        objtmpLogRs("Snapshot Name") = Snapshot.Item("ElementName")
                                        strSnapshotname = Snapshot.Item("ElementName")
                                        ' The five values are cleared for each snapshot, so each
                                        ' row starts from empty values, and they stay empty when
                                        ' the VM is not running.
                                        strOperatingSystemShutdown = ""
                                        strTimeSynchronization = ""
                                        strDataExchange = ""
                                        strHeartBeat = ""
                                        strBackUP = ""
                                        ' Integration values are queried only when the VM's state
                                        ' string equals "Running". Any other state writes empty
                                        ' integration columns.
                                        If tmpVM.Value = "Running" Then
                                            HyperVCommonUtilities.VMSummaryInformation.GetSnapShotIntegration(strSnapshotname, objScope, strOperatingSystemShutdown, strTimeSynchronization, strDataExchange, strHeartBeat, strBackUP)
                                        End If
                                        objtmpLogRs("Operating system shutdown") = strOperatingSystemShutdown
                                        objtmpLogRs("Time synchronization") = strTimeSynchronization
                                        objtmpLogRs("Data Exchange") = strDataExchange
                                        objtmpLogRs("Heartbeat") = strHeartBeat
                                        objtmpLogRs("Backup (Volume snapshot)") = strBackUP
                                        ' Each row is stamped with the local time at which it was
                                        ' built, so rows from one run carry slightly different
                                        ' times.
                                        objtmpLogRs("Status Recorded as on") = Date.Now
                                        objtmpLogRs.Update()
                                        strSnapshotStatus = ""
                                    Next
                                Else
                                    ' This placeholder row records that the VM was listed even
                                    ' though no snapshot collection was retrieved for it.
                                    objtmpLogRs.AddNew()
                                    objtmpLogRs("Domain Name") = strDomainName
                                    objtmpLogRs("Host Name") = strHostName
                                    objtmpLogRs("VM Name") = strVMName
                                    objtmpLogRs("Snapshot Name") = ""
                                    strOperatingSystemShutdown = "" : strTimeSynchronization = "" : strDataExchange = "" : strHeartBeat = "" : strBackUP = ""
                                    objtmpLogRs("Operating system shutdown") = strOperatingSystemShutdown
                                    objtmpLogRs("Time synchronization") = strTimeSynchronization
                                    objtmpLogRs("Data Exchange") = strDataExchange
                                    objtmpLogRs("Heartbeat") = strHeartBeat
                                    objtmpLogRs("Backup (Volume snapshot)") = strBackUP
                                    objtmpLogRs("Status Recorded as on") = Date.Now
                                    objtmpLogRs.Update()
                                End If
                            End If
                            ' The counter also advances for the skipped host-name entry, so the
                            ' bar reaches lngTotVM when the loop ends.
                            lngI = lngI + 1
                            objProcessingDlg.SetProgress(lngI, lngTotVM)
                        Next
                    Catch e As Exception
                        WriteToLog(Err.Number, e.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForHost")
                    End Try
                    ' On the normal path the recordset is closed first and the connection second.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objtmpLogRs, True)
                    Else
                        CloseRecordsetEx(objtmpLogRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objtmpCn)
                Else
                    CloseDBConnectionEx(objtmpCn)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForHost")
        Finally
            ' The Finally block repeats the back-end-specific closes, so the early exits and the
            ' exception paths also release the recordset and connection.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objtmpLogRs, True)
            Else
                CloseRecordsetEx(objtmpLogRs)
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objtmpCn)
            Else
                CloseDBConnectionEx(objtmpCn)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Writes tblSnapshotManagementInfo rows with the automatic start action, start delay, stop
    ''' action and smart paging file location of each snapshot. It uses the same host checks,
    ''' namespace choice, database handling and error logging as the integration report.
    ''' </summary>
    Private Sub GetSnapshotsManagementReportForHost(ByVal pstrCon As String)

        Dim lngTotRecCnt As Long
        Dim lngI As Integer
        Dim strDomainName As String
        Dim blnOutput As Boolean
        Dim objtmpCn As Object = Nothing
        Dim lngLoggedOnUsers As Integer
        Dim strFullUserName As String = ""
        Dim objtmpRs As Object = Nothing
        Dim objtmpLogRs As Object = Nothing
        Dim blnLogOutPut As Boolean
        Dim lngTotVM As Int32
        Dim strHostName As String
        Dim strIPAddress As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim IsUseNewWMI As Boolean
        Dim strAutomaticStartAction As String = String.Empty
        Dim dtmAutomaticStartDelay As TimeSpan
        Dim strAutomaticStopAction As String = String.Empty
        Dim strSmartPagingFileLocation As String = String.Empty
        Dim strVMManagementOID As String = String.Empty
        Dim strVMNWAdaptersSummary As String
        Dim strManageItemInheritedSettingFrom As String = String.Empty
        Dim dtmVMStatusReport As Date
        Dim objHVVMSummaryInfo As HyperVCommonUtilities.VMSummaryInformation
        Dim bsucc As Boolean
        Dim colLoggedOnUsers As Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails)
        Dim snapshotsCollection As ManagementBaseObject()
        Dim strWindowsVersion As String = String.Empty
        Dim cnVM As New Dictionary(Of String, String)
        Dim objScope As ManagementScope
        Dim objWMIClient As ManagementScope
        Dim objPath As ManagementPath
        Dim lngPingStatusCode As Long
        Dim strSnapshotname As String = String.Empty

        Try
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            objScope = Nothing
            objPath = Nothing
            objWMIClient = Nothing
            lngPingStatusCode = Nothing

            ' This is the same gate as in the integration report: a host that does not answer the
            ' ping produces a logged message and an early exit through Finally.
            If IsHostPinging(strHostName, lngPingStatusCode) = True Then
                If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    strWindowsVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        IsUseNewWMI = False
                    Else
                        objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        IsUseNewWMI = True
                    End If
                    If String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False And strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If
                    objScope.Connect()
                    ' When the connection is made but no VMs come back, the method logs and exits.
                    ' When there is no connection, it carries on with the empty dictionary and
                    ' writes nothing.
                    If objScope.IsConnected = True Then
                        cnVM = GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                        If cnVM IsNot Nothing AndAlso cnVM.Count > 0 Then
                            lngTotVM = cnVM.Count
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForHost")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForHost")
                Exit Sub
            End If

            ' Progress is set to 0 of the VM count before the database is opened.
            objProcessingDlg.SetMaxProgressBarValue(lngTotVM)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(lngI, lngTotVM)
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnOutput = OpenConnection(objtmpCn, pstrCon)
                ' The where 1=2 query returns only the column layout of the management table, so
                ' the recordset starts empty and is used to append rows.
                blnLogOutPut = OpenRecordSet(objtmpLogRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotManagementInfo where 1=2", objtmpCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else
                blnOutput = OpenDBConnectionEx(objtmpCn, pstrCon)
                blnLogOutPut = OpenRecordsetEx(objtmpCn, objtmpLogRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotManagementInfo where 1=2")
            End If
            If blnOutput = True Then
                If blnLogOutPut = True Then
                    Try
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        colLoggedOnUsers = Nothing
                        For Each tmpVM In cnVM
                            strVMName = tmpVM.Key
                            If String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) = False Then
                                snapshotsCollection = Nothing
                                strIPAddress = ""
                                ' Unlike the integration report, this method rewrites the dialog
                                ' text for each VM, adding a second line that names the VM being
                                ' processed.
                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, strVMName))
                                Try
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objScope, snapshotsCollection)
                                Catch ex As Exception
                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForHost")
                                End Try
                                ' Management values are looked up for each snapshot whatever the
                                ' VM's state, unlike the integration report, which queries only
                                ' running VMs.
                                If Not IsNothing(snapshotsCollection) Then
                                    For Each Snapshot As ManagementBaseObject In snapshotsCollection
                                        ' The outputs written to the row are reset before each
                                        ' snapshot, so each row starts from empty values.
                                        strAutomaticStartAction = ""
                                        strAutomaticStopAction = ""
                                        dtmAutomaticStartDelay = TimeSpan.Parse("00000000000000:000000:000")
                                        strSmartPagingFileLocation = ""
                                        strManageItemInheritedSettingFrom = ""
                                        objtmpLogRs.AddNew()
                                        objtmpLogRs("Domain Name") = strDomainName
                                        objtmpLogRs("Host Name") = strHostName
                                        objtmpLogRs("VM Name") = strVMName
                                        ' The snapshot's ElementName is written to the row and
                                        ' also kept in strSnapshotname, which is the key passed to
                                        ' the lookup below.
                                        objtmpLogRs("Snapshot Name") = Snapshot.Item("ElementName")
                                        strSnapshotname = Snapshot.Item("ElementName")

                                        ' The lookup uses the snapshot name within the connected
                                        ' scope. The start action, delay, stop action and paging
                                        ' location variables passed to it are the ones written to
                                        ' the row below.
                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapshotManagementActionsForV(strSnapshotname, objScope, strAutomaticStartAction, dtmAutomaticStartDelay, strAutomaticStopAction, strVMManagementOID, strSmartPagingFileLocation, strManageItemInheritedSettingFrom)

                                        objtmpLogRs("Automatic Start Action") = strAutomaticStartAction
                                        ' The delay is stored as whole seconds with a suffix. A
                                        ' two-minute delay gives "120 Seconds". CLng rounds
                                        ' fractional seconds to the nearest whole number, with
                                        ' halves going to the even value, so 2.5 seconds gives "2
                                        ' Seconds".
                                        objtmpLogRs("Automatic Start Delay") = CLng(dtmAutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                                        objtmpLogRs("Automatic Stop Action") = strAutomaticStopAction
                                        objtmpLogRs("Smart Paging File Location") = strSmartPagingFileLocation
                                        objtmpLogRs("Status Recorded as on") = Date.Now
                                        objtmpLogRs.Update()
                                    Next
                                Else
                                    ' This placeholder row stands for a VM whose snapshot
                                    ' collection came back as Nothing, including the case where
                                    ' the lookup above threw.
                                    objtmpLogRs.AddNew()
                                    objtmpLogRs("Domain Name") = strDomainName
                                    objtmpLogRs("Host Name") = strHostName
                                    objtmpLogRs("VM Name") = strVMName
                                    objtmpLogRs("Snapshot Name") = ""
                                    ' A zero delay makes the placeholder row read "0 Seconds"
                                    ' instead of leaving the column empty.
                                    strAutomaticStartAction = "" : strAutomaticStopAction = "" : dtmAutomaticStartDelay = TimeSpan.Zero : strSmartPagingFileLocation = ""
                                    objtmpLogRs("Automatic Start Action") = strAutomaticStartAction
                                    objtmpLogRs("Automatic Start Delay") = CLng(dtmAutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                                    objtmpLogRs("Automatic Stop Action") = strAutomaticStopAction
                                    objtmpLogRs("Smart Paging File Location") = strSmartPagingFileLocation
                                    objtmpLogRs("Status Recorded as on") = Date.Now
                                    objtmpLogRs.Update()
                                End If
                            End If
                            ' The counter advances for every dictionary entry, including the
                            ' skipped host-name entry, keeping the bar in step with lngTotVM.
                            lngI = lngI + 1
                            objProcessingDlg.SetProgress(lngI, lngTotVM)
                        Next
                    Catch e As Exception
                        ' An error in any row ends processing of the remaining VMs, and control
                        ' moves on to the closes below.
                        WriteToLog(Err.Number, e.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForHost")
                    End Try
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objtmpLogRs, True)
                    Else
                        CloseRecordsetEx(objtmpLogRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objtmpCn)
                Else
                    CloseDBConnectionEx(objtmpCn)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForHost")
        Finally
            ' As in the integration report, the Finally block closes the recordset and connection
            ' again for both back ends, so the exit and exception paths release them too.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objtmpLogRs, True)
            Else
                CloseRecordsetEx(objtmpLogRs)
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objtmpCn)
            Else
                CloseDBConnectionEx(objtmpCn)
            End If
        End Try

    End Sub

End Class
