Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Collect Day of Week Report"

    ''' <summary>
    ''' Collects Performance Info from Selected Performance Counters from all services for Day of week
    ''' This method is used for Both Enterprise Report and Host Based report
    ''' </summary>
    Private Sub CollectDayOfWeekReport(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean,
                                       ByVal SelectedCounters As Object,
                                       ByVal lstPerformanceCollection As List(Of PerformanceCollection))
        ' Creates the day-of-week table with one column per selected counter. Then, for each
        ' collection and each calendar day in the range, it stores the daily average of every
        ' counter per instance through StoreDayOfWeek. Finally it passes the collections,
        ' instances and counters to AggregateByDayOfWeek along with strReportTableName and the
        ' table just filled.
        Dim strTableName As String = ""
        Dim dtISExist As New DataTable
        Dim totaldays As Integer = 0
        ' objCollDate is the day being processed; it is reset for every collection and moved
        ' forward one day at the end of each day pass.
        Dim objCollDate As Date = _startTime
        Dim strQuery As String = ""
        Dim strStartTime As String = ""
        Dim strEndTime As String = ""
        Dim strCountColumns As String = ""
        Dim strPerfTblName As String = ""
        Dim strTaskName As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim tmpList As New List(Of String)
        ' Used as the progress maximum; it equals totaldays.
        Dim totalrows As Integer
        Dim strCounterName As String
        Dim newStr As String
        Dim objStartTime As DateTime
        Dim objEndTime As DateTime
        Dim strWeekDay As String
        Dim objCurrDate As DateTime
        Dim CounterValue As Double

        Try

            ' SelectedCounters is enumerated late-bound, so each item must expose a Key property,
            ' as dictionary entries do; the key names the counter.
            For Each objList As Object In SelectedCounters

                Dim strFldName As String = objList.Key
                ' Backslash, dot and slash become spaces to form the column name. For example,
                ' "Avg.Disk sec/Read" becomes [Avg Disk sec Read]. The same rule is applied to
                ' newStr below so that stored values target these columns.
                If (strFldName.Contains("\") Or strFldName.Contains(".") Or strFldName.Contains("/")) = True Then
                    strFldName = strFldName.Replace("\", " ")
                    strFldName = strFldName.Replace(".", " ")
                    strFldName = strFldName.Replace("/", " ")
                End If
                ' Each counter column ends with a comma so the fixed text columns can follow.
                ' Access uses Double and SQL Server uses Float.
                If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then
                    strCountColumns = strCountColumns & "[" & strFldName & "]" & " " & "Double" & ","
                ElseIf (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql) Then
                    strCountColumns = strCountColumns & "[" & strFldName & "]" & " " & "Float" & ","
                End If
            Next

            ' Access uses the fixed table name, while SQL Server prefixes it with the value from
            ' GetSQLTablesName.
            If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then
                strPerfTblName = "tblPerformanceDayofWeek"
                ' VM reports carry an extra VM Name column. Both layouts end with Instance Name
                ' and WeekDay, with no trailing comma, so the list is complete.
                If (blnIsFromVM = True) Then
                    strCountColumns = strCountColumns + "[Host Name] Text(255)," +
                                            "[VM Name] Text(255)," +
                                             "[Instance Name] Text(255)," +
                                              "[WeekDay] Text(255)"
                Else
                    strCountColumns = strCountColumns + "[Host Name] Text(255)," +
                                       "[Instance Name] Text(255)," +
                                        "[WeekDay] Text(255)"
                End If

                ' The table is created once before any collection is read, so every counter column
                ' exists before StoreDayOfWeek writes to it.
                CreateTableForMdb(_connectionString, strPerfTblName, strCountColumns)
            ElseIf (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql) Then
                strPerfTblName = ADConnectionManager.GetSQLTablesName() + "tblPerformanceDayofWeek"
                If (blnIsFromVM = True) Then
                    strCountColumns = strCountColumns &
                                      "[Host Name] nvarchar(255)," &
                                      "[VM Name] nvarchar(255)," &
                                       "[Instance Name] nvarchar(255)," &
                                        "[WeekDay] nvarchar(255)"
                Else
                    strCountColumns = strCountColumns &
                                      "[Host Name] nvarchar(255)," &
                                      "[Instance Name] nvarchar(255)," &
                                       "[WeekDay] nvarchar(255)"
                End If
                CreateTableForSql(_connectionString, strPerfTblName, strCountColumns)

            End If

            ' Days are counted from _startTime to _endTime, and the loop below runs from 0 to
            ' totaldays inclusive. For example, midnight Monday to midnight Wednesday gives 2 and
            ' processes Monday, Tuesday and Wednesday.
            totaldays = DateDiff(DateInterval.Day, _startTime, _endTime) 'we have to do for each day

            'Steps
            totalrows = totaldays

            For Each objCollection As PerformanceCollection In lstPerformanceCollection

                ' Cancellation is checked before each collection and each day. Leaving the loops
                ' early still runs AggregateByDayOfWeek on whatever was stored.
                If mblnReportCollectionCanceled = True Then Exit For
                ' Every collection starts again at the first day of the range.
                objCollDate = _startTime
                Dim intStep As Integer = 0

                ' VM mode takes the VM, host and task names from the entry. Host mode leaves
                ' strVMName as it was.
                If blnIsFromVM = True Then
                    strVMName = objCollection.VMName
                    strHostName = objCollection.HostName
                    strTaskName = objCollection.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Day of Week Report for VM " _
                                    & mGlob.Quotes(strVMName) & Space(1) _
                                    & "in" & Space(1) & mGlob.Quotes(strHostName) & "...")
                Else
                    strHostName = objCollection.HostName
                    strTaskName = objCollection.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Day of Week Report for Host " _
                                   & mGlob.Quotes(strHostName) & Space(1) & "...")
                End If

                Dim strInstanceQry As String = ""

                ' Access needs the task's DataCollector path in _collectorPath for reading
                ' instance names. SQL Server uses a full table name built from the monitor and
                ' task names.
                If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then
                    strTableName = GetMonitorTableName(strMonitorName)
                    _collectorPath = CStr(GetListFilePath(strTaskName, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql) Then
                    strTableName = GetMonitorTableFullName(strMonitorName, strTaskName)
                End If

                tmpList = New List(Of String)

                ' The choice between the VM Name filter and the Counter Category filter follows
                ' _isVmReport, not blnIsFromVM. Host reports restrict instances to
                ' SelectedCounterCategory. Access uses #...# date literals and SQL Server uses
                ' quoted strings, both spanning the whole report range.
                If _isVmReport = True Then
                    If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then
                        strInstanceQry = "Select Distinct [Instance Name] " _
                                         & " From " & strTableName & _
                                         " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                        & " AND [VM Name]= " & mGlob.Quotes(strVMName) _
                        & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") _
                        & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql) Then
                        strInstanceQry = "Select Distinct [Instance Name] " _
                                       & " From " & strTableName & _
                                       " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                                       & " AND [VM Name]= " & mGlob.Quotes(strVMName) _
                                       & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) _
                                       & "AND [Time Stamped Recorded] <= " & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then
                        strInstanceQry = "Select Distinct [Instance Name] " _
                        & " From " & strTableName & _
                        " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                        & " AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) _
                        & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") _
                        & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql) Then
                        strInstanceQry = "Select Distinct [Instance Name] " _
                        & " From " & strTableName & _
                        " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                        & " AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) _
                       & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) _
                        & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If

                ' tmpList receives the distinct instance names seen over the whole range and
                ' decides below whether per-instance queries run for every day.
                GetInstanceNames(_collectorPath, strInstanceQry, tmpList)

                For Each Item As String In tmpList
                    ' Each instance is added to CounterInstance at most once, against the VM name
                    ' for VM reports and the host name otherwise. This list is later passed to
                    ' AggregateByDayOfWeek.
                    If (checkInstanceNameDuplication(Item, strVMName, strHostName) = False) Then
                        If _isVmReport = True Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = Item, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = Item, .HostName = strHostName})
                        End If
                    End If
                Next

                ' The progress range is set per collection and driven by intStep, which restarts
                ' at zero for each collection.
                objProcessingDlg.SetMaxProgressBarValue(totalrows)

                For intTotal As Integer = 0 To totaldays

                    If mblnReportCollectionCanceled = True Then Exit For
                    ' The day window runs from 00:00:00 to 23:59:59 of objCollDate. It is built as
                    ' text and parsed back with DateTime.Parse, so it relies on the short date
                    ' format round-tripping under the current culture.
                    strStartTime = objCollDate.ToShortDateString & " " & "00:00:00"
                    strEndTime = objCollDate.ToShortDateString & " " & "23:59:59"

                    objStartTime = DateTime.Parse(strStartTime)
                    objEndTime = DateTime.Parse(strEndTime)

                    ' The following day is computed here but only applied at the end of the pass,
                    ' so every query below uses the current day.
                    objCurrDate = objCollDate.AddDays(1)
                    objProcessingDlg.SetProgress(intStep, totalrows)

                    ' With instance names, each instance and counter gets its own daily average.
                    ' Otherwise the queries match rows with an empty Instance Name and store an
                    ' empty instance.
                    If tmpList.Count > 0 Then
                        For Each itm As String In tmpList

                            For Each counterrow As Object In SelectedCounters
                                ' strCounterName, with dots removed, is the source column in the
                                ' AVG query. newStr, with separators turned into spaces, is the
                                ' destination column created at the start.
                                strCounterName = counterrow.Key

                                newStr = strCounterName

                                If (strCounterName.Contains(".")) Then
                                    strCounterName = strCounterName.Replace(".", "")
                                End If

                                If (newStr.Contains(".") Or newStr.Contains("\") Or newStr.Contains("/")) = True Then
                                    newStr = newStr.Replace(".", " ")
                                    newStr = newStr.Replace("\", " ")
                                    newStr = newStr.Replace("/", " ")
                                End If

                                ' A fresh table per query keeps earlier results from being read
                                ' again.
                                dtISExist = New DataTable

                                ' blnIsFromVM adds the VM Name filter. Both ends of the day window
                                ' are inclusive here.
                                If blnIsFromVM = True Then
                                    If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then
                                        strQuery = "Select AVG([" & strCounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                                        & " AND [VM Name]= " & mGlob.Quotes(strVMName) _
                                              & " AND [Instance Name] =" & mGlob.Quotes(itm) _
                                              & " AND [Time Stamped Recorded] >= #" & objStartTime.ToString("yyyy-MM-dd HH:mm:ss") _
                                              & "# AND [Time Stamped Recorded] <= #" & objEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql) Then
                                        strQuery = "Select AVG([" & strCounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                                            & " AND [VM Name]= " & mGlob.Quotes(strVMName) _
                                   & " AND [Instance Name] =" & mGlob.Quotes(itm) _
                                   & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(objStartTime.ToString("yyyy-MM-dd HH:mm:ss")) _
                                   & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(objEndTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                Else
                                    If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then
                                        strQuery = "Select AVG([" & strCounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                                      & " AND [Instance Name] = " & mGlob.Quotes(itm) _
                                             & " AND [Time Stamped Recorded] >= #" & objStartTime.ToString("yyyy-MM-dd HH:mm:ss") _
                                             & "# AND [Time Stamped Recorded] <= #" & objEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        strQuery = "Select AVG([" & strCounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                                      & " AND [Instance Name] = " & mGlob.Quotes(itm) _
                                      & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(objStartTime.ToString("yyyy-MM-dd HH:mm:ss")) _
                                      & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(objEndTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If

                                End If

                                ' dtISExist receives the single AVG row for this day, instance and
                                ' counter.
                                FillChartDataFromDB(dtISExist, strQuery, strHostName)

                                If dtISExist.Rows.Count > 0 Then

                                    For Each iRow As DataRow In dtISExist.Rows
                                        ' AVG over no matching rows is NULL, so a day without
                                        ' samples stores nothing for that counter and instance.
                                        If (Not IsDBNull(iRow.Item(0))) Then
                                            ' The Object value converts to Double implicitly under
                                            ' late binding.
                                            CounterValue = iRow(0)
                                            ' The weekday text comes from objCollDate, the day
                                            ' being queried, not from the sample timestamps.
                                            strWeekDay = DayOfWeek(objCollDate.DayOfWeek)

                                            ' One call is made per day, instance and counter that
                                            ' had a value. It passes the sanitized column name,
                                            ' the instance, the weekday and the table created
                                            ' above.
                                            StoreDayOfWeek(strHostName, strVMName,
                                                           newStr, CounterValue, itm, strWeekDay,
                                                           _connectionString, strPerfTblName, False)
                                        End If
                                    Next

                                End If

                            Next

                        Next


                    Else

                        ' Same daily averaging for collections without instance names, one query
                        ' per counter.
                        For Each counterrow As Object In SelectedCounters
                            strCounterName = counterrow.Key
                            newStr = strCounterName
                            If (strCounterName.Contains(".")) Then
                                strCounterName = strCounterName.Replace(".", "")
                            End If

                            If (newStr.Contains(".") Or newStr.Contains("\") Or newStr.Contains("/")) = True Then
                                newStr = newStr.Replace(".", " ")
                                newStr = newStr.Replace("\", " ")
                                newStr = newStr.Replace("/", " ")
                            End If

                            dtISExist = New DataTable

                            ' The VM and host variants differ only in the VM Name filter; the
                            ' Instance Name filter uses an empty value in both.
                            If blnIsFromVM = True Then
                                If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then
                                    strQuery = "Select AVG([" & strCounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                                    & " AND [VM Name]= " & mGlob.Quotes(strVMName) _
                                     & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) _
                                          & " AND [Time Stamped Recorded] >= #" & objStartTime.ToString("yyyy-MM-dd HH:mm:ss") _
                                          & "# AND [Time Stamped Recorded] <= #" & objEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql) Then
                                    strQuery = "Select AVG([" & strCounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                                    & " AND [VM Name]= " & mGlob.Quotes(strVMName) _
                                & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) _
                                & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(objStartTime.ToString("yyyy-MM-dd HH:mm:ss")) _
                                & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(objEndTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else
                                If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then
                                    strQuery = "Select AVG([" & strCounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                                     & " AND [Instance Name] = " & mGlob.Quotes(String.Empty) _
                                     & " AND [Time Stamped Recorded] >= #" & objStartTime.ToString("yyyy-MM-dd HH:mm:ss") _
                                     & "# AND [Time Stamped Recorded] <= #" & objEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                    strQuery = "Select AVG([" & strCounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & mGlob.Quotes(strHostName) _
                                 & " AND [Instance Name] = " & mGlob.Quotes(String.Empty) _
                                 & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(objStartTime.ToString("yyyy-MM-dd HH:mm:ss")) _
                                 & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(objEndTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If

                            End If

                            ' dtISExist receives the single AVG row for this day and counter.
                            FillChartDataFromDB(dtISExist, strQuery, strHostName)

                            If dtISExist.Rows.Count > 0 Then

                                For Each iRow As DataRow In dtISExist.Rows
                                    ' Days without samples produce NULL and are skipped, as in the
                                    ' instance path.
                                    If (Not IsDBNull(iRow.Item(0))) Then
                                        CounterValue = iRow(0)
                                        strWeekDay = DayOfWeek(objCollDate.DayOfWeek)

                                        ' An empty string is stored as the instance, matching the
                                        ' empty Instance Name filter used in the query.
                                        StoreDayOfWeek(strHostName, strVMName,
                                                       newStr, CounterValue, "", strWeekDay,
                                                       _connectionString, strPerfTblName, False)
                                    End If
                                Next

                            End If

                        Next
                    End If

                    ' The step and day move forward together, so intStep counts the days processed
                    ' for this collection.
                    intStep = intStep + 1
                    objCollDate = objCurrDate
                Next
            Next

            ' create summary for the table
            AggregateByDayOfWeek(lstPerformanceCollection, CounterInstance, SelectedCounters, blnIsFromVM, strReportTableName, strPerfTblName)

        Catch ex As Exception
            ' Unlike the hourly report, the error is logged and then rethrown, so
            ' AggregateByDayOfWeek is skipped and the caller sees the failure.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectDayofWeekReport")
            Throw

        End Try

    End Sub

#End Region

End Class
