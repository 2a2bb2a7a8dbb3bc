Imports System.Data
Imports System.Collections.Generic
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Monthly Performance Report Collection"

    Private Sub CollectMonthReport(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean, ByVal lstPerformanceCollection As List(Of PerformanceCollection))
        Dim CollectionTableName As String = ""
        Dim dtMonthlyReport As New DataTable()

        Dim dtStartingTime As DateTime = _startTime
        Dim strQuery As String = ""
        Dim strQueryFirstOfMonth As String = ""
        Dim strQueryEndOfMonth As String = ""
        Dim strHostName As String = ""
        Dim strVMName As String = ""
        Dim strCollectionTable As String = ""
        Dim strFieldsList As String = ""
        Dim strTaskName As String = String.Empty
        Dim strMonthValue As String
        Dim dtFirstOfMonth As DateTime
        Dim dtEndOfMonth As DateTime
        Dim dblCounterValue As Double

        Try

            ' Builds the column list for the monthly table, one numeric column per counter. "\",
            ' "." and "/" become spaces, so "Memory\Available MBytes" turns into the column
            ' "[Memory Available MBytes]". Access columns are typed Double and SQL Server columns
            ' Float. Each entry ends with a comma, and the fixed text columns appended below close
            ' the list. Reassigning CounterInfo changes only the loop's copy, not the keys of
            ' Counters.
            For Each CounterInfo As String In Counters.Keys
                If CounterInfo.Contains("\") Or CounterInfo.Contains(".") Or CounterInfo.Contains("/") Then
                    CounterInfo = CounterInfo.Replace("\", " ")
                    CounterInfo = CounterInfo.Replace(".", " ")
                    CounterInfo = CounterInfo.Replace("/", " ")
                End If
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strFieldsList = strFieldsList & "[" & CounterInfo & "] " & "Double,"
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strFieldsList = strFieldsList & "[" & CounterInfo & "] " & "Float,"
                End If

            Next

            Dim intIterationCount As Integer
            Dim intTotalIterations As Integer

            ' DateDiff with DateInterval.Month counts calendar-month boundaries crossed, not whole
            ' months. For a start on day 20 of one month and an end on day 5 two months later, it
            ' returns 2, and the month loop below, which runs 0 To 2, visits three months.
            intIterationCount = DateDiff(DateInterval.Month, _startTime, _endTime)

            intTotalIterations = intIterationCount

            ' Only the Access and MsSql back ends are handled. For any other value,
            ' strCollectionTable stays empty and no table is created.
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                strCollectionTable = "tblPerformanceMontly"

                If blnIsFromVM = True Then
                    ' The [VM Name] column is added only for VM reports, and the month label is
                    ' stored as text. The SQL Server branch below mirrors this layout with
                    ' nvarchar.
                    strFieldsList = strFieldsList & "[Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[Month] Text(255)"
                Else
                    strFieldsList = strFieldsList & "[Host Name] Text(255),[Instance Name] Text(255),[Month] Text(255)"
                End If
                CreateTableForMdb(_connectionString, strCollectionTable, strFieldsList)

            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                ' On SQL Server the same base table name gets the tables-name prefix, while the
                ' Access table name is used bare.
                strCollectionTable = ADConnectionManager.GetSQLTablesName & "tblPerformanceMontly"
                If blnIsFromVM = True Then
                    strFieldsList = strFieldsList & "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[Month] nvarchar(255)"
                Else
                    strFieldsList = strFieldsList & "[Host Name] nvarchar(255),[Instance Name] nvarchar(255),[Month] nvarchar(255)"
                End If
                CreateTableForSql(_connectionString, strCollectionTable, strFieldsList)

            End If

            ' Each performance entry walks the same month range from _startTime, so dtStartingTime
            ' is reset here. The cancel flag is checked before each entry and before each month.
            For Each PerformanceResult In lstPerformanceCollection
                If mblnReportCollectionCanceled Then Exit For
                dtStartingTime = _startTime
                Dim intMontliesIteration As Integer
                intMontliesIteration = 0


                If blnIsFromVM Then
                    strVMName = PerformanceResult.VMName
                    strHostName = PerformanceResult.HostName
                    strTaskName = PerformanceResult.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Monthly Report for Selected VM " & mGlob.Quotes(strVMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(strHostName) & "...")
                Else
                    strHostName = PerformanceResult.HostName
                    strTaskName = PerformanceResult.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Monthly Report for Selected Host " & mGlob.Quotes(strHostName) & Space(1) & "...")
                End If
                Dim strCounterInstanceQuery As String = ""
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    ' Access reads from the bracketed base table and takes _collectorPath from the
                    ' task's "DataCollector" list path. SQL Server reads from the per-task table,
                    ' with the task name passed as the host-name argument. In the MsSql branch
                    ' _collectorPath is not assigned here, so GetInstanceNames receives whatever
                    ' value it already holds.
                    CollectionTableName = GetMonitorTableName(strMonitorName)
                    _collectorPath = CStr(GetListFilePath(strTaskName, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    CollectionTableName = GetMonitorTableFullName(strMonitorName, strTaskName)
                End If
                Dim lstInstances As New List(Of String)
                ' The instance lookup is filtered by VM name when _isVmReport is set and by the
                ' selected counter category otherwise. This flag is separate from blnIsFromVM,
                ' which chooses the averaging queries below. Access date literals are wrapped in
                ' "#"; SQL Server gets quoted "yyyy-MM-dd HH:mm:ss" strings.
                If _isVmReport = True Then
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        strCounterInstanceQuery = "Select Distinct [Instance Name]  From " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                        strCounterInstanceQuery = "Select Distinct [Instance Name]  From " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                    GetInstanceNames(_collectorPath, strCounterInstanceQuery, lstInstances)
                Else


                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        strCounterInstanceQuery = "Select Distinct [Instance Name]  From " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                        strCounterInstanceQuery = "Select Distinct [Instance Name]  From " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                    GetInstanceNames(_collectorPath, strCounterInstanceQuery, lstInstances)
                End If
                ' CounterInstance is a class-level list that collects instances across all entries
                ' and is handed to AggregateByMonth at the end. checkInstanceNameDuplication keeps
                ' the same instance, VM and host from being added twice. An entry records its VM
                ' name for VM reports and its host name otherwise.
                For Each strInstanceNameValue In lstInstances
                    If checkInstanceNameDuplication(strInstanceNameValue, strVMName, strHostName) = False Then
                        If _isVmReport = True Then
                            CounterInstance.Add(New CounterInstance() With {.InstanceName = strInstanceNameValue, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New CounterInstance() With {.InstanceName = strInstanceNameValue, .HostName = strHostName})
                        End If
                    End If
                Next

                objProcessingDlg.SetMaxProgressBarValue(intTotalIterations)

                ' One pass per calendar month in the range. intMontliesIteration only drives the
                ' progress display.
                For intCount = 0 To intIterationCount
                    If (mblnReportCollectionCanceled = True) Then Exit For
                    objProcessingDlg.SetProgress(intMontliesIteration, intTotalIterations)
                    ' On the first pass dtStartingTime is _startTime, so the window opens on that
                    ' day at midnight and its time of day is dropped. Later passes start on the
                    ' 1st, because dtStartingTime is advanced to the day after EndOfMonth.
                    Dim FirstOfMonth As New DateTime(dtStartingTime.Year, dtStartingTime.Month, dtStartingTime.Day)
                    ' DaysInMonth gives the real last day, so February ends on day 28 or 29 and
                    ' April on day 30.
                    Dim EndOfMonth As New DateTime(dtStartingTime.Year, dtStartingTime.Month, DateTime.DaysInMonth(dtStartingTime.Year, dtStartingTime.Month))

                    ' The dates go through culture-formatted short-date strings with fixed times
                    ' and are parsed back with Convert.ToDateTime. This gives an inclusive window
                    ' from 00:00:00 on the first day to 23:59:59 on the last day.
                    strQueryFirstOfMonth = FirstOfMonth.ToShortDateString() & " 00:00:00"
                    strQueryEndOfMonth = EndOfMonth.ToShortDateString() & " 23:59:59"
                    dtFirstOfMonth = Convert.ToDateTime(strQueryFirstOfMonth)
                    dtEndOfMonth = Convert.ToDateTime(strQueryEndOfMonth)
                    ' Only the last window is clipped to _endTime. NewTime still comes from the
                    ' unclipped EndOfMonth, so the next pass begins on the 1st of the following
                    ' month.
                    If dtEndOfMonth > _endTime Then dtEndOfMonth = _endTime
                    Dim NewTime As DateTime = EndOfMonth.AddDays(1)
                    ' When instances were found, each instance is averaged separately. Otherwise
                    ' the queries match rows whose [Instance Name] is an empty string.
                    If lstInstances.Count > 0 Then
                        For Each Instance In lstInstances
                            For Each CounterInfo As String In Counters.Keys
                                ' Two names are derived from each counter. CounterInfo, the source
                                ' column that is averaged, only has "." removed. CounterName1, the
                                ' target column in the monthly table, has ".", "\" and "/" turned
                                ' into spaces to match the columns created above. "Pages/sec"
                                ' reads from "[Pages/sec]" and is stored under "Pages sec".
                                ' "Bytes.Total" reads "[BytesTotal]" and stores under "Bytes
                                ' Total".
                                Dim CounterName1 As String = CounterInfo

                                If CounterInfo.Contains(".") Then
                                    CounterInfo = CounterInfo.Replace(".", "")
                                End If
                                If CounterName1.Contains(".") Or CounterName1.Contains("\") Or CounterName1.Contains("/") Then
                                    CounterName1 = CounterName1.Replace(".", " ")
                                    CounterName1 = CounterName1.Replace("\", " ")
                                    CounterName1 = CounterName1.Replace("/", " ")
                                End If

                                ' A new DataTable per query keeps rows from earlier counters or
                                ' months from being counted again.
                                dtMonthlyReport = New DataTable()
                                If blnIsFromVM Then
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        ' AVG is computed over every row in the month window for
                                        ' this host, VM and instance. The single result column is
                                        ' aliased so it can be read back as dr(0).
                                        strQuery = "Select AVG([" & CounterInfo & "]) AS TEST From  " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Instance Name] =" & mGlob.Quotes(Instance) & " AND [Time Stamped Recorded] >= #" & dtFirstOfMonth.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndOfMonth.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        strQuery = "Select AVG([" & CounterInfo & "]) AS TEST From  " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Instance Name] =" & mGlob.Quotes(Instance) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtFirstOfMonth.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndOfMonth.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        strQuery = "Select AVG([" & CounterInfo & "]) AS TEST From  " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Instance Name] =" & mGlob.Quotes(Instance) & " AND [Time Stamped Recorded] >= #" & dtFirstOfMonth.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndOfMonth.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        strQuery = "Select AVG([" & CounterInfo & "]) AS TEST From  " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Instance Name] =" & mGlob.Quotes(Instance) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtFirstOfMonth.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndOfMonth.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                    End If
                                End If

                                FillChartDataFromDB(dtMonthlyReport, strQuery, HostName)

                                If dtMonthlyReport.Rows.Count > 0 Then
                                    For Each dr As DataRow In dtMonthlyReport.Rows
                                        ' AVG returns NULL when no rows fall in the window. That
                                        ' month is then skipped and no row is stored for it.
                                        If Not IsDBNull(dr(0)) Then
                                            dblCounterValue = CDbl(dr(0))
                                            ' The label comes from dtStartingTime's month only,
                                            ' with no year. In a range longer than twelve months,
                                            ' the same label repeats for the same calendar month
                                            ' of different years.
                                            strMonthValue = GetMonthName(dtStartingTime.Month)

                                            ' False is passed as the last argument. strVMName is
                                            ' only assigned for VM entries, so for host reports it
                                            ' keeps its initial empty string.
                                            StoreMonthlyPropertiesIntoDB(strHostName, strVMName, CounterName1, dblCounterValue, Instance, strMonthValue, _connectionString, strCollectionTable, False)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        ' This is the path with no instance names. It mirrors the per-instance
                        ' branch but filters on an empty [Instance Name] and stores an empty
                        ' instance.
                        For Each CounterInfo As String In Counters.Keys

                            Dim CounterName1 As String = CounterInfo
                            If CounterInfo.Contains(".") Then
                                CounterInfo = CounterInfo.Replace(".", "")
                            End If
                            If CounterName1.Contains(".") Or CounterName1.Contains("\") Or CounterName1.Contains("/") Then
                                CounterName1 = CounterName1.Replace(".", " ")
                                CounterName1 = CounterName1.Replace("\", " ")
                                CounterName1 = CounterName1.Replace("/", " ")
                            End If
                            ' Reset for the same reason as in the per-instance branch, so each
                            ' query's result is read on its own.
                            dtMonthlyReport = New DataTable()
                            If blnIsFromVM Then
                                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                    ' mGlob.Quotes(String.Empty) restricts the average to rows
                                    ' saved without an instance name.
                                    strQuery = "Select AVG([" & CounterInfo & "]) AS TEST From  " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & dtFirstOfMonth.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndOfMonth.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                    strQuery = "Select AVG([" & CounterInfo & "]) AS TEST From  " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtFirstOfMonth.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndOfMonth.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                    strQuery = "Select AVG([" & CounterInfo & "]) AS TEST From  " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & dtFirstOfMonth.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndOfMonth.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                    strQuery = "Select AVG([" & CounterInfo & "]) AS TEST From  " & CollectionTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtFirstOfMonth.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndOfMonth.ToString("yyyy-MM-dd HH:mm:ss")) & ""


                                End If
                            End If

                            FillChartDataFromDB(dtMonthlyReport, strQuery, HostName)

                            If dtMonthlyReport.Rows.Count > 0 Then
                                For Each dr As DataRow In dtMonthlyReport.Rows
                                    If Not IsDBNull(dr(0)) Then
                                        dblCounterValue = CDbl(dr(0))
                                        strMonthValue = GetMonthName(dtStartingTime.Month)

                                        ' An empty instance name is written so these rows line up
                                        ' with the instance-less source rows they were averaged
                                        ' from.
                                        StoreMonthlyPropertiesIntoDB(strHostName, strVMName, CounterName1, dblCounterValue, "", strMonthValue, _connectionString, strCollectionTable, False)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Moves the cursor to the 1st of the next month. This is what makes every pass
                    ' after the first cover a full month.
                    dtStartingTime = NewTime
                    intMontliesIteration = intMontliesIteration + 1
                Next
            Next
            ' Runs after all entries. A cancel only exits the loops, so aggregation still runs
            ' over whatever monthly rows were stored before the cancel.
            AggregateByMonth(lstPerformanceCollection, CounterInstance, blnIsFromVM, strReportTableName, strCollectionTable)
        Catch ex As Exception
            ' The failure is logged with Err.Number, then rethrown with Throw, which keeps the
            ' original stack trace for the caller.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectMonthReport")
            Throw
        End Try
    End Sub
#End Region
End Class
