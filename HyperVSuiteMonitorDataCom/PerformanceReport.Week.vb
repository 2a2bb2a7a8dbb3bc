Imports System.Resources
Imports System.Globalization
Imports Hyper_V_Suite_Common
Imports System.Windows.Forms
Partial Public Class PerformanceReport
    Inherits DataCollectionBase


    ''' <summary>
    ''' Gathers one average per day for each counter and instance of every host or VM in
    ''' lstPerformanceCollection from _startTime to _endTime. It stores those daily values, tagged
    ''' with their week number, in a weekly staging table, then passes the staging and report table
    ''' names to AggregateByWeek. PrepareReport calls it for the "Week" interval after
    ''' CheckAndCreateDBForReport has built strReportTableName. Any exception is logged and
    ''' rethrown, while CheckAndCreateDBForReport only logs.
    ''' </summary>
    Private Sub CollectWeeklyReport(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean, ByVal lstPerformanceCollection As List(Of PerformanceCollection))
        Dim intProgressValue As Integer
        Dim strSqlText As String = ""
        Dim objCmd = Nothing
        Dim objReader = Nothing
        Dim blnCancel As Boolean = False
        Dim blnFirstPass As Boolean = False
        Dim strSQL As String = String.Empty                                         '0.1.2
        Dim dt As New DataTable
        Dim intReportDurationBefore As Integer = 0 '0.1.3
        Dim iday As Integer
        Dim objPerformanceCollection As PerformanceCollection
        Try
            Dim dtNextStartDate As Date
            Dim dtStartDate = _startTime
            Dim strReportInstanceName As String = ""
            Dim strStartDate As String = ""
            Dim strEndDate As String = ""
            Dim strCounters As String = ""
            Dim strTableName As String = ""
            Dim strHostName As String = String.Empty                                '0.1.2
            Dim strVMName As String = String.Empty
            Dim strTaskName As String = String.Empty
            Dim strInstanceList As List(Of String) = Nothing
            ' Builds the counter columns of the staging table. Backslash, dot and slash become
            ' spaces, the same rule CheckAndCreateDBForReport uses, so "Memory\Available MBytes"
            ' gives the column [Memory Available MBytes]. Each definition ends with a comma, and
            ' the fixed columns appended below close the list, so no trim is needed.
            For Each strCounter As String In Counters.Keys                                         '0.2.8
                If (strCounter.Contains("\") = True) Or (strCounter.Contains(".") = True) Or (strCounter.Contains("/") = True) Then
                    strCounter = strCounter.Replace("\", " ")
                    strCounter = strCounter.Replace(".", " ")
                    strCounter = strCounter.Replace("/", " ")
                End If
                ' Backend 0 uses the Access types Text and Double with # date literals, and
                ' backend 1 uses nvarchar and Float with quoted date strings. Any other value adds
                ' no counter columns and creates no table.
                If ADConnectionManager.BackEndDatabase = 0 Then                      '0.2.8
                    strCounters = strCounters & "[" & strCounter & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strCounters = strCounters & "[" & strCounter & "] Float,"
                End If
            Next
            If ADConnectionManager.BackEndDatabase = 0 Then
                strTableName = "tblPerformanceWeekly"
                ' The staging table always has Host Name, Instance Name and a text Week column,
                ' and VM runs add VM Name. Its name is fixed, so every weekly run writes to the
                ' same table, which gets the GetSQLTablesName prefix on backend 1.
                If blnIsFromVM = True Then                                                     '0.1.2            'if report for VM
                    strCounters = strCounters & "[Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[Week] Text(255)"                                                         '0.1.2
                Else                                                                 '0.1.2            'if report for all hosts
                    strCounters = strCounters & "[Host Name] Text(255),[Instance Name] Text(255),[Week] Text(255)"                                                        '0.1.2
                End If
                CreateTableForMdb(_connectionString, strTableName, strCounters)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strTableName = ADConnectionManager.GetSQLTablesName & "tblPerformanceWeekly"
                If blnIsFromVM = True Then                                                 '0.1.2           'if report for VM
                    strCounters = strCounters & "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[Week] nvarchar(255)"                                                        '0.1.2
                Else                                                                 '0.1.2            'if report for all hosts
                    strCounters = strCounters & "[Host Name] nvarchar(255),[Instance Name] nvarchar(255),[Week] nvarchar(255)"                                                         '0.1.2
                End If
                CreateTableForSql(_connectionString, strTableName, strCounters)
            End If
            Dim objDateFormatInfo As DateTimeFormatInfo = DateTimeFormatInfo.CurrentInfo
            Dim objCalendar As Calendar = objDateFormatInfo.Calendar
            ' Counts whole days between start and end, and the day loop runs from 0 to this value
            ' inclusive. A start at midnight on the 1st and an end at midnight on the 7th gives 6,
            ' which means seven days, the 1st through the 7th. FirstDayOfWeek has no effect on a
            ' day interval.
            intReportDurationBefore = DateDiff(DateInterval.Day, _startTime, _endTime, FirstDayOfWeek.Sunday)                '0.1.2
            Dim intRDB As Integer = intReportDurationBefore
            ' Each collection is one host or VM. The cancel flag is checked here and again before
            ' each day. After a cancel both loops stop, but AggregateByWeek still runs on whatever
            ' was stored.
            For Each objPerformanceCollection In lstPerformanceCollection
                If mblnReportCollectionCanceled = True Then
                    Exit For
                End If

                'Parsing The Date With Default Format Given By Culture
                dtStartDate = _startTime
                ' The progress bar maximum is the day count of a single collection and is set
                ' again for each collection.
                objProcessingDlg.SetMaxProgressBarValue(intRDB)                                             '0.1.2

                ' VM runs take the VM, host and task names. In host runs strVMName stays empty and
                ' is passed that way to the duplicate check and to StoreWeeklyPropertiesIntoDB.
                If blnIsFromVM = True Then                                                    '0.1.2         'if report for VM
                    strVMName = objPerformanceCollection.VMName
                    strHostName = objPerformanceCollection.HostName
                    strTaskName = objPerformanceCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly Report for VM " & mGlob.Quotes(strVMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(strHostName) & "...")
                Else                                                                     '0.1.2       'if report for all hosts
                    strHostName = objPerformanceCollection.HostName
                    strTaskName = objPerformanceCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly Report for Host " & mGlob.Quotes(strHostName) & Space(1) & "...")
                End If

                Dim strSqlReportText As String = ""
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' On backend 0 the monitor table name comes from GetMonitorTableName, and
                    ' _collectorPath, which GetInstanceNames receives below, is reset to this
                    ' task's data collector file. On backend 1 the full table name is built from
                    ' the monitor and task names, and _collectorPath keeps the value set in
                    ' CollectData.
                    strSqlText = GetMonitorTableName(strMonitorName)
                    Me._collectorPath = CStr(Me.GetListFilePath(strTaskName, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strSqlText = GetMonitorTableFullName(strMonitorName, strTaskName)
                End If


                strInstanceList = New List(Of String)
                ' This choice reads _isVmReport, while the other branches read blnIsFromVM.
                ' PrepareReport passes ISFromVM, which returns _isVmReport, so on that path the
                ' two agree. VM queries filter by VM name, and host queries filter by
                ' SelectedCounterCategory.
                If _isVmReport = True Then

                    If ADConnectionManager.BackEndDatabase = 0 Then                                         '0.1.4
                        ' Lists the distinct instance names recorded for this host and VM between
                        ' _startTime and _endTime. Times are formatted as yyyy-MM-dd HH:mm:ss,
                        ' inside # delimiters here and as quoted strings on backend 1.
                        strSqlReportText = "Select Distinct [Instance Name]  From " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"       'Check For PerformanceConter Table
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then                                         '0.1.4
                        strSqlReportText = "Select Distinct [Instance Name]  From " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Time Stamped Recorded] >=" & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        strSqlReportText = "Select Distinct [Instance Name]  From " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"       'Check For PerformanceConter Table
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        strSqlReportText = "Select Distinct [Instance Name]  From " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If

                ' Fills strInstanceList from the query. An empty list sends the day loop to the
                ' branch that reads rows with an empty Instance Name.
                GetInstanceNames(_collectorPath, strSqlReportText, strInstanceList)

                ' CounterInstance is shared by every collection and later passed to
                ' AggregateByWeek. An instance is added only when checkInstanceNameDuplication
                ' reports it as new for this VM or host. VM runs record the VM name, and host runs
                ' record the host name.
                For Each strInstance In strInstanceList
                    If Me.checkInstanceNameDuplication(strInstance, strVMName, strHostName) = False Then
                        If _isVmReport = True Then
                            Me.CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strInstance, .VMName = strVMName})
                        Else
                            Me.CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strInstance, .HostName = strHostName})
                        End If
                    End If
                Next

                ' Makes one pass per calendar day starting at _startTime. dtStartDate is reset to
                ' _startTime for each collection at the top of the outer loop.
                For iday = 0 To intReportDurationBefore
                    If mblnReportCollectionCanceled = True Then
                        Exit For
                    Else
                        ' Gets the week number of the current day under the culture's
                        ' CalendarWeekRule, with Sunday as the first day. Under the FirstDay rule,
                        ' if January 1 is a Wednesday it is week 1, and Sunday January 5 starts
                        ' week 2, so all days of one week get the same Week value in the staging
                        ' table.
                        Dim intWeekOfYear = objCalendar.GetWeekOfYear(dtStartDate, objDateFormatInfo.CalendarWeekRule,
                                           System.DayOfWeek.Sunday)                                                                                                            '0.2.1      Before Default Calendar -- Changed  5.1.4
                        ' intProgressValue counts days across all collections and is not reset
                        ' between them.
                        objProcessingDlg.SetProgress(intProgressValue, intRDB)
                        ' Builds the day bounds by writing the short date in the current culture
                        ' and parsing it back. This gives 00:00:00 and 23:59:59 of that day,
                        ' whatever time of day _startTime held.
                        strStartDate = dtStartDate.ToShortDateString & " 00:00:00"                                          '0.1.2 
                        strEndDate = dtStartDate.ToShortDateString & " 23:59:59"                                            '0.1.2
                        Dim dtSDate As Date = Convert.ToDateTime(strStartDate)                                              '0.1.2
                        Dim dtEDate As Date = Convert.ToDateTime(strEndDate)
                        ' The next day is computed now and assigned at the end of the pass, so a
                        ' day that returns no data still advances.
                        dtNextStartDate = dtStartDate.AddDays(1)
                        'loop the counter list
                        If strInstanceList.Count > 0 Then
                            ' Produces one average per instance and counter for this day.
                            For Each instancename In strInstanceList
                                For Each strCounter In Counters.Keys                            '0.2.8
                                    ' Keeps two names. strCounter is the monitor table column and
                                    ' only loses its dots. strColumnName is the staging column and
                                    ' has dots, backslashes and slashes turned into spaces to
                                    ' match the names built above. For example, "Disk.Reads/sec"
                                    ' is queried as [DiskReads/sec] and stored under [Disk Reads
                                    ' sec].
                                    Dim strColumnName As String = strCounter
                                    If strCounter.Contains(".") Then                                '0.2.8
                                        strCounter = strCounter.Replace(".", "")                '0.2.8
                                    End If
                                    If (strColumnName.Contains(".") = True) Or (strColumnName.Contains("\") = True) Or (strColumnName.Contains("/")) Then
                                        strColumnName = strColumnName.Replace(".", " ")
                                        strColumnName = strColumnName.Replace("\", " ")
                                        strColumnName = strColumnName.Replace("/", " ")
                                    End If
                                    ' Uses a fresh DataTable for each query, so rows from the
                                    ' previous counter are not read again.
                                    dt = New DataTable
                                    'to retrieve the average vlaue                                                            'reports for average,min,max number of samples are retrieved from database 
                                    'generate the select statement based in counters and pass it to ADO functions
                                    If blnIsFromVM = True Then                                                '0.1.2       'report for vm
                                        If ADConnectionManager.BackEndDatabase = 0 Then
                                            ' Averages the day's samples for this host, VM and
                                            ' instance. With no samples, AVG returns a single NULL
                                            ' row, which the IsDBNull check below skips, so no
                                            ' staging row is written for that day.
                                            strSQL = "Select AVG([" & strCounter & "]) AS TEST From  " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Instance Name] =" & mGlob.Quotes(instancename) & " AND [Time Stamped Recorded] >= #" & dtSDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                            strSQL = "Select AVG([" & strCounter & "]) AS TEST From  " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Instance Name] =" & mGlob.Quotes(instancename) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtSDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                        End If
                                    Else
                                        If ADConnectionManager.BackEndDatabase = 0 Then           'report for host
                                            ' Computes the same daily average for a host, without
                                            ' the VM Name filter.
                                            strSQL = "Select AVG([" & strCounter & "]) AS TEST From  " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Instance Name] =" & mGlob.Quotes(instancename) & " AND [Time Stamped Recorded] >= #" & dtSDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                            strSQL = "Select AVG([" & strCounter & "]) AS TEST From  " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Instance Name] =" & mGlob.Quotes(instancename) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtSDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                        End If
                                    End If
                                    ' Runs strSQL and fills dt. The host name passed is the
                                    ' HostName property, not the collection's strHostName.
                                    FillChartDataFromDB(dt, strSQL, Me.HostName)
                                    If dt.Rows.Count > 0 Then
                                        For Each val As DataRow In dt.Rows
                                            If Not IsDBNull(val(0)) Then
                                                ' The average is converted implicitly to Double, and
                                                ' the week number is stored as text.
                                                Dim dblValue As Double = val(0)
                                                Dim intWeekNo As String = intWeekOfYear.ToString
                                                ' Writes one row into the staging table under
                                                ' strColumnName for this host, VM, instance and
                                                ' week.
                                                StoreWeeklyPropertiesIntoDB(strHostName, strVMName, strColumnName, dblValue,
                                                instancename, intWeekNo, _connectionString, strTableName, False)
                                            End If
                                        Next
                                    End If
                                Next
                            Next
                        Else
                            ' Repeats the per-counter work for a collection with no instance
                            ' names. The queries match rows whose Instance Name is the quoted
                            ' empty string, and results are stored with an empty instance.
                            For Each strCounter In Counters.Keys
                                Dim strColumnName As String = strCounter
                                If strCounter.Contains(".") Then                            '0.2.8
                                    strCounter = strCounter.Replace(".", "")                '0.2.8
                                End If
                                If (strColumnName.Contains(".") = True) Or (strColumnName.Contains("\") = True) Or
                                    (strColumnName.Contains("/")) Then
                                    strColumnName = strColumnName.Replace(".", " ")
                                    strColumnName = strColumnName.Replace("\", " ")
                                    strColumnName = strColumnName.Replace("/", " ")
                                End If
                                dt = New DataTable
                                ' VM runs filter by VM Name as well as host. The backend again
                                ' decides between # literals and quoted dates.
                                If blnIsFromVM = True Then                                                         '0.1.2    'report for vm                 'to retrieve the average vlaue reports for average,min,max number of samples are retrieved from database 
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        'generate the select statement based in counters and pass it to ADO functions
                                        strSQL = "Select AVG([" & strCounter & "]) AS TEST From  " & strSqlText &
                                                 " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " &
                                                 mGlob.Quotes(strVMName) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) &
                                                 " AND [Time Stamped Recorded] >= #" & dtSDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" &
                                                 dtEDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        strSQL = "Select AVG([" & strCounter & "]) AS TEST From  " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [VM Name]= " & mGlob.Quotes(strVMName) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtSDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                Else              'report for host
                                    ' Host version, filtered only by host and the empty instance
                                    ' name.
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        'generate the select statement based in counters and pass it to ADO functions
                                        strSQL = "Select AVG([" & strCounter & "]) AS TEST From  " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & dtSDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        'generate the select statement based in counters and pass it to ADO functions
                                        strSQL = "Select AVG([" & strCounter & "]) AS TEST From  " & strSqlText & " Where [Host Name] =" & mGlob.Quotes(strHostName) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtSDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If
                                ' Same fill and NULL check as the instance branch, so a day
                                ' without samples writes nothing.
                                FillChartDataFromDB(dt, strSQL, Me.HostName)
                                If dt.Rows.Count > 0 Then
                                    For Each val As DataRow In dt.Rows
                                        If Not IsDBNull(val(0)) Then
                                            Dim dblValue As Double = val(0)
                                            Dim intWeekNo As String = intWeekOfYear.ToString
                                            ' The empty instance passed here matches the empty
                                            ' Instance Name used in the query.
                                            StoreWeeklyPropertiesIntoDB(strHostName, strVMName, strColumnName, dblValue, "", intWeekNo,
                                                            _connectionString, strTableName, False)
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                    ' Advances the progress count and moves to the next day. This is skipped when
                    ' a cancel exits the loop.
                    intProgressValue += 1
                    dtStartDate = dtNextStartDate
                Next
            Next
            ' Passes the accumulated CounterInstance list, the report table from
            ' CheckAndCreateDBForReport and the staging table name. If the backend matched neither
            ' 0 nor 1, strTableName is empty here.
            AggregateByWeek(lstPerformanceCollection, Me.CounterInstance, blnIsFromVM, strReportTableName, strTableName)
        Catch ex As Exception
            ' Logs the error number and message under the performance report source, then
            ' rethrows. The exception therefore leaves PrepareReport before it reaches
            ' CloseDialog.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectWeeklyReport")
            Throw
        End Try
    End Sub


End Class
