Imports Pelvera.Windows.Application
Imports System.Windows.Forms
Imports System.Management
Imports System.Data.OleDb
Imports Hyper_V_Suite_Common
Imports System.Management.Automation


Partial Public Class PerformanceReport
    Inherits DataCollectionBase

  


    ''' <summary>
    ''' Builds the monthly summary. It creates a monthly table with one numeric column per counter
    ''' plus host, VM, disk and month text columns, averages every counter per calendar month for
    ''' each collection item (per hard disk where the item has any), stores each average, and
    ''' finally hands everything to AggregateVMSummaryByMonth. In host mode currentVM keeps its
    ''' empty starting value, so host queries filter on an empty VM name.
    ''' </summary>
    Private Sub CollectVMSummaryMonthReport(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean, ByVal lstPerformanceCollection As List(Of PerformanceCollection))
        Dim tableName As String = ""
        Dim resultTable As New DataTable
        Dim monthCount As Integer = 0
        Dim progress As Integer
        Dim maxProgress As Integer
        Dim nextMonth As Date
        Dim currentMonth As Date = _startTime
        Dim query As String = ""
        Dim startDateText As String = ""
        Dim endDateText As String = ""
        Dim monthlyTableName As String = ""
        Dim columns As String = ""
        Dim currentHost As String = String.Empty
        Dim currentVM As String = String.Empty
        Dim currentTask As String = String.Empty
        ' Reassigned to a fresh list for each item, so one item's disks never reach another item's
        ' queries.
        Dim hardDiskNames As List(Of String) = Nothing

        Try
            ' Column names in the table definition turn backslashes, dots and slashes into spaces,
            ' e.g. "a.b/c" becomes [a b c], which matches the target column names used when values
            ' are stored below. Each definition ends with a comma because the fixed text columns
            ' are appended after this loop.
            For Each counterKey As String In Counters.Keys
                Dim columnName As String = counterKey
                If columnName.Contains("\") Or columnName.Contains(".") Or columnName.Contains("/") Then
                    columnName = columnName.Replace("\", " ")
                    columnName = columnName.Replace(".", " ")
                    columnName = columnName.Replace("/", " ")
                End If
                ' Backend 0 gets Double columns here and Text columns through CreateTableForMdb
                ' below; backend 1 gets Float and nvarchar through CreateTableForSql. Any other
                ' value adds no counter columns and creates no table.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    columns = columns & "[" & columnName & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    columns = columns & "[" & columnName & "] Float,"
                End If
            Next

            ' DateDiff by month counts month boundaries crossed and ignores the day, so a start
            ' late in one month and an end early two months later gives 2. The loop runs from 0 to
            ' that count, making 3 passes, one per calendar month touched.
            monthCount = CInt(DateDiff(DateInterval.Month, _startTime, _endTime))
            ' Progress is reported before each month is processed, so it runs from 0 to monthCount
            ' and reaches the maximum only on the final pass.
            maxProgress = monthCount

            If ADConnectionManager.BackEndDatabase = 0 Then
                monthlyTableName = "tblPerformanceMontly"
                columns &= "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[Month] Text(255)"
                CreateTableForMdb(_connectionString, monthlyTableName, columns)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                monthlyTableName = ADConnectionManager.GetSQLTablesName() & "tblPerformanceMontly"
                columns &= "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[Month] nvarchar(255)"
                CreateTableForSql(_connectionString, monthlyTableName, columns)
            End If

            ' Cancelling leaves this loop early, but the aggregation call after it still runs on
            ' whatever was stored so far.
            For Each collection As PerformanceCollection In lstPerformanceCollection
                If mblnReportCollectionCanceled Then
                    Exit For
                End If
                ' Each item restarts at the range start because the month loop advanced
                ' currentMonth while processing the previous item.
                currentMonth = _startTime
                progress = 0

                If blnIsFromVM Then
                    currentVM = collection.VMName
                    currentHost = collection.HostName
                    currentTask = collection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Monthly summarize report for Selected VM " & mGlob.Quotes(currentVM) & Space(1) & "in" & Space(1) & mGlob.Quotes(currentHost) & "...")
                Else
                    currentHost = collection.HostName
                    currentTask = collection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Monthly summarize report for Selected Host " & mGlob.Quotes(currentHost) & Space(1) & "...")
                End If

                Dim diskQuery As String = ""
                ' Only backend 0 sets _collectorPath from the item's task; on backend 1 whatever
                ' value _collectorPath already holds is passed to GetHardDiskNames.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    tableName = GetMonitorTableName(strMonitorName)
                    _collectorPath = CStr(GetListFilePath(currentTask, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    tableName = GetMonitorTableFullName(strMonitorName, currentTask)
                End If

                hardDiskNames = New List(Of String)
                ' Disk names are collected over the whole range rather than per month, so every
                ' month queries every disk, and a month in which a disk has no samples stores
                ' nothing for it.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    diskQuery = "Select Distinct [Hard Disk Name]  From " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVM) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    diskQuery = "Select Distinct [Hard Disk Name]  From " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVM) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss"))
                End If
                GetHardDiskNames(_collectorPath, diskQuery, hardDiskNames)

                ' Each disk is registered once in CounterInstance for the aggregation step.
                ' _isVmReport, not blnIsFromVM, decides whether the entry carries the VM name or
                ' the host name.
                For Each diskName As String In hardDiskNames
                    If Not checkInstanceNameDuplication(diskName, currentVM, currentHost) Then
                        If _isVmReport Then
                            Dim instance As New CounterInstance
                            instance.InstanceName = diskName
                            instance.VMName = currentVM
                            CounterInstance.Add(instance)
                        Else
                            Dim instance As New CounterInstance
                            instance.InstanceName = diskName
                            instance.HostName = currentHost
                            CounterInstance.Add(instance)
                        End If
                    End If
                Next

                objProcessingDlg.SetMaxProgressBarValue(maxProgress)
                For monthIndex As Integer = 0 To monthCount
                    If mblnReportCollectionCanceled Then
                        Exit For
                    End If
                    objProcessingDlg.SetProgress(progress, maxProgress)
                    ' The first pass keeps _startTime's day, so a start on day 15 of a 30-day
                    ' month covers days 15 to 30. Later passes always start on day 1, because
                    ' nextMonth is the day after a month end.
                    Dim monthStart As New Date(currentMonth.Year, currentMonth.Month, currentMonth.Day)
                    Dim monthEnd As New Date(currentMonth.Year, currentMonth.Month, Date.DaysInMonth(currentMonth.Year, currentMonth.Month))
                    ' Formatting the short date with a fixed time and parsing it back, both under
                    ' the current culture, gives a window from midnight of the first day to
                    ' 23:59:59 of the last day.
                    startDateText = monthStart.ToShortDateString() & " 00:00:00"
                    endDateText = monthEnd.ToShortDateString() & " 23:59:59"
                    Dim startDate As Date = Date.Parse(startDateText)
                    Dim endDate As Date = Date.Parse(endDateText)
                    ' Only the end is clamped to _endTime; the start stays at midnight even when
                    ' _startTime carries a later time of day.
                    If endDate > _endTime Then endDate = _endTime
                    nextMonth = monthEnd.AddDays(1)

                    ' Items with no disk rows in range are averaged over all of their rows and
                    ' stored with an empty disk name.
                    If hardDiskNames.Count > 0 Then
                        For Each hardDisk As String In hardDiskNames
                            For Each counterKey As String In Counters.Keys
                                Dim sourceColumn As String = counterKey
                                Dim targetColumn As String = counterKey
                                ' The source column is read with dots removed, while the target
                                ' column turns dots, backslashes and slashes into spaces, so "a.b"
                                ' is read from [ab] and written to [a b].
                                If sourceColumn.Contains(".") Then
                                    sourceColumn = sourceColumn.Replace(".", "")
                                End If
                                If targetColumn.Contains(".") Or targetColumn.Contains("\") Or targetColumn.Contains("/") Then
                                    targetColumn = targetColumn.Replace(".", " ")
                                    targetColumn = targetColumn.Replace("\", " ")
                                    targetColumn = targetColumn.Replace("/", " ")
                                End If
                                resultTable = New DataTable
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    ' Both bounds are inclusive. Consecutive months do not share a
                                    ' whole-second timestamp, because each window ends at 23:59:59
                                    ' and the next begins at midnight.
                                    query = "Select AVG([" & sourceColumn & "]) AS TEST From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVM) & " AND [Hard Disk Name] =" & mGlob.Quotes(hardDisk) & " AND [Time Stamped Recorded] >= #" & startDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & endDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    query = "Select AVG([" & sourceColumn & "]) AS TEST From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVM) & " AND [Hard Disk Name] =" & mGlob.Quotes(hardDisk) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(startDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(endDate.ToString("yyyy-MM-dd HH:mm:ss"))
                                End If
                                FillChartDataFromDB(resultTable, query, HostName)
                                If resultTable.Rows.Count > 0 Then
                                    For Each row As DataRow In resultTable.Rows
                                        ' AVG returns NULL when no rows match, so a month without
                                        ' samples for this counter stores nothing.
                                        If Not IsDBNull(row(0)) Then
                                            Dim average As Double = CDbl(row(0))
                                            ' The label is derived from the month number alone, so
                                            ' the same month in two different years receives the
                                            ' same label.
                                            Dim monthLabel As String = GetMonthName(currentMonth.Month)
                                            StoreMonthlyPropertiesIntoDB(currentHost, currentVM, targetColumn, average, hardDisk, monthLabel, _connectionString, monthlyTableName, True)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        For Each counterKey As String In Counters.Keys
                            Dim sourceColumn As String = counterKey
                            Dim targetColumn As String = counterKey
                            If sourceColumn.Contains(".") Then
                                sourceColumn = sourceColumn.Replace(".", "")
                            End If
                            If targetColumn.Contains(".") Or targetColumn.Contains("\") Or targetColumn.Contains("/") Then
                                targetColumn = targetColumn.Replace(".", " ")
                                targetColumn = targetColumn.Replace("\", " ")
                                targetColumn = targetColumn.Replace("/", " ")
                            End If
                            resultTable = New DataTable
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                query = "Select AVG([" & sourceColumn & "]) AS TEST From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVM) & " AND [Time Stamped Recorded] >= #" & startDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & endDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                query = "Select AVG([" & sourceColumn & "]) AS TEST From  " & tableName & " Where [Host Name] =" & mGlob.Quotes(currentHost) & " AND [VM Name]= " & mGlob.Quotes(currentVM) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(startDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(endDate.ToString("yyyy-MM-dd HH:mm:ss"))
                            End If
                            FillChartDataFromDB(resultTable, query, HostName)
                            If resultTable.Rows.Count > 0 Then
                                For Each row As DataRow In resultTable.Rows
                                    ' As in the per-disk branch, a NULL average means no samples
                                    ' this month, and nothing is stored.
                                    If Not IsDBNull(row(0)) Then
                                        Dim average As Double = CDbl(row(0))
                                        Dim monthLabel As String = GetMonthName(currentMonth.Month)
                                        StoreMonthlyPropertiesIntoDB(currentHost, currentVM, targetColumn, average, "", monthLabel, _connectionString, monthlyTableName, True)
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' Advances to the first day of the following month, e.g. after a month ending
                    ' on day 31 the next pass starts on day 1.
                    currentMonth = nextMonth
                    progress += 1
                Next
            Next

            ' Runs once after all items, or after a cancel, and receives the CounterInstance list
            ' shared across all items.
            AggregateVMSummaryByMonth(lstPerformanceCollection, CounterInstance, blnIsFromVM, strReportTableName, monthlyTableName)
        Catch ex As Exception
            ' Any exception abandons the whole report, aggregation included; it is logged under
            ' this method's name and then rethrown.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectVMSummaryMonthReport")
            Throw
        End Try
    End Sub
  
End Class
