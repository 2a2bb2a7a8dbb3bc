' Builds an hour-of-day performance summary for a set of hosts or VMs and stores it in a summary
' table. The method first snaps the shared _startTime and _endTime fields to whole hours, and it
' leaves them changed for later callers. It then creates a summary table with one numeric column
' per counter plus host, VM, disk and hour-label columns. For each collection item and each
' one-hour bucket, it runs an AVG query per counter, per disk when the item has disks, and hands
' each non-null result to StoreHourDayPropertiesIntoDB. Disk instances are gathered into
' CounterInstance and hour labels into hourDayList, and both go to AggregateVMSummaryByHourofDay
' after every item is done. SqlText quotes the string values put into the queries.
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase


    ''' <summary>
    ''' Builds one row set per hour bucket for each item in lstPerformanceCollection, then hands
    ''' every hour label seen to the aggregation step. Each hour is averaged per hard disk where the
    ''' item has any, otherwise over all of its rows.
    ''' </summary>
    Private Sub CollectVMSummaryHourOfDay(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean, ByVal lstPerformanceCollection As List(Of PerformanceCollection))

        Dim resultTable As New DataTable
        Dim totalHours As Integer = 0
        Dim tableName As String = ""
        Dim avgQuery As String = ""
        Dim fromTime As String = ""
        Dim toTime As String = ""
        Dim columnDefinitions As String = ""
        Dim summaryTableName As String = ""
        Dim hourDayList As New List(Of String)
        Dim minuteValue As Integer = 0

        Dim currentTaskName As String = String.Empty
        Dim currentHostName As String = String.Empty
        Dim currentVMName As String = String.Empty

        Try

            ' Truncates the start down to its hour by subtracting the minutes, so 10:45 becomes
            ' 10:00; with the end rounded up below, every bucket is exactly one hour wide.
            minuteValue = _startTime.Minute
            _startTime = _startTime.AddMinutes(-minuteValue)


            minuteValue = _endTime.Minute
            ' Rounds the end up to the next hour: 11:20 becomes 12:00, and 11:00 stays.
            minuteValue = (60 - minuteValue) Mod 60
            _endTime = _endTime.AddMinutes(minuteValue)


            ' Counts whole hours between the snapped bounds, so 10:00 to 12:00 gives 2, and that
            ' is the number of buckets queried per item. Equal bounds give 0, and then no hour is
            ' queried at all.
            totalHours = CInt(DateDiff(DateInterval.Hour, _startTime, _endTime))

            Dim intervalEnd, intervalStart As DateTime

            intervalStart = _startTime

            ' The progress maximum is the same for every item, because the bar is reset and
            ' refilled per item rather than across the whole list.
            Dim maxProgress As Integer = totalHours

            For Each counterName As String In Counters.Keys

                ' Counter names used as summary columns have backslash, dot and slash turned into
                ' spaces; the per-hour loops apply the same rule to columnName so stored values
                ' land in these columns.
                If counterName.Contains("\") = True Or counterName.Contains(".") = True Or counterName.Contains("/") = True Then
                    counterName = counterName.Replace("\", " ")
                    counterName = counterName.Replace(".", " ")
                    counterName = counterName.Replace("/", " ")
                End If

                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    ' Each definition ends with a comma because the fixed host, VM, disk and hour
                    ' columns are always appended after the counter columns.
                    columnDefinitions = columnDefinitions & "[" & counterName & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    columnDefinitions = columnDefinitions & "[" & counterName & "] Float,"
                End If

            Next

            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                ' On Access the summary table name is unprefixed, while on SQL Server it takes the
                ' prefix from GetSQLTablesName.
                summaryTableName = "tblPerformanceDayofHour"

                columnDefinitions = columnDefinitions & "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[HourDay] Text(255)"


                CreateTableForMdb(_connectionString, summaryTableName, columnDefinitions)

            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                summaryTableName = ADConnectionManager.GetSQLTablesName & "tblPerformanceDayofHour"

                columnDefinitions = columnDefinitions & "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[HourDay] nvarchar(255)"


                CreateTableForSql(_connectionString, summaryTableName, columnDefinitions)
            End If


            For Each performanceItem As PerformanceCollection In lstPerformanceCollection

                If mblnReportCollectionCanceled Then
                    Exit For
                End If

                ' intervalStart is advanced by the hour loop, so it is reset here for each item to
                ' restart at the snapped start time.
                intervalStart = _startTime
                Dim progressValue As Integer = 0


                ' In host mode currentVMName is never assigned and stays empty, so the later
                ' queries filter on an empty VM name.
                If blnIsFromVM = True Then

                    currentVMName = performanceItem.VMName
                    currentHostName = performanceItem.HostName

                    currentTaskName = performanceItem.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Every Hour of the day summarize report for Selected VM " & Hyper_V_Suite_Common.mGlob.Quotes(currentVMName) & Space(1) & "in" & Space(1) & Hyper_V_Suite_Common.mGlob.Quotes(currentHostName) & "...")

                Else
                    currentHostName = performanceItem.HostName

                    currentTaskName = performanceItem.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Every Hour of the day summarize report for Selected Host " & Hyper_V_Suite_Common.mGlob.Quotes(currentHostName) & Space(1) & "...")

                End If

                objProcessingDlg.SetMaxProgressBarValue(maxProgress)

                Dim hardDiskQuery As String = ""

                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    tableName = GetMonitorTableName(strMonitorName)

                    ' _collectorPath is only assigned on the Access path; on SQL Server it keeps
                    ' whatever value it already held when passed to GetHardDiskNames.
                    _collectorPath = CStr(GetListFilePath(currentTaskName, "DataCollector", mGlob.CurrentPath()))


                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    tableName = GetMonitorTableFullName(strMonitorName, currentTaskName)

                End If

                Dim hardDiskNames As New List(Of String)

                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    ' Access literals are wrapped in # and SQL Server literals in quotes; this
                    ' disk lookup includes both ends of the range, unlike the hourly averages,
                    ' which exclude the end.
                    hardDiskQuery = "Select Distinct [Hard Disk Name]  From " & tableName & " Where [Host Name] =" & SqlText(currentHostName) & " AND [VM Name]= " & SqlText(currentVMName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    hardDiskQuery = "Select Distinct [Hard Disk Name]  From " & tableName & " Where [Host Name] =" & SqlText(currentHostName) & " AND [VM Name]= " & SqlText(currentVMName) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If

                GetHardDiskNames(_collectorPath, hardDiskQuery, hardDiskNames)


                For Each hardDiskName As String In hardDiskNames

                    ' Each disk is added to the shared CounterInstance list unless
                    ' checkInstanceNameDuplication reports it for this VM and host, so the
                    ' aggregation step receives each one at most once.
                    If Not checkInstanceNameDuplication(hardDiskName, currentVMName, currentHostName) Then
                        CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = hardDiskName, .VMName = currentVMName})
                    End If

                Next

                ' Buckets run from the snapped start in one-hour steps; a cancel request stops
                ' this item's hours, and the outer loop then stops as well.
                For hourIndex As Integer = 1 To totalHours

                    If mblnReportCollectionCanceled Then
                        Exit For
                    End If

                    ' The label uses ToShortTimeString, so it depends on the current culture and
                    ' omits the date; a 48-hour range produces each label twice, and both days
                    ' merge under the same hour of day.
                    fromTime = intervalStart.ToShortTimeString()

                    intervalEnd = intervalStart.AddHours(1)

                    ' Progress is reported before the bucket is processed, so the bar shows hours
                    ' already finished for this item.
                    objProcessingDlg.SetProgress(progressValue, maxProgress)

                    If hardDiskNames.Count > 0 Then

                        For Each instance As String In hardDiskNames

                            For Each counterName As String In Counters.Keys

                                Dim columnName As String = ""

                                ' columnName names the summary column and counterName names the
                                ' source column; for "Disk.Read/sec" the query reads
                                ' [DiskRead/sec] and the result goes to [Disk Read sec].
                                columnName = counterName

                                If counterName.Contains(".") Then
                                    counterName = counterName.Replace(".", "")
                                End If

                                If columnName.Contains(".") = True Or columnName.Contains("\") = True Or columnName.Contains("/") = True Then
                                    columnName = columnName.Replace(".", " ")
                                    columnName = columnName.Replace("\", " ")
                                    columnName = columnName.Replace("/", " ")
                                End If

                                resultTable = New DataTable


                                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then

                                    ' The range is half-open, so a sample stamped exactly 11:00
                                    ' falls in the 11:00-12:00 bucket and not in 10:00-11:00.
                                    avgQuery = "Select AVG([" & counterName & "]) AS TEST From  " & tableName & " Where [Host Name] =" & SqlText(currentHostName) & " AND [VM Name]= " & SqlText(currentVMName) & " AND [Hard Disk Name] =" & SqlText(instance) & " AND [Time Stamped Recorded] >= #" & intervalStart.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & intervalEnd.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                    avgQuery = "Select AVG([" & counterName & "]) AS TEST From  " & tableName & " Where [Host Name] =" & SqlText(currentHostName) & " AND [VM Name]= " & SqlText(currentVMName) & " AND [Hard Disk Name] =" & SqlText(instance) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(intervalStart.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Hyper_V_Suite_Common.mGlob.Quotes(intervalEnd.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If

                                toTime = intervalEnd.ToShortTimeString

                                FillChartDataFromDB(resultTable, avgQuery, HostName)

                                ' AVG over no matching rows yields a single NULL row, which the
                                ' DBNull check skips, so an hour with no samples adds no label and
                                ' stores nothing.
                                If resultTable.Rows.Count > 0 Then

                                    For Each resultRow As DataRow In resultTable.Rows

                                        If Not IsDBNull(resultRow(0)) Then

                                            Dim averageValue As Double = CDbl(resultRow(0))

                                            Dim hourDay As String = fromTime & "-" & toTime

                                            ' hourDayList keeps the first-seen order of labels and
                                            ' holds each label only once across all items, disks
                                            ' and counters.
                                            If Not hourDayList.Contains(hourDay) Then
                                                hourDayList.Add(hourDay)
                                            End If

                                            ' Each average is stored with its disk name, giving
                                            ' one summary value per host, VM, disk, counter and
                                            ' hour label.
                                            Call StoreHourDayPropertiesIntoDB(currentHostName, currentVMName, columnName, averageValue, instance, hourDay, _connectionString, summaryTableName, True)

                                        End If

                                    Next

                                End If

                            Next

                        Next

                    Else

                        ' With no disks found in the range, each hour is averaged over all of the
                        ' item's rows and stored with an empty disk name.
                        For Each counterName As String In Counters.Keys

                            Dim columnName As String = ""

                            columnName = counterName

                            If counterName.Contains(".") Then
                                counterName = counterName.Replace(".", "")
                            End If

                            If columnName.Contains(".") = True Or columnName.Contains("\") = True Or columnName.Contains("/") = True Then
                                columnName = columnName.Replace(".", " ")
                                columnName = columnName.Replace("\", " ")
                                columnName = columnName.Replace("/", " ")
                            End If

                            resultTable = New DataTable


                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then

                                avgQuery = "Select AVG([" & counterName & "]) AS TEST From  " & tableName & " Where [Host Name] =" & SqlText(currentHostName) & " AND [VM Name]= " & SqlText(currentVMName) & " AND [Time Stamped Recorded] >= #" & intervalStart.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & intervalEnd.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                avgQuery = "Select AVG([" & counterName & "]) AS TEST From  " & tableName & " Where [Host Name] =" & SqlText(currentHostName) & " AND [VM Name]= " & SqlText(currentVMName) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(intervalStart.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Hyper_V_Suite_Common.mGlob.Quotes(intervalEnd.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If

                            toTime = intervalEnd.ToShortTimeString

                            FillChartDataFromDB(resultTable, avgQuery, HostName)


                            If resultTable.Rows.Count > 0 Then

                                For Each resultRow As DataRow In resultTable.Rows

                                    If Not IsDBNull(resultRow(0)) Then

                                        Dim averageValue As Double = CDbl(resultRow(0))

                                        Dim hourDay As String = fromTime & "-" & toTime

                                        If Not hourDayList.Contains(hourDay) Then
                                            hourDayList.Add(hourDay)
                                        End If

                                        ' The empty string for the disk marks values averaged
                                        ' across the whole host or VM rather than one disk.
                                        Call StoreHourDayPropertiesIntoDB(currentHostName, currentVMName, columnName, averageValue, "", hourDay, _connectionString, summaryTableName, True)

                                    End If

                                Next

                            End If

                        Next

                    End If

                    ' The next bucket starts exactly where this one ended, so buckets tile the
                    ' range with no gap or overlap.
                    intervalStart = intervalEnd
                    progressValue += 1

                Next

            Next

            ' Aggregation runs once after all items, and it also runs after a cancel, using
            ' whatever labels and instances were gathered before the loops stopped.
            Call AggregateVMSummaryByHourofDay(lstPerformanceCollection, CounterInstance, blnIsFromVM, strReportTableName, summaryTableName, hourDayList)


        Catch ex As Exception
            ' Any exception abandons the whole report, including the aggregation step, and is
            ' logged and rethrown.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectHourofDay")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Wraps the value in single quotes and doubles any embedded quote, so a'b becomes 'a''b';
    ''' Nothing is treated as an empty string and yields ''.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return "'" & If(value, String.Empty).Replace("'", "''") & "'"
    End Function

End Class
