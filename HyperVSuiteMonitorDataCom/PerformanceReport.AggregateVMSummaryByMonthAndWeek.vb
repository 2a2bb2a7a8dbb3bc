' Summarizes performance data already stored in a monitor table into per-month and per-week report
' tables. Each report has one row per host or VM per period, split by disk instance when the
' instance list has any for that host or VM. Both methods follow the same path: lay out the text
' columns, then for each host or VM loop over the periods and run one AVG query per counter. The
' query goes to Access through OLE DB or to SQL Server, depending on
' ADConnectionManager.BackEndDatabase, and the results are gathered into one row per group. The
' counters r and recno span the whole call and decide whether a value starts a new row or fills
' the row just added. The finished table goes to FillDataTableInDB, and any exception is logged
' and swallowed, with Valuelist returned either way.
Imports Hyper_V_Suite_Common
Imports System.Data.SqlClient

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' Builds one report row per host or VM, per month, and per disk instance when there are any.
    ''' Each row holds the AVG of every counter in Counters for that period, and the finished table
    ''' is stored under strReportTableName. strMonitorTableName names the source table. Its columns
    ''' must match the counter names after the same character replacement used below. If any query
    ''' or conversion throws, the error is logged and DisposeReportDataTable is never reached, so no
    ''' partial table is stored.
    ''' </summary>
    Private Function AggregateVMSummaryByMonth(ByVal lstPerformanceCollection As List(Of PerformanceCollection), ByVal lstCounterInstance As List(Of CounterInstance), ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal strMonitorTableName As String) As Object
        ' Any exception from a query, a conversion or a row write lands in the Catch below, which
        ' logs it and falls through to the return, so the caller sees the same return value as on
        ' success.
        Try
            Dim ht As HashSet(Of String)

            Dim dt As DataTable

            Dim dblAverage As Double
            ' r counts groups whose first counter has been read, where a group is one host or VM,
            ' one period, and one disk instance or none. It rises once at each group's first
            ' counter, even when that average is null.
            Dim r As Integer = 0
            Dim i As Integer
            Dim sqlcon As Object = Nothing
            Dim mdbcon As Object = Nothing
            Dim IsFirstCounterread As Boolean = False
            Dim IsFirstDBRead As Boolean = False
            Dim hyvname As String = String.Empty
            dt = New DataTable
            Dim c1 As Integer = 0
            Dim strQuery As String = ""
            Dim Month As String = ""
            Dim overallreport As New DataTable
            Dim strDefaultOrderByClause As [String] = [String].Empty
            Dim groupbyclause As String = String.Empty
            Dim ComputerNames As String = String.Empty
            Dim TaskName As String = String.Empty
            Dim VMName As String = String.Empty

            ' recno counts rows added to overallreport, and with r it picks where each value goes.
            ' Trace: r=0, recno=0; counter A of group 1 sets r=1 > 0, so a row is added and
            ' recno=1; counter B keeps r=1 <= 1 and is written into Rows(0); counter A of group 2
            ' sets r=2 > 1, so a new row is added and recno=2.
            Dim recno As Integer = 0

            ' Rows.Add fills columns by position. These text columns (VM Name only in a VM report)
            ' must stay first and in this order, so the first value after the period lands in the
            ' first counter column.
            If Not overallreport.Columns.Contains("Host Name") Then overallreport.Columns.Add("Host Name", GetType(String))
            ' Only a VM report gets this column, which is why each Rows.Add below passes one value
            ' fewer when blnIsFromVM is False.
            If blnIsFromVM AndAlso Not overallreport.Columns.Contains("VM Name") Then overallreport.Columns.Add("VM Name", GetType(String))
            If Not overallreport.Columns.Contains("Hard Disk Name") Then overallreport.Columns.Add("Hard Disk Name", GetType(String))
            If Not overallreport.Columns.Contains("Summarize(By Month)") Then overallreport.Columns.Add("Summarize(By Month)", GetType(String))

            ' Each entry yields 12 groups, or 12 per matching disk instance, so a host with two
            ' instances adds 24 rows.
            For Each perf As PerformanceCollection In lstPerformanceCollection
                If blnIsFromVM Then
                    VMName = perf.VMName
                    ComputerNames = perf.HostName
                    TaskName = perf.TaskName
                Else
                    ' VMName is never assigned on this branch and blnIsFromVM is fixed for the
                    ' call, so in a host report it stays String.Empty and the queries look for
                    ' rows whose [VM Name] is empty.
                    ComputerNames = perf.HostName
                    TaskName = perf.TaskName
                End If


                Dim RecordNumber As Integer = 0
                Dim Totalrecordnumber As Integer
                If blnIsFromVM Then
                    objProcessingDlg.SetReportDescription("Aggregating Monthly summarize report for Selected VM " + mGlob.Quotes(VMName) + Space(1) + "in" & Space(1) + mGlob.Quotes(ComputerNames) + "...")
                Else
                    objProcessingDlg.SetReportDescription("Aggregating Monthly summarize report for Host " + mGlob.Quotes(ComputerNames) + Space(1) + "...")
                End If
                ' The bar's maximum is the 12 months. RecordNumber is reported before it is
                ' incremented, so the bar shows months finished (0 to 11) rather than the month in
                ' progress.
                Totalrecordnumber = 12
                objProcessingDlg.SetMaxProgressBarValue(Totalrecordnumber)
                For month1 As Integer = 1 To 12
                    objProcessingDlg.SetProgress(RecordNumber, Totalrecordnumber)
                    ' Month is compared as text with the [Month] column, so the monitor table must
                    ' hold months in the same form GetMonthName returns.
                    Month = GetMonthName(month1)
                    ' Reset per month so the host-level path below starts a new row for this
                    ' month; the instance path resets it again for each instance.
                    IsFirstCounterread = False
                    ' If this host or VM has disk instances, averages come per instance and the
                    ' host-or-VM level query after the loop is skipped for this month.
                    If lstCounterInstance.Exists(Function(p) String.Equals(ComputerNames, p.HostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(VMName, p.VMName, StringComparison.InvariantCultureIgnoreCase)) Then
                        ' An instance qualifies when its host name or its VM name matches,
                        ' case-insensitively, and either match is enough. In a VM report, an
                        ' instance listed under the same host is taken even if its VM name
                        ' differs.
                        For Each perfCounter As CounterInstance In lstCounterInstance
                            If (String.Equals(ComputerNames, perfCounter.HostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(VMName, perfCounter.VMName, StringComparison.InvariantCultureIgnoreCase)) Then
                                ' Each instance is its own group, so its first counter must add a
                                ' new row rather than fill the row of the previous instance.
                                IsFirstCounterread = False
                                For Each CounterName As String In Counters.Keys
                                    ' Periods, backslashes and slashes become spaces, giving the
                                    ' column name used both in the report and in the monitor
                                    ' table; for example "Disk Reads/sec" becomes "Disk Reads
                                    ' sec". The If only skips the Replace calls when none of the
                                    ' three characters appear.
                                    Dim countername_Replace As String = CounterName
                                    If countername_Replace.Contains(".") Or countername_Replace.Contains("\") Or countername_Replace.Contains("/") Then
                                        countername_Replace = countername_Replace.Replace(".", " ")
                                        countername_Replace = countername_Replace.Replace("\", " ")
                                        countername_Replace = countername_Replace.Replace("/", " ")

                                    End If
                                    ' Columns are created on first use, so report columns follow
                                    ' the order of Counters.Keys. That puts the first key's column
                                    ' right after the period column, which is where Rows.Add
                                    ' places its last value.
                                    If Not overallreport.Columns.Contains(countername_Replace) Then overallreport.Columns.Add(countername_Replace, GetType(Double))
                                    ' A fresh table per query keeps Fill from appending this
                                    ' result to the previous counter's, so hvdatarow(0) holds this
                                    ' counter's average.
                                    dt = New DataTable
                                    ' The counter and table names are concatenated into the text
                                    ' inside brackets, while the host, VM, instance and month
                                    ' travel as parameters. AVG with no GROUP BY returns exactly
                                    ' one row, null when nothing matches, so every group gets a
                                    ' report row even for a month with no data.
                                    strQuery = "Select AVG([" & countername_Replace & "]) AS TEST From  [" & strMonitorTableName & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Hard Disk Name] = @HardDiskName AND [Month] = @Month"
                                    ' A value of 0 reads the Access file named by
                                    ' _connectionString through the Jet provider, and 1 uses SQL
                                    ' Server. For any other value no query runs, dt stays empty
                                    ' and no row is added, though the column has already been
                                    ' created.
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                        Dim dataAdapter As New OleDb.OleDbDataAdapter(strQuery, strConnection)
                                        Dim DataReader As New OleDb.OleDbCommandBuilder(dataAdapter)
                                        ' OleDb binds parameters by position rather than by name,
                                        ' so these four must be added in the order their
                                        ' placeholders appear in strQuery. If(x, String.Empty)
                                        ' sends an empty string in place of Nothing.
                                        dataAdapter.SelectCommand.Parameters.AddWithValue("@HostName", If(ComputerNames, String.Empty))
                                        dataAdapter.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                        dataAdapter.SelectCommand.Parameters.AddWithValue("@HardDiskName", If(perfCounter.InstanceName, String.Empty))
                                        dataAdapter.SelectCommand.Parameters.AddWithValue("@Month", If(Month, String.Empty))
                                        dataAdapter.Fill(dt)
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        ' The shared sqlcon is opened before and closed after this
                                        ' single query, so each counter of each group makes its
                                        ' own connection round trip.
                                        mGlob.OpenSQLConnection(sqlcon, ADConnectionManager.GetSQLDBName)
                                        Dim SqlCmd1 As New SqlCommand(strQuery, sqlcon)
                                        SqlCmd1.Parameters.AddWithValue("@HostName", If(ComputerNames, String.Empty))
                                        SqlCmd1.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                        SqlCmd1.Parameters.AddWithValue("@HardDiskName", If(perfCounter.InstanceName, String.Empty))
                                        SqlCmd1.Parameters.AddWithValue("@Month", If(Month, String.Empty))
                                        Dim SqlDa As New SqlDataAdapter(SqlCmd1)
                                        SqlDa.Fill(dt)
                                        mGlob.CloseSQLConnection(sqlcon, False)
                                    End If
                                    If dt.Rows.Count > 0 Then
                                        For Each hvdatarow As DataRow In dt.Rows()
                                            ' A null average means no source rows matched, and the
                                            ' Else branch stores it as 0.0. A zero in the report
                                            ' can therefore mean either no data or a true zero
                                            ' average.
                                            If Not IsDBNull(hvdatarow(0)) Then
                                                If IsFirstCounterread = False Then
                                                    r = r + 1
                                                    IsFirstCounterread = True
                                                End If
                                                ' CDbl turns whatever numeric type the provider
                                                ' returned for AVG into the Double stored in the
                                                ' counter column.
                                                dblAverage = CDbl(hvdatarow(0))
                                                ' r <= recno means this group already has its row,
                                                ' the last one added, so the value fills that row's
                                                ' counter column. Otherwise this is the group's
                                                ' first value and it starts a new row.
                                                If r <= recno Then
                                                    overallreport.Rows(recno - 1)(countername_Replace) = dblAverage
                                                Else
                                                    If blnIsFromVM Then
                                                        ' Values go by position: host, VM, instance, period,
                                                        ' then this average into the first counter column.
                                                        ' The other counter columns stay DBNull until the
                                                        ' later counters of the group fill them.
                                                        overallreport.Rows.Add(ComputerNames, VMName, perfCounter.InstanceName, Month, dblAverage)
                                                    Else
                                                        ' Host report: one value fewer, because the table
                                                        ' has no VM Name column.
                                                        overallreport.Rows.Add(ComputerNames, perfCounter.InstanceName, Month, dblAverage)
                                                    End If


                                                    recno = recno + 1
                                                End If
                                            Else
                                                If IsFirstCounterread = False Then
                                                    r = r + 1
                                                    IsFirstCounterread = True
                                                End If
                                                If r <= recno Then
                                                    ' Same placement rule as the non-null case, with 0.0
                                                    ' standing in for the missing average.
                                                    overallreport.Rows(recno - 1)(countername_Replace) = 0.0
                                                Else
                                                    If blnIsFromVM Then
                                                        overallreport.Rows.Add(ComputerNames, VMName, perfCounter.InstanceName, Month, 0.0)
                                                    Else
                                                        overallreport.Rows.Add(ComputerNames, perfCounter.InstanceName, Month, 0.0)
                                                    End If

                                                    recno = recno + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                        ' Jumps to the shared progress step at 1121, which both paths reach once
                        ' per month.
                        GoTo 1121
                    End If
                    ' Used only when this host or VM has no disk instances. The average covers
                    ' every row for the host and VM in this month, and Hard Disk Name is left empty.
                    For Each CounterName As String In Counters.Keys
                        ' The three replacements run in a different order than in the instance
                        ' path, but the result is the same because each character becomes one
                        ' space independently.
                        Dim countername_Replace As String = CounterName
                        If countername_Replace.Contains(".") Or countername_Replace.Contains("\") Or countername_Replace.Contains("/") Then
                            countername_Replace = countername_Replace.Replace("/", " ")
                            countername_Replace = countername_Replace.Replace(".", " ")
                            countername_Replace = countername_Replace.Replace("\", " ")
                        End If
                        If Not overallreport.Columns.Contains(countername_Replace) Then overallreport.Columns.Add(countername_Replace, GetType(Double))
                        dt = New DataTable
                        strQuery = "Select AVG([" & countername_Replace & "]) AS TEST From  [" & strMonitorTableName & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Month] = @Month"
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                            Dim dataAdapter As New OleDb.OleDbDataAdapter(strQuery, strConnection)
                            Dim DataReader As New OleDb.OleDbCommandBuilder(dataAdapter)
                            ' Three parameters here, still added in the order their placeholders
                            ' appear, as OleDb requires.
                            dataAdapter.SelectCommand.Parameters.AddWithValue("@HostName", If(ComputerNames, String.Empty))
                            dataAdapter.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                            dataAdapter.SelectCommand.Parameters.AddWithValue("@Month", If(Month, String.Empty))
                            dataAdapter.Fill(dt)
                        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                            ' As in the instance path, the connection is opened and closed around
                            ' this one query.
                            mGlob.OpenSQLConnection(sqlcon, ADConnectionManager.GetSQLDBName)
                            Dim SqlCmd1 As New SqlCommand(strQuery, sqlcon)
                            SqlCmd1.Parameters.AddWithValue("@HostName", If(ComputerNames, String.Empty))
                            SqlCmd1.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                            SqlCmd1.Parameters.AddWithValue("@Month", If(Month, String.Empty))
                            Dim SqlDa As New SqlDataAdapter(SqlCmd1)
                            SqlDa.Fill(dt)
                            mGlob.CloseSQLConnection(sqlcon, False)
                        End If
                        If dt.Rows.Count > 0 Then
                            For Each hvdatarow As DataRow In dt.Rows()
                                If Not IsDBNull(hvdatarow(0)) Then
                                    ' IsFirstCounterread was reset only at the top of the month,
                                    ' so on this path r rises once per month and every counter
                                    ' lands in that month's single row.
                                    If IsFirstCounterread = False Then
                                        r = r + 1
                                        IsFirstCounterread = True
                                    End If
                                    dblAverage = CDbl(hvdatarow(0))
                                    If r <= recno Then
                                        overallreport.Rows(recno - 1)(countername_Replace) = dblAverage
                                    Else
                                        If blnIsFromVM Then
                                            ' Hard Disk Name is stored as an empty string, not
                                            ' DBNull, on rows without an instance.
                                            overallreport.Rows.Add(ComputerNames, VMName, "", Month, dblAverage)
                                        Else
                                            overallreport.Rows.Add(ComputerNames, "", Month, dblAverage)
                                        End If
                                        recno = recno + 1
                                    End If
                                Else
                                    If IsFirstCounterread = False Then
                                        r = r + 1
                                        IsFirstCounterread = True
                                    End If
                                    If r <= recno Then
                                        ' A null average becomes 0.0 here too, in the same month
                                        ' row.
                                        overallreport.Rows(recno - 1)(countername_Replace) = 0.0
                                    Else
                                        If blnIsFromVM Then
                                            overallreport.Rows.Add(ComputerNames, VMName, "", Month, 0.0)
                                        Else
                                            overallreport.Rows.Add(ComputerNames, "", Month, 0.0)
                                        End If

                                        recno = recno + 1
                                    End If

                                End If
                            Next
                        End If
                    Next
1121:
                    ' Only progress advances here. r and recno carry on unchanged into the next
                    ' month and the next host or VM, so they stay in step across the whole report.
                    RecordNumber = RecordNumber + 1
                Next
                ' Restarts the progress count for the next host or VM, whose bar runs to 12 again.
                RecordNumber = 0
            Next
            ' Reached only when every query and write succeeded. The whole table, built across all
            ' hosts or VMs in lstPerformanceCollection, is handed over in one call under
            ' strReportTableName.
            FillDataTableInDB(overallreport, _connectionString, strReportTableName)
        Catch ex As Exception
            ' Err.Number is the VB error number for the exception just caught. Only the number and
            ' message are logged, and the exception goes no further.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateVMSummaryByMonth")
        End Try
        ' This method never assigns Valuelist, so it returns whatever the member already holds,
        ' after success and after a logged error alike.
        Return Valuelist
    End Function

    ''' <summary>
    ''' Works like AggregateVMSummaryByMonth but groups by the [Week] column and writes the week
    ''' number into the Summarize(By Week) column. It has its own r, recno and IsFirstCounterread,
    ''' which follow the same new-row-or-fill rule, and the finished table goes to
    ''' strReportTableName in one call.
    ''' </summary>
    Private Function AggregateVMSummaryByWeek(ByVal lstPerformanceCollection As List(Of PerformanceCollection), ByVal lstCounterInstance As List(Of CounterInstance), ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal strMonitorTableName As String) As Object
        Try
            Dim ht As HashSet(Of String)

            Dim dt As DataTable
            Dim datecolumn As Boolean = False
            ' c is the progress count within one host or VM. As an unassigned Integer it starts at
            ' 0, and it is reset after each host or VM.
            Dim c As Integer
            Dim dblAverage As Double
            Dim r As Integer = 0
            Dim i As Integer
            Dim sqlcon As Object = Nothing
            Dim mdbcon As Object = Nothing
            Dim IsFirstCounterread As Boolean = False
            Dim IsFirstDBRead As Boolean = False
            Dim hyvname As String = String.Empty
            dt = New DataTable
            Dim strQuery As String = ""
            Dim c1 As Integer = 0
            Dim VMName As String = ""
            Dim overallreport As New DataTable
            Dim strDefaultOrderByClause As [String] = [String].Empty
            Dim groupbyclause As String = String.Empty
            Dim ComputerNames As String = String.Empty
            Dim TaskName As String = String.Empty
            Dim VM_Name As String = ""
            Dim WeekColumnValues As String = ""
            Dim WeekNames As String = ""
            Dim c2 As Integer = 0
            Dim recno As Integer = 0

            ' These text columns (VM Name only in a VM report) must stay first and in this order,
            ' because Rows.Add below fills by position.
            If Not overallreport.Columns.Contains("Host Name") Then overallreport.Columns.Add("Host Name", GetType(String))
            If blnIsFromVM AndAlso Not overallreport.Columns.Contains("VM Name") Then overallreport.Columns.Add("VM Name", GetType(String))
            If Not overallreport.Columns.Contains("Hard Disk Name") Then overallreport.Columns.Add("Hard Disk Name", GetType(String))
            If Not overallreport.Columns.Contains("Summarize(By Week)") Then overallreport.Columns.Add("Summarize(By Week)", GetType(String))

            For Each perf As PerformanceCollection In lstPerformanceCollection
                If blnIsFromVM Then
                    ' The VM is carried in VM_Name here. In a host report it stays "" for the
                    ' whole call, so the queries match rows whose [VM Name] is empty.
                    VM_Name = perf.VMName
                    ComputerNames = perf.HostName
                    TaskName = perf.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly summarize Report for Selected VM " + mGlob.Quotes(VM_Name) + Space(1) + "in" & Space(1) + mGlob.Quotes(ComputerNames) + "...")
                Else
                    ComputerNames = perf.HostName
                    TaskName = perf.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Weekly summarize Report for Selected Host " + mGlob.Quotes(ComputerNames) + Space(1) + "...")
                End If
                Dim TotalRecordNumber As Integer
                ' The bar's maximum is the 52 weeks; c is reported before it is incremented, so
                ' the bar shows weeks finished.
                TotalRecordNumber = 52
                objProcessingDlg.SetMaxProgressBarValue(TotalRecordNumber)
                ' Only weeks 1 to 52 are queried, so rows whose [Week] holds 53 or any other value
                ' never reach the report.
                For Weeknumber As Integer = 1 To 52
                    IsFirstCounterread = False
                    ' The week is sent as text, so 7 becomes "7", and [Week] must compare equal to
                    ' that string for rows to match.
                    WeekNames = Weeknumber.ToString
                    objProcessingDlg.SetProgress(c, TotalRecordNumber)
                    ' When this host or VM has disk instances, per-instance averages replace the
                    ' host-or-VM level query for this week.
                    If lstCounterInstance.Exists(Function(p) String.Equals(p.HostName, ComputerNames, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(p.VMName, VM_Name, StringComparison.InvariantCultureIgnoreCase)) Then
                        For Each perfCounter As CounterInstance In lstCounterInstance
                            If (String.Equals(perfCounter.HostName, ComputerNames, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(perfCounter.VMName, VM_Name, StringComparison.InvariantCultureIgnoreCase)) Then
                                ' Each instance starts its own group, so its first counter must
                                ' add a new row for this week.
                                IsFirstCounterread = False
                                For Each CounterName As String In Counters.Keys
                                    Dim countername_Replace As String = CounterName
                                    ' Same character replacement as the monthly report, so column
                                    ' names in both reports agree with the monitor table.
                                    If countername_Replace.Contains(".") Or countername_Replace.Contains("\") Or countername_Replace.Contains("/") Then
                                        countername_Replace = countername_Replace.Replace(".", " ")
                                        countername_Replace = countername_Replace.Replace("\", " ")
                                        countername_Replace = countername_Replace.Replace("/", " ")
                                    End If
                                    ' First use creates the column, keeping report columns in
                                    ' Counters.Keys order so that the positional Rows.Add below
                                    ' lands in the first counter column.
                                    If Not overallreport.Columns.Contains(countername_Replace) Then overallreport.Columns.Add(countername_Replace, GetType(Double))
                                    ' A fresh table per query keeps the earlier counter's result
                                    ' out of hvdatarow(0).
                                    dt = New DataTable
                                    ' AVG without GROUP BY returns one row, null when no rows
                                    ' match this host, VM, disk and week, so every instance gets a
                                    ' row for every week.
                                    strQuery = "Select AVG([" & countername_Replace & "]) AS TEST From  [" & strMonitorTableName & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Hard Disk Name] = @HardDiskName AND [Week] = @Week"
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                        Dim dataAdapter As New OleDb.OleDbDataAdapter(strQuery, strConnection)
                                        Dim DataReader As New OleDb.OleDbCommandBuilder(dataAdapter)
                                        ' Added in placeholder order, because OleDb binds
                                        ' parameters by position.
                                        dataAdapter.SelectCommand.Parameters.AddWithValue("@HostName", If(ComputerNames, String.Empty))
                                        dataAdapter.SelectCommand.Parameters.AddWithValue("@VMName", If(VM_Name, String.Empty))
                                        dataAdapter.SelectCommand.Parameters.AddWithValue("@HardDiskName", If(perfCounter.InstanceName, String.Empty))
                                        dataAdapter.SelectCommand.Parameters.AddWithValue("@Week", If(WeekNames, String.Empty))
                                        dataAdapter.Fill(dt)
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        ' One open and close of the shared connection per counter
                                        ' per instance per week.
                                        mGlob.OpenSQLConnection(sqlcon, ADConnectionManager.GetSQLDBName())
                                        Dim SqlCmd1 As New SqlCommand(strQuery, sqlcon)
                                        SqlCmd1.Parameters.AddWithValue("@HostName", If(ComputerNames, String.Empty))
                                        SqlCmd1.Parameters.AddWithValue("@VMName", If(VM_Name, String.Empty))
                                        SqlCmd1.Parameters.AddWithValue("@HardDiskName", If(perfCounter.InstanceName, String.Empty))
                                        SqlCmd1.Parameters.AddWithValue("@Week", If(WeekNames, String.Empty))
                                        Dim SqlDa As New SqlDataAdapter(SqlCmd1)
                                        SqlDa.Fill(dt)
                                        mGlob.CloseSQLConnection(sqlcon, False)
                                    End If
                                    If dt.Rows.Count > 0 Then
                                        For Each hvdatarow As DataRow In dt.Rows()
                                            ' A non-null average is stored as is; a null one is
                                            ' stored as 0.0 by the Else branch.
                                            If Not IsDBNull(hvdatarow(0)) Then
                                                If IsFirstCounterread = False Then
                                                    r = r + 1
                                                    IsFirstCounterread = True
                                                End If
                                                dblAverage = CDbl(hvdatarow(0))
                                                ' When r <= recno, the group's row already exists as
                                                ' the last row, so the value fills its column.
                                                ' Otherwise the row is started with this first
                                                ' counter's value.
                                                If r <= recno Then
                                                    overallreport.Rows(recno - 1)(countername_Replace) = dblAverage
                                                Else
                                                    If blnIsFromVM Then
                                                        ' Values go by position: host, VM, instance, week
                                                        ' number, then the first counter's average.
                                                        overallreport.Rows.Add(ComputerNames, VM_Name, perfCounter.InstanceName, WeekNames, dblAverage)
                                                    Else
                                                        ' Host report: no VM Name column, so one value
                                                        ' fewer.
                                                        overallreport.Rows.Add(ComputerNames, perfCounter.InstanceName, WeekNames, dblAverage)
                                                    End If
                                                    recno = recno + 1
                                                End If
                                            Else
                                                If IsFirstCounterread = False Then
                                                    r = r + 1
                                                    IsFirstCounterread = True
                                                End If
                                                If r <= recno Then
                                                    ' A missing average fills this group's column with
                                                    ' 0.0.
                                                    overallreport.Rows(recno - 1)(countername_Replace) = 0.0

                                                Else
                                                    If blnIsFromVM Then
                                                        overallreport.Rows.Add(ComputerNames, VM_Name, perfCounter.InstanceName, WeekNames, 0.0)
                                                    Else
                                                        overallreport.Rows.Add(ComputerNames, perfCounter.InstanceName, WeekNames, 0.0)
                                                    End If
                                                    recno = recno + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                        ' Jumps to the shared progress step, so this week is reported only per
                        ' instance.
                        GoTo 1120
                    End If
                    ' Used only when this host or VM has no disk instances. The average covers
                    ' every row for the host and VM in this week, and Hard Disk Name is left empty.
                    For Each CounterName As String In Counters.Keys
                        Dim countername_Replace As String = CounterName
                        If countername_Replace.Contains(".") Or countername_Replace.Contains("\") Or countername_Replace.Contains("/") Then
                            ' The same three characters become spaces, so "Disk Reads/sec" again
                            ' maps to "Disk Reads sec".
                            countername_Replace = countername_Replace.Replace(".", " ")
                            countername_Replace = countername_Replace.Replace("\", " ")
                            countername_Replace = countername_Replace.Replace("/", " ")
                        End If

                        ' Column creation here also follows Counters.Keys order, keeping the
                        ' positional Rows.Add below aligned with the first counter column.
                        If Not overallreport.Columns.Contains(countername_Replace) Then overallreport.Columns.Add(countername_Replace, GetType(Double))

                        dt = New DataTable
                        ' The host-level query omits the [Hard Disk Name] filter, so one average
                        ' covers the host or VM for the whole week.
                        strQuery = "Select AVG([" & countername_Replace & "]) AS TEST From  [" & strMonitorTableName & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Week] = @Week"
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                            Dim dataAdapter As New OleDb.OleDbDataAdapter(strQuery, strConnection)
                            Dim DataReader As New OleDb.OleDbCommandBuilder(dataAdapter)
                            ' Three parameters, added in the order their placeholders appear in
                            ' strQuery.
                            dataAdapter.SelectCommand.Parameters.AddWithValue("@HostName", If(ComputerNames, String.Empty))
                            dataAdapter.SelectCommand.Parameters.AddWithValue("@VMName", If(VM_Name, String.Empty))
                            dataAdapter.SelectCommand.Parameters.AddWithValue("@Week", If(WeekNames, String.Empty))
                            dataAdapter.Fill(dt)
                        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                            mGlob.OpenSQLConnection(sqlcon, ADConnectionManager.GetSQLDBName)
                            Dim SqlCmd1 As New SqlCommand(strQuery, sqlcon)
                            SqlCmd1.Parameters.AddWithValue("@HostName", If(ComputerNames, String.Empty))
                            SqlCmd1.Parameters.AddWithValue("@VMName", If(VM_Name, String.Empty))
                            SqlCmd1.Parameters.AddWithValue("@Week", If(WeekNames, String.Empty))
                            Dim SqlDa As New SqlDataAdapter(SqlCmd1)
                            SqlDa.Fill(dt)
                            mGlob.CloseSQLConnection(sqlcon, False)
                        End If
                        If dt.Rows.Count > 0 Then
                            For Each hvdatarow As DataRow In dt.Rows()
                                If Not IsDBNull(hvdatarow(0)) Then
                                    ' IsFirstCounterread was reset only at the start of the week,
                                    ' so r rises once per week and all counters fill one row.
                                    If IsFirstCounterread = False Then
                                        r = r + 1
                                        IsFirstCounterread = True
                                    End If
                                    dblAverage = CDbl(hvdatarow(0))
                                    If r <= recno Then
                                        overallreport.Rows(recno - 1)(countername_Replace) = dblAverage
                                    Else
                                        If blnIsFromVM Then
                                            ' An empty string fills Hard Disk Name on these rows,
                                            ' followed by the week number and the first counter's
                                            ' average.
                                            overallreport.Rows.Add(ComputerNames, VM_Name, "", WeekNames, dblAverage)
                                        Else
                                            overallreport.Rows.Add(ComputerNames, "", WeekNames, dblAverage)
                                        End If

                                        recno = recno + 1
                                    End If
                                Else
                                    If IsFirstCounterread = False Then
                                        r = r + 1
                                        IsFirstCounterread = True
                                    End If
                                    If r <= recno Then
                                        ' A null average becomes 0.0 in this week's row.
                                        overallreport.Rows(recno - 1)(countername_Replace) = 0.0
                                    Else
                                        If blnIsFromVM Then
                                            overallreport.Rows.Add(ComputerNames, VM_Name, "", WeekNames, 0.0)
                                        Else
                                            overallreport.Rows.Add(ComputerNames, "", WeekNames, 0.0)
                                        End If

                                        recno = recno + 1
                                    End If

                                End If
                            Next
                        End If
                    Next
1120:
                    ' Both paths reach this point once per week, and only the progress count
                    ' moves; r and recno carry on across weeks and hosts.
                    c = c + 1
                Next
                ' Restarts the progress count so the next host or VM again runs from 0 to 52.
                c = 0
            Next
            ' Reached only when every query and write succeeded, so the report table is written
            ' once from the complete table.
            FillDataTableInDB(overallreport, _connectionString, strReportTableName)
        Catch ex As Exception
            ' Only the VB error number and the message are logged, and the exception stops here.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateVMSummaryByWeek")
        End Try
        ' Valuelist is not assigned in this method, so the return is the same after success or
        ' after a logged error.
        Return Valuelist
    End Function

End Class
