Imports System.Globalization
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Xunit

''' <summary>
''' Performance reports of every type for host counters, VM counters and the VM summary,
''' through 005's PerformanceReport.Collect (which hands on to 008's PerformanceReport and its
''' progress dialog), from collector rows of two hosts and their VMs over several days in the task's
''' collector tables on the SQL Server stand-in. Each test works in a database of its own.
''' </summary>
<Collection("SuiteDatabase")>
Public Class PerformanceReportTests
    Private Const TASK As String = "Nightly"
    Private ReadOnly m_DbName As String = "PerfReportTests" & Guid.NewGuid().ToString("N")

    Private Shared ReadOnly Hosts As String() = {"hv-lab-01", "hv-lab-02"}
    Private Shared ReadOnly VMs As String() = {"lab-dc01", "lab-web01"}
    ''' <summary>When the rows were recorded (Monday 30 March to Monday 6 April), and the first counter of hv-lab-01's (lab-dc01's) first instance then.</summary>
    Private Shared ReadOnly Recorded As Date() = {#3/30/2026 10:05:00 AM#, #3/30/2026 10:20:00 AM#, #3/31/2026 10:10:00 AM#, #4/1/2026 2:40:00 PM#, #4/6/2026 10:05:00 AM#}
    Private Shared ReadOnly Values As Double() = {10, 20, 40, 60, 80}
    ''' <summary>Per report: its counters as the task's selection names them, then the instances of the first and the second host or VM.</summary>
    Private Shared ReadOnly Reports As New Dictionary(Of String, String()()) From {
        {"Host Storage", {New String() {"Avg. Disk sec/Read", "Disk Reads/sec"}, New String() {"_total", "0 c:"}, New String() {"_total", "1 d:"}}},
        {"VM Storage", {New String() {"Read Bytes/sec", "Avg. Queue Length"}, New String() {"lab-dc01.vhd", "lab-dc01-data.vhd"}, New String() {"lab-web01.vhdx", "lab-web01-data.vhdx"}}},
        {"VM Summary", {New String() {"CPU Usage %", "Assigned Memory (MB)"}, New String() {"lab-dc01.vhd", "lab-dc01-data.vhd"}, New String() {"lab-web01.vhdx", "lab-web01-data.vhdx"}}}}

    ''' <summary>
    ''' The collector tables as 008's VMMonitor writes them (one column per counter, dots removed). The
    ''' row of host or VM i and instance j at Recorded(k) holds Values(k) + 1000 i + j in the first
    ''' counter and half a unit more in the second; hv-lab-01 (lab-dc01) has no value of the first
    ''' counter, so its rows are started by the second.
    ''' </summary>
    Public Sub New()
        UseNewDataFolder()
        UseSqlServerStandIn(m_DbName)
        ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB
        mGlob.VIRTUALIZATIONSQLDBNAME = m_DbName
        For Each kvp In Reports
            Dim strTable As String = "CollectorInfo" & TASK & "_tbl" & If(kvp.Key = "VM Summary", "VMSummaryMonitor", kvp.Key.Replace(" ", "Monitor"))
            Dim strKeys As String = If(kvp.Key = "Host Storage", "[Instance Name], [Counter Category]", If(kvp.Key = "VM Storage", "[VM Name], [Instance Name]", "[VM Name], [Hard Disk Name]"))
            Dim strColumns As String = "[" & String.Join("], [", kvp.Value(0).Select(Function(c) c.Replace(".", ""))) & "]"
            SqlRows(m_DbName, "Create Table [" & strTable & "] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), " & strKeys.Replace("]", "] nvarchar(255)") &
                    ", [Time Stamped Recorded] DateTime, " & strColumns.Replace("]", "] Float") & ")")
            For i As Integer = 0 To 1
                For j As Integer = 0 To 1
                    For k As Integer = 0 To Recorded.Length - 1
                        Dim strInstance As String = kvp.Value(1 + i)(j)
                        SqlRows(m_DbName, "Insert Into [" & strTable & "] ([Domain Name], [Host Name], " & strKeys & ", [Time Stamped Recorded], " & strColumns & ") Values ('LAB', @p0, @p1, @p2, @p3, @p4, @p5)",
                                Hosts(i), If(kvp.Key = "Host Storage", strInstance, VMs(i)), If(kvp.Key = "Host Storage", "PhysicalDisk", strInstance), Recorded(k), If(i = 0, DBNull.Value, CObj(Values(k) + 1000 * i + j)), Values(k) + 1000 * i + j + 0.5)
                    Next
                Next
            Next
        Next
    End Sub

    Private Function Rows(ByVal strTable As String) As List(Of String)
        Return SqlRows(m_DbName, "Select * From [" & strTable & "]")
    End Function

    ''' <summary>
    ''' Runs one report as the suite's analyzer does: the report's settings on 005's
    ''' PerformanceReport, then Collect, which returns what happened (False when cancelled).
    ''' </summary>
    Private Function Collect(ByVal strReport As String, ByVal strType As String, ByVal dtStart As Date, ByVal dtEnd As Date, ByRef blnCollected As Boolean) As Hyper_V_Suite_Monitor_Analyzer.PerformanceReport
        Dim blnVM As Boolean = strReport.StartsWith("VM")
        Dim objReport As New Hyper_V_Suite_Monitor_Analyzer.PerformanceReport With {
            .GObj_DataHandler = New DataHandler, .HostName = Hosts(0), .VMName = If(blnVM, VMs(0), ""), .ISFromVM = blnVM, .TaskName = TASK,
            .SelectedCounterCategory = If(blnVM, "", "PhysicalDisk"), .Counters = Reports(strReport)(0).ToDictionary(Function(c) c, Function(c) strReport),
            .CounterInstance = New List(Of CounterInstance), .lstReport = New Dictionary(Of String, String) From {{strReport, strReport}},
            .lstHost = Hosts.Select(Function(h) New PerformanceCollection With {.HostName = h, .TaskName = TASK}).ToList(),
            .lstVM = Enumerable.Range(0, 2).Select(Function(i) New PerformanceCollection With {.HostName = Hosts(i), .VMName = VMs(i), .TaskName = TASK}).ToList()}
        blnCollected = objReport.Collect(strReport, "", "", strType, dtStart, dtEnd)
        Return objReport
    End Function

    Private Shared Function Text(ByVal dblValue As Double) As String
        Return Convert.ToString(dblValue, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A time slot's label as the collectors write it, e.g. "10:00 AM-10:15 AM" (the culture's short time).</summary>
    Private Shared Function Slot(ByVal intHour As Integer, ByVal intMinute As Integer, ByVal intMinutes As Integer) As String
        Dim dtFrom As New Date(2026, 1, 1, intHour, intMinute, 0)
        Return dtFrom.ToShortTimeString() & "-" & dtFrom.AddMinutes(intMinutes).ToShortTimeString()
    End Function

    ''' <summary>
    ''' Runs the report type for host counters, VM counters and the VM summary. aSlots gives each
    ''' period of the report and the first counter's average for hv-lab-01's (lab-dc01's) first
    ''' instance, worked out by hand from the rows; the other instance adds 1, the second host or VM
    ''' 1000, the second counter half a unit; NaN stands for the code's row of zeros for a period
    ''' without rows. The first host's or VM's first counter has no value: empty, or 0 in the types
    ''' with rows of zeros (astrNoRows). Each non-zero row gives the period and the value of each
    ''' counter in Valuelist when blnValuelist is set (strValuePrefix and the period in brackets for
    ''' raw data). Then a month without rows gives astrNoRows per host or VM (the code's rows of zeros,
    ''' without instance).
    ''' </summary>
    Private Sub Check(ByVal strType As String, ByVal dtEnd As Date, ByVal aSlots As (Label As String, Value As Double)(), ByVal blnValuelist As Boolean,
                      ByVal astrNoRows As String(), Optional ByVal blnInstanceFirst As Boolean = False, Optional ByVal strValuePrefix As String = Nothing)
        Dim objType As New Hyper_V_Suite_Monitor_DataCom.PerformanceReport
        For Each strReport As String In Reports.Keys
            Dim lstRows As New List(Of String), lstValues As New List(Of String), lstInstances As New List(Of String)
            Dim strTable As String = objType.GetTableNameForSelectedReport(strReport) & objType.GetTableNameForReportType(strType)
            For i As Integer = 0 To 1
                Dim strSource As String = Hosts(i) & "|" & If(strReport = "Host Storage", "", VMs(i) & "|")
                lstInstances.AddRange(Reports(strReport)(1 + i).Select(Function(s) If(strReport = "Host Storage", Hosts(i) & "//", "/" & VMs(i) & "/") & s))
                Dim lstCells = From s In Enumerable.Range(0, aSlots.Length) From j In Enumerable.Range(0, 2) Order By If(blnInstanceFirst, j, s), If(blnInstanceFirst, s, j) Select s, j
                For Each objCell In lstCells
                    Dim objSlot = aSlots(objCell.s)
                    Dim dblValue As Double = objSlot.Value + 1000 * i + objCell.j
                    Dim strFirst As String = If(i > 0, Text(dblValue), If(astrNoRows.Any(), "0", ""))
                    lstRows.Add(strSource & objSlot.Label & "|" & Reports(strReport)(1 + i)(objCell.j) & "|" & If(Double.IsNaN(dblValue), "0|0", strFirst & "|" & Text(dblValue + 0.5)))
                    If blnValuelist AndAlso Not Double.IsNaN(dblValue) Then
                        Dim strLabel As String = If(strValuePrefix Is Nothing, objSlot.Label, strValuePrefix & "(" & objSlot.Label & ")")
                        If i > 0 Then lstValues.Add(strLabel & "=" & Text(dblValue))
                        lstValues.Add(strLabel & "=" & Text(dblValue + 0.5))
                    End If
                Next
            Next
            Dim blnCollected As Boolean
            Dim objReport = Collect(strReport, strType, #3/30/2026#, dtEnd, blnCollected)
            Assert.True(blnCollected)
            Assert.Equal(lstRows.Select(Function(r) strReport & ": " & r), Rows(strTable).Select(Function(r) strReport & ": " & r))
            lstValues.Sort(StringComparer.Ordinal)
            Assert.Equal(lstValues, objReport.Valuelist.Select(Function(kvp) kvp.Key & "=" & Text(kvp.Value)).OrderBy(Function(s) s, StringComparer.Ordinal))
            Assert.Equal(lstInstances, objReport.CounterInstance.Select(Function(c) c.HostName & "/" & c.VMName & "/" & c.InstanceName))

            objReport = Collect(strReport, strType, #5/1/2026#, #5/31/2026 11:59:59 PM#, blnCollected)
            Assert.True(blnCollected)
            Assert.Equal(Enumerable.Range(0, 2).SelectMany(Function(i) astrNoRows.Select(Function(p) Hosts(i) & "|" & If(strReport = "Host Storage", "", VMs(i) & "|") & p & "||0|0")),
                         Rows(strTable))
            Assert.Empty(objReport.CounterInstance)
        Next
    End Sub

    <Fact>
    Public Sub EveryFifteenMinutesOfTheDay()
        ' 10:00-10:15: 10 on Monday, 40 on Tuesday; 10:15-10:30: 20 on Monday.
        Check("Every 15 minutes of the day", #3/31/2026 11:59:59 PM#, {(Slot(10, 0, 15), (10 + 40) / 2), (Slot(10, 15, 15), 20)}, True, {})
        ' An end at 2:50 PM keeps the row of 2:40 PM.
        Check("Every 15 minutes of the day", #4/1/2026 2:50:00 PM#, {(Slot(10, 0, 15), (10 + 40) / 2), (Slot(10, 15, 15), 20), (Slot(14, 30, 15), 60)}, True, {})
    End Sub

    <Fact>
    Public Sub EveryHalfHourOfTheDay()
        ' The average of each day's half hour: (10 + 20) / 2 on Monday, 40 on Tuesday.
        Check("Every Half hour of the day", #3/31/2026 11:59:59 PM#, {(Slot(10, 0, 30), (15 + 40) / 2)}, True, {})
        ' An end at 2:50 PM keeps the row of 2:40 PM.
        Check("Every Half hour of the day", #4/1/2026 2:50:00 PM#, {(Slot(10, 0, 30), (15 + 40) / 2), (Slot(14, 30, 30), 60)}, True, {})
    End Sub

    <Fact>
    Public Sub EveryHourOfTheDay()
        Check("Every Hour of the day", #4/1/2026 11:59:59 PM#, {(Slot(10, 0, 60), (15 + 40) / 2), (Slot(14, 0, 60), 60)}, True, {})
        ' An end on the hour, 2 PM, leaves out the row of 2:40 PM.
        Check("Every Hour of the day", #4/1/2026 2:00:00 PM#, {(Slot(10, 0, 60), (15 + 40) / 2)}, True, {})
    End Sub

    <Fact>
    Public Sub Day()
        Check("Day", #4/6/2026 11:59:59 PM#, {(#3/30/2026#.ToShortDateString(), (10 + 20) / 2), (#3/31/2026#.ToShortDateString(), 40),
                                              (#4/1/2026#.ToShortDateString(), 60), (#4/6/2026#.ToShortDateString(), 80)}, True, {})
    End Sub

    <Fact>
    Public Sub DayOfWeek()
        ' Mondays: the average of the two days' averages, (15 + 80) / 2. Days without rows give zeros;
        ' the code puts the values of counters with instances into no Valuelist.
        Dim astrDays As String() = {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"}
        Check("Day of week", #4/6/2026 11:59:59 PM#, astrDays.Select(Function(d) (d, If(d = "Monday", (15 + 80) / 2, If(d = "Tuesday", 40, If(d = "Wednesday", 60, Double.NaN))))).ToArray(),
              False, astrDays)
    End Sub

    <Fact>
    Public Sub Week()
        ' Weeks start on Sunday: week 14 holds Monday to Wednesday, (15 + 40 + 60) / 3 of the days'
        ' averages; week 15 the second Monday.
        Dim astrWeeks As String() = Enumerable.Range(1, 52).Select(Function(w) w.ToString()).ToArray()
        Check("Week", #4/6/2026 11:59:59 PM#, astrWeeks.Select(Function(w) (w, If(w = "14", (15 + 40 + 60) / 3, If(w = "15", 80, Double.NaN)))).ToArray(), False, astrWeeks)
    End Sub

    <Fact>
    Public Sub Month()
        ' The average of the month's rows: (10 + 20 + 40) / 3 in March, (60 + 80) / 2 in April.
        Dim astrMonths As String() = CultureInfo.InvariantCulture.DateTimeFormat.MonthNames.Take(12).ToArray()
        Check("Month", #4/6/2026 11:59:59 PM#, astrMonths.Select(Function(m) (m, If(m = "March", 70 / 3, If(m = "April", 70, Double.NaN)))).ToArray(), False, astrMonths)
    End Sub

    <Fact>
    Public Sub DoNotSummarize()
        ' Every row as recorded, instance by instance; Valuelist labels them with the report's start.
        Check("Do Not Summarize", #4/6/2026 11:59:59 PM#, Enumerable.Range(0, Recorded.Length).Select(Function(k) (CStr(Recorded(k)), Values(k))).ToArray(), True, {},
              True, #3/30/2026#.ToShortDateString())
    End Sub

    ''' <summary>
    ''' Raw data puts each value into the row of its recorded time: hv-lab-02's first counter
    ''' without a value on 31 March leaves only that cell empty, and two VMs whose summary rows have
    ''' no hard disk (in May) each keep rows of their own.
    ''' </summary>
    <Fact>
    Public Sub DoNotSummarizeKeepsEachValueInItsTimesRow()
        SqlRows(m_DbName, "Update [CollectorInfo" & TASK & "_tblHostMonitorStorage] Set [Avg Disk sec/Read] = Null Where [Host Name] = @p0 And [Time Stamped Recorded] = @p1", Hosts(1), Recorded(2))
        Dim lstExpected As New List(Of String)
        For i As Integer = 0 To 1
            For k As Integer = 0 To 1
                SqlRows(m_DbName, "Insert Into [CollectorInfo" & TASK & "_tblVMSummaryMonitor] ([Domain Name], [Host Name], [VM Name], [Time Stamped Recorded], [CPU Usage %], [Assigned Memory (MB)]) Values ('LAB', @p0, @p1, @p2, @p3, @p4)",
                        Hosts(i), VMs(i), Recorded(k).AddMonths(2), If(k = 0, DBNull.Value, CObj(10 * i + k)), 100 * i + k)
                lstExpected.Add(Hosts(i) & "|" & VMs(i) & "|" & CStr(Recorded(k).AddMonths(2)) & "||" & If(k = 0, "", Text(10 * i + k)) & "|" & Text(100 * i + k))
            Next
        Next
        Dim objType As New Hyper_V_Suite_Monitor_DataCom.PerformanceReport
        Dim blnCollected As Boolean
        Collect("Host Storage", "Do Not Summarize", #3/30/2026#, #4/6/2026 11:59:59 PM#, blnCollected)
        Assert.Equal(Enumerable.Range(0, Recorded.Length).Select(Function(k) Hosts(1) & "|" & CStr(Recorded(k)) & "|_total|" & If(k = 2, "", Text(Values(k) + 1000)) & "|" & Text(Values(k) + 1000.5)).OrderBy(Function(r) r),
                     Rows(objType.GetTableNameForSelectedReport("Host Storage") & objType.GetTableNameForReportType("Do Not Summarize")).Where(Function(r) r.StartsWith(Hosts(1)) AndAlso r.Contains("|_total|")).OrderBy(Function(r) r))
        Collect("VM Summary", "Do Not Summarize", #5/1/2026#, #5/31/2026 11:59:59 PM#, blnCollected)
        Assert.Equal(lstExpected.OrderBy(Function(r) r), Rows(objType.GetTableNameForSelectedReport("VM Summary") & objType.GetTableNameForReportType("Do Not Summarize")).OrderBy(Function(r) r))
    End Sub

    ''' <summary>
    ''' A VM whose summary rows have no hard disk (lab-web01, in May) keeps its rows in every
    ''' summarized VM Summary type beside a VM with a disk.
    ''' </summary>
    <Fact>
    Public Sub VMSummaryKeepsAVMWithoutDisksBesideOneWithDisks()
        For i As Integer = 0 To 1
            For k As Integer = 0 To 1
                SqlRows(m_DbName, "Insert Into [CollectorInfo" & TASK & "_tblVMSummaryMonitor] ([Domain Name], [Host Name], [VM Name], [Hard Disk Name], [Time Stamped Recorded], [CPU Usage %], [Assigned Memory (MB)]) Values ('LAB', @p0, @p1, @p2, @p3, @p4, @p5)",
                        Hosts(i), VMs(i), If(i = 0, CObj(Reports("VM Summary")(1)(0)), DBNull.Value), Recorded(k).AddMonths(2), 10 * i + k, 150)
            Next
        Next
        Dim objType As New Hyper_V_Suite_Monitor_DataCom.PerformanceReport
        Dim blnCollected As Boolean
        For Each strType As String In {"Every 15 minutes of the day", "Every Half hour of the day", "Every Hour of the day", "Day of week", "Week", "Month"}
            Collect("VM Summary", strType, #5/1/2026#, #5/31/2026 11:59:59 PM#, blnCollected)
            Dim lstRows As List(Of String) = Rows(objType.GetTableNameForSelectedReport("VM Summary") & objType.GetTableNameForReportType(strType))
            For i As Integer = 0 To 1
                Dim strDisk As String = If(i = 0, Reports("VM Summary")(1)(0), "")
                Assert.True(lstRows.Any(Function(r) r.StartsWith(Hosts(i) & "|" & VMs(i) & "|") AndAlso r.Split("|"c)(3) = strDisk AndAlso r.EndsWith("|150")), strType & ": " & VMs(i))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Cancel in the progress dialog while the second host is collected: the collection stops there
    ''' (the first host's report is whole, the second host's rows of 6 April are never read) and
    ''' Collect says so.
    ''' </summary>
    <Fact>
    Public Sub CancellingTheDialogStopsTheCollection()
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 10}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms
                                     If frm.Controls.OfType(Of Label)().Any(Function(l) l.Text.Contains(mGlob.Quotes(Hosts(1)))) Then
                                         tmr.Stop()
                                         frm.Controls.OfType(Of Button)().Single().PerformClick()
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Dim blnCollected As Boolean = True
        Collect("Host Storage", "Every 15 minutes of the day", #3/30/2026#, #4/12/2026 11:59:59 PM#, blnCollected)
        tmr.Dispose()
        Assert.False(blnCollected)
        Dim lstRows As List(Of String) = Rows("tblHostStorageFifteenMinutesofday")
        Assert.Contains(Hosts(0) & "|" & Slot(10, 0, 15) & "|_total||" & Text((10 + 40 + 80) / 3 + 0.5), lstRows)
        Assert.DoesNotContain(lstRows, Function(r) r.StartsWith(Hosts(1) & "|" & Slot(10, 0, 15) & "|_total|" & Text(1000 + (10 + 40 + 80) / 3)))
    End Sub

    ''' <summary>A Collect that fails (here: no data handler was given) returns False and is logged.</summary>
    <Fact>
    Public Sub AFailedCollectIsLogged()
        Dim objReport As New Hyper_V_Suite_Monitor_Analyzer.PerformanceReport With {.HostName = Hosts(0), .TaskName = TASK}
        Assert.False(objReport.Collect("Host Storage", "", "", "Week", #3/30/2026#, #4/6/2026#))
        Assert.Contains("PerformanceReports-Collect", IO.File.ReadAllText(mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log")))
    End Sub
End Class
