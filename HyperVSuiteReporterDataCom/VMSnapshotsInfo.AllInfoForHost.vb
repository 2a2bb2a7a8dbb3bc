' Collects Hyper-V snapshot settings for every virtual machine on one host and appends them to the
' snapshot table in the back-end database. GetSnapshotsAllInfoForHost checks that the host answers
' and hosts virtual machines, connects a WMI scope in the namespace that matches the host's
' Windows version, and gets a map of machine names to states. For each snapshot it stages memory,
' processor, integration service and management action lines in a DataTable, one line per row,
' then writes each staged row as its own record and clears the table. Progress goes to
' objProcessingDlg once per machine, and the Finally block closes the recordset and connection.
Imports System.Management
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities.VMSummaryInformation

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' Reads the host, domain and credentials from the class fields mstrHostName, mstrDomainName,
    ''' mstrUserName and mstrPassword, and writes records through the connection string passed in.
    ''' Failures are logged through mGlob.WriteToLog and never rethrown, so the caller gets no sign
    ''' that collection stopped early.
    ''' </summary>
    Private Sub GetSnapshotsAllInfoForHost(ByVal strSQLConnString As String)
        ' These are late-bound so one set of variables can hold the connection and recordset for
        ' either back end; the MsSQL branch and the other branch open and close them with
        ' different mGlob helpers.
        Dim conSQL As Object = Nothing, rsSQL As Object = Nothing
        Dim blnConOpen As Boolean
        Dim snaphotName As String = String.Empty
        Dim numDomains As Integer = 0, numComputers As Integer = 0
        Dim strQuery As String, strItemName As String = String.Empty, strReportName As String = String.Empty
        Dim strTimeStamp As String, strSecTimeStamp As String = String.Empty
        Dim strTime As String = String.Empty, strDate As String = String.Empty
        Dim rsSQLWriteVMConfiguration As Object = Nothing
        Dim rsSQLInsertLog As Object = Nothing, recordset As Object = Nothing
        Dim strDomainName As String = String.Empty
        ' Starts as an empty dictionary. If the host is not a virtualization host or the scope
        ' does not connect, it stays empty, the database is still opened, and the loop below
        ' writes no records.
        Dim vmNames As New Dictionary(Of String, String)
        Dim blnVMState As Boolean = False
        Dim conSQLWriteVMConfiguration As Object = Nothing
        Dim strState As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim strWindowsVersion As String = String.Empty
        Dim strHyperVSvcDescription As String = String.Empty, strVMStatus As String = String.Empty
        Dim strStartDelay As String = String.Empty, strHeartbeat As String = String.Empty
        Dim strStartAction As String = String.Empty, strScriptPath As String = String.Empty
        Dim intNumProcessors As UInt16 = 0, strVMVersion As String = String.Empty
        Dim strIntegrationSvcVersion As String = String.Empty, strVSCFVersion As String = String.Empty, strROCVersion As String = String.Empty
        Dim strVid As String = String.Empty
        Dim strStopAction As String = String.Empty, strStartTime As String = String.Empty
        Dim startDelayTimeSpan As TimeSpan, strSmartPagingfilepath As String = String.Empty
        Dim uptime As UInt64 = 0, strVMSettingsPath As String = String.Empty
        Dim strVMType As String = String.Empty, strCheckPoints As String = String.Empty
        Dim strVMVirtualHarsSize As String = String.Empty
        Dim strCurrentMemory As String = String.Empty
        Dim intVmLaStartDisk As UInt16 = 0, intVmLaStartMem As UInt16 = 0
        Dim numVM As Integer = 0
        Dim CheckPoint As String = String.Empty
        Dim strCheckPointType As String = String.Empty, strCheckPointPath As String = String.Empty
        Dim strAutomaticStopAction As String = String.Empty, strGuestControlledCache As String = String.Empty
        Dim strBuid As String = String.Empty, strOSVersion As String = String.Empty, strOSType As String = String.Empty, strOSMajVer As String = String.Empty
        Dim strDomainRole As String = String.Empty
        Dim strBootOrder As String = String.Empty, strAutomaticRecoveryAction As String = String.Empty
        Dim intWorkingSetSize As Integer = 0, CheckPointsStartTime As String = String.Empty
        Dim uMinimum As UInt64 = 0
        Dim uMaximum As UInt64 = 0
        Dim uStartup As UInt64 = 0, bDynamic As Boolean = False
        Dim uPriority As UInt32 = 0
        Dim strPriority As String = String.Empty
        Dim strDomainNameAlias As String = String.Empty
        Dim uBuffer As UInt32 = 0, uWeight As UInt32 = 0
        Dim i As Integer = 0
        Dim strEnablementState As String = String.Empty
        Dim intEnabledState As UInt16 = 0
        Dim intRequestedState As UInt16 = 0
        Dim strHealthState As String = String.Empty, intHealthState As UInt16 = 0
        Dim strNumEvents As String = String.Empty
        Dim strAutomaticshutdowncomponent As String = String.Empty
        Dim strAutomatictimesynchronizationcomponent As String = String.Empty
        Dim strAutomaticdataexchangecomponent As String = String.Empty
        Dim strAutomaticHeartBeatcomponent As String = String.Empty
        Dim strAutomaticbackupcomponent As String = String.Empty
        ' Staging table for one snapshot at a time: each row carries one line of each setting
        ' group, so a snapshot's settings spread down several rows that become separate database
        ' records.
        Dim dtAllConfigInfo As New DataTable
        Dim vmConfigInfoRow As DataRow
        ' Row cursor into dtAllConfigInfo. It is reset to 0 before each column group is filled, so
        ' every group starts at the snapshot's first row.
        Dim intRowIndex As UInt16 = 0
        Dim strIPAddress As String = String.Empty
        Dim hostname As String() = Nothing
        Try
            Dim strServerName As String, strDomain As String
            Dim mgmtScope As Management.ManagementScope = Nothing
            Dim mgmtPath As Management.ManagementPath = Nothing
            strServerName = mstrHostName
            strDomain = mstrDomainName
            Dim intTimeout As Long = 0
            ' A host that does not answer is logged and skipped before any WMI or database work is
            ' done.
            If IsHostPinging(strServerName, intTimeout) = True Then
                If IsHostingComputerSystem(strServerName, mstrUserName, mstrPassword, strDomain) = True Then
                    ' The version string picks the WMI namespace below; for example, a host
                    ' reporting "6.1.7601" uses root\virtualization, and one reporting "6.3.9600"
                    ' uses root\virtualization\v2.
                    strWindowsVersion = GetWindowsVersion(strServerName, mstrUserName, mstrPassword)
                    If (strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1")) Then
                        mgmtScope = New Management.ManagementScope("\\" & strServerName & "\root\virtualization")
                    Else
                        mgmtScope = New Management.ManagementScope("\\" & strServerName & "\root\virtualization\v2")
                    End If
                    ' WMI rejects user credentials on a connection to the local machine, so they
                    ' are set only for a remote host, and only when both the user name and the
                    ' password are present.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strServerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        mgmtScope.Options.Username = mstrUserName
                        mgmtScope.Options.Password = mstrPassword
                    End If
                    ' A failed Connect throws to the outer handler, which logs it; the Finally
                    ' block still runs.
                    mgmtScope.Connect()
                    If mgmtScope.IsConnected Then
                        ' Each key is a machine name and each value its state text; the value is
                        ' written to the State column and compared with "Running" further down.
                        vmNames = GetVMState(strServerName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                        If vmNames IsNot Nothing AndAlso vmNames.Count > 0 Then
                            numVM = vmNames.Count
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            Else
                ' Err.Number is passed here though no exception has been raised on this path.
                mGlob.WriteToLog(Err.Number, "Unable to Bind to computer -" & strServerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForHost")
                Exit Sub
            End If
            ' The progress bar runs from 0 to the number of entries in vmNames, and numComputers
            ' advances once per entry.
            objProcessingDlg.SetMaxProgressBarValue(numVM)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(numComputers, numVM)
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MsSQL Then
                blnConOpen = mGlob.OpenConnection(conSQL, strSQLConnString)
                ' The condition 1=2 matches no row, so the recordset opens empty with the table's
                ' columns and is used only to append records through AddNew and Update.
                blnVMState = mGlob.OpenRecordSet(rsSQL, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotAllInfo where 1=2", conSQL, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                ' The non-MsSQL back end uses the Ex helpers, which take the connection first and
                ' set no cursor or lock options.
                blnConOpen = mGlob.OpenDBConnectionEx(conSQL, strSQLConnString)
                blnVMState = mGlob.OpenRecordsetEx(conSQL, rsSQL, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotAllInfo where 1=2")
            End If
            If blnConOpen = True Then
                If blnVMState = True Then
                    Try
                        ' Pumps window messages only when input is waiting, so the processing
                        ' dialog stays responsive without paying for DoEvents on every call.
                        If InputState.GetInputState() <> 0 Then
                            Application.DoEvents()
                        End If
                        ' Column order matters: Memory, Processor, Integration Services and
                        ' Management Actions end up at positions 4 to 7, and the write loop reads
                        ' them by those positions.
                        If Not dtAllConfigInfo.Columns.Contains("Domain Name") Then
                            dtAllConfigInfo.Columns.Add("Domain Name", GetType(String))
                        End If
                        If Not dtAllConfigInfo.Columns.Contains("Host Name") Then
                            dtAllConfigInfo.Columns.Add("Host Name", GetType(String))
                        End If
                        If Not dtAllConfigInfo.Columns.Contains("VM Name") Then
                            dtAllConfigInfo.Columns.Add("VM Name", GetType(String))
                        End If
                        If Not dtAllConfigInfo.Columns.Contains("Snapshot Name") Then
                            dtAllConfigInfo.Columns.Add("Snapshot Name", GetType(String))
                        End If
                        If Not dtAllConfigInfo.Columns.Contains("Memory") Then
                            dtAllConfigInfo.Columns.Add("Memory", GetType(String))
                        End If
                        If Not dtAllConfigInfo.Columns.Contains("Processor") Then
                            dtAllConfigInfo.Columns.Add("Processor", GetType(String))
                        End If
                        If Not dtAllConfigInfo.Columns.Contains("Integration Services") Then
                            dtAllConfigInfo.Columns.Add("Integration Services", GetType(String))
                        End If
                        If Not dtAllConfigInfo.Columns.Contains("Management Actions") Then
                            dtAllConfigInfo.Columns.Add("Management Actions", GetType(String))
                        End If
                        Dim mgmtScope_2 As Management.ManagementScope = Nothing
                        For Each vmName As KeyValuePair(Of String, String) In vmNames
                            strVMName = vmName.Key
                            ' An entry named the same as the host is skipped with no record
                            ' written, but it still counts toward progress below.
                            If Not String.Equals(strVMName, strServerName, StringComparison.InvariantCultureIgnoreCase) Then
                                Dim snapshots As Management.ManagementBaseObject() = Nothing
                                snaphotName = ""
                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbCrLf, strVMName))
                                Try
                                    ' If this throws before snapshots is set, the error is logged
                                    ' and the machine falls to the Else branch, which writes one
                                    ' blank record for it.
                                    GetSnapshotsInformation(strVMName, mgmtScope, snapshots)
                                Catch ex As Exception
                                    mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                End Try
                                If Not IsNothing(snapshots) Then
                                    For Each vmSnapShot As Management.ManagementBaseObject In snapshots
                                        ' Each per-snapshot value is reset here, so a lookup that
                                        ' fails or is skipped writes zeros or blanks instead of
                                        ' the previous snapshot's values.
                                        strStartAction = ""
                                        strStopAction = ""
                                        ' A zero span, so a failed management-action lookup
                                        ' reports a start delay of 0 Seconds.
                                        startDelayTimeSpan = TimeSpan.Parse("00000000000000:000000:000")
                                        strStartTime = ""
                                        strCurrentMemory = ""
                                        uStartup = 0
                                        uMinimum = 0
                                        uMaximum = 0
                                        bDynamic = False
                                        uBuffer = 0
                                        uWeight = 0
                                        strPriority = ""
                                        intRowIndex = 0
                                        ' The snapshot's ElementName is the key that every lookup
                                        ' below uses to find its settings.
                                        snaphotName = vmSnapShot("ElementName")
                                        ' Row 0 is the only row that carries the domain, host,
                                        ' machine and snapshot names; rows added later leave those
                                        ' columns empty, but the write loop takes these values
                                        ' from the variables instead.
                                        dtAllConfigInfo.Rows.Add(strDomain, strServerName, strVMName, snaphotName)
                                        Try
                                            ' Any memory lookup failure is swallowed, leaving the
                                            ' zero and False values set above.
                                            GetSnapshotMemoryInformation(snaphotName, mgmtScope, uMaximum, uMinimum, uStartup, bDynamic, uBuffer, uWeight, strPriority)
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            ' This scope uses the host's virtualization namespace,
                                            ' as mgmtScope does, with the credentials only for a
                                            ' remote host. Any failure is ignored, and the
                                            ' management action lines then show the reset values.
                                            mgmtScope_2 = New Management.ManagementScope(mgmtScope.Path.Path)
                                            If Not strServerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                mgmtScope_2.Options.Username = mstrUserName
                                                mgmtScope_2.Options.Password = mstrPassword
                                            End If
                                            mgmtScope_2.Connect()
                                            If mgmtScope_2.IsConnected Then
                                                GetSnapshotManagementActionsForV(snaphotName, mgmtScope_2, strStartAction, startDelayTimeSpan, strStopAction, strSmartPagingfilepath, strStartTime, strCurrentMemory)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        ' ToString on a UInt64 always returns a string, so this
                                        ' branch always runs, and row 0 from the Rows.Add above
                                        ' always receives the startup line.
                                        If uStartup.ToString IsNot Nothing Then
                                            If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Startup Memory (MB) =" & uStartup.ToString()
                                                intRowIndex += 1
                                            End If
                                        End If
                                        ' Each line uses the same pattern: write into the row at
                                        ' intRowIndex if it exists, otherwise append an empty row
                                        ' first. Starting from one row, the dynamic, minimum,
                                        ' maximum, buffer and weight lines append rows 1 to 5, so
                                        ' every snapshot ends up with six rows.
                                        If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Dynamic Memory Enabled =" & bDynamic
                                            intRowIndex += 1
                                        Else
                                            dtAllConfigInfo.Rows.Add()
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Dynamic Memory Enabled =" & bDynamic
                                            intRowIndex += 1
                                        End If
                                        If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Minimum Memory(MB) =" & uMinimum.ToString()
                                            intRowIndex += 1
                                        Else
                                            dtAllConfigInfo.Rows.Add()
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Minimum Memory(MB) =" & uMinimum.ToString()
                                            intRowIndex += 1
                                        End If
                                        If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Maximum Memory(MB) =" & uMaximum.ToString()
                                            intRowIndex += 1
                                        Else
                                            dtAllConfigInfo.Rows.Add()
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Maximum Memory(MB) =" & uMaximum.ToString()
                                            intRowIndex += 1
                                        End If
                                        If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Memory Buffer =" & uBuffer.ToString()
                                            intRowIndex += 1
                                        Else
                                            dtAllConfigInfo.Rows.Add()
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Memory Buffer =" & uBuffer.ToString()
                                            intRowIndex += 1
                                        End If
                                        If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Memory Weight =" & uWeight.ToString()
                                            intRowIndex += 1
                                        Else
                                            dtAllConfigInfo.Rows.Add()
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Memory") = "Memory Weight =" & uWeight.ToString()
                                            intRowIndex += 1
                                        End If
                                        ' Processor and integration service lines are collected
                                        ' only for machines whose state is "Running"; for any
                                        ' other state those two columns stay empty in all six
                                        ' rows.
                                        If vmName.Value = "Running" Then
                                            intNumProcessors = 0
                                            ' The processor lookup takes an array of names, so the
                                            ' single snapshot name is wrapped in a one-element
                                            ' array.
                                            hostname = New String() {snaphotName}
                                            ' Unlike the memory and management lookups, these two
                                            ' calls have no handler of their own; a throw reaches
                                            ' the handler around the machine loop, which logs it
                                            ' and ends processing of the remaining machines.
                                            GetSnapshotProcessInfo(hostname, mgmtScope, strVMType, strOSVersion, strBuid, strOSType, strOSMajVer, strDomainRole, intWorkingSetSize, intNumProcessors, intRequestedState, strStartDelay)
                                            GetSnapShotIntegration(snaphotName, mgmtScope, strAutomaticshutdowncomponent, strAutomatictimesynchronizationcomponent, strAutomaticdataexchangecomponent, strAutomaticHeartBeatcomponent, strAutomaticbackupcomponent)
                                            ' Back to row 0, so the five integration lines sit in
                                            ' rows 0 to 4 beside the memory lines; all six rows
                                            ' already exist, so no row is appended here.
                                            intRowIndex = 0
                                            If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Integration Services") = "Operating system shutdown =" & strAutomaticshutdowncomponent
                                                intRowIndex += 1
                                            Else
                                                dtAllConfigInfo.Rows.Add()
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Integration Services") = "Operating system shutdown =" & strAutomaticshutdowncomponent
                                                intRowIndex += 1
                                            End If
                                            If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Integration Services") = "Time synchronization =" & strAutomatictimesynchronizationcomponent
                                                intRowIndex += 1
                                            Else
                                                dtAllConfigInfo.Rows.Add()
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Integration Services") = "Time synchronization =" & strAutomatictimesynchronizationcomponent
                                                intRowIndex += 1
                                            End If
                                            If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Integration Services") = "Data Exchange =" & strAutomaticdataexchangecomponent
                                                intRowIndex += 1
                                            Else
                                                dtAllConfigInfo.Rows.Add()
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Integration Services") = "Data Exchange =" & strAutomaticdataexchangecomponent
                                                intRowIndex += 1
                                            End If
                                            If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Integration Services") = "Heartbeat =" & strAutomaticHeartBeatcomponent
                                                intRowIndex += 1
                                            Else
                                                dtAllConfigInfo.Rows.Add()
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Integration Services") = "Heartbeat =" & strAutomaticHeartBeatcomponent
                                                intRowIndex += 1
                                            End If
                                            If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Integration Services") = "Backup (Volume snapshot) =" & strAutomaticbackupcomponent
                                                intRowIndex += 1
                                            Else
                                                dtAllConfigInfo.Rows.Add()
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Integration Services") = "Backup (Volume snapshot) =" & strAutomaticbackupcomponent
                                                intRowIndex += 1
                                            End If
                                            ' The processor count is a single line, placed in row
                                            ' 0.
                                            intRowIndex = 0
                                            If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Processor") = "Number of Processors =" & intNumProcessors.ToString()
                                                intRowIndex += 1
                                            Else
                                                dtAllConfigInfo.Rows.Add()
                                                dtAllConfigInfo.Rows(intRowIndex).Item("Processor") = "Number of Processors =" & intNumProcessors.ToString()
                                                intRowIndex += 1
                                            End If
                                        End If
                                        ' The four management action lines fill rows 0 to 3
                                        ' whether or not the machine is running.
                                        intRowIndex = 0
                                        If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Management Actions") = "Automatic Start Action =" & strStartAction
                                            intRowIndex += 1
                                        Else
                                            dtAllConfigInfo.Rows.Add()
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Management Actions") = "Automatic Start Action =" & strStartAction
                                            intRowIndex += 1
                                        End If
                                        If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                            ' CLng rounds the total seconds to a whole number; for
                                            ' example, a 90-second span is written as "Automatic
                                            ' Start Delay =90 Seconds".
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Management Actions") = "Automatic Start Delay =" & CLng(startDelayTimeSpan.TotalSeconds).ToString & " Seconds"
                                            intRowIndex += 1
                                        Else
                                            dtAllConfigInfo.Rows.Add()
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Management Actions") = "Automatic Start Delay =" & CLng(startDelayTimeSpan.TotalSeconds).ToString & " Seconds"
                                            intRowIndex += 1
                                        End If
                                        If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Management Actions") = "Automatic Stop Action =" & strStopAction
                                            intRowIndex += 1
                                        Else
                                            dtAllConfigInfo.Rows.Add()
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Management Actions") = "Automatic Stop Action =" & strStopAction
                                            intRowIndex += 1
                                        End If
                                        If intRowIndex < dtAllConfigInfo.Rows.Count Then
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Management Actions") = "Smart Paging File Location =" & strSmartPagingfilepath
                                            intRowIndex += 1
                                        Else
                                            dtAllConfigInfo.Rows.Add()
                                            dtAllConfigInfo.Rows(intRowIndex).Item("Management Actions") = "Smart Paging File Location =" & strSmartPagingfilepath
                                            intRowIndex += 1
                                        End If
                                        ' Each staged row becomes one record, so a snapshot yields
                                        ' six records. For a running machine, the first record
                                        ' holds the startup memory, operating system shutdown,
                                        ' processor count and start action, and the last holds
                                        ' only the memory weight.
                                        For Each row As DataRow In dtAllConfigInfo.Rows
                                            rsSQL.AddNew()
                                            rsSQL("Domain Name") = strDomain
                                            rsSQL("Host Name") = strServerName
                                            rsSQL("VM Name") = strVMName
                                            rsSQL("State") = vmName.Value
                                            ' The snapshot name is read from the WMI object again,
                                            ' so every record of the snapshot carries it, not only
                                            ' the first.
                                            rsSQL("Snapshot Name") = vmSnapShot("ElementName")
                                            ' ToString turns the DBNull in cells that no line
                                            ' filled into an empty value for the record.
                                            rsSQL("Memory") = row(4).ToString
                                            rsSQL("Processor") = row(5).ToString
                                            rsSQL("Integration Services") = row(6).ToString
                                            rsSQL("Management Actions") = row(7).ToString
                                            ' Date.Now is read for each record, so the records of
                                            ' one snapshot can differ slightly in recorded time.
                                            rsSQL("Status Recorded as on") = Date.Now
                                            rsSQL.Update()
                                        Next
                                        ' Clearing the table makes the next snapshot start again
                                        ' from an empty table at row 0; without it, old rows would
                                        ' be overwritten and written out a second time.
                                        dtAllConfigInfo.Rows.Clear()
                                    Next
                                Else
                                    ' A machine whose snapshot array is Nothing still gets one
                                    ' record, with its name and state and the setting columns
                                    ' blank.
                                    rsSQL.AddNew()
                                    rsSQL("Domain Name") = strDomain
                                    rsSQL("Host Name") = strServerName
                                    rsSQL("VM Name") = strVMName
                                    rsSQL("State") = vmName.Value
                                    rsSQL("Snapshot Name") = ""
                                    rsSQL("Memory") = ""
                                    rsSQL("Processor") = ""
                                    rsSQL("Integration Services") = ""
                                    rsSQL("Management Actions") = ""
                                    rsSQL("Status Recorded as on") = Date.Now
                                    rsSQL.Update()
                                End If
                            End If
                            ' Advanced for every dictionary entry, including the skipped host
                            ' entry and machines whose lookups failed, so the bar reaches its
                            ' maximum.
                            numComputers = numComputers + 1
                            objProcessingDlg.SetProgress(numComputers, numVM)
                        Next
                    Catch ex As Exception
                        ' Any error inside the machine loop ends the whole loop; records already
                        ' updated stay written, and the recordset is closed right after.
                        mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForHost")
                    End Try
                    ' The recordset is closed with the helper that matches the back end used to
                    ' open it.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MsSQL Then
                        Call mGlob.CloseRecordset(rsSQL, True)
                    Else
                        Call mGlob.CloseRecordsetEx(rsSQL)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MsSQL Then
                    Call mGlob.CloseConnection(conSQL)
                Else
                    Call mGlob.CloseDBConnectionEx(conSQL)
                End If
            End If
            ' Leaving through Exit Sub inside the Try still runs the Finally block below.
            Exit Sub
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForHost")
        Finally
            ' The Finally block closes the recordset and the connection on every way out of the
            ' Try, including the early Exit Sub calls and the logged exceptions.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MsSQL Then
                Call mGlob.CloseRecordset(rsSQL, True)
            Else
                Call mGlob.CloseRecordsetEx(rsSQL)
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MsSQL Then
                Call mGlob.CloseConnection(conSQL)
            Else
                Call mGlob.CloseDBConnectionEx(conSQL)
            End If
        End Try
    End Sub
End Class
