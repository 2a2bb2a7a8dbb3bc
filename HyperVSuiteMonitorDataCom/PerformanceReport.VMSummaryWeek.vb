Imports System.Data
Imports System.Globalization
Imports Hyper_V_Suite_Common
Imports System.Data.OleDb

Partial Public Class PerformanceReport
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Builds the weekly summary. It creates the weekly table, then walks each collection item's
    ''' range one day at a time, averages every counter for that day (per hard disk where the item
    ''' has any) and stores the result under the week-of-year number of that day. One week label can
    ''' therefore receive up to seven daily averages per counter. AggregateVMSummaryByWeek then runs
    ''' with the CounterInstance list filled along the way.
    ''' </summary>
    Private Sub CollectVMSummaryWeeklyReport(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean, ByVal lstPerformanceCollection As List(Of PerformanceCollection))

        Dim objCollection As PerformanceCollection
        Dim strTempTableName As String = ""
        Dim strSQL As String = "", strSelectSQL As String
        Dim strCounterInstance As String
        Dim strInsertQuery As String = ""

        Dim lstInstance As List(Of String) = Nothing
        Dim dt1 As Date

        Dim objdt As New DataTable
        ' dt is the day being processed. It is reset to _startTime for each item and advanced one
        ' day per pass through dt1.
        Dim dt As Date = _startTime

        Dim strEndTime As String = "", strCounterTableName As String = "", strStartDate As String = ""
        Dim strHardDiskVMName As String = "", strHardDiskHostName As String = "", strHardDiskTaskName As String = ""
        ' KeyCounter counts processed days for the progress bar; intKeyCounter only drives the day
        ' loop.
        Dim intKeyCounter As Integer, KeyCounter As Integer


        Try
            Dim intdays As Integer = 0
            Dim intWeek As Integer
            ' Each counter becomes a numeric column whose name has backslashes, dots and slashes
            ' turned into spaces, the same form strCounterName takes when values are stored. The
            ' trailing comma leaves room for the fixed text columns added afterwards.
            For Each strCounterInstances As String In Counters.Keys
                If strCounterInstances.Contains("\") Or strCounterInstances.Contains(".") Or strCounterInstances.Contains("/") Then
                    strCounterInstances = strCounterInstances.Replace("\", " ")
                    strCounterInstances = strCounterInstances.Replace(".", " ")
                    strCounterInstances = strCounterInstances.Replace("/", " ")
                End If
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strInsertQuery = strInsertQuery & "[" & strCounterInstances & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strInsertQuery = strInsertQuery & "[" & strCounterInstances & "] Float,"
                End If

            Next
            ' Access gets Text columns and CreateTableForMdb; SQL Server gets nvarchar columns, a
            ' table name carrying the GetSQLTablesName prefix, and CreateTableForSql.
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                strCounterTableName = "tblPerformanceWeekly"
                strInsertQuery = strInsertQuery & "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[Week] Text(255)"
                CreateTableForMdb(_connectionString, strCounterTableName, strInsertQuery)
            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                strCounterTableName = ADConnectionManager.GetSQLTablesName & "tblPerformanceWeekly"
                strInsertQuery = strInsertQuery & "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[Week] nvarchar(255)"
                CreateTableForSql(_connectionString, strCounterTableName, strInsertQuery)
            End If

            ' Week numbers follow the current culture's calendar and week rule, while the first
            ' day of the week is fixed to Sunday in the loop.
            Dim objDateFormat As DateTimeFormatInfo = DateTimeFormatInfo.CurrentInfo
            Dim calendar As Calendar = objDateFormat.Calendar

            ' DateDiff by day counts midnights crossed and ignores time of day, so a range from
            ' 18:00 on one day to 09:00 two days later gives 2. The loop from 0 to 2 then
            ' processes 3 calendar days.
            intdays = DateDiff(DateInterval.Day, _startTime, _endTime)
            Dim tempintdays As Integer = intdays
            ' Cancelling exits before the next item, but the aggregation call after the loop still
            ' runs on what was stored.
            For Each objCollection In lstPerformanceCollection
                If mblnReportCollectionCanceled Then Exit For
                dt = _startTime
                KeyCounter = 0
                ' The maximum is the day count, while progress is reported before each day is
                ' processed, so the bar runs from 0 to intdays.
                objProcessingDlg.SetMaxProgressBarValue(tempintdays)
                ' In host mode strHardDiskVMName is never assigned and stays empty, so host
                ' queries match rows with an empty VM name.
                If blnIsFromVM Then
                    strHardDiskVMName = objCollection.VMName
                    strHardDiskHostName = objCollection.HostName
                    strHardDiskTaskName = objCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly summarize report for VM " & mGlob.Quotes(strHardDiskVMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(strHardDiskHostName) & "...")
                Else
                    strHardDiskHostName = objCollection.HostName
                    strHardDiskTaskName = objCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly summarize report for Host " & mGlob.Quotes(strHardDiskHostName) & Space(1) & "...")
                End If
                strSelectSQL = ""
                ' Only Access refreshes _collectorPath for the item's task; on SQL Server the
                ' value it already holds is passed to GetHardDiskNames.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strTempTableName = GetMonitorTableName(strMonitorName)
                    _collectorPath = CStr(GetListFilePath(strHardDiskTaskName, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strTempTableName = GetMonitorTableFullName(strMonitorName, strHardDiskTaskName)
                End If
                lstInstance = New List(Of String)
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    ' Disk names come from the whole range, not per day, so every day queries
                    ' every disk and days without samples for a disk store nothing.
                    strSelectSQL = "Select Distinct [Hard Disk Name]  From " & strTempTableName & " Where [Host Name] =" & mGlob.Quotes(strHardDiskHostName) & " AND [VM Name]= " & mGlob.Quotes(strHardDiskVMName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strSelectSQL = "Select Distinct [Hard Disk Name]  From " & strTempTableName & " Where [Host Name] =" & mGlob.Quotes(strHardDiskHostName) & " AND [VM Name]= " & mGlob.Quotes(strHardDiskVMName) & " AND [Time Stamped Recorded] >=" & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If
                GetHardDiskNames(_collectorPath, strSelectSQL, lstInstance)
                ' Disks already registered for this VM and host are skipped. New ones go into
                ' CounterInstance keyed by VM name or host name according to _isVmReport, not
                ' blnIsFromVM.
                For Each strCounterInstance In lstInstance
                    If checkInstanceNameDuplication(strCounterInstance, strHardDiskVMName, strHardDiskHostName) Then
                        Continue For
                    Else
                        If _isVmReport Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = strCounterInstance, .VMName = strHardDiskVMName})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = strCounterInstance, .HostName = strHardDiskHostName})
                        End If

                    End If
                Next

                Dim intCounter = 0
                For intKeyCounter = intCounter To intdays
                    If mblnReportCollectionCanceled Then Exit For
                    ' The week is computed from dt before the day's queries. A Saturday and the
                    ' Sunday after it get consecutive week numbers, so a range crossing that
                    ' change stores two different labels.
                    intWeek = calendar.GetWeekOfYear(dt, objDateFormat.CalendarWeekRule, System.DayOfWeek.Sunday)
                    objProcessingDlg.SetProgress(KeyCounter, tempintdays)
                    ' The window covers the whole calendar day of dt, midnight to 23:59:59
                    ' inclusive, whatever time of day _startTime and _endTime carry. Parsing back
                    ' uses the same current culture that produced the short date.
                    strStartDate = dt.ToShortDateString & " 00:00:00"
                    strEndTime = dt.ToShortDateString & " 23:59:59"
                    Dim dtStartDate As Date = Date.Parse(strStartDate)
                    Dim dtEndDate As Date = Date.Parse(strEndTime)
                    ' dt1 is computed before the queries and assigned to dt at the end of the
                    ' pass, so each iteration moves exactly one day forward.
                    dt1 = dt.AddDays(1)
                    ' Items with no disk rows in range get one average per counter over all their
                    ' rows, stored with an empty disk name.
                    If lstInstance.Count > 0 Then
                        For Each strInstanceName As String In lstInstance
                            For Each objItemCounter As String In Counters.Keys
                                Dim strCounterName As String = objItemCounter
                                ' Dots are removed only for reading the source column, so "a.b" is
                                ' read from [ab] and stored into the column [a b].
                                If objItemCounter.Contains(".") Then
                                    objItemCounter = objItemCounter.Replace(".", "")
                                End If
                                If strCounterName.Contains(".") Or strCounterName.Contains("\") Or strCounterName.Contains("/") Then
                                    strCounterName = strCounterName.Replace(".", " ")
                                    strCounterName = strCounterName.Replace("\", " ")
                                    strCounterName = strCounterName.Replace("/", " ")
                                End If
                                objdt = New DataTable
                                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                    strSQL = "Select AVG([" & objItemCounter & "]) AS TEST From  " & strTempTableName & " Where [Host Name] =" & mGlob.Quotes(strHardDiskHostName) & " AND [VM Name]= " & mGlob.Quotes(strHardDiskVMName) & " AND [Hard Disk Name] =" & mGlob.Quotes(strInstanceName) & " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                    strSQL = "Select AVG([" & objItemCounter & "]) AS TEST From  " & strTempTableName & " Where [Host Name] =" & mGlob.Quotes(strHardDiskHostName) & " AND [VM Name]= " & mGlob.Quotes(strHardDiskVMName) & " AND [Hard Disk Name] =" & mGlob.Quotes(strInstanceName) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                                FillChartDataFromDB(objdt, strSQL, HostName)
                                If objdt.Rows.Count > 0 Then
                                    Dim objRow As DataRow
                                    For Each objRow In objdt.Rows
                                        ' AVG over no matching rows is NULL, so a day without
                                        ' samples for this counter stores nothing.
                                        If Not IsDBNull(objRow.Item(0)) Then
                                            Dim total = CDbl(objRow.Item(0))
                                            ' The label is the bare week number with no year, so
                                            ' weeks with the same number in different years share
                                            ' a label.
                                            Dim strweek1 = intWeek.ToString
                                            StoreWeeklyPropertiesIntoDB(strHardDiskHostName, strHardDiskVMName, strCounterName, total, strInstanceName, strweek1, _connectionString, strCounterTableName, True)
                                        End If
                                    Next objRow
                                End If
                            Next
                        Next
                    Else
                        For Each objItemCounter As String In Counters.Keys
                            Dim strCounterName As String = objItemCounter
                            If objItemCounter.Contains(".") Then
                                objItemCounter = objItemCounter.Replace(".", "")
                            End If
                            If strCounterName.Contains(".") Or strCounterName.Contains("\") Or strCounterName.Contains("/") Then
                                strCounterName = strCounterName.Replace(".", " ")
                                strCounterName = strCounterName.Replace("\", " ")
                                strCounterName = strCounterName.Replace("/", " ")
                            End If
                            objdt = New DataTable
                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                strSQL = "Select AVG([" & objItemCounter & "]) AS TEST From  " & strTempTableName & " Where [Host Name] =" & mGlob.Quotes(strHardDiskHostName) & " AND [VM Name]= " & mGlob.Quotes(strHardDiskVMName) & " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                strSQL = "Select AVG([" & objItemCounter & "]) AS TEST From  " & strTempTableName & " Where [Host Name] =" & mGlob.Quotes(strHardDiskHostName) & " AND [VM Name]= " & mGlob.Quotes(strHardDiskVMName) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                            FillChartDataFromDB(objdt, strSQL, HostName)
                            If objdt.Rows.Count > 0 Then
                                Dim objRow As DataRow
                                For Each objRow In objdt.Rows
                                    ' Same rule as the per-disk branch: only non-NULL daily
                                    ' averages are stored, here with an empty disk name.
                                    If Not IsDBNull(objRow.Item(0)) Then
                                        Dim total = CDbl(objRow.Item(0))
                                        Dim strweek1 = intWeek.ToString
                                        StoreWeeklyPropertiesIntoDB(strHardDiskHostName, strHardDiskVMName, strCounterName, total, "", strweek1, _connectionString, strCounterTableName, True)
                                    End If
                                Next objRow
                            End If
                        Next
                    End If
                    ' KeyCounter tracks the same count as intKeyCounter and feeds only
                    ' SetProgress.
                    KeyCounter += 1
                    dt = dt1
                Next
            Next
            ' Runs once after every item, or after a cancel, with the weekly table name and the
            ' CounterInstance list built above.
            AggregateVMSummaryByWeek(lstPerformanceCollection, CounterInstance, blnIsFromVM, strReportTableName, strCounterTableName)
        Catch ex As Exception
            ' Any exception skips aggregation; it is logged under this method's name and rethrown
            ' to the caller.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectVMSummaryWeeklyReport")
            Throw
        End Try
    End Sub

End Class
