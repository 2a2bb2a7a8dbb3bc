' Builds a report of counter averages over fifteen-minute slots for each host or VM in a list of
' performance collections. The report window is widened to whole hours, and a summary table is
' created for the MDB or SQL back end with one numeric column per counter. Each collection's
' monitor table is then queried slot by slot, per hard disk when disk names exist, and each
' non-null average is written through StoreFifteenMinutesOfDay. Disk instances and slot labels
' gathered along the way feed the final AggregateVMSummaryByFifteenMinutes call, while _startTime
' and _endTime are rounded in place and a cancellation flag stops work between collections and
' slots.
Imports System.Data.OleDb
Imports System.Management.Automation
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports System.Management
Partial Public Class PerformanceReport
    Inherits DataCollectionBase
#Region "Class Variables"
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' strReportTableName and blnIsFromVM are passed on to the aggregation step, and strMonitorName
    ''' picks the source monitor table. Each item in lstPerformanceCollection supplies the host, VM
    ''' and task whose samples are averaged.
    ''' </summary>
    Private Sub CollectVMSummaryFifteenMinutesofDay(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean, ByVal lstPerformanceCollection As List(Of PerformanceCollection))
        Dim strTableName As String = ""
        Dim objOledbdt As New DataTable
        Dim Counter As Integer = 0
        Dim StringSelectFrom As String = ""
        Dim tmrFromTime As String = ""
        Dim tmrToTime As String = ""
        Dim strValues As String = ""
        Dim TableName As String = ""
        Dim strCounters As String
        Dim CurrentTaskName As String = String.Empty
        Dim CurrentHostName As String = String.Empty
        Dim CurrentVMName As String = String.Empty
        Dim VMHardDiskNames As List(Of String) = Nothing
        Dim ListFifteenMinutesofDay As New List(Of String)
        Try
            Dim PlusDays As Integer
            ' The start is truncated to the hour by subtracting its minutes, so 08:40 becomes
            ' 08:00.
            PlusDays = _startTime.Minute
            _startTime = _startTime.AddMinutes(-PlusDays)
            ' The end is rounded up to the next hour, so 10:05 becomes 11:00. A second call leaves
            ' both ends unchanged.
            PlusDays = _endTime.Minute
            ' Mod 60 keeps an end already on the hour unchanged: minute 0 gives (60 - 0) Mod 60 =
            ' 0, while minute 5 gives 55.
            PlusDays = (60 - PlusDays) Mod 60
            _endTime = _endTime.AddMinutes(PlusDays)
            ' There are four intervals per hour. From 08:00 to 10:00 this gives 2 hours, so 8
            ' intervals covering 08:00 to 10:00.
            Counter = CInt(DateDiff(DateInterval.Hour, _startTime, _endTime))
            Dim currentTimeInterval As Date = _startTime
            Dim NumElements As Integer = Counter * 4
            ' Column definitions come from the counter names with "\", "." and "/" turned into
            ' spaces, so "Disk\Read.Bytes" becomes the column [Disk Read Bytes]. Each entry ends
            ' with a comma so the fixed text columns can be appended directly.
            For Each strCounter As String In Counters.Keys
                If strCounter.Contains("\") Or strCounter.Contains(".") Or strCounter.Contains("/") Then
                    strCounter = strCounter.Replace("\", " ")
                    strCounter = strCounter.Replace(".", " ")
                    strCounter = strCounter.Replace("/", " ")
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strValues = strValues & "[" & strCounter & "] " & "Double" & ","
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strValues = strValues & "[" & strCounter & "] " & "Float" & ","
                End If

            Next
            ' Back end 0 uses Double and Text columns in an MDB file; back end 1 uses Float and
            ' nvarchar columns in SQL under the prefix from GetSQLTablesName. Any other value
            ' leaves TableName empty.
            If ADConnectionManager.BackEndDatabase = 0 Then
                TableName = "tblPerformanceFifteenMinutesofDay"
                strValues = strValues _
                   & "[Host Name]" & " Text(255),[VM Name]" _
               & " Text(255),[Hard Disk Name] Text(255),[FifteenMinutesofDay] Text(255)"

                Call CreateTableForMdb(_connectionString, TableName, strValues)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                TableName = ADConnectionManager.GetSQLTablesName & "tblPerformanceFifteenMinutesofDay"
                strValues = strValues _
             & "[Host Name]" & " nvarchar(255),[VM Name]" _
             & " nvarchar(255),[Hard Disk Name] nvarchar(255),[FifteenMinutesofDay] nvarchar(255)"
                Call CreateTableForSql(_connectionString, TableName, strValues)
            End If
            For Each objPerformanceCollection As PerformanceCollection In lstPerformanceCollection
                If mblnReportCollectionCanceled Then
                    Exit For
                End If
                ' Each collection starts again from the rounded start time, and its progress count
                ' restarts at zero.
                currentTimeInterval = _startTime
                Dim intProgressCounter As Integer
                intProgressCounter = 0
                ' The VM name is refreshed only when blnIsFromVM is set; a host report keeps it
                ' empty.
                If blnIsFromVM Then
                    CurrentVMName = objPerformanceCollection.VMName
                    CurrentHostName = objPerformanceCollection.HostName
                    CurrentTaskName = objPerformanceCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every 15 minutes of the day summarize report for Selected VM " & mGlob.Quotes(CurrentVMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(CurrentHostName) & "...")
                Else
                    CurrentHostName = objPerformanceCollection.HostName
                    CurrentTaskName = objPerformanceCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every 15 minutes of the day summarize report for Selected Host " & mGlob.Quotes(CurrentHostName) & Space(1) & "...")
                End If
                ' The progress bar is sized to the slot count of one collection, not the whole
                ' list.
                objProcessingDlg.SetMaxProgressBarValue(NumElements)
                strCounters = ""
                ' For the MDB back end the monitor table is looked up by name only and
                ' _collectorPath is set from the task's data collector list. The SQL back end
                ' builds a full table name from monitor and task instead.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strTableName = GetMonitorTableName(strMonitorName)
                    _collectorPath = CStr(GetListFilePath(CurrentTaskName, "DataCollector", mGlob.CurrentPath("", True)))

                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strTableName = GetMonitorTableFullName(strMonitorName, CurrentTaskName)
                End If

                VMHardDiskNames = New List(Of String)()
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' Disk names are read once for the whole window, with both ends inclusive. MDB
                    ' dates use # delimiters; SQL dates are quoted strings.
                    strCounters = "Select Distinct [Hard Disk Name]  From " & strTableName & " Where [Host Name] =" & ToSqlStringLiteral(CurrentHostName) & " AND [VM Name]= " & ToSqlStringLiteral(CurrentVMName) _
                                    & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") _
                                    & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strCounters = "Select Distinct [Hard Disk Name]  From " & strTableName & " Where [Host Name] =" & ToSqlStringLiteral(CurrentHostName) & " AND [VM Name]= " & ToSqlStringLiteral(CurrentVMName) _
                                  & " AND [Time Stamped Recorded] >= " & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) _
                                  & " AND [Time Stamped Recorded] <= " & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If
                GetHardDiskNames(_collectorPath, strCounters, VMHardDiskNames)
                ' Each disk is registered in CounterInstance once per name, VM and host. A VM
                ' report records the VM name and a host report records the host name.
                For Each VMHardDiskName As String In VMHardDiskNames
                    If Not checkInstanceNameDuplication(VMHardDiskName, CurrentVMName, CurrentHostName) Then
                        If _isVmReport Then
                            CounterInstance.Add(New CounterInstance() With {
                                        .InstanceName = VMHardDiskName,
                                        .VMName = CurrentVMName
                                    })
                        Else
                            CounterInstance.Add(New CounterInstance() With {
                                      .InstanceName = VMHardDiskName,
                                      .HostName = CurrentHostName
                                   })
                        End If
                    End If
                Next

                ' Each pass covers the half-open slot from currentTimeInterval to dt, 15 minutes
                ' later, so a sample stamped exactly 08:15 counts in 08:15-08:30 and not in
                ' 08:00-08:15.
                For i As Integer = 1 To (Counter * 4)
                    If mblnReportCollectionCanceled Then
                        Exit For
                    End If
                    ' The label uses the short time format of the current culture, so a slot may
                    ' read "8:00 AM-8:15 AM" or "08:00-08:15".
                    tmrFromTime = currentTimeInterval.ToShortTimeString
                    Dim dt As Date = currentTimeInterval.AddMinutes(15)
                    ' Progress is reported before the slot is processed, so the shown value runs
                    ' from 0 to NumElements - 1.
                    objProcessingDlg.SetProgress(intProgressCounter, NumElements)
                    If VMHardDiskNames.Count > 0 Then
                        For Each objVMHardDiskName As String In VMHardDiskNames
                            For Each strCounter As String In Counters.Keys
                                ' Two forms of each counter name are kept. strCounter, with dots
                                ' removed, names the column read from the monitor table, while
                                ' strCounter2, with ".", "\" and "/" turned into spaces, matches
                                ' the summary column created above. For "A.B\C" the query reads
                                ' [AB\C] and the value is stored under [A B C].
                                Dim strCounter2 As String = strCounter
                                If strCounter.Contains(".") Then
                                    strCounter = strCounter.Replace(".", "")
                                End If
                                If strCounter2.Contains(".") Or strCounter2.Contains("\") Or strCounter2.Contains("/") Then
                                    strCounter2 = strCounter2.Replace(".", " ")
                                    strCounter2 = strCounter2.Replace("\", " ")
                                    strCounter2 = strCounter2.Replace("/", " ")
                                End If
                                ' A fresh table for each query keeps rows from earlier counters or
                                ' slots out of this result.
                                objOledbdt = New DataTable()
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    ' AVG returns a single row, and that value is NULL when the
                                    ' slot has no samples, so empty slots are skipped by the
                                    ' IsDBNull check below and store nothing.
                                    StringSelectFrom = "Select AVG([" & strCounter & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & ToSqlStringLiteral(CurrentHostName) & " AND [VM Name]= " & ToSqlStringLiteral(CurrentVMName) & " AND [Hard Disk Name] =" & ToSqlStringLiteral(objVMHardDiskName) _
                                  & " AND [Time Stamped Recorded] >= #" & currentTimeInterval.ToString("yyyy-MM-dd HH:mm:ss") _
                                  & "# AND [Time Stamped Recorded] < #" & dt.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    StringSelectFrom = "Select AVG([" & strCounter & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & ToSqlStringLiteral(CurrentHostName) & " AND [VM Name]= " & ToSqlStringLiteral(CurrentVMName) & " AND [Hard Disk Name] =" & ToSqlStringLiteral(objVMHardDiskName) _
                                & " AND [Time Stamped Recorded] >= " & Quotes(currentTimeInterval.ToString("yyyy-MM-dd HH:mm:ss")) _
                                & " AND [Time Stamped Recorded] < " & Quotes(dt.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If

                                tmrToTime = dt.ToShortTimeString
                                FillChartDataFromDB(objOledbdt, StringSelectFrom, HostName)
                                If objOledbdt.Rows.Count > 0 Then
                                    For Each dr1 As DataRow In objOledbdt.Rows
                                        If Not IsDBNull(dr1.Item(0)) Then
                                            Dim objDouble As Double = CDbl(dr1.Item(0))
                                            Dim Daytime As String
                                            Daytime = tmrFromTime & "-" & tmrToTime
                                            ' The label list is shared across all collections,
                                            ' disks and counters, so it holds each slot that had
                                            ' data once, in first-seen order.
                                            If Not ListFifteenMinutesofDay.Contains(Daytime) Then
                                                ListFifteenMinutesofDay.Add(Daytime)
                                            End If

                                            StoreFifteenMinutesOfDay(CurrentHostName, CurrentVMName, strCounter2, objDouble, objVMHardDiskName, Daytime, _connectionString, TableName, True)
                                        End If
                                    Next
                                End If

                            Next
                        Next
                    Else
                        ' With no disk names for this host and VM, the same averages are taken
                        ' without a disk filter and stored with an empty disk name.
                        For Each strCounter As String In Counters.Keys
                            Dim strCounter2 As String = strCounter
                            If strCounter.Contains(".") Then
                                strCounter = strCounter.Replace(".", "")
                            End If
                            If strCounter2.Contains(".") Or strCounter2.Contains("\") Or strCounter2.Contains("/") Then
                                strCounter2 = strCounter2.Replace(".", " ")
                                strCounter2 = strCounter2.Replace("\", " ")
                                strCounter2 = strCounter2.Replace("/", " ")
                            End If
                            objOledbdt = New DataTable()
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                StringSelectFrom = "Select AVG([" & strCounter & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & ToSqlStringLiteral(CurrentHostName) & " AND [VM Name]= " & ToSqlStringLiteral(CurrentVMName) _
                                              & " AND [Time Stamped Recorded] >= #" & currentTimeInterval.ToString("yyyy-MM-dd HH:mm:ss") _
                                              & "# AND [Time Stamped Recorded] < #" & dt.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                StringSelectFrom = "Select AVG([" & strCounter & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & ToSqlStringLiteral(CurrentHostName) & " AND [VM Name]= " & ToSqlStringLiteral(CurrentVMName) _
                               & " AND [Time Stamped Recorded] >= " & Quotes(currentTimeInterval.ToString("yyyy-MM-dd HH:mm:ss")) _
                               & " AND [Time Stamped Recorded] < " & Quotes(dt.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If


                            tmrToTime = dt.ToShortTimeString
                            ' HostName here is the class member, not CurrentHostName; the host
                            ' filter itself is inside the query text.
                            FillChartDataFromDB(objOledbdt, StringSelectFrom, HostName)
                            If objOledbdt.Rows.Count > 0 Then
                                For Each dr1 As DataRow In objOledbdt.Rows
                                    If Not IsDBNull(dr1.Item(0)) Then
                                        Dim objDouble As Double = CDbl(dr1.Item(0))
                                        Dim Daytime As String
                                        Daytime = tmrFromTime & "-" & tmrToTime
                                        If Not ListFifteenMinutesofDay.Contains(Daytime) Then
                                            ListFifteenMinutesofDay.Add(Daytime)
                                        End If

                                        StoreFifteenMinutesOfDay(CurrentHostName, CurrentVMName, strCounter2, objDouble, "", Daytime, _connectionString, TableName, True)
                                    End If
                                Next
                            End If

                        Next
                    End If

                    ' The slot end becomes the next slot start, so consecutive slots share
                    ' boundaries without gaps.
                    currentTimeInterval = dt
                    intProgressCounter += 1
                Next


            Next

            ' Aggregation runs once, after every collection, even when cancellation ended the
            ' loops early, using the summary table TableName and the gathered slot labels.
            AggregateVMSummaryByFifteenMinutes(lstPerformanceCollection, CounterInstance, blnIsFromVM, strReportTableName, TableName, ListFifteenMinutesofDay)
        Catch ex As Exception
            ' Errors are logged and rethrown. Rows stored before the failure remain in the
            ' summary table.
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectFifteenMinutesofDay")
            ' A bare Throw rethrows the same exception with its original stack trace.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a value as a SQL string literal by doubling embedded single quotes, so O'Neil becomes
    ''' 'O''Neil'. Nothing is treated as an empty string and yields a pair of quotes.
    ''' </summary>
    Private Shared Function ToSqlStringLiteral(ByVal value As String) As String
        If value Is Nothing Then
            value = String.Empty
        End If
        Return "'" & value.Replace("'", "''") & "'"
    End Function

#End Region
End Class
