' Collects Hyper-V snapshot settings for each host listed in a report database table for the
' current domain, and appends them as records to a snapshot table in the same database.
' GetSnapshotsAllInfo opens a read-only host query and an insert-only recordset. For each host it
' checks reachability, connects to the host's virtualization WMI namespace and reads a map of VM
' names to state text. For each snapshot of each VM it gathers memory, processor,
' integration-service and management-action values. These are laid out in a scratch DataTable, one
' setting per row and one category per column, and every table row becomes one inserted record.
Option Strict Off
Option Explicit On
Imports Hyper_V_Suite_Common
Imports System.Management
Imports System.Windows.Forms

Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    'This procedure collects Snapshots Configuration related information.
    Private Sub GetSnapshotsAllInfo(ByVal intScanOption As Int16, ByVal strReportDBName As String)
        ' intScanOption chooses which host list is read (0, 1 or 2 below), and strReportDBName
        ' names the database that is both queried and written. Many of the locals declared below
        ' are reset per host, per VM or per snapshot inside the loops rather than only here.
        Dim strEntityName As String
        Dim strDBTableName As String = String.Empty
        Dim intRecordCount As Integer
        Dim strDomainName As String
        Dim intCurrentCount As Integer
        Dim strFilter As String
        Dim strSummaryMessage As String
        Dim objReportConnectionStatus As ConRMgrConstants
        Dim objReportConnection As Object = Nothing
        Dim objReportRecordSet As Object = Nothing
        Dim objQueryConnection As Object = Nothing
        Dim objQueryRecordSet As Object = Nothing
        Dim varServerName As String
        Dim blnReportConnectionOpen As Boolean = False
        Dim blnReportRecordSetOpen As Boolean = False
        Dim blnQueryConnectionOpen As Boolean = False
        Dim blnQueryRecordSetOpen As Boolean = False
        Dim strVMName As String = String.Empty
        Dim strVMRunningWindowsVersion As String = String.Empty
        Dim strOperatingSystemVersion As String = String.Empty
        Dim SnapshotName As String = String.Empty
        Dim strAutomaticStartAction As String = String.Empty
        Dim AutomaticStartDelay As TimeSpan
        Dim strAutomaticStopAction As String = String.Empty
        Dim strSmartPagingFileLocation As String = String.Empty
        Dim strAutomaticSnapshotAction As String = String.Empty
        Dim strStandbyImageRecorded As String = String.Empty
        Dim blnDynamicMemoryEnabled As Boolean
        ' The memory values are filled by reference through the per-snapshot memory lookup. They
        ' are reset to zero or False before each snapshot, so a lookup that fails reports zeros
        ' rather than the previous snapshot's numbers.
        Dim lngMemoryBuffer As UInt32 = 0
        Dim lngMemoryWeight As UInt32 = 0
        Dim lngMinimumMemory As ULong = 0
        Dim lngStartupMemory As ULong = 0
        Dim lngMaximumMemory As ULong = 0
        Dim strSnapshotStartTime As String = String.Empty
        Dim strAutomaticSnapshotStartTime As String = String.Empty
        Dim arrSnapshotProcessorInfo As String() = Nothing
        Dim strSnapshotsConfig As String = String.Empty
        Dim strInstanceID As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim strCPULimit As String = String.Empty
        Dim strCPUReservation As String = String.Empty
        Dim strHostRelativeWeight As String = String.Empty
        Dim intSnapshotCollectionType As Integer = 0
        Dim intNumberOfProcessors As UInt16 = 0
        Dim intSmartPagingState As UInt16 = 0
        Dim OperatingSystemshutdown As String = String.Empty
        Dim TimeSynchronization As String = String.Empty
        Dim DataExchange As String = String.Empty
        Dim HeartBeat As String = String.Empty
        Dim BackupVolumeSnapshot As String = String.Empty
        ' One DataTable serves the whole run. Its eight columns are added on the first host and
        ' kept, and its rows are rebuilt for every snapshot. The order of the column Adds fixes
        ' the positional indexes read at insert time: Memory is 4, Processor 5, Integration
        ' Services 6 and Management Actions 7.
        Dim CollectionDataTable As New DataTable
        Dim intCount As Integer = 0
        ' This starting dictionary is replaced for each host by the VM state lookup. Its keys are
        ' VM names and its values are state text, which is compared with "Running" further down.
        Dim SnapshotsInformationDictionary As New Dictionary(Of String, String)
        Dim objVMDetailsDictionary As Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails)
        Dim objQuery As ManagementPath
        Dim lngResult As Long
        Dim objReportWMIService As ManagementScope
        Dim objWMIService As ManagementScope
        Dim objobjVM As ManagementBaseObject
        ' Holds the snapshot objects of one VM. It is set back to Nothing before each VM's lookup,
        ' so a lookup that throws does not reuse the previous VM's list.
        Dim objVMSnapshot As ManagementBaseObject() = Nothing

        Try
            objReportConnectionStatus = ConRMgrConstants.ConMGRConnectionStatusNotConnected
            ' The domain condition applies to every scan option. Option 2 extends it with a
            ' profile condition joined by AND.
            strFilter = "[Domain Name] = " & Hyper_V_Suite_Common.Quotes(mstrDomainName)
            ' Setting details based on the Reporting type selected

            If intScanOption = 0 Then
                ' With scan option 0, EnumMode 0 first calls GetComputersInDomain for this domain
                ' and then reads the servers table. Any other EnumMode reads the AD servers table
                ' as it stands.
                If EnumMode = 0 Then
                    HyperVCommonReports.GetComputersInDomain(mstrDomainName, strReportDBName, "Snapshots", TimeStamp)
                    strEntityName = strReportDBName
                    strDBTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strEntityName = strReportDBName
                    strDBTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf intScanOption = 1 Then
                ' Option 1 reads the domain summary hosts list, filtered by domain only.
                strEntityName = strReportDBName
                strDBTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf intScanOption = 2 Then
                strEntityName = strReportDBName
                strDBTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                ' The filter becomes the domain test followed by " AND [Profile Name] = " and the
                ' quoted scan profile name. The count and the query below both use this combined
                ' filter.
                strFilter = strFilter & " AND [Profile Name] = " & Hyper_V_Suite_Common.Quotes(mstrScanProfileName)
            End If

            ' An intScanOption other than 0, 1 or 2 leaves strDBTableName empty, so this statement
            ' then has no table name. The same table name and filter are also passed to
            ' GetRecordCount below.
            strSummaryMessage = "SELECT * from " & strDBTableName & " WHERE " & strFilter

            ' The returned count becomes the progress maximum. Progress then advances by one per
            ' host record, whether that host succeeds or fails.
            intRecordCount = HyperVCommonReports.GetRecordCount(strDBTableName, strReportDBName, "Snapshots", strFilter)
            objProcessingDlg.SetMaxProgressBarValue(intRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Hyper_V_Suite_Common.Quotes(mstrDomainName) & "...")

            ' intCurrentCount is still 0 here, so the bar starts empty before the first host.
            objProcessingDlg.SetProgress(intCurrentCount, intRecordCount)
            'Open a connection to the database
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' BackEndDatabase 0 uses OpenConnection and OpenRecordSet with explicit ADO cursor
                ' settings, and any other value uses the Ex variants. The close calls after the
                ' loop follow the same split, so each object is closed by the same family that
                ' opened it.
                blnReportConnectionOpen = Hyper_V_Suite_Common.OpenConnection(objReportConnection, strReportDBName)
                ' The condition 1=2 matches no rows, so this recordset holds only the table's
                ' columns and is used purely to append records with AddNew and Update. It is
                ' forward-only with optimistic locking on a client cursor.
                blnReportRecordSetOpen = Hyper_V_Suite_Common.OpenRecordSet(objReportRecordSet, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotAllInfo where 1=2", objReportConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                ' A second connection is opened so the read-only host query does not share a
                ' connection with the recordset that receives inserts.
                blnQueryConnectionOpen = Hyper_V_Suite_Common.OpenConnection(objQueryConnection, strReportDBName)
                ' The host query is opened forward-only and read-only, which matches the single
                ' pass with MoveNext below.
                blnQueryRecordSetOpen = Hyper_V_Suite_Common.OpenRecordSet(objQueryRecordSet, strSummaryMessage, objQueryConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnReportConnectionOpen = Hyper_V_Suite_Common.OpenDBConnectionEx(objReportConnection, strReportDBName)
                blnReportRecordSetOpen = Hyper_V_Suite_Common.OpenRecordsetEx(objReportConnection, objReportRecordSet, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotAllInfo where 1=2")

                blnQueryConnectionOpen = Hyper_V_Suite_Common.OpenDBConnectionEx(objQueryConnection, strReportDBName)
                blnQueryRecordSetOpen = Hyper_V_Suite_Common.OpenRecordsetEx(objQueryConnection, objQueryRecordSet, strSummaryMessage)
            End If

            'Iterate through the host records
            If blnReportConnectionOpen Then
                ' Each nested check guards the work that needs that object. After the loop, the
                ' closing steps unwind in reverse order and close only what these flags report as
                ' opened.
                If blnReportRecordSetOpen Then
                    If blnQueryConnectionOpen Then
                        If blnQueryRecordSetOpen Then
                            ' Both conditions are tested again before every host. A cancel
                            ' therefore takes effect only after the current host, with all its VMs
                            ' and snapshots, has finished.
                            While Not mblnReportCollectionCanceled And Not objQueryRecordSet.EOF
                                Try
                                    ' GetInputState returns nonzero when input is waiting. Only
                                    ' then does DoEvents run, which lets the progress dialog
                                    ' repaint and respond while this long loop runs.
                                    If GetInputState() <> 0 Then Application.DoEvents()

                                    ' The Contains checks make column setup happen once. On the
                                    ' first host all eight columns are added in this order, and on
                                    ' later hosts every Add is skipped.
                                    If Not CollectionDataTable.Columns.Contains("Domain Name") Then CollectionDataTable.Columns.Add("Domain Name", GetType(String))
                                    If Not CollectionDataTable.Columns.Contains("Host Name") Then CollectionDataTable.Columns.Add("Host Name", GetType(String))
                                    If Not CollectionDataTable.Columns.Contains("VM Name") Then CollectionDataTable.Columns.Add("VM Name", GetType(String))
                                    If Not CollectionDataTable.Columns.Contains("Snapshot Name") Then CollectionDataTable.Columns.Add("Snapshot Name", GetType(String))
                                    If Not CollectionDataTable.Columns.Contains("Memory") Then CollectionDataTable.Columns.Add("Memory", GetType(String))
                                    If Not CollectionDataTable.Columns.Contains("Processor") Then CollectionDataTable.Columns.Add("Processor", GetType(String))
                                    If Not CollectionDataTable.Columns.Contains("Integration Services") Then CollectionDataTable.Columns.Add("Integration Services", GetType(String))
                                    If Not CollectionDataTable.Columns.Contains("Management Actions") Then CollectionDataTable.Columns.Add("Management Actions", GetType(String))

                                    ' Per-host WMI objects start empty on each pass, so nothing
                                    ' from the previous host carries over if this one fails early.
                                    objReportWMIService = Nothing
                                    objQuery = Nothing
                                    objWMIService = Nothing
                                    objVMDetailsDictionary = Nothing

                                    ' Host and domain come from the current query row. The records
                                    ' written use this row's domain, while the filter and the
                                    ' progress text use mstrDomainName.
                                    varServerName = objQueryRecordSet("Host Name").Value
                                    strDomainName = objQueryRecordSet("Domain Name").Value

                                    ' The progress text shows the host being processed on a second
                                    ' line under the domain message.
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Hyper_V_Suite_Common.Quotes(mstrDomainName), vbNewLine, varServerName))

                                    ' lngResult is cleared before the ping, so the code passed to
                                    ' SetErrorInfo on a failed ping is the one IsHostPinging
                                    ' produced for this host.
                                    lngResult = 0
                                    If HyperVCommonReports.IsHostPinging(varServerName, lngResult) Then
                                        ' A host that answers the ping but fails this check is
                                        ' skipped without any report record and without an error
                                        ' entry.
                                        If HyperVCommonReports.IsHostingComputerSystem(varServerName, mstrUserName, mstrPassword, strDomainName) Then
                                            strOperatingSystemVersion = HyperVCommonReports.GetWindowsVersion(varServerName, mstrUserName, mstrPassword)
                                            strOperatingSystemVersion = HyperVCommonReports.GetWindowsVersion(varServerName, mstrUserName, mstrPassword)
                                            ' The version prefix chooses the WMI namespace. For
                                            ' example, "6.1.7601" selects root\virtualization,
                                            ' "10.0.17763" selects root\virtualization\v2, and a
                                            ' value such as "6.10" would also match the "6.1"
                                            ' prefix.
                                            If strOperatingSystemVersion.StartsWith("6.0") Or strOperatingSystemVersion.StartsWith("6.1") Then
                                                objReportWMIService = New System.Management.ManagementScope("\\" & varServerName & "\root\virtualization")
                                            Else
                                                objReportWMIService = New System.Management.ManagementScope("\\" & varServerName & "\root\virtualization\v2")
                                            End If

                                            ' Credentials are attached only when both the user
                                            ' name and the password are non-empty and the host is
                                            ' not this machine, since WMI rejects credentials on
                                            ' local connections. The name comparison ignores case
                                            ' but is exact, so a host stored as a fully qualified
                                            ' name does not match MachineName.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not varServerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objReportWMIService.Options.Username = mstrUserName
                                                objReportWMIService.Options.Password = mstrPassword
                                            End If

                                            ' Connect throws when it cannot bind. The exception
                                            ' lands in the per-host Catch below, which records an
                                            ' error for this host and moves on.
                                            objReportWMIService.Connect()

                                            If objReportWMIService.IsConnected Then
                                                ' GetVMState is given the host's version string, and
                                                ' its result maps VM names to state text. A result
                                                ' that is Nothing or empty means no records are
                                                ' written for this host.
                                                SnapshotsInformationDictionary = HyperVCommonReports.GetVMState(varServerName, mstrUserName, mstrPassword, strOperatingSystemVersion, "", Nothing)

                                                If Not SnapshotsInformationDictionary Is Nothing Then
                                                    If SnapshotsInformationDictionary.Count > 0 Then
                                                        For Each objDictionaryEntry As KeyValuePair(Of String, String) In SnapshotsInformationDictionary
                                                            strVMName = objDictionaryEntry.Key
                                                            ' An entry whose key equals the host name, ignoring
                                                            ' case, is skipped, so only the other entries
                                                            ' produce records.
                                                            If Not String.Equals(strVMName, varServerName, StringComparison.InvariantCultureIgnoreCase) Then
                                                                objVMSnapshot = Nothing
                                                                strVMRunningWindowsVersion = ""
                                                                Try
                                                                    ' The snapshot list is returned through
                                                                    ' objVMSnapshot by reference. A thrown error is
                                                                    ' logged with the VM name, and unless the call
                                                                    ' assigned the variable before failing, it keeps the
                                                                    ' Nothing set above and reaches the placeholder
                                                                    ' branch.
                                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objReportWMIService, objVMSnapshot)
                                                                Catch ex As Exception
                                                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                                End Try

                                                                ' A non-Nothing list produces six records per
                                                                ' snapshot. Nothing produces one placeholder record
                                                                ' for the VM. An empty but non-Nothing array writes
                                                                ' no record for that VM.
                                                                If Not IsNothing(objVMSnapshot) Then
                                                                    For Each objobjVM In objVMSnapshot
                                                                        ' Every value shown in the Management Actions and
                                                                        ' Memory columns is reset here, so a lookup that
                                                                        ' fails for this snapshot shows these defaults
                                                                        ' instead of the previous snapshot's values.
                                                                        strAutomaticStartAction = ""
                                                                        strAutomaticStopAction = ""
                                                                        strSmartPagingFileLocation = ""
                                                                        ' The start delay is reset as well. A failed
                                                                        ' management-actions lookup therefore reports this
                                                                        ' reset value in the Automatic Start Delay record.
                                                                        AutomaticStartDelay = TimeSpan.Parse("00000000000000:000000:000")
                                                                        strAutomaticSnapshotAction = ""
                                                                        strStandbyImageRecorded = ""
                                                                        lngMaximumMemory = 0
                                                                        lngMinimumMemory = 0
                                                                        lngStartupMemory = 0
                                                                        blnDynamicMemoryEnabled = False
                                                                        lngMemoryWeight = 0
                                                                        lngMemoryBuffer = 0
                                                                        strSnapshotStartTime = ""
                                                                        intCount = 0

                                                                        ' The snapshot's ElementName is the key passed to
                                                                        ' every lookup below, and it is also written as the
                                                                        ' Snapshot Name of each record.
                                                                        SnapshotName = objobjVM.Item("ElementName")
                                                                        ' Only this first row carries the domain, host, VM
                                                                        ' and snapshot names, and rows appended later leave
                                                                        ' them empty. This is harmless because the insert
                                                                        ' loop takes those values from the variables, not
                                                                        ' from the row. The previous snapshot's rows are
                                                                        ' cleared first, also when it failed part-way; the
                                                                        ' columns are kept.
                                                                        CollectionDataTable.Rows.Clear()
                                                                        ' After this Add the table holds exactly one row, so
                                                                        ' the intCount positions used below address rows
                                                                        ' counted from the top.
                                                                        CollectionDataTable.Rows.Add(strDomainName, varServerName, strVMName, SnapshotName)

                                                                        Try
                                                                            ' A memory lookup failure is swallowed here. The
                                                                            ' memory values keep their reset defaults, giving
                                                                            ' text such as "Minimum Memory(MB) =0" and "Dynamic
                                                                            ' Memory Enabled =False".
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetSnapshotMemoryInformation(SnapshotName, objReportWMIService, lngMaximumMemory, lngMinimumMemory, lngStartupMemory, blnDynamicMemoryEnabled, lngMemoryBuffer, lngMemoryWeight, strSnapshotStartTime)
                                                                        Catch ex As Exception
                                                                        End Try

                                                                        Try
                                                                            ' This scope points at the host's virtualization
                                                                            ' namespace, as objReportWMIService does. Any error
                                                                            ' while connecting or reading is swallowed, and the
                                                                            ' start, stop and snapshot action values then keep
                                                                            ' their reset defaults.
                                                                            objWMIService = New Management.ManagementScope(objReportWMIService.Path.Path)
                                                                            ' Unlike the first scope, this one sets credentials
                                                                            ' for any host that is not this machine, without
                                                                            ' testing whether they are empty.
                                                                            If Not varServerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                                                objWMIService.Options.Username = mstrUserName
                                                                                objWMIService.Options.Password = mstrPassword
                                                                            End If

                                                                            ' A failed Connect throws, and the Catch just below
                                                                            ' swallows it, so only the management actions are
                                                                            ' lost for this snapshot.
                                                                            objWMIService.Connect()
                                                                            If objWMIService.IsConnected Then

                                                                                ' Start action, start delay, stop action and smart
                                                                                ' paging location come back by reference and are
                                                                                ' written to the Management Actions column further
                                                                                ' down.
                                                                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotManagementActionsForV(SnapshotName, objWMIService, strAutomaticStartAction, AutomaticStartDelay, strAutomaticStopAction, strSmartPagingFileLocation, strAutomaticSnapshotAction, strStandbyImageRecorded)

                                                                            End If
                                                                        Catch ex As Exception

                                                                        End Try

                                                                        ' Startup memory lands in row 0, the row added
                                                                        ' above, because intCount is 0 and the table has one
                                                                        ' row at this point.
                                                                        If Not lngStartupMemory.ToString Is Nothing Then
                                                                            If intCount < CollectionDataTable.Rows.Count Then
                                                                                CollectionDataTable.Rows(intCount).Item("Memory") = "Startup Memory (MB) =" & lngStartupMemory.ToString
                                                                                intCount = intCount + 1
                                                                            End If
                                                                        End If
                                                                        ' Each block fills the next row's Memory cell and
                                                                        ' appends a row once intCount has reached the row
                                                                        ' count. Starting from one row, Dynamic adds row 1,
                                                                        ' Minimum row 2, Maximum row 3, Buffer row 4 and
                                                                        ' Weight row 5, so the memory section always leaves
                                                                        ' six rows.
                                                                        If intCount < CollectionDataTable.Rows.Count Then
                                                                            ' Concatenating the Boolean yields "True" or "False"
                                                                            ' after the equals sign.
                                                                            CollectionDataTable.Rows(intCount).Item("Memory") = "Dynamic Memory Enabled =" & blnDynamicMemoryEnabled
                                                                            intCount = intCount + 1
                                                                        Else
                                                                            CollectionDataTable.Rows.Add()
                                                                            CollectionDataTable.Rows(intCount).Item("Memory") = "Dynamic Memory Enabled =" & blnDynamicMemoryEnabled
                                                                            intCount = intCount + 1
                                                                        End If
                                                                        If intCount < CollectionDataTable.Rows.Count Then
                                                                            CollectionDataTable.Rows(intCount).Item("Memory") = "Minimum Memory(MB) =" & lngMinimumMemory.ToString
                                                                            intCount = intCount + 1
                                                                        Else
                                                                            CollectionDataTable.Rows.Add()
                                                                            CollectionDataTable.Rows(intCount).Item("Memory") = "Minimum Memory(MB) =" & lngMinimumMemory.ToString
                                                                            intCount = intCount + 1
                                                                        End If
                                                                        If intCount < CollectionDataTable.Rows.Count Then
                                                                            CollectionDataTable.Rows(intCount).Item("Memory") = "Maximum Memory(MB) =" & lngMaximumMemory.ToString
                                                                            intCount = intCount + 1
                                                                        Else
                                                                            CollectionDataTable.Rows.Add()
                                                                            CollectionDataTable.Rows(intCount).Item("Memory") = "Maximum Memory(MB) =" & lngMaximumMemory.ToString
                                                                            intCount = intCount + 1
                                                                        End If
                                                                        If intCount < CollectionDataTable.Rows.Count Then
                                                                            ' Buffer and weight are written as the plain numbers
                                                                            ' the memory lookup returned, with no unit.
                                                                            CollectionDataTable.Rows(intCount).Item("Memory") = "Memory Buffer =" & lngMemoryBuffer.ToString
                                                                            intCount = intCount + 1
                                                                        Else
                                                                            CollectionDataTable.Rows.Add()
                                                                            CollectionDataTable.Rows(intCount).Item("Memory") = "Memory Buffer =" & lngMemoryBuffer.ToString
                                                                            intCount = intCount + 1
                                                                        End If
                                                                        If intCount < CollectionDataTable.Rows.Count Then
                                                                            CollectionDataTable.Rows(intCount).Item("Memory") = "Memory Weight =" & lngMemoryWeight.ToString
                                                                            intCount = intCount + 1
                                                                        Else
                                                                            CollectionDataTable.Rows.Add()
                                                                            CollectionDataTable.Rows(intCount).Item("Memory") = "Memory Weight =" & lngMemoryWeight.ToString
                                                                            intCount = intCount + 1
                                                                        End If

                                                                        ' Only entries whose state text equals "Running" get
                                                                        ' processor and integration-service values. For the
                                                                        ' others, these two columns stay DBNull in all six
                                                                        ' rows and are written as empty text.
                                                                        If objDictionaryEntry.Value = "Running" Then
                                                                            intNumberOfProcessors = 0

                                                                            ' The processor call takes an array, so the single
                                                                            ' snapshot name is wrapped in a one-element array.
                                                                            Dim VMStatusArray As String() = {SnapshotName}
                                                                            arrSnapshotProcessorInfo = VMStatusArray

                                                                            ' Exceptions from this call and the next are not
                                                                            ' caught here. They reach the per-host Catch, which
                                                                            ' records an error and skips the remaining snapshots
                                                                            ' and VMs of this host. Records already updated stay
                                                                            ' in the table.
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetSnapshotProcessInfo(arrSnapshotProcessorInfo, objReportWMIService, strSnapshotsConfig, strInstanceID, strGuestOperatingSystem, strCPULimit, strCPUReservation, strHostRelativeWeight, intSnapshotCollectionType, intNumberOfProcessors, intSmartPagingState, strAutomaticSnapshotStartTime)

                                                                            HyperVCommonUtilities.VMSummaryInformation.GetSnapShotIntegration(SnapshotName, objReportWMIService, OperatingSystemshutdown, TimeSynchronization, DataExchange, HeartBeat, BackupVolumeSnapshot)

                                                                            ' intCount goes back to 0 so integration services
                                                                            ' fill from the top. With six rows already present,
                                                                            ' the five values land in rows 0 to 4 and the Add
                                                                            ' branches are not reached.
                                                                            intCount = 0

                                                                            If intCount < CollectionDataTable.Rows.Count Then
                                                                                CollectionDataTable.Rows(intCount).Item("Integration Services") = "Operating system shutdown =" & OperatingSystemshutdown
                                                                                intCount = intCount + 1
                                                                            Else
                                                                                CollectionDataTable.Rows.Add()
                                                                                CollectionDataTable.Rows(intCount).Item("Integration Services") = "Operating system shutdown =" & OperatingSystemshutdown
                                                                                intCount = intCount + 1
                                                                            End If
                                                                            If intCount < CollectionDataTable.Rows.Count Then
                                                                                CollectionDataTable.Rows(intCount).Item("Integration Services") = "Time synchronization =" & TimeSynchronization
                                                                                intCount = intCount + 1
                                                                            Else
                                                                                CollectionDataTable.Rows.Add()
                                                                                CollectionDataTable.Rows(intCount).Item("Integration Services") = "Time synchronization =" & TimeSynchronization
                                                                                intCount = intCount + 1
                                                                            End If
                                                                            If intCount < CollectionDataTable.Rows.Count Then
                                                                                CollectionDataTable.Rows(intCount).Item("Integration Services") = "Data Exchange =" & DataExchange
                                                                                intCount = intCount + 1
                                                                            Else
                                                                                CollectionDataTable.Rows.Add()
                                                                                CollectionDataTable.Rows(intCount).Item("Integration Services") = "Data Exchange =" & DataExchange
                                                                                intCount = intCount + 1
                                                                            End If
                                                                            If intCount < CollectionDataTable.Rows.Count Then
                                                                                CollectionDataTable.Rows(intCount).Item("Integration Services") = "Heartbeat =" & HeartBeat
                                                                                intCount = intCount + 1
                                                                            Else
                                                                                CollectionDataTable.Rows.Add()
                                                                                CollectionDataTable.Rows(intCount).Item("Integration Services") = "Heartbeat =" & HeartBeat
                                                                                intCount = intCount + 1
                                                                            End If
                                                                            If intCount < CollectionDataTable.Rows.Count Then
                                                                                CollectionDataTable.Rows(intCount).Item("Integration Services") = "Backup (Volume snapshot) =" & BackupVolumeSnapshot
                                                                                intCount = intCount + 1
                                                                            Else
                                                                                CollectionDataTable.Rows.Add()
                                                                                CollectionDataTable.Rows(intCount).Item("Integration Services") = "Backup (Volume snapshot) =" & BackupVolumeSnapshot
                                                                                intCount = intCount + 1
                                                                            End If

                                                                            ' The processor count is written only to row 0. Rows
                                                                            ' 1 to 5 keep an empty Processor cell.
                                                                            intCount = 0
                                                                            If intCount < CollectionDataTable.Rows.Count Then
                                                                                CollectionDataTable.Rows(intCount).Item("Processor") = "Number of Processors =" & intNumberOfProcessors.ToString
                                                                                intCount = intCount + 1
                                                                            Else
                                                                                CollectionDataTable.Rows.Add()
                                                                                CollectionDataTable.Rows(intCount).Item("Processor") = "Number of Processors =" & intNumberOfProcessors.ToString
                                                                                intCount = intCount + 1
                                                                            End If
                                                                        End If

                                                                        ' Management actions run for every snapshot, running
                                                                        ' or not, and fill rows 0 to 3. Their cells in rows
                                                                        ' 4 and 5 stay empty.
                                                                        intCount = 0

                                                                        If intCount < CollectionDataTable.Rows.Count Then
                                                                            CollectionDataTable.Rows(intCount).Item("Management Actions") = "Automatic Start Action =" & strAutomaticStartAction
                                                                            intCount = intCount + 1
                                                                        Else
                                                                            CollectionDataTable.Rows.Add()
                                                                            CollectionDataTable.Rows(intCount).Item("Management Actions") = "Automatic Start Action =" & strAutomaticStartAction
                                                                            intCount = intCount + 1
                                                                        End If
                                                                        If intCount < CollectionDataTable.Rows.Count Then
                                                                            ' TotalSeconds is a Double, and CLng rounds to the
                                                                            ' nearest whole number with halves going to the even
                                                                            ' value. So 90.5 seconds is written as "90 Seconds"
                                                                            ' and 91.5 as "92 Seconds".
                                                                            CollectionDataTable.Rows(intCount).Item("Management Actions") = "Automatic Start Delay =" & CLng(AutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                                                                            intCount = intCount + 1
                                                                        Else
                                                                            CollectionDataTable.Rows.Add()
                                                                            CollectionDataTable.Rows(intCount).Item("Management Actions") = "Automatic Start Delay =" & CLng(AutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                                                                            intCount = intCount + 1
                                                                        End If
                                                                        If intCount < CollectionDataTable.Rows.Count Then
                                                                            CollectionDataTable.Rows(intCount).Item("Management Actions") = "Automatic Stop Action =" & strAutomaticStopAction
                                                                            intCount = intCount + 1
                                                                        Else
                                                                            CollectionDataTable.Rows.Add()
                                                                            CollectionDataTable.Rows(intCount).Item("Management Actions") = "Automatic Stop Action =" & strAutomaticStopAction
                                                                            intCount = intCount + 1
                                                                        End If
                                                                        If intCount < CollectionDataTable.Rows.Count Then
                                                                            CollectionDataTable.Rows(intCount).Item("Management Actions") = "Smart Paging File Location =" & strSmartPagingFileLocation
                                                                            intCount = intCount + 1
                                                                        Else
                                                                            CollectionDataTable.Rows.Add()
                                                                            CollectionDataTable.Rows(intCount).Item("Management Actions") = "Smart Paging File Location =" & strSmartPagingFileLocation
                                                                            intCount = intCount + 1
                                                                        End If
                                                                        ' Each DataTable row becomes one record. Record 0
                                                                        ' carries startup memory, the processor count and OS
                                                                        ' shutdown status when running, and the automatic
                                                                        ' start action. Record 5 carries only memory weight.
                                                                        For Each Row As DataRow In CollectionDataTable.Rows
                                                                            objReportRecordSet.AddNew()
                                                                            objReportRecordSet.Item("Domain Name") = strDomainName
                                                                            objReportRecordSet.Item("Host Name") = varServerName
                                                                            objReportRecordSet.Item("VM Name") = strVMName
                                                                            ' State is the VM's text from the state map and is
                                                                            ' repeated on every record of that VM.
                                                                            objReportRecordSet.Item("State") = objDictionaryEntry.Value

                                                                            objReportRecordSet.Item("Snapshot Name") = objobjVM.Item("ElementName")
                                                                            ' Cells are read by position, so reordering the
                                                                            ' column Adds above would shift them. DBNull cells
                                                                            ' turn into empty text through ToString.
                                                                            objReportRecordSet.Item("Memory") = Row(4).ToString
                                                                            objReportRecordSet.Item("Processor") = Row(5).ToString
                                                                            objReportRecordSet.Item("Integration Services") = Row(6).ToString
                                                                            objReportRecordSet.Item("Management Actions") = Row(7).ToString

                                                                            ' Each record takes DateTime.Now when it is written,
                                                                            ' so the six records of one snapshot can differ
                                                                            ' slightly in time.
                                                                            objReportRecordSet.Item("Status Recorded as on") = DateTime.Now
                                                                            ' Update saves each record as soon as it is filled,
                                                                            ' rather than batching a snapshot's records.
                                                                            objReportRecordSet.Update()
                                                                        Next
                                                                    Next
                                                                Else
                                                                    ' A placeholder record keeps the VM visible in the
                                                                    ' report with its state when no snapshot list was
                                                                    ' obtained. Every snapshot-related field is left
                                                                    ' empty.
                                                                    objReportRecordSet.AddNew()
                                                                    objReportRecordSet.Item("Domain Name") = strDomainName
                                                                    objReportRecordSet.Item("Host Name") = varServerName
                                                                    objReportRecordSet.Item("VM Name") = strVMName
                                                                    objReportRecordSet.Item("State") = objDictionaryEntry.Value

                                                                    objReportRecordSet.Item("Snapshot Name") = ""
                                                                    objReportRecordSet.Item("Memory") = ""
                                                                    objReportRecordSet.Item("Processor") = ""

                                                                    objReportRecordSet.Item("Integration Services") = ""
                                                                    objReportRecordSet.Item("Management Actions") = ""

                                                                    objReportRecordSet.Item("Status Recorded as on") = DateTime.Now
                                                                    objReportRecordSet.Update()
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If

                                    Else
                                        ' A host that does not answer the ping gets an error entry
                                        ' holding the code that IsHostPinging returned through
                                        ' lngResult.
                                        HyperVCommonReports.SetErrorInfo(strReportDBName, varServerName, mstrTabName, mstrTabName, lngResult, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any exception raised for this host is recorded with the Err
                                    ' number and description, which VB sets from the caught
                                    ' exception. The loop then continues with the next host.
                                    HyperVCommonReports.SetErrorInfo(strReportDBName, varServerName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                End Try
                                ' The counter and MoveNext sit outside the Try, so a failing host
                                ' still advances the loop instead of being read again.
                                intCurrentCount = intCurrentCount + 1
                                objProcessingDlg.SetProgress(intCurrentCount, intRecordCount)
                                'Move to next record
                                objQueryRecordSet.MoveNext()
                            End While


                            If ADConnectionManager.BackEndDatabase = 0 Then

                                ' The host query recordset is closed only when it was opened,
                                ' using the same family that opened it.
                                Hyper_V_Suite_Common.CloseRecordset(objQueryRecordSet, True)
                            Else
                                Hyper_V_Suite_Common.CloseRecordsetEx(objQueryRecordSet)
                            End If
                        End If
                        'Close the connection to the database
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            ' The query connection is closed here whenever it was opened on this
                            ' path, even if its recordset failed to open.
                            Hyper_V_Suite_Common.CloseConnection(objQueryConnection)
                        Else
                            Hyper_V_Suite_Common.CloseDBConnectionEx(objQueryConnection)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' The insert recordset is closed after the loop and after the query
                        ' objects, still inside its own open check.
                        Hyper_V_Suite_Common.CloseRecordset(objReportRecordSet, True)
                    Else
                        Hyper_V_Suite_Common.CloseRecordsetEx(objReportRecordSet)
                    End If

                ElseIf blnQueryConnectionOpen Then
                    ' This branch runs when the insert recordset failed to open but the query
                    ' connection did open, so that connection is still closed.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        Hyper_V_Suite_Common.CloseConnection(objQueryConnection)
                    Else
                        Hyper_V_Suite_Common.CloseDBConnectionEx(objQueryConnection)
                    End If
                End If
                'Close the connection to the database
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' The insert connection is closed last, for every path where it was opened.
                    Hyper_V_Suite_Common.CloseConnection(objReportConnection)
                Else
                    Hyper_V_Suite_Common.CloseDBConnectionEx(objReportConnection)
                End If
            End If
        Catch ex As Exception
            ' Failures outside the per-host loop, such as in counting or opening, are only logged.
            ' No error entry is written for them in the report.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
        End Try
    End Sub

End Class
