Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Hyper_V_Suite_Reporter_DataCom
Imports Xunit

''' <summary>
''' 009's VMSnapshotsInfo collects each tab of the Snapshots report from the lab's Hyper-V
''' hosts (stubs/HyperVLab.xml: hv-lab-01 on root\virtualization, hv-lab-02 on root\virtualization\v2)
''' into the report's tables on the SQL Server stand-in, made by 006's DataHandler, as the suite's
''' reporter calls it: for a domain (scan options 0, 1, 2), a host and a VM. Each run has a database
''' of its own.
''' </summary>
<Collection("SuiteDatabase")>
Public Class SnapshotsTests

    ''' <summary>
    ''' Makes the report's tables, lists the domain's hosts as the reporter does (hv-lab-09 answers ping
    ''' but is not in the lab; hv-lab-99.invalid does not resolve) and runs one tab.
    ''' </summary>
    Private Function Collect(ByVal strTab As String, ByVal strScope As String, Optional ByVal intScan As Short = 0, Optional ByVal strProfile As String = "",
                             Optional ByVal intEnumMode As Integer = 1, Optional ByVal strVM As String = "lab-web01", Optional ByVal intWindow As Integer = 0,
                             Optional ByVal strHostName As String = "hv-lab-02") As String
        ' The GUID in "N" format (32 hex digits, no hyphens) gives each Collect call its own
        ' database name. No run or tab then sees rows that an earlier one wrote.
        Dim strDb As String = "SnapshotsTests" & Guid.NewGuid().ToString("N")
        ' Called without a name, so it only sets the shared connection settings. The next two
        ' assignments and CheckSQLDBTables then act on the database named in strDb.
        UseSqlServerStandIn()
        ' These are shared settings read by the DataHandler call below, so both must be assigned
        ' before CheckSQLDBTables runs.
        ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB
        mGlob.VIRTUALIZATIONSQLDBNAME = strDb
        ' The INSERTs that follow rely on this call having made the VMSnapshotsInfo-prefixed
        ' tables in strDb.
        Call New DataHandler().CheckSQLDBTables("Snapshots")
        ' Each entry is "table host". hv-lab-09 and hv-lab-99.invalid go only into tblADServers,
        ' while hv-lab-01 also goes into tblDomainSummaryHostsList and tblServers. That is why
        ' scan option 1 and the EnumMode 0 run see only hv-lab-01.
        For Each strHost As String In {"tblADServers hv-lab-01", "tblADServers hv-lab-02", "tblADServers hv-lab-09", "tblADServers hv-lab-99.invalid",
                                       "tblDomainSummaryHostsList hv-lab-01", "tblServers hv-lab-01"}
            ' Splitting on the space gives the table suffix and the host. For example, "tblServers
            ' hv-lab-01" becomes INSERT INTO VMSnapshotsInfotblServers with @p0 bound to
            ' 'hv-lab-01'. The empty list that Rows returns for an INSERT is dropped.
            Rows(strDb, "INSERT INTO VMSnapshotsInfo" & strHost.Split(" "c)(0) & " ([Domain Name], [Host Name]) VALUES ('LAB', @p0)", strHost.Split(" "c)(1))
        Next
        ' Profile P1 holds only hv-lab-02 and P2 holds only hv-lab-01. Scan option 2 with P1 must
        ' therefore yield hv-lab-02 rows and nothing from P2's host.
        Rows(strDb, "INSERT INTO VMSnapshotsInfotblProfileComputerList ([Profile Name], [Domain Name], [Host Name]) VALUES ('P1', 'LAB', @p0)", "hv-lab-02")
        Rows(strDb, "INSERT INTO VMSnapshotsInfotblProfileComputerList ([Profile Name], [Domain Name], [Host Name]) VALUES ('P2', 'LAB', @p0)", "hv-lab-01")

        ' At most one of the three IS_RESOURCE flags is True, chosen by strScope; any other scope
        ' string leaves all three False. Each run also gets a new temporary AppPath.
        Dim objReport As New VMSnapshotsInfo With {.AppPath = NewTempFolder(), .EnumMode = intEnumMode, .ConnectAsUser = "LAB\hvadmin", .ConnectAsPassword = "Lab!Pass1",
                                                   .DomainName = "LAB", .HostName = strHostName, .VMName = strVM, .ScheduleVMCollection = Nothing,
                                                   .IS_RESOURCE_DOMAIN = strScope = "domain", .IS_RESOURCE_HOST = strScope = "host", .IS_RESOURCE_VM = strScope = "vm"}
        ' intWindow 0 by default. The cancel test passes 1 so that the progress window is shown.
        ' The database name is returned so callers can query what was written.
        objReport.CollectData("Snapshots", "Snapshots", strTab, strDb, intScan, False, intWindow, strProfile)
        Return strDb
    End Function

    Private Function Rows(ByVal strDb As String, ByVal strQuery As String, Optional ByVal strValue As String = "") As List(Of String)
        Dim lstRows As List(Of String) = SqlRows(strDb, strQuery, strValue)
        lstRows.Sort(StringComparer.Ordinal)
        Return lstRows
    End Function

    ''' <summary>
    ''' Runs the tab for the domain with each scan option, for host hv-lab-02 and for VM lab-web01, and
    ''' compares the rows (strColumns of strTable where strWhere) with the part of astrExpected (the
    ''' domain's rows, each starting with host and VM) that the scope covers.
    ''' </summary>
    Private Sub CheckTab(ByVal strTab As String, ByVal strTable As String, ByVal strColumns As String, ByVal strWhere As String, ByVal astrExpected As String())
        ' Rows is the prefix of the expected rows that a run covers; "" matches every row. Src is
        ' the source recorded in tblStatus: the domain, the host or the VM, depending on scope.
        For Each objRun In {New With {.Scope = "domain", .Scan = 0S, .Profile = "", .Rows = "", .Src = "LAB"},
                            New With {.Scope = "domain", .Scan = 1S, .Profile = "", .Rows = "hv-lab-01|", .Src = "LAB"},
                            New With {.Scope = "domain", .Scan = 2S, .Profile = "P1", .Rows = "hv-lab-02|", .Src = "LAB"},
                            New With {.Scope = "host", .Scan = 0S, .Profile = "", .Rows = "hv-lab-02|", .Src = "hv-lab-02"},
                            New With {.Scope = "vm", .Scan = 0S, .Profile = "", .Rows = "hv-lab-02|lab-web01|", .Src = "lab-web01"}}
            ' Only scope, scan option and profile vary; host hv-lab-02 and VM lab-web01 come from
            ' Collect's defaults.
            Dim strDb As String = Collect(strTab, objRun.Scope, objRun.Scan, objRun.Profile)
            Dim strRun As String = objRun.Scope & " " & objRun.Scan
            ' Each row gets a label such as "domain 1: " so that a failed assertion names its run.
            ' Where keeps the expected array's order, so that array must already be in ordinal
            ' order. For example, the vm run's prefix "hv-lab-02|lab-web01|" keeps the two
            ' lab-web01 rows and drops lab-web02.
            Assert.Equal(astrExpected.Where(Function(r) r.StartsWith(objRun.Rows)).Select(Function(r) strRun & ": " & r),
                         Rows(strDb, "SELECT " & strColumns & " FROM VMSnapshotsInfo" & strTable & If(strWhere = "", "", " WHERE " & strWhere)).Select(Function(r) strRun & ": " & r))
            ' Every run must leave exactly one status row with ReportStatus "D"; the cancel test
            ' expects "C" instead.
            Assert.Equal({objRun.Src & "|" & strTab & "|D"}, Rows(strDb, "SELECT Src, ReportName, ReportStatus FROM VMSnapshotsInfotblStatus"))
            ' Only the full domain scan (empty prefix) reaches hv-lab-99.invalid and logs the bind
            ' failure. Every other run expects an empty error table, and hv-lab-09 never adds an
            ' error row.
            Assert.Equal(If(objRun.Rows = "", {strTab & "|hv-lab-99.invalid|Unable to Bind to computer"}, New String() {}),
                         Rows(strDb, "SELECT ReportName, ErrorItemName, ErrorMessage FROM VMSnapshotsInfotblError"))
        Next
    End Sub

    <Fact>
    Public Sub SummaryListsEachSnapshotAndEachVMWithoutOne()
        ' An empty strWhere adds no WHERE clause. A VM without snapshots (lab-sql01, lab-web02)
        ' appears once, with blank snapshot columns. Convert.ToString turns DBNull into "", so
        ' NULL and empty text compare alike.
        CheckTab("Summary", "tblSnapshotsInfo", "[Host Name], [VM Name], [State], [Snapshot Name], [Snapshot Path]", "",
                 {"hv-lab-01|lab-dc01|Running|lab-dc01 - (1/10/2024 - 10:30:00 AM)|D:\Hyper-V\lab-dc01\Snapshots",
                  "hv-lab-01|lab-sql01|Turned off||",
                  "hv-lab-02|lab-web01|Running|Before patching|D:\Hyper-V\lab-web01\Snapshots",
                  "hv-lab-02|lab-web01|Running|lab-web01 - (1/12/2024 - 8:15:00 AM)|D:\Hyper-V\lab-web01\Snapshots",
                  "hv-lab-02|lab-web02|Saved||"})
        ' The vm scope collects only lab-web01 on hv-lab-02, which includes the "Before patching"
        ' snapshot.
        Dim strDb As String = Collect("Summary", "vm")
        ' The expected instant is written in UTC and converted to this machine's local time, so
        ' the stored value is local. It is parsed with the invariant culture, the same culture
        ' SqlRows formats with.
        Assert.Equal(New DateTimeOffset(2024, 1, 14, 22, 0, 0, TimeSpan.Zero).LocalDateTime,
                     Date.Parse(Rows(strDb, "SELECT [Creation Time] FROM VMSnapshotsInfotblSnapshotsInfo WHERE [Snapshot Name] = @p0", "Before patching").Single(), Globalization.CultureInfo.InvariantCulture))
        ' Scan option 0 with EnumMode 0 asks Active Directory first, which is not there: the look-up is
        ' logged and the hosts already in tblServers are collected.
        strDb = Collect("Summary", "domain", 0, "", 0)
        ' No hv-lab-02 rows are expected: the fallback collects only the host in tblServers.
        Assert.Equal({"hv-lab-01|lab-dc01", "hv-lab-01|lab-sql01"}, Rows(strDb, "SELECT [Host Name], [VM Name] FROM VMSnapshotsInfotblSnapshotsInfo"))
    End Sub

    <Fact>
    Public Sub PermissionsReadOnlyWhatTheAdminShareGives()
        ' The snapshot folders' ACLs (\\host\D$\...) cannot be read here: each host with a snapshot gets
        ' the failure in tblError; a VM without snapshots still gets its row.
        Dim strDb As String = Collect("Permissions", "domain")
        ' One error row for each host that has a snapshot, plus the unresolvable host, in ordinal
        ' order.
        Assert.Equal({"hv-lab-01", "hv-lab-02", "hv-lab-99.invalid"}, Rows(strDb, "SELECT ErrorItemName FROM VMSnapshotsInfotblError"))
        Assert.Equal({"Unable to Bind to computer"}, Rows(strDb, "SELECT ErrorMessage FROM VMSnapshotsInfotblError WHERE ErrorItemName = @p0", "hv-lab-99.invalid"))
        ' lab-web02 has no snapshots, so no folder ACL is read for it.
        strDb = Collect("Permissions", "vm", strVM:="lab-web02")
        ' Six columns are selected; the last three stay blank for a VM without snapshots.
        Assert.Equal({"hv-lab-02|lab-web02|Saved|||"}, Rows(strDb, "SELECT [Host Name], [VM Name], [State], [Snapshot Name], [Snapshot Path], [Permission] FROM VMSnapshotsInfotblSnapshotsACLInfo"))
        ' The missing ACL read still ends in status "D" for the VM.
        Assert.Equal({"lab-web02|Permissions|D"}, Rows(strDb, "SELECT Src, ReportName, ReportStatus FROM VMSnapshotsInfotblStatus"))
    End Sub

    <Fact>
    Public Sub MemoryGivesEachSnapshotsMemorySettings()
        ' The expected unit text differs by host: "MegaBytes" on hv-lab-01 and "MB" on hv-lab-02.
        ' VMs without snapshots leave all seven value columns blank.
        CheckTab("Memory", "tblSnapshotMemoryInfo", "[Host Name], [VM Name], [Snapshot Name], [Startup Memory], [Dynamic Memory Enabled], [Minimum Memory], [Maximum Memory], [Memory Buffer], [Memory Weight]", "",
                 {"hv-lab-01|lab-dc01|lab-dc01 - (1/10/2024 - 10:30:00 AM)|2048 MegaBytes|True|1024 MegaBytes|4096 MegaBytes|20 MegaBytes|5000",
                  "hv-lab-01|lab-sql01|||||||",
                  "hv-lab-02|lab-web01|Before patching|4096 MB|True|2048 MB|8192 MB|20 MB|5000",
                  "hv-lab-02|lab-web01|lab-web01 - (1/12/2024 - 8:15:00 AM)|2048 MB|True|1024 MB|4096 MB|20 MB|5000",
                  "hv-lab-02|lab-web02|||||||"})
    End Sub

    <Fact>
    Public Sub NetworkGivesEachSnapshotsAdapterSwitchAndPortSettings()
        ' hv-lab-01's snapshot fills only Adapter and Connection; the five port settings appear
        ' only in hv-lab-02's rows.
        CheckTab("Network", "tblSnapshotNetworkInfo", "[Host Name], [VM Name], [Snapshot Name], [Adapter], [Connection], [MAC Address Spoofing], [DHCP Guard], [Router Guard], [Port Mirroring Mode], [NIC Teaming]", "",
                 {"hv-lab-01|lab-dc01|lab-dc01 - (1/10/2024 - 10:30:00 AM)|Network Adapter|Lab External|||||",
                  "hv-lab-01|lab-sql01||||||||",
                  "hv-lab-02|lab-web01|Before patching|Network Adapter|Lab External|Off|On|On|None|Off",
                  "hv-lab-02|lab-web01|lab-web01 - (1/12/2024 - 8:15:00 AM)|Network Adapter|Lab External|Off|Off|Off|None|Off",
                  "hv-lab-02|lab-web02||||||||"})
    End Sub

    <Fact>
    Public Sub ProcessorSavesARowForEachSnapshotOfARunningVM()
        ' The snapshot-less VMs, one turned off and one saved, still get one row each, with every
        ' value column blank.
        CheckTab("Processor", "tblSnapshotProcessorInfo", "[Host Name], [VM Name], [Snapshot Name], [Number of Processors], [Virtual machine limit (Percentage)], [Virtual machine reserve (Percentage)], [Relative weight]", "",
                 {"hv-lab-01|lab-dc01|lab-dc01 - (1/10/2024 - 10:30:00 AM)|1|100|0|100",
                  "hv-lab-01|lab-sql01|||||",
                  "hv-lab-02|lab-web01|Before patching|2|100|0|100",
                  "hv-lab-02|lab-web01|lab-web01 - (1/12/2024 - 8:15:00 AM)|2|100|0|100",
                  "hv-lab-02|lab-web02|||||"})
    End Sub

    <Fact>
    Public Sub ReplicationGivesTheReplicatedVMsState()
        ' Windows Server 2008 R2 (hv-lab-01) has no replication: its snapshot row stays blank. A VM
        ' without snapshots gets a blank row, not the values of the VM read before it.
        CheckTab("Replication", "tblSnapshotReplicationInfo", "[Host Name], [VM Name], [Snapshot Name], [Replication Type], [Replication State], [Replication Health], [Current Primary Server], [Current Replica Server]", "",
                 {"hv-lab-01|lab-dc01|lab-dc01 - (1/10/2024 - 10:30:00 AM)|||||",
                  "hv-lab-01|lab-sql01||||||",
                  "hv-lab-02|lab-web01|Before patching|Primary|Replicating|Normal|hv-lab-02.lab.local|hv-replica.lab.local",
                  "hv-lab-02|lab-web01|lab-web01 - (1/12/2024 - 8:15:00 AM)|Primary|Replicating|Normal|hv-lab-02.lab.local|hv-replica.lab.local",
                  "hv-lab-02|lab-web02||||||"})
    End Sub

    <Fact>
    Public Sub IntegrationServicesGivesEachSnapshotsComponents()
        ' lab-web01's two snapshots differ in Time synchronization, so the values are read per
        ' snapshot, not once per VM.
        CheckTab("Integration Services", "tblSnapshotIntegrationInfo", "[Host Name], [VM Name], [Snapshot Name], [Operating system shutdown], [Time synchronization], [Data Exchange], [Heartbeat], [Backup (Volume snapshot)]", "",
                 {"hv-lab-01|lab-dc01|lab-dc01 - (1/10/2024 - 10:30:00 AM)|Enabled|Enabled|Enabled|Enabled|Enabled",
                  "hv-lab-01|lab-sql01||||||",
                  "hv-lab-02|lab-web01|Before patching|Enabled|Disabled|Enabled|Enabled|Enabled",
                  "hv-lab-02|lab-web01|lab-web01 - (1/12/2024 - 8:15:00 AM)|Enabled|Enabled|Enabled|Enabled|Enabled",
                  "hv-lab-02|lab-web02||||||"})
    End Sub

    <Fact>
    Public Sub ManagementActionsGivesStartAndStopActionsOnBothNamespaces()
        ' VMs without snapshots still carry "0 Seconds" as start delay, while their other columns
        ' stay blank. Smart Paging File Location is blank on hv-lab-01.
        CheckTab("Management Actions", "tblSnapshotManagementInfo", "[Host Name], [VM Name], [Snapshot Name], [Automatic Start Action], [Automatic Start Delay], [Automatic Stop Action], [Smart Paging File Location]", "",
                 {"hv-lab-01|lab-dc01|lab-dc01 - (1/10/2024 - 10:30:00 AM)|Start|30 Seconds|ShutDown|",
                  "hv-lab-01|lab-sql01|||0 Seconds||",
                  "hv-lab-02|lab-web01|Before patching|StartIfRunning|90 Seconds|ShutDown|D:\Hyper-V\lab-web01",
                  "hv-lab-02|lab-web01|lab-web01 - (1/12/2024 - 8:15:00 AM)|StartIfRunning|90 Seconds|ShutDown|D:\Hyper-V\lab-web01",
                  "hv-lab-02|lab-web02|||0 Seconds||"})
    End Sub

    ''' <summary>
    ''' The WHERE [Memory] LIKE 'Startup%' filter keeps one detail row per snapshot. A VM without
    ''' snapshots has no such row, so it is absent from the expected rows.
    ''' </summary>
    <Fact>
    Public Sub ShowAllGivesSixDetailRowsPerSnapshot()
        ' The first detail row of each snapshot; the management actions come from the host's own namespace.
        CheckTab("Show All", "tblSnapshotAllInfo", "[Host Name], [VM Name], [Snapshot Name], [State], [Memory], [Processor], [Integration Services], [Management Actions]", "[Memory] LIKE 'Startup%'",
                 {"hv-lab-01|lab-dc01|lab-dc01 - (1/10/2024 - 10:30:00 AM)|Running|Startup Memory (MB) =2048|Number of Processors =1|Operating system shutdown =Enabled|Automatic Start Action =Start",
                  "hv-lab-02|lab-web01|Before patching|Running|Startup Memory (MB) =4096|Number of Processors =2|Operating system shutdown =Enabled|Automatic Start Action =StartIfRunning",
                  "hv-lab-02|lab-web01|lab-web01 - (1/12/2024 - 8:15:00 AM)|Running|Startup Memory (MB) =2048|Number of Processors =2|Operating system shutdown =Enabled|Automatic Start Action =StartIfRunning"})
        Dim strDb As String = Collect("Show All", "host")
        ' hv-lab-02 has two snapshots × 6 detail rows, plus one row with a blank name for
        ' lab-web02, so 13 rows in total. The NULL or empty group reads as "" and sorts last as
        ' "|1".
        Assert.Equal({"Before patching|6", "lab-web01 - (1/12/2024 - 8:15:00 AM)|6", "|1"},
                     Rows(strDb, "SELECT [Snapshot Name], COUNT(*) FROM VMSnapshotsInfotblSnapshotAllInfo GROUP BY [Snapshot Name]"))
    End Sub

    <Fact>
    Public Sub AVMOfAHostWithoutHyperVGetsNoRow()
        ' hv-lab-09 answers ping but runs no Hyper-V.
        For Each strTab As String In {"Summary|tblSnapshotsInfo", "Permissions|tblSnapshotsACLInfo", "Memory|tblSnapshotMemoryInfo", "Network|tblSnapshotNetworkInfo",
                                      "Processor|tblSnapshotProcessorInfo", "Replication|tblSnapshotReplicationInfo", "Integration Services|tblSnapshotIntegrationInfo",
                                      "Management Actions|tblSnapshotManagementInfo", "Show All|tblSnapshotAllInfo"}
            ' The VM is looked up on hv-lab-09 instead of the default host; each entry's text
            ' before '|' is the tab and the text after it is the table suffix.
            Dim strDb As String = Collect(strTab.Split("|"c)(0), "vm", strHostName:="hv-lab-09")
            ' The label names the failing tab; every tab must leave its table empty.
            Assert.Equal(New String() {}, Rows(strDb, "SELECT [Host Name] FROM VMSnapshotsInfo" & strTab.Split("|"c)(1)).Select(Function(r) strTab & ": " & r))
        Next
    End Sub

    <Fact>
    Public Sub CancelInTheProgressWindowRecordsCancelledStatus()
        ' With a client window the progress window is shown; its Cancel stops the collection between hosts.
        Dim tmrCancel As New System.Windows.Forms.Timer With {.Interval = 10}
        ' A WinForms timer ticks only while this thread pumps messages. It therefore fires during
        ' Collect only while the progress window runs a message loop.
        AddHandler tmrCancel.Tick, Sub()
                                       For Each frm As Form In Application.OpenForms
                                           ' Only enabled buttons labelled "Cancel" among each
                                           ' open form's direct controls are clicked. The timer is
                                           ' stopped so that later ticks don't click again.
                                           For Each btn As Button In frm.Controls.OfType(Of Button)().Where(Function(b) b.Text = "Cancel" AndAlso b.Enabled)
                                               btn.PerformClick()
                                               tmrCancel.Stop()
                                           Next
                                       Next
                                   End Sub
        tmrCancel.Start()
        ' intWindow 1 makes the collector show the progress window that the timer cancels.
        Dim strDb As String = Collect("Summary", "domain", intWindow:=1)
        tmrCancel.Dispose()
        ' The collector closes the window before it records the status.
        Dim lstStatus As List(Of String) = Nothing
        ' The status row is polled up to 100 times, 100 ms apart (about 10 seconds), stopping at
        ' the first non-empty read.
        For intTry As Integer = 1 To 100
            lstStatus = Rows(strDb, "SELECT Src, ReportName, ReportStatus FROM VMSnapshotsInfotblStatus")
            If lstStatus.Count > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' A cancelled domain run records source LAB with status "C" rather than "D".
        Assert.Equal({"LAB|Summary|C"}, lstStatus)
    End Sub
End Class
