' Builds per-time-slot summary tables from a monitor table, one keyed by 15-minute slots and one
' by half-hour slots, by averaging each configured counter and writing the gathered rows to a
' report table. Both aggregation methods nest their loops the same way: each host or VM in
' lstPerformanceCollection, then each slot label, then each matching disk instance, then each key
' of Me.Counters. Each step runs one parameterised AVG query against an Access file through Jet
' OLE DB or against SQL Server, chosen by ADConnectionManager.BackEndDatabase. Query values are
' bound through the shared AddFilterParameters helper. Non-null averages fill one row per host or
' VM, disk and slot, are also appended to Me.Valuelist, and the finished table goes to
' FillDataTableInDB once, after every loop ends.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Odbc
Imports Microsoft.VisualBasic
Imports System.Data.Common
Imports System.Management
Imports Pelvera.UI.MSSegmentedProgressBar
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Management.Automation
Imports Pelvera.Common.SystemUtilities
Imports Pelvera.Common.Utilities


Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_CommonUtilities

Partial Public Class PerformanceReport
    Inherits Hyper_V_Suite_Common.DataCollectionBase
#Region "Variable Declaration"
#End Region

#Region "Aggregates Methods"
#Region "AggregateVMSummaryByFifteenMinutes"
    ''' <summary>
    ''' Builds one report row per host or VM, disk instance and 15-minute slot, holding the average
    ''' of every counter in Me.Counters over the readings in strMonitorTableName for that slot. The
    ''' table then goes to DecorateExcelFile. lstTimeSlots holds the slot labels, matched as text
    ''' against FifteenMinutesofDay. For a host or VM without instances in lstCounterInstance no disk
    ''' filter is applied and the disk column is left blank.
    ''' </summary>
    Private Sub AggregateVMSummaryByFifteenMinutes(ByVal lstPerformanceCollection As List(Of PerformanceCollection), ByVal lstCounterInstance As List(Of Hyper_V_Suite_Common.CounterInstance), ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal strMonitorTableName As String, ByVal lstTimeSlots As List(Of String))
        ' Holds the single-row result of one AVG query. It is replaced before each query so a
        ' previous counter's value is never read again.
        Dim dtResult As New DataTable
        Dim dattemp As New DataTable
        ' Number of report rows added so far. It is never reset, so rows for every host or VM in
        ' the list pile up in the same dattemp.
        Dim intcount As Integer = 0
        ' Marks whether the current slot and instance pair has already produced a non-null
        ' average. It decides whether a result starts a new row or fills the last one.
        Dim itemfound As Boolean = False
        ' Number of slot and instance pairs that produced at least one non-null average. It starts
        ' at the Integer default of zero and is compared with intcount to find the row that
        ' belongs to the current pair.
        Dim CounterCount As Integer
        ' Connection handle passed to OpenSQLConnection and CloseSQLConnection on the SQL Server
        ' path. It is typed Object, so the SqlCommand constructor receives it by late binding.
        Dim ln As Object = Nothing
        Dim strSQL As String
        Dim strTaskName As String = String.Empty
        Dim strHostName As String = String.Empty
        ' Set only in VM mode. In host mode it stays empty, so both the instance match and the [VM
        ' Name] filter compare against an empty string.
        Dim strVMName As String = String.Empty
        Try
            ' The identity columns are added first and in a fixed order because later Rows.Add
            ' calls fill them by position: host, optional VM, disk, slot. Counter columns come
            ' after them.
            If Not dattemp.Columns.Contains("Host Name") Then
                dattemp.Columns.Add("Host Name", GetType(String))
            End If
            If blnIsFromVM = True Then
                If Not dattemp.Columns.Contains("VM Name") Then
                    dattemp.Columns.Add("VM Name", GetType(String))
                End If
            End If
            If Not dattemp.Columns.Contains("Hard Disk Name") Then
                dattemp.Columns.Add("Hard Disk Name", GetType(String))
            End If
            If Not dattemp.Columns.Contains("Summarize(By Every 15 minutes of the day)") Then
                dattemp.Columns.Add("Summarize(By Every 15 minutes of the day)", GetType(String))
            End If
            ' Everything below runs once per host or VM. The loop's only output is rows appended
            ' to the shared dattemp.
            For Each pc As Hyper_V_Suite_Common.PerformanceCollection In lstPerformanceCollection
                Dim RowsAffected As Integer = 0
                ' In host mode strVMName is never assigned, so it keeps its empty starting value
                ' for every item.
                If blnIsFromVM Then
                    strVMName = pc.VMName
                    strHostName = pc.HostName
                    strTaskName = pc.TaskName
                    Me.objProcessingDlg.SetReportDescription("Aggregating Every 15 minutes of the day summarize report for Selected VM " & Quotes(strVMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")
                Else
                    strHostName = pc.HostName
                    strTaskName = pc.TaskName
                    Me.objProcessingDlg.SetReportDescription("Aggregating Every 15 minutes of the day summarize report for Host " & Quotes(strHostName) & Space(1) & "...")
                End If
                Dim _itemscount As Integer = lstTimeSlots.Count
                ' The bar is rescaled to the slot count for each host or VM, and RowsAffected
                ' restarts at zero for each, so the bar shows the progress of the current item
                ' only.
                Me.objProcessingDlg.SetMaxProgressBarValue(_itemscount)
                For Each interval As String In lstTimeSlots
                    ' This runs before the slot is processed, so it reports how many slots are
                    ' already finished.
                    Me.objProcessingDlg.SetProgress(RowsAffected, _itemscount)
                    ' Reset for each slot, so the no-instance branch below produces at most one
                    ' row per slot.
                    itemfound = False
                    ' Any instance whose host or VM name matches case-insensitively selects the
                    ' per-disk branch. Or evaluates both comparisons, so an instance with an empty
                    ' VMName also matches in host mode, where strVMName is empty.
                    If lstCounterInstance.Exists(Function(i) String.Equals(i.HostName, strHostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(i.VMName, strVMName, StringComparison.InvariantCultureIgnoreCase)) Then
                        For Each iname As Hyper_V_Suite_Common.CounterInstance In lstCounterInstance
                            If String.Equals(iname.HostName, strHostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(iname.VMName, strVMName, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Reset for each matching instance, so every disk gets its own row
                                ' within the slot.
                                itemfound = False
                                For Each cName As String In Me.Counters.Keys
                                    Dim _newcname As String = cName
                                    ' Counter keys are turned into the monitor table's column
                                    ' names by replacing '.', '\' and '/' with spaces. For
                                    ' example, "A.B\C/D" becomes "A B C D".
                                    If _newcname.Contains(".") Or _newcname.Contains("\") Or _newcname.Contains("/") Then
                                        _newcname = _newcname.Replace(".", " ")
                                        _newcname = _newcname.Replace("\", " ")
                                        _newcname = _newcname.Replace("/", " ")
                                    End If
                                    ' A counter column is created the first time its name is seen.
                                    ' Rows added earlier get DBNull in it, and so does any later
                                    ' row whose average for this counter is null.
                                    If Not dattemp.Columns.Contains(_newcname) Then
                                        dattemp.Columns.Add(_newcname, GetType(Double))
                                    End If
                                    dtResult = New DataTable
                                    ' The counter name is placed in the SQL text as a bracketed
                                    ' identifier. The four filter values are bound as @p0 to @p3
                                    ' in the order host, VM, disk, slot.
                                    strSQL = "Select AVG([" & _newcname & "]) AS TEST From  " & "[" & strMonitorTableName & "]" & " " & " Where [Host Name] = @p0" & " AND [VM Name] = @p1" & " AND [Hard Disk Name] = @p2" & " AND " & " " & " [FifteenMinutesofDay] = @p3"
                                    ' On the Access path the adapter is built from a connection
                                    ' string that uses _connectionString as the database file
                                    ' path. Fill opens and closes that connection itself.
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                        Dim dadapter As New OleDbDataAdapter(strSQL, strConnection)
                                        ' OleDb binds parameters by position rather than by name,
                                        ' so the argument order here must match the order of the
                                        ' placeholders in strSQL.
                                        AddFilterParameters(dadapter.SelectCommand, strHostName, strVMName, iname.InstanceName, interval)
                                        Dim da As OleDbCommandBuilder = New OleDbCommandBuilder(dadapter)
                                        dadapter.Fill(dtResult)

                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        ' On the SQL Server path a connection is opened and closed
                                        ' around every single counter query.
                                        OpenSQLConnection(ln, ADConnectionManager.GetSQLDBName)

                                        Dim Adp As SqlCommand = New SqlCommand(strSQL, ln)
                                        AddFilterParameters(Adp, strHostName, strVMName, iname.InstanceName, interval)
                                        Dim dap As SqlDataAdapter = New SqlDataAdapter(Adp)
                                        dap.Fill(dtResult)
                                        CloseSQLConnection(ln, False)
                                    End If
                                    ' AVG over rows that match nothing returns one row holding
                                    ' NULL. The IsDBNull test therefore skips slots with no
                                    ' readings, and such a slot adds no report row.
                                    If dtResult.Rows.Count > 0 Then
                                        For Each dr As DataRow In dtResult.Rows
                                            If Not IsDBNull(dr.Item(0)) Then
                                                ' Only the first non-null counter of a slot and
                                                ' instance pair counts the pair. Later counters of
                                                ' the same pair leave CounterCount unchanged.
                                                If itemfound = False Then
                                                    CounterCount = CounterCount + 1
                                                    itemfound = True
                                                End If
                                                Dim Result As Double = dr.Item(0)
                                                ' Every non-null average is also appended to
                                                ' Me.Valuelist, keyed by its slot label, whether or
                                                ' not it starts a new row.
                                                Me.Valuelist.Add(New KeyValuePair(Of String, Double)(interval, Result))
                                                ' Once a pair has counted itself, CounterCount
                                                ' equals intcount, so later counters of the pair
                                                ' update the last row. Example: counter A gives 5,
                                                ' so CounterCount becomes 1 while intcount is 0, and
                                                ' a row is added (intcount 1). Counter B gives 7; 1
                                                ' <= 1, so Rows(0) gets B = 7. At the next instance
                                                ' A gives 3, CounterCount becomes 2 > 1, and a new
                                                ' row is added.
                                                If CounterCount <= intcount Then
                                                    dattemp.Rows((intcount - 1)).Item(_newcname) = Result
                                                Else
                                                    If blnIsFromVM Then
                                                        ' Rows.Add fills columns in the order they were
                                                        ' added; Result goes into the column of the counter
                                                        ' being read.
                                                        dattemp.Rows.Add(strHostName, strVMName, iname.InstanceName, interval).Item(_newcname) = Result
                                                    Else
                                                        ' Without a VM Name column there are three identity
                                                        ' values: host, disk instance and slot.
                                                        dattemp.Rows.Add(strHostName, iname.InstanceName, interval).Item(_newcname) = Result
                                                    End If
                                                    ' Keeps intcount equal to CounterCount, which lets
                                                    ' the next counter of the same pair find this row at
                                                    ' index intcount - 1.
                                                    intcount = intcount + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' No counter instance matches this host or VM, so one row per slot is
                        ' built with no disk filter at all.
                        For Each cName As String In Me.Counters.Keys
                            Dim _newcname As String = cName
                            If _newcname.Contains(".") Or _newcname.Contains("\") Or _newcname.Contains("/") Then
                                _newcname = _newcname.Replace(".", " ")
                                _newcname = _newcname.Replace("\", " ")
                                _newcname = _newcname.Replace("/", " ")
                            End If
                            If Not dattemp.Columns.Contains(_newcname) Then
                                dattemp.Columns.Add(_newcname, GetType(Double))
                            End If
                            dtResult = New DataTable
                            ' This query has three placeholders because the disk condition is left
                            ' out. The slot value is therefore bound as @p2.
                            strSQL = "Select AVG([" & _newcname & "]) AS TEST From  " & "[" & strMonitorTableName & "]" & " " & " Where [Host Name] = @p0" & " AND [VM Name] = @p1" & " AND " & " " & " [FifteenMinutesofDay] = @p2"

                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                Dim dadapter As New OleDbDataAdapter(strSQL, strConnection)
                                ' Only host, VM and slot are passed, matching the three
                                ' placeholders in strSQL.
                                AddFilterParameters(dadapter.SelectCommand, strHostName, strVMName, interval)
                                Dim da As OleDbCommandBuilder = New OleDbCommandBuilder(dadapter)
                                dadapter.Fill(dtResult)

                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                OpenSQLConnection(ln, ADConnectionManager.GetSQLDBName)

                                Dim Adp As SqlCommand = New SqlCommand(strSQL, ln)
                                AddFilterParameters(Adp, strHostName, strVMName, interval)
                                Dim dap As SqlDataAdapter = New SqlDataAdapter(Adp)
                                dap.Fill(dtResult)
                                CloseSQLConnection(ln, False)
                            End If
                            If dtResult.Rows.Count > 0 Then
                                For Each dr As DataRow In dtResult.Rows
                                    If Not IsDBNull(dr.Item(0)) Then
                                        If itemfound = False Then
                                            CounterCount = CounterCount + 1
                                            itemfound = True
                                        End If
                                        Dim Result As Double = dr.Item(0)
                                        Me.Valuelist.Add(New KeyValuePair(Of String, Double)(interval, Result))
                                        If CounterCount <= intcount Then
                                            dattemp.Rows((intcount - 1)).Item(_newcname) = Result
                                        Else
                                            If blnIsFromVM Then
                                                ' The disk column is filled with an empty string,
                                                ' which marks a row that covers all disks.
                                                dattemp.Rows.Add(strHostName, strVMName, "", interval).Item(_newcname) = Result
                                            Else
                                                dattemp.Rows.Add(strHostName, "", interval).Item(_newcname) = Result
                                            End If
                                            intcount = intcount + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Counts slots finished for the current host or VM. The count feeds the next
                    ' SetProgress call.
                    RowsAffected = RowsAffected + 1
                Next
            Next
            ' Runs once, after every host or VM and slot has been processed. An exception anywhere
            ' above jumps to the Catch and skips this call, so nothing from this run is passed on.
            FillDataTableInDB(dattemp, _connectionString, strReportTableName)
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller gets no sign that the report table
            ' was not written.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateByHalfanHourofDay")
        End Try
    End Sub
#End Region

#Region "AggregateVMSummaryByHalfHour"
    ''' <summary>
    ''' Same flow as the 15-minute aggregation, but slots are matched against HalfanHour. The
    ''' no-instance query keeps the disk placeholder.
    ''' </summary>
    Private Sub AggregateVMSummaryByHalfHour(ByVal lstPerformanceCollection As List(Of PerformanceCollection), ByVal lstCounterInstance As List(Of Hyper_V_Suite_Common.CounterInstance), ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal strMonitorTableName As String, ByVal lstTimeSlots As List(Of String))
        Dim dtResult As New DataTable
        Dim dattemp As New DataTable
        Dim intcount As Integer = 0
        Dim itemfound As Boolean = False
        Dim CounterCount As Integer
        Dim ln As Object = Nothing
        Dim strSQL As String
        Dim strTaskName As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim strVMName As String = String.Empty
        Try
            If Not dattemp.Columns.Contains("Host Name") Then
                dattemp.Columns.Add("Host Name", GetType(String))
            End If

            ' Same column layout as the 15-minute table, so the positional Rows.Add calls below
            ' use the same value order.
            If blnIsFromVM AndAlso Not dattemp.Columns.Contains("VM Name") Then
                dattemp.Columns.Add("VM Name", GetType(String))
            End If

            If Not dattemp.Columns.Contains("Hard Disk Name") Then
                dattemp.Columns.Add("Hard Disk Name", GetType(String))
            End If

            ' Only the slot column header differs from the 15-minute table. Slot labels are
            ' matched against the [HalfanHour] column of the monitor table.
            If Not dattemp.Columns.Contains("Summarize(By Every Half hour of the day)") Then
                dattemp.Columns.Add("Summarize(By Every Half hour of the day)", GetType(String))
            End If
            For Each pc As Hyper_V_Suite_Common.PerformanceCollection In lstPerformanceCollection
                Dim RowsAffected As Integer = 0
                If blnIsFromVM Then
                    strVMName = pc.VMName
                    strHostName = pc.HostName
                    strTaskName = pc.TaskName
                    Me.objProcessingDlg.SetReportDescription("Aggregating Every Half hour of the day summarize report for Selected VM " & Quotes(strVMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")
                Else
                    strHostName = pc.HostName
                    strTaskName = pc.TaskName
                    Me.objProcessingDlg.SetReportDescription("Aggregating Every Half hour of the day summarize report for Host " & Quotes(strHostName) & Space(1) & "...")
                End If
                Dim _itemscount As Integer = lstTimeSlots.Count
                Me.objProcessingDlg.SetMaxProgressBarValue(_itemscount)
                For Each interval As String In lstTimeSlots
                    Me.objProcessingDlg.SetProgress(RowsAffected, _itemscount)
                    itemfound = False
                    ' Same instance-selection rule as the 15-minute method. Host or VM names are
                    ' compared case-insensitively with a non-short-circuit Or.
                    If lstCounterInstance.Exists(Function(i) String.Equals(i.HostName, strHostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(i.VMName, strVMName, StringComparison.InvariantCultureIgnoreCase)) Then
                        For Each iname As Hyper_V_Suite_Common.CounterInstance In lstCounterInstance
                            If String.Equals(iname.HostName, strHostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(iname.VMName, strVMName, StringComparison.InvariantCultureIgnoreCase) Then
                                itemfound = False
                                For Each cName As String In Me.Counters.Keys
                                    Dim _newcname As String = cName
                                    If _newcname.Contains(".") Or _newcname.Contains("\") Or _newcname.Contains("/") Then
                                        _newcname = _newcname.Replace(".", " ")
                                        _newcname = _newcname.Replace("\", " ")
                                        _newcname = _newcname.Replace("/", " ")
                                    End If
                                    If Not dattemp.Columns.Contains(_newcname) Then
                                        dattemp.Columns.Add(_newcname, GetType(Double))
                                    End If
                                    dtResult = New DataTable
                                    ' Same four-parameter layout as the 15-minute per-disk query.
                                    ' Only the slot column differs.
                                    strSQL = "Select AVG([" & _newcname & "]) AS TEST From  " & "[" & strMonitorTableName & "]" & " " & " Where [Host Name] = @p0" & " AND [VM Name] = @p1" & " AND [Hard Disk Name] = @p2" & " AND " & " " & " [HalfanHour] = @p3"
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                        Dim dadapter As New OleDbDataAdapter(strSQL, strConnection)
                                        AddFilterParameters(dadapter.SelectCommand, strHostName, strVMName, iname.InstanceName, interval)
                                        Dim da As OleDbCommandBuilder = New OleDbCommandBuilder(dadapter)
                                        dadapter.Fill(dtResult)

                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        OpenSQLConnection(ln, ADConnectionManager.GetSQLDBName)

                                        Dim Adp As SqlCommand = New SqlCommand(strSQL, ln)
                                        AddFilterParameters(Adp, strHostName, strVMName, iname.InstanceName, interval)
                                        Dim dap As SqlDataAdapter = New SqlDataAdapter(Adp)
                                        dap.Fill(dtResult)
                                        CloseSQLConnection(ln, False)
                                    End If
                                    If dtResult.Rows.Count > 0 Then
                                        For Each dr As DataRow In dtResult.Rows
                                            If Not IsDBNull(dr.Item(0)) Then
                                                If itemfound = False Then
                                                    CounterCount = CounterCount + 1
                                                    itemfound = True
                                                End If
                                                Dim Result As Double = dr.Item(0)
                                                Me.Valuelist.Add(New KeyValuePair(Of String, Double)(interval, Result))
                                                If CounterCount <= intcount Then
                                                    dattemp.Rows((intcount - 1)).Item(_newcname) = Result
                                                Else
                                                    If blnIsFromVM Then
                                                        dattemp.Rows.Add(strHostName, strVMName, iname.InstanceName, interval).Item(_newcname) = Result
                                                    Else
                                                        dattemp.Rows.Add(strHostName, iname.InstanceName, interval).Item(_newcname) = Result
                                                    End If
                                                    intcount = intcount + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        For Each cName As String In Me.Counters.Keys
                            Dim _newcname As String = cName
                            If _newcname.Contains(".") Or _newcname.Contains("\") Or _newcname.Contains("/") Then
                                _newcname = _newcname.Replace(".", " ")
                                _newcname = _newcname.Replace("\", " ")
                                _newcname = _newcname.Replace("/", " ")
                            End If
                            If Not dattemp.Columns.Contains(_newcname) Then
                                dattemp.Columns.Add(_newcname, GetType(Double))
                            End If
                            dtResult = New DataTable
                            ' Unlike the 15-minute method, the no-instance query still carries the
                            ' disk condition. It is bound to an empty string, so it averages only
                            ' readings whose [Hard Disk Name] equals an empty string.
                            strSQL = "Select AVG([" & _newcname & "]) AS TEST From  " & "[" & strMonitorTableName & "]" & " " & " Where [Host Name] = @p0" & " AND [VM Name] = @p1" & " AND [Hard Disk Name] = @p2" & " AND " & " " & " [HalfanHour] = @p3"

                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                Dim dadapter As New OleDbDataAdapter(strSQL, strConnection)
                                ' String.Empty fills the @p2 disk slot, which keeps the slot label
                                ' in the fourth position, where the query expects it.
                                AddFilterParameters(dadapter.SelectCommand, strHostName, strVMName, String.Empty, interval)
                                Dim da As OleDbCommandBuilder = New OleDbCommandBuilder(dadapter)
                                dadapter.Fill(dtResult)

                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                OpenSQLConnection(ln, ADConnectionManager.GetSQLDBName)

                                Dim Adp As SqlCommand = New SqlCommand(strSQL, ln)
                                AddFilterParameters(Adp, strHostName, strVMName, String.Empty, interval)
                                Dim dap As SqlDataAdapter = New SqlDataAdapter(Adp)
                                dap.Fill(dtResult)
                                CloseSQLConnection(ln, False)
                            End If
                            If dtResult.Rows.Count > 0 Then
                                For Each dr As DataRow In dtResult.Rows
                                    If Not IsDBNull(dr.Item(0)) Then
                                        If itemfound = False Then
                                            CounterCount = CounterCount + 1
                                            itemfound = True
                                        End If
                                        Dim Result As Double = dr.Item(0)
                                        Me.Valuelist.Add(New KeyValuePair(Of String, Double)(interval, Result))
                                        ' Same row-finding rule as the 15-minute method: when
                                        ' CounterCount does not exceed intcount, the value goes
                                        ' into the last row added.
                                        If CounterCount <= intcount Then
                                            dattemp.Rows((intcount - 1)).Item(_newcname) = Result
                                        Else
                                            If blnIsFromVM Then
                                                dattemp.Rows.Add(strHostName, strVMName, "", interval).Item(_newcname) = Result
                                            Else
                                                dattemp.Rows.Add(strHostName, "", interval).Item(_newcname) = Result
                                            End If
                                            intcount = intcount + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    RowsAffected = RowsAffected + 1
                Next
            Next
            ' Writes the half-hour table once, after all loops have finished, to the report table
            ' named by the caller.
            FillDataTableInDB(dattemp, _connectionString, strReportTableName)
        Catch ex As Exception
            ' Any failure is logged under this label and swallowed. FillDataTableInDB is then
            ' skipped, as in the 15-minute method.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateVMSummaryByHalfanHourofDay")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Adds one parameter per value, in the order given, to a command of any provider through the
    ''' DbCommand base type. This serves both the OleDb and SqlClient paths.
    ''' </summary>
    Private Shared Sub AddFilterParameters(ByVal cmd As DbCommand, ByVal ParamArray values() As String)
        For i As Integer = 0 To values.Length - 1
            Dim prm As DbParameter = cmd.CreateParameter()
            ' Names run @p0, @p1 and so on by position, so the caller's argument order has to
            ' match the placeholders in the SQL text.
            prm.ParameterName = "@p" & i
            ' A Nothing value, such as an instance with no name, is bound as an empty string
            ' instead of a database NULL, so it compares equal to empty column values.
            prm.Value = If(values(i), String.Empty)
            cmd.Parameters.Add(prm)
        Next
    End Sub
#End Region
End Class
