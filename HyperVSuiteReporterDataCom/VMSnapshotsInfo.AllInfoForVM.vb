' Collects the settings of every snapshot of one virtual machine on a Hyper-V host over WMI and
' appends them to the snapshot all-info table of the report database. GetSnapshotsAllInfoForVM
' checks that the host answers and hosts virtual machines, connects a scope to the virtualization
' namespace that fits the host's Windows version, reads the VM states, and then opens an empty
' recordset on the target table. For each snapshot it spreads memory, processor, integration
' service and management action lines down the rows of a local DataTable, one setting per cell. It
' writes each row as one record and clears the table before the next snapshot. The host, VM,
' credentials and progress dialog come from class fields.
Imports System.Management
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo

    Inherits DataCollectionBase

    ''' <summary>
    ''' Runs the whole collection for the VM in mstrVMName and writes into the table found through
    ''' strConnString. Failures are logged rather than raised, and the Finally block closes the
    ''' recordset and connection on every exit path.
    ''' </summary>
    Private Sub GetSnapshotsAllInfoForVM(ByVal strConnString As String)

        Dim lngCurrentCount As Integer = 0
        ' Stays 0 unless the host is reachable, hosts VMs, the scope connects and a non-empty
        ' state dictionary comes back. The check after the connection block relies on that: 0
        ' there means "log and stop". When set, it is 1, because only one VM is processed.
        Dim lngMaxCount As Integer = 0
        Dim strHostName As String = ""
        Dim strDomainName As String = ""
        Dim strVmName As String = ""
        Dim strSnapshotName As String = ""
        Dim VurtualSystemSvc As ManagementScope = Nothing
        Dim ms As ManagementScope = Nothing
        Dim strVirtsysSettingData As String = ""
        Dim strWindowsVersion As String = ""
        Dim ulngMemory As ULong = 0
        Dim blnDynamicMemoryEnabled As Boolean = False

        Dim ulngMinimumMemory As ULong = 0

        Dim ulngMaximumMemory As ULong = 0
        Dim ulngMemoryWeight As UInteger = 0
        Dim ulngMemoryBuffer As UInteger = 0
        Dim numbases As String = ""
        Dim autoStartAction As String = ""
        Dim autoStartDelay As TimeSpan
        Dim autoStopAction As String = ""
        Dim strSmartPagingFileLocation As String = ""
        Dim strManagementActionsVal As String = ""
        Dim strAllocationUnits As String = ""
        Dim ushtNumProcessors As UShort = 0
        Dim strProcLimitPercentage As String = ""
        Dim strProcLimitRelative As String = ""
        Dim strProcReserve As String = ""
        Dim strProcWeight As String = ""
        Dim intProcSetting As Integer = 0
        Dim ushtLogicalProcessors As UShort = 0
        Dim strPerformanceCountersVal As String = ""
        Dim strMediaType As String = ""
        Dim strInutOperatingSystemShutdown As String = ""
        Dim strInutTimeSynchronization As String = ""
        Dim strInutData As String = ""
        Dim strInutHeartbeat As String = ""
        Dim strInutBackup As String = ""
        Dim objRs As Object = Nothing
        Dim objtempCon As Object = Nothing
        Dim blnRstatus As Boolean = False
        ' Maps VM names to their state text. mstrVMName is looked up in it when deciding whether
        ' to read processor data and when filling each record's State. If the name is missing, the
        ' lookup throws and the inner Catch logs it.
        Dim WMIObjectCollection_Query_State As New Dictionary(Of String, String)
        Dim strVMSnapshot As String = ""
        Dim TimeSpanAutoStart As String = ""
        ' Scratch table for one snapshot at a time. Its four report columns are filled
        ' independently from row 0 down, so one snapshot can take several rows.
        Dim dtConsolidate As New DataTable
        ' Index of the next row to fill within the current report column. It is reset to 0 before
        ' each column is laid out.
        Dim cntRow As Integer = 0
        Dim objrow As DataRow
        Dim snapshotNames() As String = Nothing


        Try


            VurtualSystemSvc = Nothing

            ' Copies the class fields into locals. These values are written unchanged into every
            ' record.
            strHostName = mstrHostName

            strDomainName = mstrDomainName

            strVmName = mstrVMName

            Dim strReturns As Long = 0

            'Check if the host is reachable
            If Not (WMIHelper.IsHostPinging(strHostName, strReturns)) Then
                Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")
                Exit Sub
            End If

            ' If the host is not reported as a hosting computer system, none of the connection
            ' steps run. lngMaxCount stays 0, and the "Unable to connect" entry is logged below.
            If (WMIHelper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName)) Then

                strWindowsVersion = WMIHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                ' Versions 6.0 and 6.1 use the older root\virtualization namespace, and every
                ' other version uses root\virtualization\v2. For example, "6.1.7601" selects
                ' root\virtualization and "6.3.9600" selects v2.
                If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then

                    VurtualSystemSvc = New ManagementScope("\\" & strHostName & "\root\virtualization")

                Else

                    VurtualSystemSvc = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")

                End If

                ' Credentials are attached only when a user name and password are both given and
                ' the host is not the local machine. WMI refuses explicit credentials on local
                ' connections.
                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                    VurtualSystemSvc.Options.Username = mstrUserName

                    VurtualSystemSvc.Options.Password = mstrPassword

                End If

                VurtualSystemSvc.Connect()

                ' If the scope fails to connect, lngMaxCount stays 0 and collection ends below.
                If (VurtualSystemSvc.IsConnected) Then

                    ' A null or empty result ends the method without logging and before any
                    ' database work.
                    WMIObjectCollection_Query_State = WMIHelper.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                    If WMIObjectCollection_Query_State IsNot Nothing AndAlso WMIObjectCollection_Query_State.Count > 0 Then
                        lngMaxCount = 1
                    Else
                        Exit Sub
                    End If

                End If

            End If

            If lngMaxCount = 0 Then
                Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, "Unable to connect to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")
                Exit Sub
            End If

            ' The progress bar is sized to the single VM. lngCurrentCount moves from 0 to 1 once
            ' the VM has been handled.
            objProcessingDlg.SetMaxProgressBarValue(lngMaxCount)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName _
                & " Information for " & mGlob.Quotes(mstrVMName) & "...")

            objProcessingDlg.SetProgress(lngCurrentCount, lngMaxCount)

            Dim blnRes As Boolean

            ' The two back ends use different open helpers but the same query. "where 1=2" returns
            ' no rows, so the recordset serves only as a schema to add new records to. The table
            ' name is prefixed by GetSQLTablesPrefixName for the current TimeStamp.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabase_TYPE.Access Then

                blnRes = OpenConnection(objtempCon, strConnString)

                blnRstatus = OpenRecordSet(objRs, "select * from " & _
                        mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & _
                        "tblSnapshotAllInfo where 1=2", objtempCon, _
                        CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else

                blnRes = OpenDBConnectionEx(objtempCon, strConnString)

                blnRstatus = OpenRecordsetEx(objtempCon, objRs, "select * from " & _
                                        mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & _
                                        "tblSnapshotAllInfo where 1=2")

            End If

            ' Nothing is written unless both the connection and the recordset opened. If only the
            ' connection opened, it is still closed below.
            If blnRes Then

                If blnRstatus Then

                    Try

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}",
                                                              mstrTabName, mGlob.Quotes(mstrHostName), vbCrLf, mstrVMName))

                        ' GetInputState reports pending keyboard or mouse input. DoEvents is
                        ' called only then, so the dialog stays responsive without pumping
                        ' messages on every pass.
                        If NativeMethods.GetInputState() <> 0 Then
                            Application.DoEvents()
                        End If

                        ' The order of these Adds fixes the column indexes used when writing
                        ' records: 0 to 3 hold the identity fields, 4 Memory, 5 Processor, 6
                        ' Integration Services and 7 Management Actions. Reordering them would
                        ' send values to the wrong fields.
                        If Not dtConsolidate.Columns.Contains("Domain Name") Then
                            dtConsolidate.Columns.Add("Domain Name", GetType(System.String))
                        End If
                        If Not dtConsolidate.Columns.Contains("Host Name") Then
                            dtConsolidate.Columns.Add("Host Name", GetType(System.String))
                        End If
                        If Not dtConsolidate.Columns.Contains("VM Name") Then
                            dtConsolidate.Columns.Add("VM Name", GetType(System.String))
                        End If
                        If Not dtConsolidate.Columns.Contains("Snapshot Name") Then
                            dtConsolidate.Columns.Add("Snapshot Name", GetType(System.String))
                        End If
                        If Not dtConsolidate.Columns.Contains("Memory") Then
                            dtConsolidate.Columns.Add("Memory", GetType(System.String))
                        End If
                        If Not dtConsolidate.Columns.Contains("Processor") Then
                            dtConsolidate.Columns.Add("Processor", GetType(System.String))
                        End If
                        If Not dtConsolidate.Columns.Contains("Integration Services") Then
                            dtConsolidate.Columns.Add("Integration Services", GetType(System.String))
                        End If
                        If Not dtConsolidate.Columns.Contains("Management Actions") Then
                            dtConsolidate.Columns.Add("Management Actions", GetType(System.String))

                        End If

                        ms = Nothing

                        ' The VM name is the key passed to the snapshot lookup. It also goes into
                        ' each record's VM Name.
                        strVirtsysSettingData = mstrVMName

                        ' Skips collection when the name matches the host itself or when the user
                        ' has cancelled the report. Progress is still advanced afterwards.
                        If (Not String.Equals(strVirtsysSettingData, strHostName, StringComparison.InvariantCultureIgnoreCase) And Not mblnReportCollectionCanceled) Then

                            Dim strVirtualHardDiskCollection() As Management.ManagementBaseObject = Nothing

                            strMediaType = ""

                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}",
                                                              mstrTabName, mGlob.Quotes(mstrHostName), vbCrLf, strVirtsysSettingData))

                            Try


                                ' Fills the array with one WMI object per snapshot. If this
                                ' throws, the error is logged, the array stays Nothing, and the
                                ' Else branch writes a single record with blank snapshot fields.
                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVirtsysSettingData, VurtualSystemSvc, strVirtualHardDiskCollection)

                            Catch ex As Exception

                                Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVirtsysSettingData, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")

                            End Try

                            ' A non-null but empty array writes no records at all. Only Nothing
                            ' reaches the blank-record branch.
                            If Not IsNothing(strVirtualHardDiskCollection) Then

                                For Each strobjectCollectionForHardDisk As Management.ManagementBaseObject In strVirtualHardDiskCollection


                                    ' Resets the per-snapshot outputs. A lookup below that fails
                                    ' or is skipped then leaves reset values instead of the
                                    ' previous snapshot's values.
                                    autoStartAction = ""
                                    autoStopAction = ""
                                    autoStartDelay = TimeSpan.Parse("00000000000000:000000:000")
                                    strManagementActionsVal = ""
                                    TimeSpanAutoStart = ""

                                    ulngMaximumMemory = 0
                                    ulngMinimumMemory = 0
                                    ulngMemory = 0
                                    blnDynamicMemoryEnabled = False

                                    ulngMemoryWeight = 0
                                    ulngMemoryBuffer = 0
                                    strVMSnapshot = ""
                                    cntRow = 0

                                    ' The snapshot's ElementName is its display name. It is the
                                    ' key for each per-snapshot lookup that follows.
                                    strSnapshotName = CStr(strobjectCollectionForHardDisk.Item("ElementName"))

                                    ' Creates row 0 with the identity fields. Every later column
                                    ' layout starts by filling this row.
                                    dtConsolidate.Rows.Add(strDomainName, strHostName, strVirtsysSettingData, strSnapshotName)

                                    ''Getting required data for the Memory Settings for the VM

                                    Try

                                        ' Failures are ignored. The memory lines are then written
                                        ' with the zero and False values set above.
                                        Call HyperVCommonUtilities.VMSummaryInformation.GetSnapshotMemoryInformation(strSnapshotName, VurtualSystemSvc, ulngMaximumMemory, ulngMinimumMemory, ulngMemory, blnDynamicMemoryEnabled, ulngMemoryBuffer, ulngMemoryWeight, strVMSnapshot)

                                    Catch ex As Exception

                                    End Try

                                    ' Management actions are read through a separate scope on the
                                    ' host's virtualization namespace, as VurtualSystemSvc, with the
                                    ' stored credentials only for a remote host. Any failure here is
                                    ' swallowed, leaving the start and stop actions and the delay at
                                    ' their per-snapshot reset values.
                                    Try

                                        ' Builds a second scope from the same namespace path.
                                        ' Unlike the first connection, it sets credentials for any
                                        ' remote host, even when the user name or password is
                                        ' empty.
                                        ms = New Management.ManagementScope(VurtualSystemSvc.Path.Path)
                                        If Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                                            ms.Options.Username = mstrUserName

                                            ms.Options.Password = mstrPassword
                                        End If
                                        ms.Connect()
                                        If ms.IsConnected Then

                                            Call HyperVCommonUtilities.VMSummaryInformation.GetSnapshotManagementActionsForV(strSnapshotName, ms, autoStartAction, autoStartDelay, autoStopAction, strSmartPagingFileLocation, strManagementActionsVal, TimeSpanAutoStart)
                                        End If

                                    Catch ex As Exception

                                    End Try

                                    ' Row 0 always exists here because it was added above, so
                                    ' Startup Memory goes into row 0. The next five memory lines
                                    ' each find no row and add a blank one, which leaves six rows
                                    ' per snapshot.
                                    If ulngMemory.ToString() IsNot Nothing AndAlso cntRow < dtConsolidate.Rows.Count Then
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Startup Memory (MB) =" + ulngMemory.ToString()
                                        cntRow = cntRow + 1
                                    End If
                                    If cntRow < dtConsolidate.Rows.Count Then
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Dynamic Memory Enabled =" & blnDynamicMemoryEnabled
                                        cntRow = cntRow + 1
                                    Else
                                        ' Rows.Add() with no values adds a row whose other cells
                                        ' are DBNull. Those cells become "" when the row is
                                        ' written, because DBNull.ToString() returns an empty
                                        ' string.
                                        dtConsolidate.Rows.Add()
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Dynamic Memory Enabled =" & blnDynamicMemoryEnabled
                                        cntRow = cntRow + 1
                                    End If
                                    If cntRow < dtConsolidate.Rows.Count Then
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Minimum Memory(MB) =" + ulngMinimumMemory.ToString()
                                        cntRow = cntRow + 1
                                    Else
                                        dtConsolidate.Rows.Add()
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Minimum Memory(MB) =" + ulngMinimumMemory.ToString()
                                        cntRow = cntRow + 1
                                    End If
                                    If cntRow < dtConsolidate.Rows.Count Then
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Maximum Memory(MB) =" + ulngMaximumMemory.ToString()
                                        cntRow = cntRow + 1
                                    Else
                                        dtConsolidate.Rows.Add()
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Maximum Memory(MB) =" + ulngMaximumMemory.ToString()
                                        cntRow = cntRow + 1
                                    End If

                                    If cntRow < dtConsolidate.Rows.Count Then
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Memory Buffer =" + ulngMemoryBuffer.ToString()
                                        cntRow = cntRow + 1
                                    Else
                                        dtConsolidate.Rows.Add()
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Memory Buffer =" + ulngMemoryBuffer.ToString()
                                        cntRow = cntRow + 1
                                    End If
                                    If cntRow < dtConsolidate.Rows.Count Then
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Memory Weight =" + ulngMemoryWeight.ToString()
                                        cntRow = cntRow + 1
                                    Else
                                        dtConsolidate.Rows.Add()
                                        dtConsolidate.Rows(cntRow).Item("Memory") = "Memory Weight =" + ulngMemoryWeight.ToString()
                                        cntRow = cntRow + 1
                                    End If

                                    ''Getting required data for the Processor Settings for the VM
                                    If WMIObjectCollection_Query_State(mstrVMName).ToString() = "Running" Then
                                        ushtNumProcessors = 0

                                        ' The processor lookup takes an array of names, so the
                                        ' single snapshot name is wrapped in a one-element array.
                                        snapshotNames = New String() {strSnapshotName}

                                        Call HyperVCommonUtilities.VMSummaryInformation.GetSnapshotProcessInfo(snapshotNames, VurtualSystemSvc, numbases, strAllocationUnits, strProcLimitPercentage, strProcLimitRelative, strProcReserve, strProcWeight, intProcSetting, ushtNumProcessors, ushtLogicalProcessors, strPerformanceCountersVal)
                                        '''''''''' Get IS for VM '''''''''

                                        Call HyperVCommonUtilities.VMSummaryInformation.GetSnapShotIntegration(strSnapshotName, VurtualSystemSvc, strInutOperatingSystemShutdown, strInutTimeSynchronization, strInutData, strInutHeartbeat, strInutBackup)

                                        ' Integration services start again at row 0 and fill rows
                                        ' 0 to 4. These rows already exist from the memory layout,
                                        ' so no rows are added here.
                                        cntRow = 0

                                        If cntRow < dtConsolidate.Rows.Count Then
                                            dtConsolidate.Rows(cntRow).Item("Integration Services") = "Operating system shutdown =" + strInutOperatingSystemShutdown
                                            cntRow = cntRow + 1
                                        Else
                                            dtConsolidate.Rows.Add()
                                            dtConsolidate.Rows(cntRow).Item("Integration Services") = "Operating system shutdown =" + strInutOperatingSystemShutdown
                                            cntRow = cntRow + 1
                                        End If

                                        If cntRow < dtConsolidate.Rows.Count Then
                                            dtConsolidate.Rows(cntRow).Item("Integration Services") = "Time synchronization =" + strInutTimeSynchronization
                                            cntRow = cntRow + 1
                                        Else
                                            dtConsolidate.Rows.Add()
                                            dtConsolidate.Rows(cntRow).Item("Integration Services") = "Time synchronization =" + strInutTimeSynchronization
                                            cntRow = cntRow + 1
                                        End If

                                        If cntRow < dtConsolidate.Rows.Count Then
                                            dtConsolidate.Rows(cntRow).Item("Integration Services") = "Data Exchange =" + strInutData
                                            cntRow = cntRow + 1
                                        Else
                                            dtConsolidate.Rows.Add()
                                            dtConsolidate.Rows(cntRow).Item("Integration Services") = "Data Exchange =" + strInutData
                                            cntRow = cntRow + 1
                                        End If

                                        If cntRow < dtConsolidate.Rows.Count Then
                                            dtConsolidate.Rows(cntRow).Item("Integration Services") = "Heartbeat =" + strInutHeartbeat
                                            cntRow = cntRow + 1
                                        Else
                                            dtConsolidate.Rows.Add()
                                            dtConsolidate.Rows(cntRow).Item("Integration Services") = "Heartbeat =" + strInutHeartbeat
                                            cntRow = cntRow + 1
                                        End If

                                        If cntRow < dtConsolidate.Rows.Count Then
                                            dtConsolidate.Rows(cntRow).Item("Integration Services") = "Backup (Volume snapshot) =" + strInutBackup
                                            cntRow = cntRow + 1
                                        Else
                                            dtConsolidate.Rows.Add()
                                            dtConsolidate.Rows(cntRow).Item("Integration Services") = "Backup (Volume snapshot) =" + strInutBackup
                                            cntRow = cntRow + 1
                                        End If


                                        ' Only the processor count is written, and it goes into
                                        ' row 0. The other values returned by the processor lookup
                                        ' are not shown in the report.
                                        cntRow = 0

                                        If cntRow < dtConsolidate.Rows.Count Then
                                            dtConsolidate.Rows(cntRow).Item("Processor") = "Number of Processors =" + ushtNumProcessors.ToString()
                                            cntRow = cntRow + 1
                                        Else
                                            dtConsolidate.Rows.Add()
                                            dtConsolidate.Rows(cntRow).Item("Processor") = "Number of Processors =" + ushtNumProcessors.ToString()
                                            cntRow = cntRow + 1
                                        End If

                                    End If
                                    ' Management actions fill rows 0 to 3. For a running VM, row 3
                                    ' then holds Maximum Memory, Heartbeat and Smart Paging File
                                    ' Location, with an empty Processor cell.
                                    cntRow = 0

                                    If cntRow < dtConsolidate.Rows.Count Then
                                        dtConsolidate.Rows(cntRow).Item("Management Actions") = "Automatic Start Action =" + autoStartAction
                                        cntRow = cntRow + 1
                                    Else
                                        dtConsolidate.Rows.Add()
                                        dtConsolidate.Rows(cntRow).Item("Management Actions") = "Automatic Start Action =" + autoStartAction
                                        cntRow = cntRow + 1
                                    End If

                                    If cntRow < dtConsolidate.Rows.Count Then
                                        ' The delay is shown in whole seconds. For example, a
                                        ' delay of 1 minute 30 seconds gives TotalSeconds 90 and
                                        ' the text "Automatic Start Delay =90 Seconds". CLng
                                        ' rounds any fractional seconds.
                                        dtConsolidate.Rows(cntRow).Item("Management Actions") = "Automatic Start Delay =" + CLng(autoStartDelay.TotalSeconds).ToString() + " Seconds"
                                        cntRow = cntRow + 1
                                    Else
                                        dtConsolidate.Rows.Add()
                                        dtConsolidate.Rows(cntRow).Item("Management Actions") = "Automatic Start Delay =" + CLng(autoStartDelay.TotalSeconds).ToString() + " Seconds"
                                        cntRow = cntRow + 1
                                    End If
                                    If cntRow < dtConsolidate.Rows.Count Then
                                        dtConsolidate.Rows(cntRow).Item("Management Actions") = "Automatic Stop Action =" + autoStopAction
                                        cntRow = cntRow + 1
                                    Else
                                        dtConsolidate.Rows.Add()
                                        dtConsolidate.Rows(cntRow).Item("Management Actions") = "Automatic Stop Action =" + autoStopAction
                                        cntRow = cntRow + 1
                                    End If

                                    If cntRow < dtConsolidate.Rows.Count Then
                                        dtConsolidate.Rows(cntRow).Item("Management Actions") = "Smart Paging File Location =" + strSmartPagingFileLocation
                                        cntRow = cntRow + 1
                                    Else
                                        dtConsolidate.Rows.Add()
                                        dtConsolidate.Rows(cntRow).Item("Management Actions") = "Smart Paging File Location =" + strSmartPagingFileLocation
                                        cntRow = cntRow + 1
                                    End If

                                    ' Each DataTable row becomes one record. Domain, host, VM,
                                    ' state and snapshot name are repeated on every record, and
                                    ' only the four setting columns differ between rows. Each
                                    ' record gets its own DateTime.Now, so timestamps within one
                                    ' snapshot can differ slightly.
                                    For Each objrow In dtConsolidate.Rows
                                        objRs.AddNew()
                                        objRs("Domain Name") = strDomainName
                                        objRs("Host Name") = strHostName
                                        objRs("VM Name") = strVirtsysSettingData
                                        objRs("State") = WMIObjectCollection_Query_State(mstrVMName).ToString()
                                        objRs("Snapshot Name") = strobjectCollectionForHardDisk.Item("ElementName")
                                        objRs("Memory") = objrow(4).ToString()
                                        objRs("Processor") = objrow(5).ToString()
                                        objRs("Integration Services") = objrow(6).ToString()
                                        objRs("Management Actions") = objrow(7).ToString()
                                        objRs("Status Recorded as on") = System.DateTime.Now
                                        objRs.Update()
                                    Next
                                    ' Clearing the table is required. The row-index logic above
                                    ' assumes the table holds only the current snapshot's rows
                                    ' starting at row 0, and old rows would otherwise be written
                                    ' again.
                                    dtConsolidate.Rows.Clear()
                                Next
                            Else
                                ' Without a snapshot collection, the VM is still recorded once,
                                ' with its state and blank snapshot fields.
                                objRs.AddNew()
                                objRs("Domain Name") = strDomainName
                                objRs("Host Name") = strHostName
                                objRs("VM Name") = strVirtsysSettingData
                                objRs("State") = WMIObjectCollection_Query_State(mstrVMName).ToString()
                                objRs("Snapshot Name") = ""
                                objRs("Memory") = ""
                                objRs("Processor") = ""
                                objRs("Integration Services") = ""
                                objRs("Management Actions") = ""
                                objRs("Status Recorded as on") = System.DateTime.Now
                                objRs.Update()
                            End If

                        End If

                        ' Progress advances even when the VM was skipped or produced no records.
                        lngCurrentCount = (lngCurrentCount + 1)
                        objProcessingDlg.SetProgress(lngCurrentCount, lngMaxCount)
                    Catch ex As Exception

                        ' Any error while building or writing rows is logged here. Execution then
                        ' continues to close the recordset, so records already written stay in the
                        ' table.
                        Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")

                    End Try

                    ' Closes the recordset with the helper that matches the back end that opened
                    ' it.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabase_TYPE.Access Then

                        mGlob.CloseRecordset(objRs)

                    Else

                        mGlob.CloseRecordsetEx(objRs)

                    End If

                End If

                ' The connection is closed only after its recordset.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabase_TYPE.Access Then

                    mGlob.CloseConnection(objtempCon)

                Else

                    mGlob.CloseDBConnectionEx(objtempCon)

                End If

            End If

        Catch ex As Exception

            ' Catches errors from the host checks, the scope connection and the opening of the
            ' database objects.
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")

        Finally

            ' Runs on every exit, including the early Exit Sub returns taken before the recordset
            ' and connection were created. It also runs after the explicit closes above, so the
            ' same objects are passed to the close helpers a second time.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabase_TYPE.Access Then
                CloseRecordset(objRs)
            Else
                CloseRecordsetEx(objRs)
            End If

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabase_TYPE.Access Then
                CloseConnection(objtempCon)
            Else
                CloseDBConnectionEx(objtempCon)
            End If

        End Try

    End Sub

End Class
