' Averages stored performance counter samples for each half hour of the day and saves the averages
' as a report table. For each performance collection and each half-hour label, it runs one AVG
' query per counter in Counters against the source table, using either an Access or a SQL Server
' back end. When counter instances are given, it repeats the queries for each matching instance. A
' non-null average for a new instance and half hour opens a row in dtReport, and later counters
' for that pair fill the same row; every value is also appended to Valuelist. The finished table
' is written to the destination table after all collections are processed, and any exception is
' logged instead.
Imports Hyper_V_Suite_Common
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' halfHours supplies both the labels written into the report and the values matched against
    ''' the HalfanHour column. Its count sets the progress bar range for each collection.
    ''' </summary>
    Private Sub AggregateByHalfHourOfDay(ByVal performanceCollections As List(Of PerformanceCollection), ByVal counterInstances As List(Of CounterInstance), ByVal isVMReport As Boolean, ByVal destinationTable As String, _
ByVal sourceTable As String, ByVal halfHours As List(Of String))

        Dim dtResult As New DataTable

        Dim dtReport As New DataTable
        ' Number of rows added to dtReport so far, so the last added row is at index intRowCount -
        ' 1.
        Dim intRowCount As Integer = 0
        ' Marks whether the current instance and half hour has already produced a value, so that
        ' it is counted as one group only once.
        Dim blnValueFound As Boolean = False
        Dim intProgress As Integer
        ' Counts instance/half-hour groups that produced at least one value. Comparing it with
        ' intRowCount decides whether a value starts a new row or goes into the last one.
        Dim intValueCount As Integer = 0
        ' SQL Server connection handle, opened before and closed after each query on that back
        ' end.
        Dim objSQLConnection As Object = Nothing
        Try

            ' Fixed columns come first and in this order because Rows.Add below fills them by
            ' position. Counter columns are appended after them as counters are met.
            If dtReport.Columns.Contains("Host Name") = False Then
                dtReport.Columns.Add(New DataColumn("Host Name", GetType(System.String)))
            End If

            If isVMReport = True Then
                If dtReport.Columns.Contains("VM Name") = False Then
                    dtReport.Columns.Add(New DataColumn("VM Name", GetType(System.String)))
                End If
            End If

            If dtReport.Columns.Contains("Instance Name") = False Then
                dtReport.Columns.Add(New DataColumn("Instance Name", GetType(System.String)))
            End If

            ' Holds the half-hour label of each row.
            If dtReport.Columns.Contains("Summarize(By Every Half hour of the day)") = False Then
                dtReport.Columns.Add(New DataColumn("Summarize(By Every Half hour of the day)", GetType(System.String)))
            End If
            For Each perfCollection As PerformanceCollection In performanceCollections
                ' Progress restarts for each collection because the bar's range is the half-hour
                ' count.
                intProgress = 0
                Dim instHostName As String = String.Empty
                Dim instTaskName As String = String.Empty
                Dim instVMName As String = String.Empty
                ' In host reports instVMName stays empty, yet it is still used in the instance
                ' match below.
                If isVMReport = True Then
                    instVMName = perfCollection.VMName
                    instHostName = perfCollection.HostName
                    instTaskName = perfCollection.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Half Hour of Day Report for Selected VM " & Quotes(instVMName) & Space(1) & "in" & Space(1) & Quotes(instHostName) & "...")
                Else
                    instHostName = perfCollection.HostName
                    instTaskName = perfCollection.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Half Hour of Day Report for Host " & Quotes(instHostName) & Space(1) & "...")
                End If
                Dim intHalfHourCount As Integer = halfHours.Count()
                objProcessingDlg.SetMaxProgressBarValue(intHalfHourCount)
                For Each strHalfHour As String In halfHours
                    objProcessingDlg.SetProgress(intProgress, intHalfHourCount)

                    blnValueFound = False

                    ' With no counter instances, the Else branch queries once per counter with an
                    ' empty instance name.
                    If counterInstances.Count() > 0 Then

                        For Each insCounter As CounterInstance In counterInstances
                            ' Or evaluates both comparisons. An instance is used if either its
                            ' host name or its VM name matches, ignoring case.
                            If String.Equals(insCounter.HostName, instHostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(insCounter.VMName, instVMName, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Reset per instance, so the first value for this instance and
                                ' half hour counts as a new group.
                                blnValueFound = False
                                For Each strCounter As String In Counters.Keys
                                    Dim instCounterColumn As String = strCounter
                                    ' Counter keys become column names with '.', '\' and '/'
                                    ' replaced by spaces; for example "a.b/c" becomes "a b c". The
                                    ' same name is used for the report column and for the source
                                    ' column in the query.
                                    If instCounterColumn.Contains(".") Or instCounterColumn.Contains("\") Or instCounterColumn.Contains("/") Then
                                        instCounterColumn = instCounterColumn.Replace(".", " ")
                                        instCounterColumn = instCounterColumn.Replace("\", " ")
                                        instCounterColumn = instCounterColumn.Replace("/", " ")
                                    End If
                                    ' Counter columns are created as Double the first time a
                                    ' counter is met, so a column exists even if that counter
                                    ' never returns a value.
                                    If dtReport.Columns.Contains(instCounterColumn) = False Then
                                        dtReport.Columns.Add(New DataColumn(instCounterColumn, GetType(System.Double)))
                                    End If

                                    dtResult = New DataTable
                                    Dim query As String
                                    Dim queryValues As New List(Of String)
                                    If isVMReport = True Then
                                        ' Table and column names cannot be query parameters, so
                                        ' they are placed in brackets directly. Filter values go
                                        ' through @p parameters, numbered in the order they
                                        ' appear.
                                        query = "Select AVG([" + instCounterColumn + "]) AS TEST From  [" + sourceTable + "]  Where [Host Name] = @p0 AND [VM Name] = @p1 AND [Instance Name] = @p2 AND  [HalfanHour] = @p3"
                                        queryValues.AddRange(New String() {instHostName, instVMName, insCounter.InstanceName, strHalfHour})
                                    Else
                                        query = "Select AVG([" + instCounterColumn + "]) AS TEST From  [" + sourceTable + "]  Where [Host Name] = @p0 AND [Instance Name] = @p1 AND  [HalfanHour] = @p2"
                                        queryValues.AddRange(New String() {instHostName, insCounter.InstanceName, strHalfHour})
                                    End If
                                    ' If the back end is neither Access nor MsSql, dtResult stays
                                    ' empty and this counter adds nothing.
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        Dim connAccess As String = _
                                        "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + _connectionString
                                        Dim daAccess As New OleDbDataAdapter(query, connAccess)
                                        Dim cbAccess As OleDbCommandBuilder = New OleDbCommandBuilder(daAccess)
                                        ' Parameters are added in query order, which OleDb needs
                                        ' because it binds by position. A Nothing value is sent as
                                        ' an empty string.
                                        For intIndex As Integer = 0 To queryValues.Count - 1
                                            daAccess.SelectCommand.Parameters.AddWithValue("@p" & intIndex, If(queryValues(intIndex), String.Empty))
                                        Next
                                        daAccess.Fill(dtResult)
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        ' The connection is opened and closed around every single
                                        ' query.
                                        OpenSQLConnection(objSQLConnection, ADConnectionManager.GetSQLDBName)
                                        Dim daSQL As New SqlCommand(query, objSQLConnection)
                                        For intIndex As Integer = 0 To queryValues.Count - 1
                                            daSQL.Parameters.AddWithValue("@p" & intIndex, If(queryValues(intIndex), String.Empty))
                                        Next
                                        Dim cbSQL As SqlDataAdapter = New SqlDataAdapter(daSQL)
                                        cbSQL.Fill(dtResult)
                                        CloseSQLConnection(objSQLConnection, False)
                                    End If
                                    ' AVG returns one row, holding NULL when no source rows match,
                                    ' so the IsDBNull check skips half hours without data.
                                    If dtResult.Rows.Count > 0 Then
                                        For Each row As DataRow In dtResult.Rows
                                            If Not IsDBNull(row.Item(0)) Then
                                                If blnValueFound = False Then
                                                    ' For example, with intRowCount = 3 and
                                                    ' intValueCount = 3, the first non-null counter for
                                                    ' a new instance makes intValueCount 4, which
                                                    ' exceeds 3. A row is added and intRowCount becomes
                                                    ' 4, and the next counter finds 4 <= 4 and writes
                                                    ' into Rows(3). If every counter is NULL, no row is
                                                    ' added for that group.
                                                    intValueCount = intValueCount + 1
                                                    blnValueFound = True
                                                End If

                                                ' The AVG result is converted implicitly to Double.
                                                Dim PerfValue As Double = row.Item(0)

                                                ' Valuelist keys each value only by half hour,
                                                ' mixing all hosts, instances and counters.
                                                Valuelist.Add(New KeyValuePair(Of String, Double)(strHalfHour, PerfValue))

                                                If intValueCount <= intRowCount Then
                                                    ' Writes into the row opened by an earlier counter
                                                    ' of the same instance and half hour.
                                                    dtReport.Rows(intRowCount - 1)(instCounterColumn) = PerfValue
                                                Else
                                                    If isVMReport = True Then
                                                        ' Values are positional up to the half-hour column;
                                                        ' the counter value goes into its own column.
                                                        dtReport.Rows.Add(instHostName, instVMName, insCounter.InstanceName, strHalfHour).Item(instCounterColumn) = PerfValue
                                                    Else
                                                        ' Host reports have no VM Name column, so only three
                                                        ' positional values are given.
                                                        dtReport.Rows.Add(instHostName, insCounter.InstanceName, strHalfHour).Item(instCounterColumn) = PerfValue
                                                    End If

                                                    intRowCount = intRowCount + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next

                    Else
                        ' Same per-counter flow as above, run once per half hour with no instance
                        ' loop. blnValueFound is reset only at the start of the half hour.
                        For Each strCounter As String In Counters.Keys
                            Dim instCounterColumn As String = strCounter
                            If instCounterColumn.Contains(".") Or instCounterColumn.Contains("\") Or instCounterColumn.Contains("/") Then
                                instCounterColumn = instCounterColumn.Replace(".", " ")
                                instCounterColumn = instCounterColumn.Replace("\", " ")
                                instCounterColumn = instCounterColumn.Replace("/", " ")
                            End If
                            If dtReport.Columns.Contains(instCounterColumn) = False Then
                                dtReport.Columns.Add(New DataColumn(instCounterColumn, GetType(System.Double)))
                            End If

                            dtResult = New DataTable
                            Dim query As String
                            Dim queryValues As New List(Of String)
                            If isVMReport = True Then
                                query = "Select AVG([" + instCounterColumn + "]) AS TEST From  [" + sourceTable + "]  Where [Host Name] = @p0 AND [VM Name] = @p1 AND [Instance Name] = @p2 AND  [HalfanHour] = @p3"
                                ' The Instance Name filter is an empty string, so only source rows
                                ' with an empty instance name are averaged.
                                queryValues.AddRange(New String() {instHostName, instVMName, String.Empty, strHalfHour})
                            Else
                                query = "Select AVG([" + instCounterColumn + "]) AS TEST From  [" + sourceTable + "]  Where [Host Name] = @p0 AND [Instance Name] = @p1 AND  [HalfanHour] = @p2"
                                ' Same parameter order as the query: host, empty instance name,
                                ' half hour.
                                queryValues.AddRange(New String() {instHostName, String.Empty, strHalfHour})
                            End If
                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                Dim connAccess As String = _
                                "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + _connectionString
                                Dim daAccess As New OleDbDataAdapter(query, connAccess)
                                Dim cbAccess As OleDbCommandBuilder = New OleDbCommandBuilder(daAccess)
                                For intIndex As Integer = 0 To queryValues.Count - 1
                                    daAccess.SelectCommand.Parameters.AddWithValue("@p" & intIndex, If(queryValues(intIndex), String.Empty))
                                Next
                                daAccess.Fill(dtResult)
                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                OpenSQLConnection(objSQLConnection, ADConnectionManager.GetSQLDBName)
                                Dim daSQL As New SqlCommand(query, objSQLConnection)
                                For intIndex As Integer = 0 To queryValues.Count - 1
                                    daSQL.Parameters.AddWithValue("@p" & intIndex, If(queryValues(intIndex), String.Empty))
                                Next
                                Dim cbSQL As SqlDataAdapter = New SqlDataAdapter(daSQL)
                                cbSQL.Fill(dtResult)
                                CloseSQLConnection(objSQLConnection, False)
                            End If
                            If dtResult.Rows.Count > 0 Then
                                For Each row As DataRow In dtResult.Rows
                                    If Not IsDBNull(row.Item(0)) Then
                                        If blnValueFound = False Then
                                            intValueCount = intValueCount + 1
                                            blnValueFound = True
                                        End If

                                        Dim PerfValue As Double = row.Item(0)

                                        Valuelist.Add(New KeyValuePair(Of String, Double)(strHalfHour, PerfValue))

                                        ' Same new-row-or-fill rule as in the instance branch.
                                        If intValueCount <= intRowCount Then
                                            dtReport.Rows(intRowCount - 1)(instCounterColumn) = PerfValue
                                        Else
                                            If isVMReport = True Then
                                                ' The report row gets an empty Instance Name,
                                                ' matching the filter used in the query.
                                                dtReport.Rows.Add(instHostName, instVMName, String.Empty, strHalfHour).Item(instCounterColumn) = PerfValue
                                            Else
                                                dtReport.Rows.Add(instHostName, String.Empty, strHalfHour).Item(instCounterColumn) = PerfValue
                                            End If

                                            intRowCount = intRowCount + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Advances the progress once each half hour has been processed for all
                    ' counters and instances.
                    intProgress = intProgress + 1
                Next
            Next

            ' Runs only once, after all collections; an exception earlier skips this write.
            FillDataTableInDB(dtReport, _connectionString, destinationTable)

        Catch ex As Exception
            ' Errors are logged, not rethrown, so callers see a failure only through the log.
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateByHalfanHourofDay")
        End Try
    End Sub
End Class
