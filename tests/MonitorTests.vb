Imports System.Data.SqlClient
Imports System.IO
Imports Hyper_V_Suite_Common
Imports Xunit

''' <summary>
''' 008's VMMonitor collects the counters and VM summaries of the lab's Hyper-V hosts
''' (stubs/HyperVLab.xml, through the PowerShell and WMI stand-ins) into the task's collector tables
''' on the SQL Server stand-in (port SQLSTUB_PORT, default 14330), called as 005's VMMonitor calls it.
''' Each test works in a database of its own.
''' </summary>
<Collection("SuiteDatabase")>
Public Class MonitorTests
    Private Const TASK As String = "Nightly"
    Private Const DOMAIN As String = "LAB"
    Private Const USER As String = "LAB\hvadmin"
    Private Const PASSWORD As String = "Lab!Pass1"
    Private ReadOnly m_DbName As String = "MonitorTests" & Guid.NewGuid().ToString("N")
    Private ReadOnly m_LogFile As String = Path.Combine(NewTempFolder(), "Suite.Log")

    ''' <summary>Report name, counter object, counter name, as a task's counter selection holds them.</summary>
    Private Shared ReadOnly Selection As String(,) = {
        {"Host Memory", "Memory", "Available MBytes"}, {"Host Processor", "Processor", "% Processor Time"},
        {"Host Network", "Network Interface", "Bytes Total/sec"}, {"Host Storage", "PhysicalDisk", "% Disk Time"},
        {"Host Storage", "PhysicalDisk", "Avg. Disk sec/Read"}, {"VM Memory", "Hyper-V Dynamic Memory VM", "Physical Memory"},
        {"VM Memory", "Hyper-V Dynamic Memory VM", "Average Pressure"}, {"VM Processor", "Hyper-V Hypervisor Virtual Processor", "% Guest Run Time"},
        {"VM Network", "Hyper-V Virtual Network Adapter", "Bytes/sec"}, {"VM Storage", "Hyper-V Virtual Storage Device", "Read Bytes/sec"}}

    Private Shared ReadOnly SummaryColumns As String() = {"CPU Usage %", "Start Up Memory (MB)", "Minimum Memory (MB)", "Maximum Memory (MB)",
                                                          "Assigned Memory (MB)", "Memory Demand (MB)", "Current Disk Size (GB)", "Maximum Disk Size (GB)"}

    Public Sub New()
        UseSqlServerStandIn()
        Rows("CREATE DATABASE [" & m_DbName & "]", "master")
        ' The collector tables of the task: one counter column per selected counter, dots removed.
        For Each strReport As String In {"Host Memory", "Host Processor", "Host Network", "Host Storage", "VM Memory", "VM Processor", "VM Network", "VM Storage"}
            Dim strColumns As String = "[Domain Name] nvarchar(255), [Host Name] nvarchar(255), " & If(strReport.StartsWith("VM"), "[VM Name] nvarchar(255), ", "") &
                                       "[Instance Name] nvarchar(255), [Counter Category] nvarchar(255), [Time Stamped Recorded] DateTime"
            For i As Integer = 0 To Selection.GetLength(0) - 1
                If Selection(i, 0) = strReport Then strColumns &= ", [" & Selection(i, 2).Replace(".", "") & "] Float"
            Next
            Rows("Create Table [CollectorInfo" & TASK & "_tbl" & strReport.Replace("Host ", "HostMonitor").Replace("VM ", "VMMonitor") & "] (" & strColumns & ")")
        Next
        Rows("Create Table [CollectorInfo" & TASK & "_tblVMSummaryMonitor] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [Hard Disk Name] nvarchar(255), [" &
             String.Join("] Float, [", SummaryColumns) & "] Float, [Time Stamped Recorded] DateTime)")
    End Sub

    Private Function Rows(ByVal strQuery As String, Optional ByVal strDb As String = Nothing) As List(Of String)
        Return SqlRows(If(strDb, m_DbName), strQuery)
    End Function

    Private Function Collected(ByVal strTable As String, ByVal strColumns As String) As List(Of String)
        Return Rows("Select [Domain Name], [Host Name], " & strColumns & " From [CollectorInfo" & TASK & "_" & strTable & "] Order By [Host Name], " & strColumns)
    End Function

    ''' <summary>
    ''' As 003 hands a host's selection to 005's CollectDataofPerformanceCounter and 005 to
    ''' CollectPerformanceCounterforHost, with a new VMMonitor for each host.
    ''' </summary>
    Private Sub CollectHost(ByVal strHost As String, ByVal lstVMs As List(Of String), Optional ByVal astrSummary As String() = Nothing)
        Dim lstPaths As New List(Of String)
        Dim lstInstances As New List(Of CounterInstance)
        Dim dctCategories As New Dictionary(Of String, String)
        For i As Integer = 0 To Selection.GetLength(0) - 1
            Dim strPath As String = "\" & Selection(i, 1) & If(Selection(i, 0) = "Host Memory", "", "(*)") & "\" & Selection(i, 2)
            lstPaths.Add(strPath)
            lstInstances.Add(New CounterInstance With {.CounterPath = strPath, .CounterCategory = Selection(i, 0), .CounterVariable = Selection(i, 2), .CounterName = Selection(i, 1)})
            If Not dctCategories.ContainsKey(Selection(i, 1)) Then dctCategories.Add(Selection(i, 1), Selection(i, 0))
        Next
        Dim objMonitor As New Hyper_V_Suite_Monitor_DataCom.VMMonitor With {.ErrorLogFilePath = m_LogFile}
        objMonitor.CollectPerformanceCounterforHost(TASK, DOMAIN, m_DbName, strHost, USER, PASSWORD, lstVMs, lstPaths, lstInstances, dctCategories, New List(Of String)(If(astrSummary, SummaryColumns)))
    End Sub

    <Fact>
    Public Sub CollectPerformanceCounterforHostStoresTheLabHostsCountersAndVMSummaries()
        CollectHost("hv-lab-01", New List(Of String) From {"lab-dc01", "lab-sql01"})
        CollectHost("hv-lab-02", New List(Of String) From {"lab-web01", "lab-web02"})
        CollectHost("hv-lab-09", New List(Of String) From {"lab-app01"})

        Assert.Equal({"LAB|hv-lab-01||Memory|9216", "LAB|hv-lab-02||Memory|20480"},
                     Collected("tblHostMonitorMemory", "[Instance Name], [Counter Category], [Available MBytes]"))
        Assert.Equal({"LAB|hv-lab-01|0|21.5", "LAB|hv-lab-01|_total|18.25", "LAB|hv-lab-02|0|30", "LAB|hv-lab-02|_total|27.5"},
                     Collected("tblHostMonitorProcessor", "[Instance Name], [% Processor Time]"))
        Assert.Equal({"LAB|hv-lab-01|intel[r] 82574l gigabit network connection|15360", "LAB|hv-lab-02|broadcom netxtreme gigabit ethernet|51200"},
                     Collected("tblHostMonitorNetwork", "[Instance Name], [Bytes Total/sec]"))
        Assert.Equal({"LAB|hv-lab-01|0 c:|4.5|", "LAB|hv-lab-02|1 d:|11.5|0.006"},
                     Collected("tblHostMonitorStorage", "[Instance Name], [% Disk Time], [Avg Disk sec/Read]"))
        Assert.Equal({"LAB|hv-lab-01|lab-dc01|lab-dc01|2048|72", "LAB|hv-lab-02|lab-web01|lab-web01|4096|81"},
                     Collected("tblVMMonitorMemory", "[VM Name], [Instance Name], [Physical Memory], [Average Pressure]"))
        Assert.Equal({"LAB|hv-lab-01|lab-dc01|lab-dc01:hv vp 0|6.5", "LAB|hv-lab-01|lab-dc01|lab-dc01:hv vp 1|4.25",
                      "LAB|hv-lab-02|lab-web01|lab-web01:hv vp 0|22", "LAB|hv-lab-02|lab-web01|lab-web01:hv vp 1|18.5"},
                     Collected("tblVMMonitorProcessor", "[VM Name], [Instance Name], [% Guest Run Time]"))
        Assert.Equal({"LAB|hv-lab-01|lab-dc01|4096", "LAB|hv-lab-02|lab-web01|8192"},
                     Collected("tblVMMonitorNetwork", "[VM Name], [Bytes/sec]"))
        Assert.Equal({"LAB|hv-lab-01|lab-dc01|d:-hyper-v-lab-dc01-lab-dc01.vhd|20480", "LAB|hv-lab-02|lab-web01|d:-hyper-v-lab-web01-lab-web01.vhdx|40960"},
                     Collected("tblVMMonitorStorage", "[VM Name], [Instance Name], [Read Bytes/sec]"))
        ' Memory and processor figures in MB and percent, disk sizes in GB; what a host does not
        ' report (a machine that is not running) stays empty.
        Assert.Equal({"LAB|hv-lab-01|lab-dc01|lab-dc01_First.avhd|7|2048|1024|4096|2048||1|60",
                      "LAB|hv-lab-01|lab-sql01|lab-sql01.vhd||8192|8192|8192|||50|128",
                      "LAB|hv-lab-02|lab-web01|lab-web01_Before-patching.avhdx|23|4096|2048|8192|4096|3072|2|127",
                      "LAB|hv-lab-02|lab-web02|lab-web02.vhdx||1024|1024|1024|||10|60"},
                     Collected("tblVMSummaryMonitor", "[VM Name], [Hard Disk Name], [" & String.Join("], [", SummaryColumns) & "]"))
        ' The unreachable host is logged and leaves no rows.
        Dim strLog As String = File.ReadAllText(m_LogFile)
        Assert.Contains("Unable to connect to the specified computer", strLog)
        Assert.Contains("The RPC server is unavailable", strLog)
        Assert.Empty(Rows("Select * From [CollectorInfo" & TASK & "_tblVMSummaryMonitor] Where [Host Name] = 'hv-lab-09'"))
    End Sub

    ''' <summary>Memory Demand is worked out from the assigned memory also when Assigned Memory itself is not selected.</summary>
    <Fact>
    Public Sub MemoryDemandWithoutAssignedMemoryIsStored()
        CollectHost("hv-lab-02", New List(Of String) From {"lab-web01"}, {"Memory Demand (MB)"})
        Assert.Equal({"LAB|hv-lab-02|lab-web01||3072"}, Collected("tblVMSummaryMonitor", "[VM Name], [Assigned Memory (MB)], [Memory Demand (MB)]"))
    End Sub

    ''' <summary>
    ''' As 005's VMMonitor.Collect calls it for one report. The counter selection is the task's, as
    ''' 006 makes its table for "MonitorSchedule"; counters of another task or host have no column
    ''' here and would fail the row. Mono reads no remote Windows performance counter (it gives 0),
    ''' so only the row and its filled counter column are checked.
    ''' </summary>
    <Fact>
    Public Sub CollectDataWritesTheTasksSelectedCountersOfAPingedHost()
        Rows("Create Table [MonitorInfotblSelectedCounters] ([Task Name] nvarchar(255), [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [Counter Name] nvarchar(255), [Counter Variable] nvarchar(255), [Counter Path] nvarchar(255), [Counters] nvarchar(255))")
        For Each strRow As String In {"'Nightly', 'LAB', 'hv-lab-02', '', 'Memory', 'Available MBytes', '\Memory\Available MBytes', 'Host Memory'",
                                      "'Weekly', 'LAB', 'hv-lab-02', '', 'Memory', 'Pages/sec', '\Memory\Pages/sec', 'Host Memory'",
                                      "'Nightly', 'LAB', 'hv-lab-01', '', 'Memory', 'Committed Bytes', '\Memory\Committed Bytes', 'Host Memory'"}
            Rows("Insert Into [MonitorInfotblSelectedCounters] Values (" & strRow & ")")
        Next
        Dim blnFormClosed As Boolean
        For Each strHost As String In {"hv-lab-02", "hv-lab-99"}
            blnFormClosed = False
            Dim objMonitor As New Hyper_V_Suite_Monitor_DataCom.VMMonitor With {.ErrorLogFilePath = m_LogFile}
            objMonitor.CollectData("Host Memory", "DataCollector", "Host Memory", m_DbName, 0, False, 1, strHost, DOMAIN, "Host Memory", blnFormClosed,
                                   USER, PASSWORD, m_DbName, True, New List(Of String), TASK)
            Assert.True(blnFormClosed)
        Next

        Assert.Equal({"LAB|hv-lab-02|"}, Collected("tblHostMonitorMemory", "[Instance Name]"))
        Assert.Single(Rows("Select [Available MBytes] From [CollectorInfo" & TASK & "_tblHostMonitorMemory] Where [Available MBytes] Is Not Null"))
        ' A host that does not answer the ping is logged and skipped.
        Assert.Contains("hv-lab-99", File.ReadAllText(m_LogFile))
    End Sub
End Class
