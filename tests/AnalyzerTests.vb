Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Xunit

''' <summary>
''' 006's DataHandler makes and names the suite database on the SQL Server stand-in
''' (port SQLSTUB_PORT, default 14330), and 005's VMMonitor queries and collects into it. Each test
''' works in a database of its own.
''' </summary>
<Collection("SuiteDatabase")>
Public Class AnalyzerTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets a new name. The
    ''' "N" format gives hex digits only, which lets the name go straight into the bracketed and
    ''' quoted SQL text below.
    ''' </summary>
    Private ReadOnly m_DbName As String = "AnalyzerTests" & Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' mGlob and ADConnectionManager hold shared settings, so every test resets them here. Tests in
    ''' the same xUnit collection run one after another, so these settings are not changed under a
    ''' running test.
    ''' </summary>
    Public Sub New()
        UseSqlServerStandIn()
        ' In SingleDB mode, SingleSQLDbName maps the resources to VIRTUALIZATIONSQLDBNAME, which
        ' is the name set on the next line.
        ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB
        mGlob.VIRTUALIZATIONSQLDBNAME = m_DbName
        ' The processor test turns the host and VM flags on. Clearing all three starts each test
        ' at domain scope.
        mGlob.IsSchedule = False
        mGlob.IS_RESOURCE_DOMAIN = False
        mGlob.IS_RESOURCE_HOST = False
        mGlob.IS_RESOURCE_VM = False
    End Sub

    ''' <summary>
    ''' Runs the query in the test's database, or in strDb when given ("master" for CREATE DATABASE
    ''' and sys.databases). The assertions read each row as its fields joined by "|". Statements
    ''' that return no rows go through here as well.
    ''' </summary>
    Private Function Rows(ByVal strQuery As String, Optional ByVal strDb As String = Nothing) As List(Of String)
        Return SqlRows(If(strDb, m_DbName), strQuery)
    End Function

    ''' <summary>
    ''' Sorted by name, so the lists from the first and second runs at 276 compare equal only if no
    ''' object was added or dropped.
    ''' </summary>
    Private Function TableNames() As List(Of String)
        Return Rows("Select name From sys.objects Order By name")
    End Function

    <Fact>
    Public Sub CheckSQLDBTablesCreatesTheSuiteDatabaseAndLeavesItOnTheSecondRun()
        Dim objHandler As New DataHandler
        ' DomainList comes first: in a database that exists already, its upgrade makes MainDBtblHosts,
        ' and an existing MainDB table keeps the rest of the MainDB set from being created.
        ' Filter, on the database that exists by then, takes the upgrade path that seeds the settings.
        Dim astrResources As String() = {"DomainList", "Schedule", "MonitorSchedule", "Snapshots", "Filter"}
        ' On the first pass the database does not exist yet; creating it is asserted at 263.
        For Each strResource As String In astrResources
            objHandler.CheckSQLDBTables(strResource)
        Next
        Dim lstTables As List(Of String) = TableNames()
        ' sys.databases is read from master, because the name is checked at server level.
        Assert.Equal({m_DbName}, Rows("Select name From sys.databases Where name = '" & m_DbName & "'", "master"))
        For Each strTable As String In {"InfotblScheduleTaskDetails", "InfotblHostsCredential", "InfotblFilter", "MonitorInfotblScheduleMain", "MonitorInfotblScheduleTaskDetails",
                                        "MonitorInfotblHostsCredential", "MonitorInfotblScheduleInterval", "MonitorInfotblSelectedCounters", "MainDBtblDomains", "MainDBtblHosts",
                                        "VMSnapshotsInfotblSnapshotsInfo", "VMSnapshotsInfotblError", "VMSnapshotsInfotblADServers"}
            Assert.Contains(strTable, lstTables)
        Next
        ' The settings tables are seeded once.
        Assert.Equal({"Y"}, Rows("Select [ShowTips] From [InfotblTipSetting]"))
        Assert.Equal(5, Rows("Select * From [InfotblCustomPropertySettings]").Count)

        ' The second run must add no object and seed nothing again: the tip row stays single and
        ' the property rows stay at 5.
        For Each strResource As String In astrResources
            objHandler.CheckSQLDBTables(strResource)
        Next
        Assert.Equal(lstTables, TableNames())
        Assert.Equal({"Y"}, Rows("Select [ShowTips] From [InfotblTipSetting]"))
        Assert.Equal(5, Rows("Select * From [InfotblCustomPropertySettings]").Count)
    End Sub

    <Fact>
    Public Sub CheckSQLDBTablesUpgradesAnOlderDomainListInsteadOfCreatingIt()
        ' The database and the old domain tables are made by hand before any DataHandler call, so
        ' CheckSQLDBTables finds an existing DomainList and takes its upgrade path.
        Rows("CREATE DATABASE [" & m_DbName & "]", "master")
        ' The older schema has no IsHost column.
        Rows("Create Table [MainDBtblADDomains] ([Domain Name] nvarchar(255), [Forest Name] nvarchar(100))")
        Rows("Create Table [MainDBtblADServers] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255))")

        Call New DataHandler().CheckSQLDBTables("DomainList")

        ' Only MainDBtblHosts is added; the two old tables are kept, not recreated.
        Assert.Equal({"MainDBtblADDomains", "MainDBtblADServers", "MainDBtblHosts"}, TableNames())
        ' These selects name IsHost, so they check that the upgrade added the column to both
        ' tables; their rows are not read.
        Rows("Select [IsHost] From [MainDBtblADDomains]")
        Rows("Select [IsHost] From [MainDBtblADServers]")
    End Sub

    <Fact>
    Public Sub ResourceNamesMapToTheDatabasesAndTablesThatTheOtherPartsUse()
        ' DbName appends file names to GStr_Path as given, hence the trailing "/". GstrTaskName
        ' becomes the prefix of the collector file, as in "Nightly_HyperVCollector.lst".
        Dim objHandler As New DataHandler With {.GStr_Path = "/data/", .GstrTaskName = "Nightly"}
        For Each strResource As String In {"MonitorSchedule", "DataCollector", "PerformanceReports", "Schedule", "Processor"}
            Assert.Equal(m_DbName, objHandler.SingleSQLDbName(strResource))
        Next
        ' A resource outside the mapped set gives an empty name.
        Assert.Equal("", objHandler.SingleSQLDbName("Applications"))
        Assert.Equal("/data/ScheduleMonitor.lst", objHandler.DbName("MonitorSchedule"))
        Assert.Equal("/data/Nightly_HyperVCollector.lst", objHandler.DbName("DataCollector"))
        Assert.Equal("/data/HyperVInfo.src", objHandler.DbName("Filter"))
        Assert.Equal("MonitorInfo", objHandler.GetTableResName("MonitorSchedule"))
        Assert.Equal("Info", objHandler.GetTableResName("Schedule"))
        Assert.Equal("VMProcessorInfo", objHandler.GetTableResName("Processor"))
        ' CollectionKey takes the part of the tab after "Processor-", so "Processor-NUMA Topology"
        ' gives "NUMA Topology".
        objHandler.GStr_Tab = "Processor-NUMA Topology"
        Assert.Equal("NUMA Topology", objHandler.CollectionKey())
        ' StorePerComputer appends "-" and the machine name to the database name. The constructor
        ' puts SingleDB back for the next test.
        ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.StorePerComputer
        Assert.Equal(m_DbName & "-" & Environment.MachineName, objHandler.SingleSQLDbName("MonitorSchedule"))
    End Sub

    ''' <summary>
    ''' Keeps field 1 (the second field) of each "|"-joined row, which the assertions expect to be
    ''' the VM name.
    ''' </summary>
    Private Function VMNames(ByVal strQuery As String) As List(Of String)
        Return Rows(strQuery).ConvertAll(Function(r) r.Split("|"c)(1))
    End Function

    <Fact>
    Public Sub ProcessorTabQueriesReturnTheRowsStoredForTheirScope()
        ' GStr_Domain scopes the queries: the row of domain OTHER inserted below never appears in
        ' the results.
        Dim objHandler As New DataHandler With {.GStr_Domain = "LAB", .Gstr_TableTimeStamp = ""}
        objHandler.CheckSQLDBTables("Processor")
        ' The Schedule set is created because the filter and custom view rows below are inserted
        ' into its tables.
        objHandler.CheckSQLDBTables("Schedule")
        Rows("Insert Into [VMProcessorInfotblProcessorInfo] ([Domain Name], [Host Name], [VM Name], [State]) Values ('LAB', 'hv-lab-01', 'lab-dc01', 'Running'), " &
             "('LAB', 'hv-lab-01', 'lab-sql01', 'Off'), ('LAB', 'hv-lab-02', 'lab-web01', 'Running'), ('OTHER', 'hv-x', 'vm-x', 'Running')")
        Rows("Insert Into [VMProcessorInfotblNUMATopology] ([Domain Name], [Host Name], [VM Name], [MaxNumaNodesPerSocket]) Values ('LAB', 'hv-lab-01', 'lab-dc01', '1')")
        Rows("Insert Into [VMProcessorInfotblConfiguration] ([Domain Name], [Host Name], [VM Name], [Processor Compatibility]) Values ('LAB', 'hv-lab-02', 'lab-web01', 'False')")
        Dim objMonitor As New Hyper_V_Suite_Monitor_Analyzer.VMMonitor With {.GObj_DataHandler = objHandler}
        Assert.Equal({"Summary"}, objMonitor.Categories)

        objHandler.GStr_Tab = "Processor-Summary"
        Assert.Equal({"[VMProcessorInfotblProcessorInfo]"}, objMonitor.Tables)
        ' vm-x is left out because it belongs to domain OTHER, not LAB.
        Assert.Equal({"lab-dc01", "lab-sql01", "lab-web01"}, VMNames(objMonitor.DefaultQuery))
        ' The user's saved filter of the tab, on the host.
        Rows("Insert Into [InfotblFilter] ([RLevel], [Domain Name], [Host Name], [STab], [Sno], [Conditions]) Values ('Host', 'LAB', 'hv-lab-01', 'Processor-Summary', 1, '[State] = ''Running''')")
        objHandler.GStr_Host = "hv-lab-01"
        mGlob.IS_RESOURCE_HOST = True
        Assert.True(objMonitor.IsFiltered)
        ' With the host flag on, Query adds the saved condition and the host. lab-sql01 is Off and
        ' lab-web01 is on hv-lab-02, so only lab-dc01 is left.
        Assert.Equal({"lab-dc01"}, VMNames(objMonitor.Query))
        ' A VM, with the user's own columns.
        Rows("Insert Into [InfotblCustomView] ([RLevel], [Domain Name], [Host Name], [STab], [SFields]) Values ('VM', 'LAB', 'hv-lab-01', 'Processor-Summary', '[Host Name], [VM Name], [State]')")
        ' The host flag is cleared before the VM flag is set, so the VM level is the one that
        ' applies.
        mGlob.IS_RESOURCE_HOST = False
        mGlob.IS_RESOURCE_VM = True
        objHandler.GstrVM = "lab-dc01"
        ' At VM level the custom view's SFields replace the default columns, so the row has
        ' exactly those three fields.
        Assert.Equal({"hv-lab-01|lab-dc01|Running"}, Rows(objMonitor.Query))

        objHandler.GStr_Tab = "Processor-NUMA Topology"
        ' Each category has its own table, and DefaultQuery returns only the VMs with a row in
        ' that table.
        Assert.Equal({"[VMProcessorInfotblNUMATopology]"}, objMonitor.Tables)
        Assert.Equal({"lab-dc01"}, VMNames(objMonitor.DefaultQuery))
        objHandler.GStr_Tab = "Processor-Configuration"
        Assert.Equal({"lab-web01"}, VMNames(objMonitor.DefaultQuery))
        Assert.Contains("[Processor Compatibility]", objMonitor.Fields)
    End Sub

    <Fact>
    Public Sub CollectDataofPerformanceCounterStoresTheHostsCountersInTheTasksCollectorTable()
        Rows("CREATE DATABASE [" & m_DbName & "]", "master")
        ' The table name is "CollectorInfo", then the task name, then "_tblHostMonitorMemory". The
        ' counter name is a column of its own.
        Rows("Create Table [CollectorInfoNightly_tblHostMonitorMemory] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Instance Name] nvarchar(255), [Counter Category] nvarchar(255), [Time Stamped Recorded] DateTime, [Available MBytes] Float)")
        Dim objMonitor As New Hyper_V_Suite_Monitor_Analyzer.VMMonitor With {.GObj_DataHandler = New DataHandler}

        ' The counter path is "\\host\category\counter"; the dictionary maps the category "Memory"
        ' to the name "Host Memory".
        objMonitor.CollectDataofPerformanceCounter("Nightly", "LAB", "hv-lab-02", "LAB\hvadmin", "Lab!Pass1", New List(Of String) From {"lab-web01"},
                                                   New List(Of String) From {"\\hv-lab-02\Memory\Available MBytes"}, New List(Of CounterInstance),
                                                   New Dictionary(Of String, String) From {{"Memory", "Host Memory"}}, New List(Of String))

        ' One row is stored for the host. The category is stored as "Memory", and the counter's
        ' value goes into the column named after the counter.
        Assert.Equal({"LAB|hv-lab-02|Memory|20480"}, Rows("Select [Domain Name], [Host Name], [Counter Category], [Available MBytes] From [CollectorInfoNightly_tblHostMonitorMemory]"))
    End Sub
End Class
