Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.ADConnectionManager

Partial Public Class PerformanceReport
    Inherits DataCollectionBase
#Region "Private Members"
#End Region
    ''' <summary>
    ''' Averages every counter over consecutive half-hour intervals for each collection and disk,
    ''' and stores each average under a time-of-day label. It then hands the summary table and the
    ''' labels to AggregateVMSummaryByHalfHour. blnIsFromVM is not used until that final call.
    ''' </summary>
    Private Sub CollectHalfHourSummary(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean, ByVal lstPerformanceCollection As List(Of PerformanceCollection))
        Dim strCounterInstanceCollectionName As String = ""
        Dim dtPerformance As New DataTable
        Dim intTimeDiff As Integer = 0
        Dim strTotalQuery As String = ""
        Dim strStartTime As String = ""
        Dim strTime As String = ""
        Dim strColumns As String = ""
        Dim strTableName As String = ""
        Dim intProgress As Integer = 0
        Dim strTaskName As String = String.Empty
        Dim objServerhostname As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim objlist As List(Of String) = Nothing
        Dim lstTime As New List(Of String)
        Try
            'Set Minute=0
            Dim intMinutes As Integer
            ' The start is pulled back to the top of its hour, and the shared field itself is
            ' overwritten, so the aggregation and later code see the widened range. Seconds are
            ' kept, so 08:40:30 becomes 08:00:30.
            intMinutes = _startTime.Minute
            _startTime = _startTime.AddMinutes(-intMinutes)

            ' A partial hour is rounded up to the next hour, so 10:05 becomes 11:00. An end
            ' already on the hour gains 30 minutes instead, so 10:00 becomes 10:30, and calling
            ' this again moves it a further half-hour.
            intMinutes = _endTime.Minute
            intMinutes = If(intMinutes > 0, 60 - intMinutes, 30)
            _endTime = _endTime.AddMinutes(intMinutes)

            ' Two intervals are counted per whole hour. For example, 08:00 to 10:00 becomes 08:00
            ' to 10:30, which is 2 hours and so 4 intervals covering 08:00 to 10:00. The extra
            ' half-hour widens only the disk-name query's range.
            intTimeDiff = DateDiff(DateInterval.Hour, _startTime, _endTime)
            Dim dtTotalTime As DateTime = _startTime
            Dim dtEndDate As DateTime
            Dim intTotalHalfHours As Integer = intTimeDiff * 2
            Dim strHardDiskINRange As String
            Dim strColumnName As String
            Dim dblCounterValue As Double
            Dim strHourofDayColumn As String

            ' Summary column names replace backslash, dot and slash with spaces. This must produce
            ' the same text as strColumnName inside the interval loop, or StoreHalfAnHour will not
            ' find its column.
            For Each strColumn As String In Counters.Keys
                If strColumn.Contains("\") Or strColumn.Contains(".") Or strColumn.Contains("/") Then
                    strColumn = strColumn.Replace("\", " ")
                    strColumn = strColumn.Replace(".", " ")
                    strColumn = strColumn.Replace("/", " ")
                End If
                ' Backend 0 uses Access column types and #date# literals, and backend 1 uses SQL
                ' Server types and quoted dates. Any other value leaves strTableName empty, and no
                ' table is created.
                If BackEndDatabase = 0 Then
                    strColumns = strColumns & "[" & strColumn & "] Double,"
                ElseIf BackEndDatabase = 1 Then
                    strColumns = strColumns & "[" & strColumn & "] Float,"
                End If
            Next
            If BackEndDatabase = 0 Then
                strTableName = "tblPerformanceHalfanHour"
                ' strColumns already ends in a comma from the loop above, so the key columns
                ' follow directly.
                strColumns &= "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[HalfanHour] Text(255)"
                CreateTableForMdb(_connectionString, strTableName, strColumns)
            ElseIf BackEndDatabase = 1 Then
                strTableName = GetSQLTablesName() & "tblPerformanceHalfanHour"
                strColumns &= "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[HalfanHour] nvarchar(255)"
                CreateTableForSql(_connectionString, strTableName, strColumns)
            End If

            For Each objCounter As PerformanceCollection In lstPerformanceCollection
                If mblnReportCollectionCanceled Then Exit For
                ' Every collection rescans the whole period from its start, and its progress count
                ' restarts at zero.
                dtTotalTime = _startTime
                intProgress = 0
                ' The VM name is always taken from the collection here, so host-only collections
                ' query with whatever VMName they carry.
                strVMName = objCounter.VMName

                objServerhostname = objCounter.HostName
                strTaskName = objCounter.TaskName
                objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for Selected VM " & _
                                              Quotes(strVMName) & Space(1) & "in" & Space(1) & Quotes(objServerhostname) & "...")
                objProcessingDlg.SetMaxProgressBarValue(intTotalHalfHours)
                strHardDiskINRange = ""
                If BackEndDatabase = 0 Then
                    strCounterInstanceCollectionName = GetMonitorTableName(strMonitorName)
                    ' _collectorPath is refreshed only for the Access backend and is passed on to
                    ' GetHardDiskNames. For SQL Server it keeps its previous value.
                    _collectorPath = CStr(GetListFilePath(strTaskName, "DataCollector", CurrentPath("", True)))
                ElseIf BackEndDatabase = 1 Then
                    strCounterInstanceCollectionName = GetMonitorTableFullName(strMonitorName, strTaskName)
                End If
                objlist = New List(Of String)
                If BackEndDatabase = 0 Then
                    ' The disk-name lookup includes both ends of the widened range, so it can find
                    ' disks whose samples fall only in the extra half-hour.
                    strHardDiskINRange = "Select Distinct [Hard Disk Name]  From " & strCounterInstanceCollectionName & _
                         " Where [Host Name] =" & Quotes(objServerhostname) & _
                         " AND [VM Name]= " & Quotes(strVMName) & _
                        " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "#" & _
                        " AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf BackEndDatabase = 1 Then
                    strHardDiskINRange = "Select Distinct [Hard Disk Name]  From " & strCounterInstanceCollectionName & _
                         " Where [Host Name] =" & Quotes(objServerhostname) & _
                         " AND [VM Name]= " & Quotes(strVMName) & _
                        " AND [Time Stamped Recorded] >= " & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & _
                        " AND [Time Stamped Recorded] <= " & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If
                GetHardDiskNames(_collectorPath, strHardDiskINRange, objlist)
                ' A disk is registered once across all collections, keyed by disk, VM and host
                ' name. Only the VM name is recorded on the new instance.
                For Each strHardDisk As String In objlist
                    If checkInstanceNameDuplication(strHardDisk, strVMName, objServerhostname) = False Then
                        CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strHardDisk, .VMName = strVMName})
                    End If
                Next
                For iPA As Integer = 1 To intTimeDiff * 2
                    If mblnReportCollectionCanceled Then Exit For
                    ' The label holds only the time of day, in the current culture's short format.
                    ' Intervals at the same time on different days therefore share one label,
                    ' which is what groups the averages by time of day.
                    strStartTime = dtTotalTime.ToShortTimeString()
                    ' Each query uses a half-open range, from at or after the start to strictly
                    ' before the end. A sample stamped exactly on a boundary therefore counts only
                    ' in the later interval.
                    dtEndDate = dtTotalTime.AddMinutes(30)

                    objProcessingDlg.SetProgress(intProgress, intTotalHalfHours)

                    ' When disk names were found, every disk is averaged separately for every
                    ' counter. Otherwise the counters are averaged over the whole VM and stored
                    ' under an empty disk name.
                    If objlist.Count > 0 Then

                        For Each strHardDisk As String In objlist
                            For Each key As String In Counters.Keys
                                strColumnName = key
                                ' Source columns are queried with dots removed but slashes and
                                ' backslashes kept. The stored name uses strColumnName, where all
                                ' three become spaces.
                                If key.Contains(".") Then
                                    key = key.Replace(".", "")
                                End If
                                If strColumnName.Contains(".") = True Or strColumnName.Contains("\") = True Or strColumnName.Contains("/") = True Then
                                    strColumnName = strColumnName.Replace(".", " ")
                                    strColumnName = strColumnName.Replace("\", " ")
                                    strColumnName = strColumnName.Replace("/", " ")
                                End If

                                dtPerformance = New DataTable
                                If BackEndDatabase = 0 Then
                                    ' The Access branch formats its #date# literals with the
                                    ' invariant culture, so the separators do not follow the
                                    ' user's regional settings.
                                    strTotalQuery = "Select AVG([" & key & "]) AS TEST From  " & strCounterInstanceCollectionName & _
                                    " Where [Host Name] =" & Quotes(objServerhostname) & _
                                    " AND [VM Name]= " & Quotes(strVMName) & _
                                    " AND [Hard Disk Name] =" & Quotes(strHardDisk) & _
                                    " AND [Time Stamped Recorded] >= #" & dtTotalTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "# AND [Time Stamped Recorded] < #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#"

                                ElseIf BackEndDatabase = 1 Then
                                    strTotalQuery = "Select AVG([" & key & "]) AS TEST From  " & strCounterInstanceCollectionName & _
                                    " Where [Host Name] =" & Quotes(objServerhostname) & _
                                    " AND [VM Name]= " & Quotes(strVMName) & _
                                    " AND [Hard Disk Name] =" & Quotes(strHardDisk) & _
                                    " AND [Time Stamped Recorded] >= " & Quotes(dtTotalTime.ToString("yyyy-MM-dd HH:mm:ss")) & _
                                    " AND [Time Stamped Recorded] < " & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                                strTime = dtEndDate.ToShortTimeString()
                                FillChartDataFromDB(dtPerformance, strTotalQuery, HostName)
                                ' AVG over no matching rows returns a single NULL row. Such
                                ' intervals store nothing and add no label.
                                If dtPerformance.Rows.Count > 0 Then
                                    For Each objRowPerformance As DataRow In dtPerformance.Rows
                                        If Not IsDBNull(objRowPerformance.Item(0)) Then
                                            dblCounterValue = CDbl(objRowPerformance.Item(0))
                                            ' In an en-US culture, an interval from 08:00 to 08:30
                                            ' is labelled "8:00 AM-8:30 AM".
                                            strHourofDayColumn = strStartTime & "-" & strTime
                                            ' lstTime keeps labels in first-seen order with no
                                            ' duplicates. It therefore lists only intervals that
                                            ' produced at least one value.
                                            If Not lstTime.Contains(strHourofDayColumn) Then
                                                lstTime.Add(strHourofDayColumn)
                                            End If
                                            StoreHalfAnHour(objServerhostname, strVMName, strColumnName, _
                                                            dblCounterValue, strHardDisk, strHourofDayColumn, _
                                                            _connectionString, strTableName, True)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else

                        For Each key As String In Counters.Keys
                            strColumnName = key
                            If key.Contains(".") Then
                                key = key.Replace(".", "")
                            End If
                            If strColumnName.Contains(".") = True Or strColumnName.Contains("\") = True Or strColumnName.Contains("/") = True Then
                                strColumnName = strColumnName.Replace(".", " ")
                                strColumnName = strColumnName.Replace("\", " ")
                                strColumnName = strColumnName.Replace("/", " ")
                            End If

                            dtPerformance = New DataTable
                            If BackEndDatabase = 0 Then
                                ' Without disk names, the filter drops the disk condition, so the
                                ' average covers every row for the host and VM in the interval.
                                strTotalQuery = "Select AVG([" & key & "]) AS TEST From  " & strCounterInstanceCollectionName & _
                                " Where [Host Name] =" & Quotes(objServerhostname) & _
                                " AND [VM Name]= " & Quotes(strVMName) & _
                                " AND [Time Stamped Recorded] >= #" & dtTotalTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "# AND [Time Stamped Recorded] < #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#"

                            ElseIf BackEndDatabase = 1 Then
                                strTotalQuery = "Select AVG([" & key & "]) AS TEST From  " & strCounterInstanceCollectionName & _
                                " Where [Host Name] =" & Quotes(objServerhostname) & _
                                " AND [VM Name]= " & Quotes(strVMName) & _
                                " AND [Time Stamped Recorded] >= " & Quotes(dtTotalTime.ToString("yyyy-MM-dd HH:mm:ss")) & _
                                " AND [Time Stamped Recorded] < " & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                            strTime = dtEndDate.ToShortTimeString()
                            FillChartDataFromDB(dtPerformance, strTotalQuery, HostName)
                            If dtPerformance.Rows.Count > 0 Then
                                For Each objRowPerformance As DataRow In dtPerformance.Rows
                                    If Not IsDBNull(objRowPerformance.Item(0)) Then
                                        dblCounterValue = CDbl(objRowPerformance.Item(0))
                                        strHourofDayColumn = strStartTime & "-" & strTime
                                        If Not lstTime.Contains(strHourofDayColumn) Then
                                            lstTime.Add(strHourofDayColumn)
                                        End If
                                        ' The empty disk name here keeps these rows distinct from
                                        ' per-disk rows in the summary table.
                                        StoreHalfAnHour(objServerhostname, strVMName, strColumnName, _
                                                        dblCounterValue, "", strHourofDayColumn, _
                                                        _connectionString, strTableName, True)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' The next interval starts exactly where this one ended, so the intervals stay
                    ' contiguous with no gaps or overlap.
                    dtTotalTime = dtEndDate
                    intProgress += 1
                Next
            Next
            ' This also runs after cancellation, so it receives only the rows and labels stored up
            ' to that point.
            AggregateVMSummaryByHalfHour(lstPerformanceCollection, CounterInstance, blnIsFromVM, strReportTableName, strTableName, lstTime)
        Catch ex As Exception
            ' Errors are logged and rethrown. Rows already stored before the failure remain in the
            ' summary table.
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectVMSummaryHourofDay")
            Throw
        End Try
    End Sub
End Class
