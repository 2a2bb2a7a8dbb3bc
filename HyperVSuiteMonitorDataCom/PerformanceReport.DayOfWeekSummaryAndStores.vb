' Builds a day-of-week summary of average performance counter values for hosts or VMs, and inserts
' single per-interval counter rows. AggregateDayOfWeekSummary takes each host or VM entry through
' the seven weekdays and runs one AVG query per counter. When the host or VM has counter
' instances, it runs that query once per hard-disk instance. It gathers the results into one wide
' DataTable with a row per host/VM, instance and weekday, then passes the table to
' FillDataTableInDB. The three Store methods each insert one row holding a counter value and an
' interval label: a fifteen-minute slot, a half hour or a weekday. Every database step branches on
' ADConnectionManager.BackEndDatabase: 0 uses Jet OLE DB, and other values go to SQL Server code.
Imports Hyper_V_Suite_Common
Imports System.Management
Imports System.Windows
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.String
Imports System.Exception
Imports System.Xml.XPath


Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Declarations"
#End Region

#Region "Private Function"

    ''' <summary>
    ''' Returns Valuelist, which gets entries only from the branch for hosts or VMs without counter
    ''' instances. objlstInfoCollection is late-bound: each item must expose a Key that names a
    ''' counter column. strMonitorTableName is the table that is averaged, and strReportTableName is
    ''' where the built table is stored. Errors are logged, not rethrown.
    ''' </summary>
    Private Function AggregateDayOfWeekSummary(ByVal objlstPerformanceReport As List(Of PerformanceCollection), ByVal objlstCounterInstance As List(Of CounterInstance), ByVal objlstInfoCollection As Object, ByVal isVMReport As Boolean, ByVal strReportTableName As String, ByVal strMonitorTableName As String) As Object

        ' Tells whether the current instance (or weekday, in the branch without instances) has
        ' already claimed its result row, so only its first query result opens a new row.
        Dim instancevalue As Boolean
        Dim objTempTable As DataTable
        Dim objTempVMDT As DataTable
        ' Number of rows added to objTempVMDT so far, so the newest row is always at index
        ' rowcount - 1.
        Dim rowcount As Integer
        Dim progressCount As Integer
        Dim maxCount As Integer
        Dim objSQLDB As Object
        Dim strQuery As String
        objSQLDB = Nothing
        objTempTable = New DataTable
        strQuery = ""
        Dim HostName As String
        Dim TaskName As String
        Dim VMName As String
        ' Counts the row slots claimed so far, starting at the Integer default of 0. Comparing it
        ' with rowcount decides whether a result adds a row or fills the newest one.
        Dim instanceCount As Integer
        Dim lstWeekDays As New List(Of String)
        objTempVMDT = New DataTable
        rowcount = 0
        instancevalue = False
        HostName = String.Empty
        TaskName = String.Empty
        VMName = String.Empty

        Try
            ' These exact strings are bound as @WeekDayName, so they must equal the text stored in
            ' the monitor table's [Weekday] column.
            lstWeekDays.Add("Monday")
            lstWeekDays.Add("Tuesday")
            lstWeekDays.Add("Wednesday")
            lstWeekDays.Add("Thursday")
            lstWeekDays.Add("Friday")
            lstWeekDays.Add("Saturday")
            lstWeekDays.Add("Sunday")

            ' The four text columns are added before any counter column. The positional Rows.Add
            ' calls below depend on this order: their fifth value lands in the first counter
            ' column created.
            If Not objTempVMDT.Columns.Contains("Host Name") Then
                objTempVMDT.Columns.Add("Host Name", GetType(String))
            End If
            If Not objTempVMDT.Columns.Contains("VM Name") Then
                objTempVMDT.Columns.Add("VM Name", GetType(String))
            End If
            If Not objTempVMDT.Columns.Contains("Hard Disk Name") Then
                objTempVMDT.Columns.Add("Hard Disk Name", GetType(String))
            End If
            If Not objTempVMDT.Columns.Contains("Summarize(By Day of week)") Then
                objTempVMDT.Columns.Add("Summarize(By Day of week)", GetType(String))
            End If

            Dim objPerformanceReport As PerformanceCollection
            For Each objPerformanceReport In objlstPerformanceReport
                progressCount = 0
                ' In a host report VMName is never assigned, so it stays empty. Host queries
                ' therefore bind @VMName as "" and the rows get an empty VM Name.
                If isVMReport Then
                    VMName = objPerformanceReport.VMName
                    HostName = objPerformanceReport.HostName
                    TaskName = objPerformanceReport.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Day of Week summarize report for Selected VM " & Quotes(VMName) & Space(1) & "in" & Space(1) & Quotes(HostName) & "...")
                Else
                    HostName = objPerformanceReport.HostName
                    TaskName = objPerformanceReport.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Day of Week summarize report for Host " & Quotes(HostName) & Space(1) & "...")
                End If
                ' The progress bar restarts at seven steps, one per weekday, for each host or VM
                ' entry.
                maxCount = lstWeekDays.Count
                objProcessingDlg.SetMaxProgressBarValue(maxCount)

                Dim Weekdayname As String
                For Each Weekdayname In lstWeekDays
                    objProcessingDlg.SetProgress(progressCount, maxCount)
                    instancevalue = False
                    ' Or evaluates both comparisons. In a host report VMName is empty, so an
                    ' instance whose VMName is also empty matches as well as one with the same
                    ' host name.
                    If objlstCounterInstance.Exists(Function(i) String.Equals(HostName, i.HostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(VMName, i.VMName, StringComparison.InvariantCultureIgnoreCase)) Then
                        'For all the counters that have instances
                        Dim objCounterInstance As CounterInstance
                        For Each objCounterInstance In objlstCounterInstance
                            If String.Equals(HostName, objCounterInstance.HostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(VMName, objCounterInstance.VMName, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Reset per matching instance, so the first counter of each
                                ' instance on each weekday claims a new row.
                                instancevalue = False
                                Dim objInfoCollnData As Object
                                For Each objInfoCollnData In objlstInfoCollection
                                    Dim counterColumnName As String = objInfoCollnData.Key
                                    'column name again could contain the invalid char
                                    Dim DCColName As String = counterColumnName

                                    ' The cleaned name is used both as the DataTable column and as
                                    ' the bracketed column in the query. For example
                                    ' "Disk.Read/sec" becomes "Disk Read sec".
                                    If DCColName.Contains(".") Or DCColName.Contains("\") Or DCColName.Contains("/") Then
                                        DCColName = DCColName.Replace(".", " ")
                                        DCColName = DCColName.Replace("\", " ")
                                        DCColName = DCColName.Replace("/", " ")
                                    End If

                                    If Not objTempVMDT.Columns.Contains(DCColName) Then
                                        objTempVMDT.Columns.Add(DCColName, GetType(Double))
                                    End If

                                    ' A new table for every query, so rows from the previous
                                    ' counter's result are not read again.
                                    objTempTable = New DataTable
                                    ' AVG with no GROUP BY yields exactly one row, holding NULL
                                    ' when no samples match, so the row loop below runs once per
                                    ' query. Only the column and table names are concatenated; the
                                    ' filter values are bound as parameters.
                                    strQuery = "Select AVG([" & DCColName & "]) AS TEST From  [" & strMonitorTableName & "]" & _
                                    "  Where [Host Name] = @HostName" & _
                                    " AND [VM Name] = @VMName" & _
                                    " AND [Hard Disk Name] = @InstanceName" & _
                                    " AND [Weekday] = @WeekDayName"
                                    ' OleDb binds Jet parameters by position, not by name, so the
                                    ' AddWithValue calls must stay in the same order as the
                                    ' placeholders in strQuery. If(x, String.Empty) turns Nothing
                                    ' into an empty string.
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        Dim objAdapter As OleDbDataAdapter
                                        Dim objCommandBuilder As OleDbCommandBuilder
                                        Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString

                                        objAdapter = New OleDbDataAdapter(strQuery, strConnection)
                                        objAdapter.SelectCommand.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                                        objAdapter.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                        objAdapter.SelectCommand.Parameters.AddWithValue("@InstanceName", If(objCounterInstance.InstanceName, String.Empty))
                                        objAdapter.SelectCommand.Parameters.AddWithValue("@WeekDayName", Weekdayname)
                                        objCommandBuilder = New OleDbCommandBuilder(objAdapter)
                                        objAdapter.Fill(objTempTable)
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        ' A SQL Server connection is opened for each single query,
                                        ' and the Finally closes it even when Fill throws.
                                        OpenSQLConnection(objSQLDB, ADConnectionManager.GetSQLDBName)
                                        Try
                                            Dim objSQLCommand As New SqlCommand(strQuery, objSQLDB)
                                            objSQLCommand.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                                            objSQLCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                            objSQLCommand.Parameters.AddWithValue("@InstanceName", If(objCounterInstance.InstanceName, String.Empty))
                                            objSQLCommand.Parameters.AddWithValue("@WeekDayName", Weekdayname)
                                            Dim objSQLAdapter As New SqlDataAdapter(objSQLCommand)
                                            objSQLAdapter.Fill(objTempTable)
                                        Finally
                                            CloseSQLConnection(objSQLDB, False)
                                        End Try
                                    End If

                                    'purpose of the for loop is to loop thru all the values stored in the dt for score.
                                    If objTempTable.Rows.Count > 0 Then
                                        Dim dr As DataRow
                                        For Each dr In objTempTable.Rows
                                            If Not IsDBNull(dr(0)) Then
                                                ' Trace from zero: for Monday, instance A, counter
                                                ' 1, instanceCount becomes 1 > rowcount 0, so row 0
                                                ' is added and rowcount becomes 1. Counter 2 leaves
                                                ' instanceCount at 1 <= 1 and updates row 0.
                                                ' Instance B raises instanceCount to 2 > 1, so row 1
                                                ' is added.
                                                If instancevalue = False Then
                                                    instanceCount = instanceCount + 1
                                                    instancevalue = True
                                                End If
                                                Dim CounterValue As Double = CDbl(dr(0))

                                                ' When the row is already claimed, this counter's
                                                ' value goes into the newest row under its own
                                                ' column.
                                                If instanceCount <= rowcount Then
                                                    objTempVMDT.Rows(rowcount - 1).Item(DCColName) = CounterValue
                                                Else
                                                    'Need to add a new row
                                                    If isVMReport Then
                                                        ' The five positional values fill Host Name, VM
                                                        ' Name, Hard Disk Name, the weekday column and the
                                                        ' first counter column ever added. That column
                                                        ' belongs to the first Key in objlstInfoCollection,
                                                        ' which is the counter that opens each row.
                                                        objTempVMDT.Rows.Add(HostName, VMName, objCounterInstance.InstanceName, Weekdayname, CounterValue)
                                                    Else
                                                        objTempVMDT.Rows.Add(HostName, "", objCounterInstance.InstanceName, Weekdayname, CounterValue)
                                                    End If
                                                    rowcount = rowcount + 1
                                                End If
                                            Else
                                                ' A NULL average, meaning no matching samples, still
                                                ' claims or fills the row. It is stored as 0.0, so
                                                ' missing data reads as zero.
                                                If instancevalue = False Then
                                                    instanceCount = instanceCount + 1
                                                    instancevalue = True
                                                End If
                                                If instanceCount <= rowcount Then
                                                    ' Writes zero under this counter's column in the row
                                                    ' already claimed for this instance and weekday.
                                                    objTempVMDT.Rows(rowcount - 1).Item(DCColName) = 0.0
                                                Else
                                                    'Need to add a new row
                                                    If isVMReport Then
                                                        objTempVMDT.Rows.Add(HostName, VMName, objCounterInstance.InstanceName, Weekdayname, 0.0)
                                                    Else
                                                        objTempVMDT.Rows.Add(HostName, "", objCounterInstance.InstanceName, Weekdayname, 0.0)
                                                    End If
                                                    rowcount = rowcount + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        'get the infocollection for the counters without instances
                        Dim objInfoCollnData As Object
                        ' Used only when this host or VM has no counter instances. Each weekday then
                        ' gives a single row per host or VM, with an empty Hard Disk Name.
                        For Each objInfoCollnData In objlstInfoCollection
                            ' Same name cleaning as the instance branch, so the DataTable column
                            ' and the queried column stay identical.
                            Dim CounterColName As String = objInfoCollnData.Key
                            Dim counterColumnName_copy As String = CounterColName

                            'Change for title
                            If counterColumnName_copy.Contains(".") Or counterColumnName_copy.Contains("\") Or counterColumnName_copy.Contains("/") Then
                                counterColumnName_copy = counterColumnName_copy.Replace(".", " ")
                                counterColumnName_copy = counterColumnName_copy.Replace("\", " ")
                                counterColumnName_copy = counterColumnName_copy.Replace("/", " ")
                            End If

                            If Not objTempVMDT.Columns.Contains(counterColumnName_copy) Then
                                objTempVMDT.Columns.Add(counterColumnName_copy, GetType(Double))
                            End If

                            objTempTable = New DataTable
                            ' No Hard Disk Name filter here: the average covers every sample for
                            ' the host/VM on that weekday.
                            strQuery = "Select AVG([" & counterColumnName_copy & "]) AS TEST From  [" & strMonitorTableName & "]" & _
                            "  Where [Host Name] = @HostName" & _
                            " AND [VM Name] = @VMName" & _
                            " AND [Weekday] = @WeekDayName"
                            ' Same positional binding rule as above: this query has three
                            ' placeholders, so three parameters are added in that order.
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                Dim objAdapter As OleDbDataAdapter
                                Dim objCommandBuilder As OleDbCommandBuilder
                                Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString

                                objAdapter = New OleDbDataAdapter(strQuery, strConnection)
                                objAdapter.SelectCommand.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                                objAdapter.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                objAdapter.SelectCommand.Parameters.AddWithValue("@WeekDayName", Weekdayname)
                                objCommandBuilder = New OleDbCommandBuilder(objAdapter)
                                objAdapter.Fill(objTempTable)
                            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                ' Opens the SQL Server connection for this one query; it is closed
                                ' again right after Fill.
                                OpenSQLConnection(objSQLDB, ADConnectionManager.GetSQLDBName)
                                Dim objSQLCommand As New SqlCommand(strQuery, objSQLDB)
                                objSQLCommand.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                                objSQLCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                objSQLCommand.Parameters.AddWithValue("@WeekDayName", Weekdayname)
                                Dim objSQLAdapter As New SqlDataAdapter(objSQLCommand)
                                objSQLAdapter.Fill(objTempTable)
                                CloseSQLConnection(objSQLDB, False)
                            End If

                            If objTempTable.Rows.Count > 0 Then
                                Dim dr As DataRow
                                For Each dr In objTempTable.Rows
                                    If Not IsDBNull(dr(0)) Then
                                        ' instancevalue is reset only once per weekday on this
                                        ' path. The first counter of the weekday therefore adds
                                        ' the row, and every later counter fills it.
                                        If instancevalue = False Then
                                            instanceCount = instanceCount + 1
                                            instancevalue = True
                                        End If
                                        Dim CounterValue As Double = CDbl(dr(0))

                                        ' Each counter adds one weekday/value pair, so Valuelist
                                        ' can hold several pairs per weekday. NULL results add
                                        ' nothing here.
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(Weekdayname, CounterValue))

                                        If instanceCount <= rowcount Then
                                            objTempVMDT.Rows(rowcount - 1).Item(counterColumnName_copy) = CounterValue
                                        Else
                                            'Need to add a new row
                                            If isVMReport Then
                                                ' Hard Disk Name is left empty because no instance
                                                ' applies to this row.
                                                objTempVMDT.Rows.Add(HostName, VMName, "", Weekdayname, CounterValue)
                                            Else
                                                objTempVMDT.Rows.Add(HostName, "", "", Weekdayname, CounterValue)
                                            End If
                                            rowcount = rowcount + 1
                                        End If
                                    Else
                                        If instancevalue = False Then
                                            instanceCount = instanceCount + 1
                                            instancevalue = True
                                        End If
                                        ' A NULL average is recorded as 0 in the table, but it is
                                        ' not added to Valuelist.
                                        Dim copyValue As Double = 0
                                        If instanceCount <= rowcount Then
                                            objTempVMDT.Rows(rowcount - 1).Item(counterColumnName_copy) = copyValue
                                        Else
                                            'Need to add a new row
                                            If isVMReport Then
                                                objTempVMDT.Rows.Add(HostName, VMName, "", Weekdayname, copyValue)
                                            Else
                                                objTempVMDT.Rows.Add(HostName, "", "", Weekdayname, copyValue)
                                            End If
                                            rowcount = rowcount + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Moves the progress position to the next of the seven weekday steps.
                    progressCount = progressCount + 1
                Next
            Next

            'storing the summary by day of week results in DB
            FillDataTableInDB(objTempVMDT, _connectionString, strReportTableName)
        Catch ex As Exception
            ' An exception ends all remaining loops and skips FillDataTableInDB, so nothing is
            ' stored. The function still returns whatever Valuelist already holds.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateVMSummaryByDayOfWeek")
        End Try

        ' Valuelist is returned whether or not the aggregation finished.
        Return Valuelist
    End Function

    ''' <summary>
    ''' Inserts one row with a counter value for a host, an optional VM and an instance or hard
    ''' disk, tagged with a fifteen-minute slot. With BackEndDatabase 0 it uses an ADO-style
    ''' recordset on the connection that xlpath opens. Any other value forwards every argument to
    ''' the SQL Server routine.
    ''' </summary>
    Private Sub StoreFifteenMinutesOfDay(ByVal strHostName As String, ByVal strVMName As String, ByVal strCounterName As String, ByVal decValue As Double, ByVal strReportType As String, ByVal strFifteenMinutesValue As String, ByVal xlpath As String, ByVal TableName As String, Optional ByVal reportType2 As Boolean = False)
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim boolResult As Boolean = False
        objConnection = Nothing
        objRecordset = Nothing
        Dim strQuery As String = ""
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The connection is opened from xlpath. If opening fails, nothing is inserted and
                ' only the close call below runs.
                If (mGlob.OpenConnection(objConnection, xlpath)) Then


                    ' The condition 1=2 returns no rows, only the table's columns, so the
                    ' recordset is ready for AddNew without reading data.
                    strQuery = "SELECT * FROM " & TableName & " Where 1=2"
                    If mGlob.OpenRecordSet(objRecordset, strQuery, objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        objRecordset.AddNew()
                        ' strCounterName must match an existing column in TableName, or the
                        ' assignment raises an error.
                        objRecordset(strCounterName) = decValue
                        objRecordset("Host Name") = strHostName
                        ' For host rows, where strVMName is empty, VM Name is left unset.
                        If Not String.IsNullOrEmpty(strVMName) Then
                            objRecordset("VM Name") = strVMName
                        End If
                        ' reportType2 decides which column receives strReportType: Hard Disk Name
                        ' when True, Instance Name otherwise.
                        If reportType2 Then
                            objRecordset("Hard Disk Name") = strReportType
                        Else
                            objRecordset("Instance Name") = strReportType
                        End If
                        objRecordset("FifteenMinutesofDay") = strFifteenMinutesValue
                        ' This checks VB's Err object. If it reports an error, the pending row is
                        ' cancelled and logged; Update and boolResult = True then follow either
                        ' way.
                        If Err.Number <> 0 Then
                            boolResult = False
                            objRecordset.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreFifteenMinutesofDayPropertiesIntoDB")
                        End If
                        objRecordset.Update()
                        boolResult = True
                    End If

                    'Close the recordset
                    mGlob.CloseRecordset(objRecordset, True)
                End If

                'Close the connection
                mGlob.CloseConnection(objConnection)

            Else
                ' Every argument is forwarded unchanged, including xlpath and reportType2.
                StoreFifteenMinutesOfDayPropertiesIntoSQLDB(strHostName, strVMName, strCounterName, decValue, strReportType, strFifteenMinutesValue, xlpath, TableName, reportType2)


            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "StoreFifteenMinutesofDayPropertiesIntoDB")
            ' Only the Jet path holds a recordset and connection, so only it closes them here
            ' after a failure.
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseRecordset(objRecordset, True)
                mGlob.CloseConnection(objConnection)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same insert as StoreFifteenMinutesOfDay, except the interval label goes into the HalfanHour
    ''' column. On an exception it only logs and does not close the recordset or connection.
    ''' </summary>
    Private Sub StoreHalfAnHour(ByVal strHostName As String, ByVal strVMName As String, ByVal strCounterName As String, ByVal decValue As Double, ByVal strReportType As String, ByVal strHalfanHourValue As String, ByVal xlpath As String, ByVal TableName As String, Optional ByVal reportType2 As Boolean = False)
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim boolResult As Boolean = False
        objConnection = Nothing
        objRecordset = Nothing
        Dim strQuery As String = ""
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                If (mGlob.OpenConnection(objConnection, xlpath)) Then


                    ' The condition 1=2 gives an empty recordset that carries the table's columns,
                    ' ready for AddNew.
                    strQuery = "SELECT * FROM " & TableName & " Where 1=2"
                    If mGlob.OpenRecordSet(objRecordset, strQuery, objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        objRecordset.AddNew()
                        objRecordset(strCounterName) = decValue
                        objRecordset("Host Name") = strHostName
                        If Not String.IsNullOrEmpty(strVMName) Then
                            objRecordset("VM Name") = strVMName
                        End If
                        ' reportType2 sends strReportType to Hard Disk Name when True and to
                        ' Instance Name otherwise.
                        If reportType2 Then
                            objRecordset("Hard Disk Name") = strReportType
                        Else
                            objRecordset("Instance Name") = strReportType
                        End If
                        ' The half-hour label is stored as given, as text.
                        objRecordset("HalfanHour") = strHalfanHourValue
                        ' If the Err object reports an error, the new row is cancelled and logged,
                        ' but Update still runs next.
                        If Err.Number <> 0 Then
                            boolResult = False
                            objRecordset.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreHalfanHourPropertiesIntoDB")
                        End If
                        objRecordset.Update()
                        boolResult = True
                    End If

                    'Close the recordset
                    mGlob.CloseRecordset(objRecordset, True)
                End If

                'Close the connection
                mGlob.CloseConnection(objConnection)

            Else
                ' Any BackEndDatabase value other than 0 takes this SQL Server path, with all
                ' arguments passed through.
                StoreHalfAnHourPropertiesIntoSQLDB(strHostName, strVMName, strCounterName, decValue, strReportType, strHalfanHourValue, xlpath, TableName, reportType2)


            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "StoreHalfanHourPropertiesIntoDB")
        End Try
    End Sub

    ''' <summary>
    ''' Same insert pattern, with the interval label written to the WeekDay column. On an exception
    ''' it only logs and does not close the recordset or connection.
    ''' </summary>
    Private Sub StoreDayOfWeek(ByVal strHostName As String, ByVal strVMName As String, ByVal strCounterName As String, ByVal decValue As Double, ByVal strReportType As String, ByVal strDayOfWeekValue As String, ByVal xlpath As String, ByVal TableName As String, Optional ByVal reportType2 As Boolean = False)
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim boolResult As Boolean = False
        objConnection = Nothing
        objRecordset = Nothing
        Dim strQuery As String = ""
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                If (mGlob.OpenConnection(objConnection, xlpath)) Then


                    ' Selects no rows on purpose, so the recordset only provides the columns for
                    ' the new row.
                    strQuery = "SELECT * FROM " & TableName & " Where 1=2"
                    If mGlob.OpenRecordSet(objRecordset, strQuery, objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        objRecordset.AddNew()
                        objRecordset(strCounterName) = decValue
                        objRecordset("Host Name") = strHostName
                        If Not String.IsNullOrEmpty(strVMName) Then
                            objRecordset("VM Name") = strVMName
                        End If
                        ' reportType2 True puts strReportType in Hard Disk Name, otherwise in
                        ' Instance Name.
                        If reportType2 Then
                            objRecordset("Hard Disk Name") = strReportType
                        Else
                            objRecordset("Instance Name") = strReportType

                        End If
                        ' strDayOfWeekValue is stored as given, as text.
                        objRecordset("WeekDay") = strDayOfWeekValue
                        ' Cancels and logs when the Err object holds an error; the Update below
                        ' still runs afterwards.
                        If Err.Number <> 0 Then
                            boolResult = False
                            objRecordset.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreDayofWeekPropertiesIntoDB")

                        End If
                        objRecordset.Update()
                        boolResult = True
                    End If

                    'Close the recordset
                    mGlob.CloseRecordset(objRecordset, True)
                End If

                'Close the connection
                mGlob.CloseConnection(objConnection)

            Else

                ' All non-Jet back ends are handled by this SQL Server routine with the same
                ' arguments.
                StoreDayOfWeekPropertiesIntoSQLDB(strHostName, strVMName, strCounterName, decValue, strReportType, strDayOfWeekValue, xlpath, TableName, reportType2)

            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "StoreDayofWeekPropertiesIntoDB")
        End Try

    End Sub

#End Region

End Class
