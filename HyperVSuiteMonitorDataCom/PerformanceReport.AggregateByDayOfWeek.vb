' Turns stored counter samples into a weekday summary for the performance report, asking the back
' end for one parameterized AVG per counter, per host or VM and per weekday.
' ADConnectionManager.BackEndDatabase chooses the back end: a Jet file through OLE DB or SQL
' Server. The row count i and the block count indexh are shared by every loop, and together they
' decide whether an average starts a new row or fills a column of the last row. Progress is pushed
' to objProcessingDlg before each day. The finished matrix is written only after every host or VM
' has been processed.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Management
Imports System.Management.Automation

Imports Pelvera.Windows.Application
Imports Hyper_V_Suite_Common
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports System.Xml.XPath

Partial Public Class PerformanceReport
    Inherits DataCollectionBase


    'Added for Day of Week Report
    Private Function AggregateByDayOfWeek(ByVal lstPerformanceCollection As List(Of PerformanceCollection), ByVal lstCounterInstance As List(Of CounterInstance), ByVal counter As Object, ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal strMonitorTableName As String) As Object
        ' For each host or VM in lstPerformanceCollection and each weekday, this averages every
        ' counter in counter. When lstCounterInstance has entries it does so per matching counter
        ' instance. It builds one row per instance and day, with one column per counter, saves the
        ' table through FillDataTableInDB and returns Valuelist for the chart.
        Dim cmd1, strCond As String


        strCond = ""
        Dim dtRpt1, dataTableReport As DataTable

        ' Declared outside the Try so the Catch block can still close it if a query fails after
        ' the connection was opened and before it was closed.
        Dim SQLDBCon As SqlClient.SqlConnection = Nothing
        Dim BLDBCon As OleDbConnection = Nothing
        Dim bBL As Boolean = False
        Dim bIsTempTableCreated As Boolean = False
        Dim szTempTableName As String = String.Empty
        dtRpt1 = New DataTable
        cmd1 = ""
        ' i counts rows added to dtRptMatrix and starts at 0 as an Integer default, so Rows(i - 1)
        ' is always the last row added.
        Dim i, ECount As Integer
        ' The order of this list sets the row order in the report, Monday first. Each name is also
        ' bound as the @Weekday value, so it has to match the text stored in the [Weekday] column.
        Dim weekdays As New List(Of String)
        Dim dtRptMatrix As New DataTable()

        ' indexh counts row blocks started, where a block is one instance on one day, or one day
        ' when no instances are given. It moves one step ahead of i when a new block begins, and i
        ' catches up when that block's row is added.
        Dim indexh As Integer = 0

        ' This flag lets only the first counter result of a block advance indexh. Later counters
        ' in the same block then write into the row that the first counter created.
        Dim bolVSBlock As Boolean = False
        ' strVMName is assigned only in the VM branch, so in host mode it keeps its initial empty
        ' value for every iteration.
        Dim strHostName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim strTaskName As String = String.Empty
        Dim cntCounter As Integer

        Try
            weekdays.Add("Monday")
            weekdays.Add("Tuesday")
            weekdays.Add("Wednesday")
            weekdays.Add("Thursday")
            weekdays.Add("Friday")
            weekdays.Add("Saturday")
            weekdays.Add("Sunday")

            ' The order of these fixed columns matters because rows are added with positional
            ' arrays. The value after the day name lands in the first counter column.
            If Not dtRptMatrix.Columns.Contains("Host Name") Then
                dtRptMatrix.Columns.Add("Host Name", GetType(String))
            End If
            ' Adding VM Name only in VM mode moves every later column one place right, which is
            ' why the row arrays differ between the two modes.
            If blnIsFromVM = True Then
                If Not dtRptMatrix.Columns.Contains("VM Name") Then
                    dtRptMatrix.Columns.Add("VM Name", GetType(String))
                End If
            End If
            If Not dtRptMatrix.Columns.Contains("Instance Name") Then
                dtRptMatrix.Columns.Add("Instance Name", GetType(String))
            End If

            ' This column holds the weekday name of each row.
            If Not dtRptMatrix.Columns.Contains("Summarize(By Day of week)") Then
                dtRptMatrix.Columns.Add("Summarize(By Day of week)", GetType(String))
            End If

            For Each row1 As PerformanceCollection In lstPerformanceCollection

                cntCounter = 0

                If blnIsFromVM = True Then
                    strVMName = row1.VMName
                    strHostName = row1.HostName
                    strTaskName = row1.TaskName
                    ' Only the description text changes per host or VM; the progress bar is reset
                    ' just below.
                    objProcessingDlg.SetReportDescription("Aggregating Day of Week summarize report for Selected VM " & mGlob.Quotes(strVMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(strHostName) & "...")
                ElseIf blnIsFromVM = False Then
                    strHostName = row1.HostName
                    strTaskName = row1.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Day of Week summarize report for Host " & mGlob.Quotes(strHostName) & Space(1) & "...")
                End If

                ' This is always 7, the length of the fixed weekday list.
                ECount = weekdays.Count

                ' The bar counts days, 0 to 6, and restarts for each host or VM in
                ' lstPerformanceCollection.
                objProcessingDlg.SetMaxProgressBarValue(ECount)
                For Each day In weekdays

                    objProcessingDlg.SetProgress(cntCounter, ECount)


                    ' Reset per day so the first counter result of the new day opens a new row.
                    bolVSBlock = False
                    ' With an instance list, one row per matching instance and day is built.
                    ' Without one, a single row per day is built with an empty instance name.
                    If lstCounterInstance.Count > 0 Then
                        For Each cntrdsply In lstCounterInstance
                            ' An instance matches when either its host name or its VM name equals
                            ' the current one, ignoring case. Any number of entries may match, and
                            ' each one produces its own row for the day.
                            If (String.Equals(strHostName, cntrdsply.HostName, StringComparison.InvariantCultureIgnoreCase) = True) _
                               Or (String.Equals(strVMName, cntrdsply.VMName, StringComparison.InvariantCultureIgnoreCase) = True) Then
                                ' Reset per matching instance, so each instance starts its own
                                ' block and row.
                                bolVSBlock = False
                                ' counter is late bound, so each item only needs a Key property.
                                ' The order it enumerates in sets the order in which counter
                                ' columns are added.
                                For Each objCounter In counter
                                    Dim counterKey As String = objCounter.Key
                                    Dim countName As String = counterKey
                                    ' The key is reshaped into a column name by turning each dot,
                                    ' backslash or slash into a space, so that "Memory\Available
                                    ' MBytes" becomes "Memory Available MBytes". The monitor table
                                    ' must have a column with that name.
                                    If countName.Contains(".") = True Or countName.Contains("\") = True Or countName.Contains("/") = True Then
                                        countName = countName.Replace(".", " ")
                                        countName = countName.Replace("\", " ")
                                        countName = countName.Replace("/", " ")
                                    End If
                                    ' Each counter column is created once, as Double, the first
                                    ' time it is seen. Later hosts, VMs and days reuse it.
                                    If Not dtRptMatrix.Columns.Contains(countName) Then
                                        dtRptMatrix.Columns.Add(countName, GetType(Double))
                                    End If
                                    ' A fresh table for each query keeps earlier results from
                                    ' being read again by the row loop below.
                                    dtRpt1 = New DataTable
                                    If blnIsFromVM = True Then
                                        ' The counter column and table name are concatenated
                                        ' inside brackets because identifiers cannot be
                                        ' parameters. All filter values go through parameters
                                        ' instead.
                                        cmd1 = "Select AVG([" & countName & "]) AS TEST From  " & _
                                                "[" & strMonitorTableName & "]" & _
                                                " " & _
                                                " Where [Host Name] = " & _
                                                "@HostName" & _
                                                " AND [VM Name] = " & _
                                                "@VMName" & _
                                                " AND [Instance Name] =" & _
                                                "@InstanceName" & _
                                                " AND [Weekday] =" & _
                                                "@Weekday" & _
                                                ""
                                    Else
                                        cmd1 = "Select AVG([" & countName & "]) AS TEST From  " & _
                                                "[" & strMonitorTableName & "]" & _
                                                " " & _
                                                " Where [Host Name] = " & _
                                                "@HostName" & _
                                                " AND [Instance Name] =" & _
                                                "@InstanceName" & _
                                                " AND [Weekday] =" & _
                                                "@Weekday" & _
                                                ""
                                    End If
                                    ' A value of 0 selects the Jet file and 1 selects SQL Server.
                                    ' Any other value runs no query, so dtRpt1 stays empty and no
                                    ' row is added for this counter.
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        ' Here _connectionString is used as the Jet data source,
                                        ' and the same string is later passed to
                                        ' FillDataTableInDB.
                                        Dim ConString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                        Dim dap As OleDb.OleDbDataAdapter
                                        dap = New OleDb.OleDbDataAdapter(cmd1, ConString)
                                        ' OLE DB binds parameters by position, not by name, so the
                                        ' calls must follow the placeholder order in cmd1: host,
                                        ' VM when present, instance, weekday. If(x, String.Empty)
                                        ' binds an empty string instead of Nothing.
                                        dap.SelectCommand.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                        If blnIsFromVM = True Then
                                            dap.SelectCommand.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                                        End If
                                        dap.SelectCommand.Parameters.AddWithValue("@InstanceName", If(cntrdsply.InstanceName, String.Empty))
                                        dap.SelectCommand.Parameters.AddWithValue("@Weekday", day)
                                        Dim CBR As OleDb.OleDbCommandBuilder
                                        CBR = New OleDb.OleDbCommandBuilder(dap)
                                        dap.Fill(dtRpt1)
                                    Else
                                        If ADConnectionManager.BackEndDatabase = 1 Then
                                            ' A connection is opened for each query and closed
                                            ' straight after the fill at the end of this block.
                                            mGlob.OpenSQLConnection(SQLDBCon, ADConnectionManager.GetSQLDBName())
                                            Dim ocm As New SqlClient.SqlCommand(cmd1, SQLDBCon)
                                            ocm.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                            If blnIsFromVM = True Then
                                                ocm.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                                            End If
                                            ocm.Parameters.AddWithValue("@InstanceName", If(cntrdsply.InstanceName, String.Empty))
                                            ocm.Parameters.AddWithValue("@Weekday", day)
                                            Dim dap1 As New SqlClient.SqlDataAdapter(ocm)
                                            dap1.Fill(dtRpt1)
                                            mGlob.CloseSQLConnection(SQLDBCon, False)
                                        End If
                                    End If
                                    ' An AVG without GROUP BY returns one row even when no samples
                                    ' match, and its value is then DBNull, so this loop normally
                                    ' runs once.
                                    If dtRpt1.Rows.Count > 0 Then
                                        For Each dtRpt1Row As DataRow In dtRpt1.Rows
                                            If Not IsDBNull(dtRpt1Row(0)) Then
                                                ' Only the first non-empty result of a block moves
                                                ' indexh ahead of i, which makes the check below add
                                                ' a new row.
                                                If bolVSBlock = False Then
                                                    indexh = indexh + 1
                                                    bolVSBlock = True
                                                End If

                                                Dim valuerpt As Double = CDbl(dtRpt1Row(0))
                                                ' Worked case: with 3 rows added, i and indexh are
                                                ' both 3. A new block raises indexh to 4, which is
                                                ' more than 3, so a row is added and i becomes 4.
                                                ' The next counter sees 4 <= 4 and writes into
                                                ' Rows(3).
                                                If indexh <= i Then
                                                    dtRptMatrix.Rows(i - 1).Item(countName) = valuerpt
                                                Else
                                                    If blnIsFromVM = True Then
                                                        ' Each array fills the leading columns in order.
                                                        ' valuerpt lands in the first counter column, and
                                                        ' later counters fill their own columns through the
                                                        ' update branch.
                                                        dtRptMatrix.Rows.Add(New Object() {strHostName, strVMName, cntrdsply.InstanceName, day, valuerpt})
                                                    Else
                                                        dtRptMatrix.Rows.Add(New Object() {strHostName, cntrdsply.InstanceName, day, valuerpt})
                                                    End If
                                                    i = i + 1
                                                End If
                                            Else
                                                ' When no samples match, the average is stored as 0,
                                                ' so every matching instance still gets one row for
                                                ' each weekday.
                                                If bolVSBlock = False Then
                                                    indexh = indexh + 1
                                                    bolVSBlock = True
                                                End If
                                                Dim valuerpt As Double = 0
                                                If indexh <= i Then
                                                    dtRptMatrix.Rows(i - 1).Item(countName) = valuerpt
                                                Else
                                                    If blnIsFromVM = True Then
                                                        dtRptMatrix.Rows.Add(New Object() {strHostName, strVMName, cntrdsply.InstanceName, day, valuerpt})
                                                    Else
                                                        dtRptMatrix.Rows.Add(New Object() {strHostName, cntrdsply.InstanceName, day, valuerpt})
                                                    End If
                                                    i = i + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' This branch has the same block logic as the instance branch, but the
                        ' instance filter and the row's instance cell are both empty.
                        For Each objCounter In counter
                            Dim counterKey As String = objCounter.Key
                            Dim countName As String = counterKey
                            If countName.Contains(".") = True Or countName.Contains("\") = True Or countName.Contains("/") = True Then
                                countName = countName.Replace(".", " ")
                                countName = countName.Replace("\", " ")
                                countName = countName.Replace("/", " ")
                            End If
                            If Not dtRptMatrix.Columns.Contains(countName) Then
                                dtRptMatrix.Columns.Add(countName, GetType(Double))
                            End If
                            dtRpt1 = New DataTable
                            If blnIsFromVM = True Then
                                cmd1 = "Select AVG([" & countName & "]) AS TEST From  " & _
                                        "[" & strMonitorTableName & "]" & _
                                        " " & _
                                        " Where [Host Name] = " & _
                                        "@HostName" & _
                                        " AND [VM Name] = " & _
                                        "@VMName" & _
                                        " AND [Instance Name] =" & _
                                        "@InstanceName" & _
                                        " AND [Weekday] =" & _
                                        "@Weekday" & _
                                        ""
                            Else
                                cmd1 = "Select AVG([" & countName & "]) AS TEST From  " & _
                                        "[" & strMonitorTableName & "]" & _
                                        " " & _
                                        " Where [Host Name] = " & _
                                        "@HostName" & _
                                        " AND [Instance Name] =" & _
                                        "@InstanceName" & _
                                        " AND [Weekday] =" & _
                                        "@Weekday" & _
                                        ""
                            End If
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                Dim ConString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                Dim dap As OleDb.OleDbDataAdapter
                                dap = New OleDb.OleDbDataAdapter(cmd1, ConString)
                                dap.SelectCommand.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                If blnIsFromVM = True Then
                                    dap.SelectCommand.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                                End If
                                ' Binding an empty instance name averages only samples stored with
                                ' an empty Instance Name.
                                dap.SelectCommand.Parameters.AddWithValue("@InstanceName", "")
                                dap.SelectCommand.Parameters.AddWithValue("@Weekday", day)
                                Dim CBR As OleDb.OleDbCommandBuilder
                                CBR = New OleDb.OleDbCommandBuilder(dap)
                                dap.Fill(dtRpt1)
                            Else
                                If ADConnectionManager.BackEndDatabase = 1 Then
                                    mGlob.OpenSQLConnection(SQLDBCon, ADConnectionManager.GetSQLDBName())
                                    Dim ocm As New SqlClient.SqlCommand(cmd1, SQLDBCon)
                                    ocm.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                    If blnIsFromVM = True Then
                                        ocm.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                                    End If
                                    ocm.Parameters.AddWithValue("@InstanceName", "")
                                    ocm.Parameters.AddWithValue("@Weekday", day)
                                    Dim dap1 As New SqlClient.SqlDataAdapter(ocm)
                                    dap1.Fill(dtRpt1)
                                    mGlob.CloseSQLConnection(SQLDBCon, False)
                                End If
                            End If
                            If dtRpt1.Rows.Count > 0 Then
                                For Each dtRpt1Row As DataRow In dtRpt1.Rows
                                    If Not IsDBNull(dtRpt1Row(0)) Then
                                        If bolVSBlock = False Then
                                            indexh = indexh + 1
                                            bolVSBlock = True
                                        End If
                                        Dim valuerpt As Double = CDbl(dtRpt1Row(0))


                                        'Adding the data for graph
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(day, valuerpt))

                                        If indexh <= i Then
                                            dtRptMatrix.Rows(i - 1).Item(countName) = valuerpt
                                        Else
                                            If blnIsFromVM = True Then
                                                dtRptMatrix.Rows.Add(New Object() {strHostName, strVMName, "", day, valuerpt})
                                            Else
                                                dtRptMatrix.Rows.Add(New Object() {strHostName, "", day, valuerpt})
                                            End If
                                            i = i + 1
                                        End If
                                    Else
                                        If bolVSBlock = False Then
                                            indexh = indexh + 1
                                            bolVSBlock = True
                                        End If
                                        ' A day with no samples gets 0 in the table but adds
                                        ' nothing to Valuelist.
                                        Dim valuerpt As Double = 0
                                        If indexh <= i Then
                                            dtRptMatrix.Rows(i - 1).Item(countName) = valuerpt
                                        Else
                                            If blnIsFromVM = True Then
                                                dtRptMatrix.Rows.Add(New Object() {strHostName, strVMName, "", day, valuerpt})
                                            Else
                                                dtRptMatrix.Rows.Add(New Object() {strHostName, "", day, valuerpt})
                                            End If
                                            i = i + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Advanced after each day, so the last progress value sent is 6 out of 7.
                    cntCounter = cntCounter + 1
                Next
            Next
            ' Saving happens once, after all hosts or VMs, weekdays and counters. An exception in
            ' any query skips it, so nothing is written for that call.
            FillDataTableInDB(dtRptMatrix, _connectionString, strReportTableName)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateByDayOfWeek")
            ' This covers a failure that happens between OpenSQLConnection and CloseSQLConnection,
            ' when the connection would otherwise stay open.
            If SQLDBCon IsNot Nothing AndAlso SQLDBCon.State <> ConnectionState.Closed Then
                mGlob.CloseSQLConnection(SQLDBCon, False)
            End If
        End Try

        ' Valuelist is returned even after a caught exception, so the caller may receive entries
        ' for only part of the days.
        Return Valuelist
    End Function

End Class
