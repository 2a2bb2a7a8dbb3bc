Imports Pelvera.Common.Utilities

Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.usrLoading
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports System.ComponentModel
Imports System.Data.OleDb
Imports Pelvera.Win.Controls
Imports System.Management

Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Partial Public Class PerformanceReport
    Inherits Hyper_V_Suite_Common.DataCollectionBase


    ''' <summary>
    ''' For each host or VM in lstPerformanceCollection and each calendar day from _startTime to
    ''' _endTime, averages every counter in Counters, per instance where instances exist. It writes
    ''' one summary row per instance and day into strReportTableName and appends each non-null
    ''' average to Valuelist, which it returns.
    ''' </summary>
    Private Function AggregateByDaily(ByVal strMonitorName As String, ByVal strCompareField As String, ByVal strInstanceName As String, ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal lstPerformanceCollection As List(Of Hyper_V_Suite_Common.PerformanceCollection)) As Object
        ' rowCounted lets mincounter rise only once per result block, on the first non-null
        ' average of that block.
        Dim rowCounted As Boolean = False
        Dim resultTable As New DataTable
        ' mincounter counts result blocks (one per day, or one per instance and day) and rowCount
        ' counts rows added to summaryTable. Neither is reset between hosts or VMs, so comparing
        ' them tells whether the current block already has its row.
        Dim mincounter As Integer = 0
        Dim summaryTable As New DataTable
        Dim dayCount As Integer = 0
        Dim rowCount As Integer = 0
        Dim progressValue As Integer = 0
        Dim maxProgress As Integer
        Dim instanceNames As New List(Of String)()
        Dim avgQuery As String = ""
        Dim dayEnd As String = ""
        Dim currentHost As String = String.Empty
        Dim dayStart As String = ""
        Dim tableName As String = ""
        Dim currentTask As String = String.Empty
        Dim currentVm As String = String.Empty
        Dim nextDay As DateTime
        Dim currentDay As DateTime = _startTime
        Dim perfItem As Hyper_V_Suite_Common.PerformanceCollection
        Dim instanceQuery As String
        Dim instanceName As String
        Dim dayStartTime As DateTime
        Dim dayEndTime As DateTime
        Dim dayIndex As Integer
        Dim instance As String
        Dim counterKey As String
        Dim columnName As String
        Dim row As DataRow
        Dim value As Double
        Dim dayText As String
        Dim counterColumn As String
        Dim valueRow As DataRow
        Dim avgValue As Double
        Dim dayLabel As String
        Try

            ' The fixed text columns come first, so the positional values passed to Rows.Add below
            ' line up with them: host, VM (VM reports only), instance, day. Counter columns are
            ' only added later, after these.
            If summaryTable.Columns.Contains("Host Name") = False Then
                summaryTable.Columns.Add("Host Name", GetType(System.String))
            End If
            If blnIsFromVM = True Then
                If summaryTable.Columns.Contains("VM Name") = False Then
                    summaryTable.Columns.Add("VM Name", GetType(System.String))
                End If
            End If
            If summaryTable.Columns.Contains("Instance Name") = False Then
                summaryTable.Columns.Add("Instance Name", GetType(System.String))
            End If
            If summaryTable.Columns.Contains("Summarize(By Day)") = False Then
                summaryTable.Columns.Add("Summarize(By Day)", GetType(System.String))
            End If

            ' DateDiff on the date parts counts calendar-day boundaries, and the day loop runs
            ' from 0 to dayCount inclusive, so it covers one more day than dayCount. Example:
            ' _startTime on the 1st at 10:00 and _endTime on the 3rd at 09:00 give dayCount 2 and
            ' three days: the 1st, 2nd and 3rd.
            dayCount = CInt(DateDiff(DateInterval.Day, _startTime.Date, _endTime.Date))
            ' The bar maximum equals dayCount, and progress is reported as 0 up to dayCount,
            ' before each day's work.
            maxProgress = dayCount
            For Each perfItem In lstPerformanceCollection

                ' The day position and progress restart for every host or VM, while the row
                ' counters and summaryTable keep growing across all of them.
                currentDay = _startTime
                progressValue = 0
                If blnIsFromVM = True Then
                    currentVm = perfItem.VMName
                    currentHost = perfItem.HostName
                    currentTask = perfItem.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Daily summarize report for Selected VM " + Hyper_V_Suite_Common.mGlob.Quotes(currentVm) + Space(1) + "in" + Space(1) + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + "...")
                Else
                    currentHost = perfItem.HostName
                    currentTask = perfItem.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Daily summarize report for Host " + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + Space(1) + "...")
                End If
                instanceQuery = ""
                ' BackEndDatabase 0 uses queries with Access-style #...# date literals, and 1 uses
                ' quoted date strings. With 0 the table name comes from the monitor name only and
                ' _collectorPath is refreshed for the task. With 1 the task name is part of the
                ' table name and _collectorPath keeps its earlier value.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then

                    tableName = GetMonitorTableName(strMonitorName)
                    _collectorPath = CStr(GetListFilePath(currentTask, "DataCollector", Hyper_V_Suite_Common.mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    tableName = GetMonitorTableFullName(strMonitorName, currentTask)
                End If

                instanceNames = New List(Of String)()
                ' Filtering instances by VM name or by SelectedCounterCategory follows the
                ' _isVmReport field. The average queries and the row layout below follow
                ' blnIsFromVM.
                If _isVmReport = True Then

                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then

                        ' Distinct instance names recorded for this host and VM anywhere in the
                        ' whole _startTime to _endTime range, so every day below is queried for
                        ' the same set of instances.
                        instanceQuery = "Select Distinct [Instance Name]  From " + tableName + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [VM Name]= " + Hyper_V_Suite_Common.mGlob.Quotes(currentVm) + " AND [Time Stamped Recorded] >= #" + _startTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + _endTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"

                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                        instanceQuery = "Select Distinct [Instance Name]  From " + tableName + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [VM Name]= " + Hyper_V_Suite_Common.mGlob.Quotes(currentVm) + " AND [Time Stamped Recorded] >=" + Hyper_V_Suite_Common.mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <=" + Hyper_V_Suite_Common.mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                    End If


                Else
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then

                        ' Host reports narrow the instance list to the selected counter category
                        ' instead of a VM.
                        instanceQuery = "Select Distinct [Instance Name]  From " + tableName + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [Counter Category]= " + Hyper_V_Suite_Common.mGlob.Quotes(SelectedCounterCategory) + " AND [Time Stamped Recorded] >= #" + _startTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + _endTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"

                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                        instanceQuery = "Select Distinct [Instance Name]  From " + tableName + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [Counter Category]= " + Hyper_V_Suite_Common.mGlob.Quotes(SelectedCounterCategory) + " AND [Time Stamped Recorded] >=" + Hyper_V_Suite_Common.mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <=" + Hyper_V_Suite_Common.mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""

                    End If
                End If
                ' GetInstanceNames fills instanceNames. That list was replaced with a new one
                ' above, so names from the previous host or VM do not carry over.
                Me.GetInstanceNames(_collectorPath, instanceQuery, instanceNames)
                For Each instanceName In instanceNames
                    ' Each new instance is recorded once in the shared CounterInstance list. It is
                    ' keyed by VM name for VM reports and by host name otherwise. In host reports
                    ' currentVm stays empty, because it is only assigned for VMs.
                    If checkInstanceNameDuplication(instanceName, currentVm, currentHost) = False Then
                        If _isVmReport = True Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = instanceName, .VMName = currentVm})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = instanceName, .HostName = currentHost})
                        End If

                    End If

                Next

                ' The bar maximum is set again for each host or VM, since progress restarts for
                ' each of them.
                objProcessingDlg.SetMaxProgressBarValue(maxProgress)

                For dayIndex = 0 To dayCount
                    ' The day bounds are built as text in the short date format and parsed back,
                    ' both with the current culture. The whole calendar day from 00:00:00 to
                    ' 23:59:59 is queried, so the first and last days are not trimmed to the times
                    ' in _startTime and _endTime.
                    dayStart = currentDay.ToShortDateString() + " 00:00:00"
                    dayEnd = currentDay.ToShortDateString() + " 23:59:59"
                    dayStartTime = DateTime.Parse(dayStart)
                    dayEndTime = DateTime.Parse(dayEnd)
                    nextDay = currentDay.AddDays(1)


                    ' Without instances rowCounted is reset only here, so all counters of the day
                    ' share one row.
                    rowCounted = False
                    objProcessingDlg.SetProgress(progressValue, maxProgress)
                    ' With instances, each instance gets its own row per day. Without them, the
                    ' else branch queries rows whose instance name is empty.
                    If instanceNames.Count > 0 Then
                        For Each instance In instanceNames
                            ' Reset for each instance, so that its first non-null average opens a
                            ' new block and a new row.
                            rowCounted = False
                            For Each counterKey In Counters.Keys

                                columnName = counterKey


                                ' The query reads the counter column with only the dots removed,
                                ' while the summary column replaces dots, backslashes and slashes
                                ' with spaces. Example: key "A.B\C" is read from [AB\C] and
                                ' written to the summary column "A B C".
                                If counterKey.Contains(".") = True Then
                                    counterKey = counterKey.Replace(".", "")
                                End If

                                If columnName.Contains(".") = True Or columnName.Contains("\") = True Or columnName.Contains("/") = True Then
                                    columnName = columnName.Replace("\", " ")
                                    columnName = columnName.Replace(".", " ")
                                    columnName = columnName.Replace("/", " ")
                                End If

                                ' Counter columns are added as Double the first time a key is
                                ' seen, always after the fixed columns.
                                If summaryTable.Columns.Contains(columnName) = False Then
                                    summaryTable.Columns.Add(columnName, GetType(System.Double))
                                End If

                                ' A fresh table per query keeps one counter's result from mixing
                                ' with the previous one.
                                resultTable = New System.Data.DataTable()
                                If blnIsFromVM = True Then


                                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then

                                        ' AVG without GROUP BY returns a single row, which is NULL
                                        ' when no sample falls within the day.
                                        avgQuery = "Select AVG([" + counterKey + "]) AS TEST From  " + tableName + "  Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [VM Name]= " + Hyper_V_Suite_Common.mGlob.Quotes(currentVm) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(instance) + " AND [Time Stamped Recorded] >= #" + dayStartTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dayEndTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"

                                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                                        avgQuery = "Select AVG([" + counterKey + "]) AS TEST From  " + tableName + "  Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [VM Name]= " + Hyper_V_Suite_Common.mGlob.Quotes(currentVm) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(instance) + " AND [Time Stamped Recorded] >= " + Hyper_V_Suite_Common.mGlob.Quotes(dayStartTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Hyper_V_Suite_Common.mGlob.Quotes(dayEndTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""

                                    End If

                                Else

                                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                                        avgQuery = "Select AVG([" + counterKey + "]) AS TEST From  " + tableName + "  Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(instance) + " AND [Time Stamped Recorded] >= #" + dayStartTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dayEndTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"



                                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                                        avgQuery = "Select AVG([" + counterKey + "]) AS TEST From " + tableName + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(instance) + " AND [Time Stamped Recorded] >= " + Hyper_V_Suite_Common.mGlob.Quotes(dayStartTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Hyper_V_Suite_Common.mGlob.Quotes(dayEndTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""


                                    End If

                                End If

                                ' FillChartDataFromDB runs avgQuery and loads its result into
                                ' resultTable.
                                Me.FillChartDataFromDB(resultTable, avgQuery, currentHost)

                                If resultTable.Rows.Count > 0 Then

                                    For Each row In resultTable.Rows
                                        ' NULL averages are skipped, so a counter with no samples
                                        ' leaves its cell empty and adds nothing to Valuelist. A
                                        ' block in which every counter is NULL gets no row at all.
                                        If IsDBNull(row.Item(0)) = False Then
                                            If rowCounted = False Then
                                                mincounter = mincounter + 1
                                                rowCounted = True
                                            End If
                                            value = CDbl(row.Item(0))
                                            dayText = currentDay.ToShortDateString()
                                            ' Valuelist is appended to and not cleared here. It
                                            ' gets one entry per non-null average, labelled with
                                            ' the short date text, so there are several entries
                                            ' per day when there are several counters or
                                            ' instances.
                                            Valuelist.Add(New KeyValuePair(Of String, Double)(dayText, value))
                                            ' When mincounter <= rowCount, the current block's row
                                            ' was already added, so this counter fills another
                                            ' column of the last row. Example: the first counter
                                            ' of day 1 makes mincounter 1 with rowCount 0, so a
                                            ' row is added and rowCount becomes 1. The second
                                            ' counter keeps mincounter at 1 and writes into
                                            ' Rows(0). Day 2 raises mincounter to 2 and adds a new
                                            ' row.
                                            If mincounter <= rowCount Then
                                                summaryTable.Rows(rowCount - 1)(columnName) = value
                                            Else
                                                If blnIsFromVM = True Then
                                                    ' Rows.Add takes the fixed column values by position
                                                    ' and returns the new row, whose counter column is
                                                    ' then set by name.
                                                    summaryTable.Rows.Add(currentHost, currentVm, instance, dayText).Item(columnName) = value
                                                Else
                                                    summaryTable.Rows.Add(currentHost, instance, dayText).Item(columnName) = value
                                                End If
                                                rowCount = rowCount + 1
                                            End If

                                        End If
                                    Next

                                End If
                            Next
                        Next

                    Else
                        ' No instances were found for this host or VM, so each counter is averaged
                        ' over rows with an empty instance name.
                        For Each counterKey In Counters.Keys

                            counterColumn = counterKey


                            ' Same renaming as in the instance branch: the query name only loses
                            ' its dots, while the summary column gets spaces for dots, backslashes
                            ' and slashes.
                            If counterKey.Contains(".") = True Then
                                counterKey = counterKey.Replace(".", "")
                            End If

                            If counterColumn.Contains(".") = True Or counterColumn.Contains("\") = True Or counterColumn.Contains("/") = True Then
                                counterColumn = counterColumn.Replace("\", " ")
                                counterColumn = counterColumn.Replace(".", " ")
                                counterColumn = counterColumn.Replace("/", " ")
                            End If


                            If summaryTable.Columns.Contains(counterColumn) = False Then
                                summaryTable.Columns.Add(counterColumn, GetType(System.Double))
                            End If

                            resultTable = New System.Data.DataTable()
                            If blnIsFromVM = True Then


                                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then

                                    ' The empty instance name is passed through Quotes, just as a
                                    ' real instance name is in the instance branch.
                                    avgQuery = "Select AVG([" + counterKey + "]) AS TEST From  " + tableName + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [VM Name]= " + Hyper_V_Suite_Common.mGlob.Quotes(currentVm) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) + " AND [Time Stamped Recorded] >= #" + dayStartTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dayEndTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"

                                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                                    avgQuery = "Select AVG([" + counterKey + "]) AS TEST From  " + tableName + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [VM Name]= " + Hyper_V_Suite_Common.mGlob.Quotes(currentVm) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) + " AND [Time Stamped Recorded] >= " + Hyper_V_Suite_Common.mGlob.Quotes(dayStartTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Hyper_V_Suite_Common.mGlob.Quotes(dayEndTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                                End If

                            Else
                                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then

                                    avgQuery = "Select AVG([" + counterKey + "]) AS TEST From  " + tableName + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) + " AND [Time Stamped Recorded] >= #" + dayStartTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dayEndTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"

                                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                                    avgQuery = "Select AVG([" + counterKey + "]) AS TEST From  " + tableName + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(currentHost) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) + " AND [Time Stamped Recorded] >= " + Hyper_V_Suite_Common.mGlob.Quotes(dayStartTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Hyper_V_Suite_Common.mGlob.Quotes(dayEndTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""

                                End If
                            End If
                            Me.FillChartDataFromDB(resultTable, avgQuery, currentHost)

                            If resultTable.Rows.Count > 0 Then

                                For Each valueRow In resultTable.Rows
                                    If IsDBNull(valueRow.Item(0)) = False Then
                                        If rowCounted = False Then
                                            mincounter = mincounter + 1
                                            rowCounted = True
                                        End If
                                        avgValue = CDbl(valueRow.Item(0))
                                        dayLabel = currentDay.ToShortDateString()
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(dayLabel, avgValue))
                                        ' Same block test as in the instance branch. Here
                                        ' rowCounted was reset only at the start of the day, so
                                        ' one row holds all counters of that day.
                                        If mincounter <= rowCount Then
                                            summaryTable.Rows(rowCount - 1)(counterColumn) = avgValue
                                        Else
                                            If blnIsFromVM = True Then
                                                ' Rows from this branch store an empty instance
                                                ' name, which matches the query filter.
                                                summaryTable.Rows.Add(currentHost, currentVm, "", dayLabel).Item(counterColumn) = avgValue
                                            Else
                                                summaryTable.Rows.Add(currentHost, "", dayLabel).Item(counterColumn) = avgValue
                                            End If
                                            rowCount = rowCount + 1
                                        End If

                                    End If
                                Next

                            End If
                        Next

                    End If


                    ' The next day keeps the time of day from _startTime, but only its date part
                    ' is used when the bounds are built.
                    currentDay = nextDay
                    progressValue = progressValue + 1
                Next

            Next
            ' summaryTable is written to strReportTableName only after every host, VM and day has
            ' been processed. An exception anywhere skips this save.
            Me.FillDataTableInDB(summaryTable, _connectionString, strReportTableName)
        Catch ex As Exception
            ' The error is logged and then rethrown, so the caller sees the failure and Valuelist
            ' is not returned.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateByDaily")
            Throw
        End Try
        Return Valuelist
    End Function

End Class
