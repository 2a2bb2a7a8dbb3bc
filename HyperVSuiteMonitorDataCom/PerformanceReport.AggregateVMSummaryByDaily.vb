Imports Hyper_V_Suite_Common.ADConnectionManager.clsConstants
Imports Pelvera.Management.Hyper_VSuite.Common
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.mGlob

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' Builds one report row per host or VM, disk and calendar day, holding each counter's daily
    ''' average from the monitor table. The row's key values are host, VM (in VM mode only), disk
    ''' and the short date. The whole table is written to strReportTableName once every collection
    ''' is done. strCompareField and strInstanceName are not read here. The return value is
    ''' Me.Valuelist, with one date-keyed entry added per non-null average.
    ''' </summary>
    Private Function AggregateVMSummaryByDaily(ByVal strMonitorName As String, ByVal strCompareField As String, ByVal strInstanceName As String, ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal lstPerformanceCollection As List(Of PerformanceCollection)) As Object
        Dim strTableName As String = ""
        Dim strSqlQry As String = ""
        ' intColIndex and dagridcounter are never reset, so they count across every collection,
        ' day and disk of one call. intColIndex counts the disk/day groups that returned at least
        ' one non-null average. dagridcounter counts the rows added, so the newest row always sits
        ' at dagridcounter - 1.
        Dim intColIndex As Integer = 0
        ' dtCollectionDate steps through the days from _startTime. Only its date part is used,
        ' through ToShortDateString.
        Dim dtCollectionDate As DateTime = _startTime
        Dim sourceDataTable As New DataTable

        Dim dtDataDateRecorded As DateTime
        Dim dtLastDateRecorded As DateTime
        Dim dtCollectedDateStde As DateTime
        Dim dataTblFullDsrc As New DataTable

        Dim noOfdays As Integer = 0
        Dim dataCollected As Boolean = False
        Dim dagridcounter As Integer = 0
        Dim strVMname As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim objColList As New List(Of String)
        Dim strTaskName As String = String.Empty
        Dim strCurrentE As String = String.Empty
        Dim strCurrentV As String = String.Empty
        Try
            ' The key columns are added first and in a fixed order, because Rows.Add further down
            ' fills columns by position. The order is Host Name, VM Name (VM mode only), Hard Disk
            ' Name, then the day label. Counter columns come after them.
            If Not dataTblFullDsrc.Columns.Contains("Host Name") Then
                dataTblFullDsrc.Columns.Add("Host Name", GetType(System.String))
            End If
            If blnIsFromVM = True Then
                If Not dataTblFullDsrc.Columns.Contains("VM Name") Then
                    dataTblFullDsrc.Columns.Add("VM Name", GetType(System.String))
                End If
            End If
            If Not dataTblFullDsrc.Columns.Contains("Hard Disk Name") Then
                dataTblFullDsrc.Columns.Add("Hard Disk Name", GetType(System.String))
            End If

            If Not dataTblFullDsrc.Columns.Contains("Summarize(By Day)") Then
                dataTblFullDsrc.Columns.Add("Summarize(By Day)", GetType(System.String))
            End If
            ' With Day as the interval, DateDiff counts calendar days between the two dates, and
            ' the week arguments have no effect. Example: a start on the 3rd and an end on the 5th
            ' give 2. Because the loop below runs 0 To noOfdays, that covers three days, with both
            ' end days included.
            noOfdays = CInt(DateDiff(DateInterval.Day, _startTime.Date, _endTime.Date, _
                                                        FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))

            Dim intCount As Integer
            intCount = noOfdays
            For Each objCollection As PerformanceCollection In lstPerformanceCollection
                ' The day cursor and the progress counter restart for each host or VM, so every
                ' collection covers the same day range.
                dtCollectionDate = _startTime
                Dim intNoOfCounters As Integer = 0
                If blnIsFromVM Then
                    strVMname = objCollection.VMName
                    strHostName = objCollection.HostName
                    strTaskName = objCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Daily summarize report for Selected VM " & Quotes(strVMname) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")
                Else
                    strHostName = objCollection.HostName
                    strTaskName = objCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Daily summarize report for Host " & Quotes(strHostName) & Space(1) & "...")
                End If
                Dim strQuery As String = ""
                ' For Access, the table name comes from the monitor name alone, and _collectorPath
                ' is recomputed for the task. For MsSql, the table name also depends on the task,
                ' and _collectorPath keeps whatever value it already had when it is passed to
                ' GetHardDiskNames.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strTableName = GetMonitorTableName(strMonitorName)
                    _collectorPath = CStr(GetListFilePath(strTaskName, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strTableName = GetMonitorTableFullName(strMonitorName, strTaskName)
                End If
                objColList = New List(Of String)
                ' The disk-name query is chosen by _isVmReport, while the later averages and row
                ' layout follow blnIsFromVM. The VM Name filter is used only when _isVmReport is
                ' set. Access takes dates between # delimiters, and MsSql takes them as quoted
                ' text, both in yyyy-MM-dd HH:mm:ss form over the whole report range.
                If _isVmReport Then
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        strQuery = "Select Distinct [Hard Disk Name]  From " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMname) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                        strQuery = "Select Distinct [Hard Disk Name]  From " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMname) & " AND [Time Stamped Recorded] >=" & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        strQuery = "Select Distinct [Hard Disk Name]  From " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                        strQuery = "Select Distinct [Hard Disk Name]  From " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Time Stamped Recorded] >=" & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If
                ' objColList starts empty for each collection and is handed to GetHardDiskNames
                ' with the distinct-disk query. The loops below treat whatever it holds as the
                ' disk names for this host or VM. An empty list sends the day loop to its no-disk
                ' branch.
                GetHardDiskNames(_collectorPath, strQuery, objColList)
                For Each strColArray1 As String In objColList
                    ' Each disk is registered once in CounterInstance, unless
                    ' checkInstanceNameDuplication reports it as already present. VM reports tag
                    ' the entry with the VM name, and host reports tag it with the host name.
                    If Not checkInstanceNameDuplication(strColArray1, strVMname, strHostName) Then
                        If _isVmReport Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strColArray1, .VMName = strVMname})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strColArray1, .HostName = strHostName})
                        End If
                    End If
                Next
                ' The bar maximum is noOfdays, while the loop runs noOfdays + 1 times. SetProgress
                ' is called at the start of each day with the count of days already finished.
                objProcessingDlg.SetMaxProgressBarValue(intCount)
                For intDay As Integer = 0 To noOfdays
                    ' The day window runs from 00:00:00 to 23:59:59 of the cursor date. It is
                    ' built by adding text to the short date and parsing it back, so it relies on
                    ' the current culture reading its own short date format. dtDataDateRecorded
                    ' holds the next day, which becomes the cursor at the end of the pass.
                    strCurrentE = String.Concat(dtCollectionDate.ToShortDateString, " 00:00:00")
                    strCurrentV = String.Concat(dtCollectionDate.ToShortDateString, " 23:59:59")
                    dtLastDateRecorded = DateTime.Parse(strCurrentE)
                    dtCollectedDateStde = DateTime.Parse(strCurrentV)
                    dtDataDateRecorded = dtCollectionDate.AddDays(1)
                    dataCollected = False
                    objProcessingDlg.SetProgress(intNoOfCounters, intCount)
                    If objColList.Count > 0 Then
                        For Each strColArray As String In objColList

                            ' dataCollected is cleared for each disk, so each disk on a given day
                            ' can start its own row.
                            dataCollected = False
                            For Each strcounterName As String In Counters.Keys
                                ' The counter key is turned into two forms. strcounterName drops
                                ' dots and is the column averaged in the monitor table.
                                ' strcounterName1 turns ".", "\" and "/" into spaces and is the
                                ' report column. Example: "Avg. Disk sec/Read" is averaged as "Avg
                                ' Disk sec/Read" and reported under "Avg  Disk sec Read".
                                Dim strcounterName1 As String = strcounterName
                                If strcounterName.Contains(".") Then
                                    strcounterName = strcounterName.Replace(".", "")
                                End If

                                If strcounterName1.Contains(".") Or strcounterName1.Contains("\") Or strcounterName1.Contains("/") Then
                                    strcounterName1 = strcounterName1.Replace("\", " ")
                                    strcounterName1 = strcounterName1.Replace(".", " ")
                                    strcounterName1 = strcounterName1.Replace("/", " ")
                                End If
                                ' A counter column is created the first time its report name is
                                ' seen, typed Double, after the key columns.
                                If Not dataTblFullDsrc.Columns.Contains(strcounterName1) Then
                                    dataTblFullDsrc.Columns.Add(strcounterName1, GetType(System.Double))
                                End If
                                ' A new DataTable for each query keeps rows from the previous
                                ' counter out of this result.
                                sourceDataTable = New DataTable
                                ' The filters are host, VM (VM mode only), disk and the day
                                ' window. Values are joined into the SQL text through Quotes, and
                                ' the counter and table names are placed in brackets or used as
                                ' given.
                                If blnIsFromVM Then
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        strSqlQry = "Select AVG([" & strcounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMname) & " AND [Hard Disk Name] =" & Quotes(strColArray) & " AND [Time Stamped Recorded] >= #" & dtLastDateRecorded.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtCollectedDateStde.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        strSqlQry = "Select AVG([" & strcounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMname) & " AND [Hard Disk Name] =" & Quotes(strColArray) & " AND [Time Stamped Recorded] >= " & Quotes(dtLastDateRecorded.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(dtCollectedDateStde.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        strSqlQry = "Select AVG([" & strcounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Hard Disk Name] =" & Quotes(strColArray) & " AND [Time Stamped Recorded] >= #" & dtLastDateRecorded.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtCollectedDateStde.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        strSqlQry = "Select AVG([" & strcounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Hard Disk Name] =" & Quotes(strColArray) & " AND [Time Stamped Recorded] >= " & Quotes(dtLastDateRecorded.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(dtCollectedDateStde.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If
                                FillChartDataFromDB(sourceDataTable, strSqlQry, strHostName)

                                ' AVG without GROUP BY gives one row, which is NULL when no
                                ' reading matches. A NULL average adds neither a report value nor
                                ' a Valuelist entry, and a disk/day where every counter is NULL
                                ' leaves no row.
                                If sourceDataTable.Rows.Count > 0 Then
                                    For Each dr As DataRow In sourceDataTable.Rows
                                        If Not IsDBNull(dr(0)) Then
                                            ' intColIndex rises on the first non-null average of
                                            ' this disk/day. When that puts it past dagridcounter,
                                            ' a new row is started. Later counters of the same
                                            ' group find intColIndex equal to dagridcounter and
                                            ' write into the newest row. Example: disk C, day 1,
                                            ' counters A and B gives row 0 from A, and B is filled
                                            ' into row 0. Disk D then makes intColIndex 2, which
                                            ' exceeds 1, so row 1 is added.
                                            If dataCollected = False Then
                                                intColIndex = intColIndex + 1
                                                dataCollected = True
                                            End If
                                            Dim decCounterValue As Double = CDbl(dr(0))
                                            Dim strDateRecorded As String = dtCollectionDate.ToShortDateString
                                            ' The Valuelist key is the short date text, so a day
                                            ' with several disks and counters adds several entries
                                            ' under the same key.
                                            Me.Valuelist.Add(New KeyValuePair(Of String, Double)(strDateRecorded, decCounterValue))
                                            If intColIndex <= dagridcounter Then
                                                dataTblFullDsrc.Rows(dagridcounter - 1).Item(strcounterName1) = decCounterValue
                                            Else
                                                If blnIsFromVM Then
                                                    ' Rows.Add sets the key values by position, so the
                                                    ' VM name is passed only when the VM Name column
                                                    ' exists. The returned row then gets this counter's
                                                    ' value in its own column.
                                                    dataTblFullDsrc.Rows.Add(strHostName, strVMname, strColArray, strDateRecorded).Item(strcounterName1) = decCounterValue
                                                Else
                                                    dataTblFullDsrc.Rows.Add(strHostName, strColArray, strDateRecorded).Item(strcounterName1) = decCounterValue
                                                End If
                                                dagridcounter = dagridcounter + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        ' With no disk names, each counter is averaged over the whole day without
                        ' a disk filter. The VM Name filter is always applied here, even in host
                        ' mode, where strVMname is still String.Empty. dataCollected is cleared
                        ' only once per day in this branch, so all counters of the day share one
                        ' row.
                        For Each strcounterName As String In Counters.Keys

                            Dim strcounterName1 As String = strcounterName
                            If strcounterName.Contains(".") Then
                                strcounterName = strcounterName.Replace(".", "")
                            End If
                            If strcounterName1.Contains(".") Or strcounterName1.Contains("\") Or strcounterName1.Contains("/") Then
                                strcounterName1 = strcounterName1.Replace("\", " ")
                                strcounterName1 = strcounterName1.Replace(".", " ")
                                strcounterName1 = strcounterName1.Replace("/", " ")
                            End If

                            If Not dataTblFullDsrc.Columns.Contains(strcounterName1) Then
                                dataTblFullDsrc.Columns.Add(strcounterName1, GetType(System.Double))
                            End If
                            sourceDataTable = New DataTable
                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                strSqlQry = "Select AVG([" & strcounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMname) & " AND [Time Stamped Recorded] >= #" & dtLastDateRecorded.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtCollectedDateStde.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                strSqlQry = "Select AVG([" & strcounterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMname) & " AND [Time Stamped Recorded] >= " & Quotes(dtLastDateRecorded.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(dtCollectedDateStde.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                            ' The result is read by the same row rules as the disk branch, with an
                            ' empty string in the Hard Disk Name column.
                            FillChartDataFromDB(sourceDataTable, strSqlQry, strHostName)


                            If sourceDataTable.Rows.Count > 0 Then

                                For Each dr As DataRow In sourceDataTable.Rows
                                    If Not IsDBNull(dr(0)) Then
                                        If dataCollected = False Then
                                            intColIndex = intColIndex + 1
                                            dataCollected = True
                                        End If
                                        Dim decCounterValue As Double = CDbl(dr(0))
                                        Dim strDateRecorded As String = dtCollectionDate.ToShortDateString
                                        Me.Valuelist.Add(New KeyValuePair(Of String, Double)(strDateRecorded, decCounterValue))
                                        If intColIndex <= dagridcounter Then
                                            dataTblFullDsrc.Rows(dagridcounter - 1).Item(strcounterName1) = decCounterValue
                                        Else
                                            If blnIsFromVM Then
                                                dataTblFullDsrc.Rows.Add(strHostName, strVMname, "", strDateRecorded).Item(strcounterName1) = decCounterValue
                                            Else
                                                dataTblFullDsrc.Rows.Add(strHostName, "", strDateRecorded).Item(strcounterName1) = decCounterValue
                                            End If
                                            dagridcounter = dagridcounter + 1
                                        End If

                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' The cursor moves to the next day, keeping the time of day from _startTime.
                    dtCollectionDate = dtDataDateRecorded
                    intNoOfCounters += 1
                Next
            Next

            ' The report table is written only after every collection and day has finished. An
            ' exception at any earlier step skips the write.
            FillDataTableInDB(dataTblFullDsrc, _connectionString, strReportTableName)
        Catch ex As Exception
            ' The error is logged under this method's name and then rethrown, so the caller sees
            ' the original exception and no report table is written.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateVMSummaryByDaily")
            Throw
        End Try

        ' Valuelist is a member that this method appends to and never clears. It therefore also
        ' holds any entries added before the call.
        Return Valuelist
    End Function
End Class
