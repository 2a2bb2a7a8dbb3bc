Imports System.Data

Imports System.Management
Imports System.Management.Automation
Imports System.Linq
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Builds one summary table over every item in lstPerformanceCollection and returns Valuelist.
    ''' For each item it picks the monitor table and finds the distinct instance names recorded in
    ''' the _startTime to _endTime window. Then, for each instance and each key of Counters, it
    ''' reads that counter's values with their recorded times. Values of one instance that share a
    ''' recorded time are merged into one summary row, and each value is also appended to Valuelist
    ''' as a label and value pair.
    ''' </summary>
    Private Function SummarizeReport(ByVal strMonitorName As String, ByVal strCompareField As String, ByVal strInstanceName As String, ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal lstPerformanceCollection As List(Of Hyper_V_Suite_Common.PerformanceCollection)) As Object
        Dim tempValue1 As Object = Nothing
        Dim tempValue2 As Object = Nothing
        Dim isSummarized As Boolean = False
        Dim isFound As Boolean = False
        Dim statusText As String = String.Empty
        Dim resultTable As DataTable = New DataTable
        Dim totalCount As Integer = 0
        Dim valueCount As Integer
        ' startTime is reset to _startTime for every item, while endTime stays _endTime; together
        ' they bound the per-counter value queries.
        Dim startTime As DateTime = _startTime
        Dim endTime As DateTime = _endTime
        Dim query As String = ""
        Dim messageText As String = ""
        Dim resultText As String = ""
        ' The current instance's rows by recorded time.
        Dim timeRows As New Dictionary(Of String, DataRow)
        Dim hasValues As Boolean = False
        Dim summaryTable As DataTable = New DataTable
        Dim currentHost As String = String.Empty
        Dim currentVm As String = String.Empty
        Dim currentTask As String = String.Empty
        Dim instanceNames As List(Of String) = New List(Of String)
        Dim tableName As String = ""
        Dim instanceQuery As String
        Dim counterName As String
        Dim columnName As String

        Try
            ' The fixed text columns come first, in this order: Host Name, VM Name (only when
            ' blnIsFromVM), Instance Name, Summarize(Raw Data). The positional Rows.Add calls
            ' further down depend on this order, and they place the recorded time in Summarize(Raw
            ' Data). Counter columns are appended after these as Double columns.
            If summaryTable.Columns.Contains("Host Name") = False Then
                summaryTable.Columns.Add("Host Name", GetType(String))
            End If
            If (blnIsFromVM = True) Then
                If summaryTable.Columns.Contains("VM Name") = False Then
                    summaryTable.Columns.Add("VM Name", GetType(String))
                End If
            End If
            If summaryTable.Columns.Contains("Instance Name") = False Then
                summaryTable.Columns.Add("Instance Name", GetType(String))
            End If
            If summaryTable.Columns.Contains("Summarize(Raw Data)") = False Then
                summaryTable.Columns.Add("Summarize(Raw Data)", GetType(String))
            End If

            For Each perfItem As Hyper_V_Suite_Common.PerformanceCollection In lstPerformanceCollection
                instanceQuery = ""
                startTime = _startTime
                ' When blnIsFromVM is False, currentVm is not set here, so it keeps the value from
                ' an earlier item, or an empty string on the first one; it is still passed to
                ' checkInstanceNameDuplication.
                If blnIsFromVM = True Then
                    currentVm = perfItem.VMName
                    currentHost = perfItem.HostName
                    currentTask = perfItem.TaskName
                Else
                    currentHost = perfItem.HostName
                    currentTask = perfItem.TaskName
                End If

                ' The table name depends on the back end. For 0 it comes from the monitor name
                ' alone, and _collectorPath is refreshed for the item's task. For 1 the table is
                ' named from the monitor and the task, and _collectorPath keeps whatever value it
                ' already holds.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    tableName = GetMonitorTableName(strMonitorName)
                    _collectorPath = GetListFilePath(currentTask, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    tableName = GetMonitorTableFullName(strMonitorName, currentTask)
                End If
                instanceNames = New List(Of String)
                ' Instance discovery is chosen by _isVmReport, not blnIsFromVM: a VM report
                ' filters by VM Name, and any other report filters by SelectedCounterCategory. The
                ' back end 0 form writes the window bounds as #...# date literals, and the 1 form
                ' writes them as quoted text. Both cover the full _startTime to _endTime window,
                ' formatted yyyy-MM-dd HH:mm:ss in 24-hour time.
                If _isVmReport = True Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        instanceQuery = "Select Distinct [Instance Name]  From " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVm) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        instanceQuery = "Select Distinct [Instance Name]  From " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVm) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        instanceQuery = "Select Distinct [Instance Name]  From " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then

                        instanceQuery = "Select Distinct [Instance Name]  From " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If

                End If
                ' GetInstanceNames fills instanceNames, which was replaced by a new list just
                ' above, so names from the previous item do not carry over.
                GetInstanceNames(_collectorPath, instanceQuery, instanceNames)
                For Each foundInstance As String In instanceNames
                    ' A found instance is added to CounterInstance only when
                    ' checkInstanceNameDuplication returns False for it with the current VM and
                    ' host; a VM report records the VM name on it, other reports record the host
                    ' name.
                    If checkInstanceNameDuplication(foundInstance, currentVm, currentHost) = False Then
                        If _isVmReport = True Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = foundInstance, .VMName = currentVm})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = foundInstance, .HostName = currentHost})
                        End If
                    End If
                Next
                ' With instance names, each instance gets its own rows; without any, the else
                ' branch reads only rows whose Instance Name is empty.
                If instanceNames.Count > 0 Then
                    For Each instanceName As String In instanceNames
                        ' timeRows is cleared per instance, so rows are merged by time only within
                        ' one instance; two instances recorded at the same time get separate rows.
                        timeRows.Clear()
                        hasValues = False
                        For Each counterKey As String In Counters.Keys
                            ' Each key yields two names. counterName, with dots removed, is the
                            ' source column in the query, and columnName, with backslashes, dots
                            ' and slashes turned into spaces, is the summary column. For example,
                            ' "Disk.Reads/sec" is read from [DiskReads/sec] and stored in the
                            ' column "Disk Reads sec".
                            counterName = counterKey
                            columnName = counterName
                            If counterName.Contains(".") Then
                                counterName = counterName.Replace(".", "")
                            End If
                            If columnName.Contains(".") Or columnName.Contains("\") Or columnName.Contains("/") Then
                                columnName = columnName.Replace("\", " ")
                                columnName = columnName.Replace(".", " ")
                                columnName = columnName.Replace("/", " ")
                            End If

                            ' A counter column is added once, the first time any instance reaches
                            ' that counter; rows added before it existed hold DBNull in it.
                            If summaryTable.Columns.Contains(columnName) = False Then
                                summaryTable.Columns.Add(columnName, GetType(Double))
                            End If
                            resultTable = New DataTable
                            ' The value query filters by VM Name only when blnIsFromVM is True,
                            ' and always filters by the current instance name; Distinct drops
                            ' repeated value and time pairs.
                            If blnIsFromVM = True Then
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    query = "Select Distinct [" & counterName & "],[Time Stamped Recorded]  From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVm) & " AND [Instance Name] =" & mGlob.Quotes(instanceName) & " AND [Time Stamped Recorded] >= #" & startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    query = "Select Distinct [" & counterName & "],[Time Stamped Recorded]  From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVm) & " AND [Instance Name] =" & mGlob.Quotes(instanceName) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    query = "Select Distinct [" & counterName & "],[Time Stamped Recorded]  From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [Instance Name] =" & mGlob.Quotes(instanceName) & " AND [Time Stamped Recorded] >= #" & startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    query = "Select Distinct [" & counterName & "],[Time Stamped Recorded] From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [Instance Name] =" & mGlob.Quotes(instanceName) & " AND [Time Stamped Recorded] >=" & mGlob.Quotes(startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If

                            End If
                            ' FillChartDataFromDB fills resultTable with the query's rows: column
                            ' 0 is the counter value and column 1 the recorded time, following the
                            ' order of the select list.
                            FillChartDataFromDB(resultTable, query, currentHost)


                            If resultTable.Rows.Count > 0 Then
                                For Each valueRow As DataRow In resultTable.Rows
                                    ' Null values are skipped, so they add nothing to Valuelist
                                    ' and create no summary row.
                                    If IsDBNull(valueRow(0)) = False Then
                                        valueCount = valueCount + 1
                                        If hasValues = False Then
                                            hasValues = True
                                        End If
                                        ' The value is converted to Double and the time to String
                                        ' implicitly; the time string serves both as the merge key
                                        ' and as the text stored in the row.
                                        Dim counterValue As Double = valueRow(0)
                                        Dim recordedTime As String = valueRow(1)
                                        Dim valueLabel As String
                                        ' The label joins the short date of startTime with the
                                        ' recorded time in parentheses, in the form date(time).
                                        valueLabel = startTime.ToShortDateString & "(" & recordedTime & ")"
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(valueLabel, counterValue))

                                        ' Each value goes into the row of its recorded time, so a
                                        ' counter without a value at some time fills no other
                                        ' time's row.
                                        If timeRows.ContainsKey(recordedTime) Then
                                            timeRows(recordedTime).Item(columnName) = counterValue

                                        Else
                                            If blnIsFromVM = True Then
                                                ' Rows.Add fills the fixed columns by position and
                                                ' returns the new row, whose counter column is then
                                                ' set. For example, counter A at time t1 creates a
                                                ' row (host, vm, instance, t1) holding A. Counter B
                                                ' at t1 then finds t1 in timeRows and sets B on that
                                                ' same row, while B at t2 creates a second row
                                                ' holding only B.
                                                summaryTable.Rows.Add(currentHost, currentVm, instanceName, recordedTime).Item(columnName) = counterValue
                                            Else
                                                summaryTable.Rows.Add(currentHost, instanceName, recordedTime).Item(columnName) = counterValue
                                            End If

                                            ' The row just added is the last one in summaryTable,
                                            ' so it is stored under its time for the later
                                            ' counters of this instance.
                                            timeRows(recordedTime) = summaryTable.Rows(summaryTable.Rows.Count - 1)
                                        End If
                                    End If

                                Next

                            End If
                        Next
                    Next

                Else
                    ' Here timeRows is cleared once per item, so all counters of the item share
                    ' rows by recorded time. The queries below have no Distinct and match only
                    ' rows with an empty Instance Name.
                    timeRows.Clear()
                    ' The name mapping is the same as in the instance branch: dots are dropped for
                    ' the query column, and backslashes, dots and slashes become spaces for the
                    ' summary column.
                    For Each counterKey As String In Counters.Keys
                        counterName = counterKey
                        columnName = counterName
                        If counterName.Contains(".") Then
                            counterName = counterName.Replace(".", "")
                        End If
                        If columnName.Contains(".") Or columnName.Contains("\") Or columnName.Contains("/") Then
                            columnName = columnName.Replace("\", " ")
                            columnName = columnName.Replace(".", " ")
                            columnName = columnName.Replace("/", " ")
                        End If
                        If summaryTable.Columns.Contains(columnName) = False Then
                            summaryTable.Columns.Add(columnName, GetType(Double))
                        End If
                        resultTable = New DataTable
                        If blnIsFromVM = True Then
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                query = "Select [" & counterName & "],[Time Stamped Recorded]  From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVm) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                query = "Select [" & counterName & "],[Time Stamped Recorded]  From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVm) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                        Else
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                query = "Select [" & counterName & "],[Time Stamped Recorded]  From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                query = "Select [" & counterName & "],[Time Stamped Recorded]  From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >=" & mGlob.Quotes(startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                        End If
                        FillChartDataFromDB(resultTable, query, currentHost)
                        If resultTable.Rows.Count > 0 Then
                            For Each valueRow As DataRow In resultTable.Rows
                                If IsDBNull(valueRow(0)) = False Then
                                    valueCount = valueCount + 1
                                    If hasValues = False Then
                                        hasValues = True
                                    End If
                                    Dim counterValue As Double = valueRow(0)
                                    Dim recordedTime As String = valueRow(1)
                                    Dim valueLabel As String
                                    valueLabel = startTime.ToShortDateString & "(" & recordedTime & ")"
                                    Valuelist.Add(New KeyValuePair(Of String, Double)(valueLabel, counterValue))

                                    If timeRows.ContainsKey(recordedTime) Then
                                        timeRows(recordedTime).Item(columnName) = counterValue

                                    Else
                                        If blnIsFromVM = True Then
                                            ' Rows here carry an empty Instance Name; otherwise
                                            ' merging by time works as in the instance branch.
                                            summaryTable.Rows.Add(currentHost, currentVm, String.Empty, recordedTime).Item(columnName) = counterValue
                                        Else
                                            summaryTable.Rows.Add(currentHost, String.Empty, recordedTime).Item(columnName) = counterValue
                                        End If

                                        timeRows(recordedTime) = summaryTable.Rows(summaryTable.Rows.Count - 1)
                                    End If
                                End If
                            Next
                        End If

                    Next

                End If

            Next
            ' The summary is written only after every item is processed, so an exception on any
            ' item leaves strReportTableName unwritten by this call.
            FillDataTableInDB(summaryTable, _connectionString, strReportTableName)
        Catch ex As Exception
            ' The error is logged with Err.Number and the message under this method's name, then
            ' rethrown with Throw, which keeps the original stack trace.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "SummarizeReport")
            Throw
        End Try


        ' Valuelist is declared outside this method and is only appended to here, so the returned
        ' list also holds any pairs added before the call.
        Return Valuelist
    End Function

End Class
