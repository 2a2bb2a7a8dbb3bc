Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Builds a per-day average table for each VM and disk over the report range, then hands it to
    ''' AggregateDayOfWeekSummary. It first recreates the destination table from SelectedCounters.
    ''' Then, for every entry in lstPerformanceCollection, it reads the distinct disk names, walks
    ''' the range one calendar day at a time and stores one average per counter, disk and day.
    ''' SelectedCounters is enumerated late-bound, so each item needs a Key holding the counter
    ''' name.
    ''' </summary>
    Private Sub CollectVMSummaryDayofWeekReport(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean, ByVal SelectedCounters As Object, ByVal lstPerformanceCollection As List(Of PerformanceCollection))
        Dim strValueQuery As String = ""
        Dim strCreateQueryCount As String = ""
        Dim strFullQuery As String = ""
        Dim dtTable As New DataTable
        Dim strTableName As String = ""
        Dim strNewTableName As String = ""
        Try
            Dim objCounterInstance As New List(Of String)
            Dim nameValue As String = String.Empty
            Dim HostName As String = String.Empty
            Dim VMName As String = String.Empty
            ' Each counter key becomes one numeric column of the new table. The trailing comma
            ' left after the last counter is what lets the fixed text columns be appended below.
            For Each Obj As Object In SelectedCounters

                Dim strColName As String = Obj.Key
                ' Backslashes, dots and slashes become spaces, so "Disk.Reads/sec" gives the
                ' column "Disk Reads sec". The day loop applies the same rule to strColName1 so
                ' values are stored under these names.
                If strColName.Contains("\") Or strColName.Contains(".") Or strColName.Contains("/") Then
                    strColName = strColName.Replace("\", " ")
                    strColName = strColName.Replace(".", " ")
                    strColName = strColName.Replace("/", " ")

                End If

                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strCreateQueryCount = String.Concat(strCreateQueryCount, "[", strColName, "]", " Double,")
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strCreateQueryCount = String.Concat(strCreateQueryCount, "[", strColName, "]", " Float,")

                End If

            Next

            ' If BackEndDatabase matches neither value, no table is created and strNewTableName
            ' stays empty.
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                strNewTableName = "tblPerformanceDayofWeek"

                strCreateQueryCount = String.Concat(strCreateQueryCount, "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[WeekDay] Text(255)")

                ' CreateTableForMdb, like CreateTableForSql below, drops an existing table of this
                ' name first, so every run starts from an empty day-of-week table.
                CreateTableForMdb(_connectionString, strNewTableName, strCreateQueryCount)
            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                strNewTableName = ADConnectionManager.GetSQLTablesName & "tblPerformanceDayofWeek"
                strCreateQueryCount = String.Concat(strCreateQueryCount, "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[WeekDay] nvarchar(255)")

                CreateTableForSql(_connectionString, strNewTableName, strCreateQueryCount)
            End If

            ' Counts whole days between start and end. The loop below runs from 0 to this value
            ' inclusive, so a range from the 1st to the 3rd gives 2 here and three daily passes.
            Dim intSetProgress As Integer = CInt(DateDiff(DateInterval.Day, _startTime, _endTime))
            Dim dnt As Integer = intSetProgress
            Dim loopvalue As Integer
            For Each objHyperV In lstPerformanceCollection
                ' Cancel is checked before each VM and again before each day. A cancel still falls
                ' through to the aggregation call after the loops.
                If mblnReportCollectionCanceled = True Then
                    Exit For
                End If
                ' Each VM restarts at _startTime with zero progress, so the progress bar is reset
                ' per VM rather than spanning the whole list.
                Dim startdate As Date = _startTime
                Dim intProgress As Integer = 0
                VMName = objHyperV.VMName
                HostName = objHyperV.HostName
                nameValue = objHyperV.TaskName
                objProcessingDlg.SetReportDescription("Collecting Day of week summarize report for VM " + Quotes(VMName) + Space(1) + "in" + Space(1) + Quotes(HostName) + "...")
                strFullQuery = ""
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strTableName = GetMonitorTableName(strMonitorName)
                    ' For Access, _collectorPath must be set here, before GetHardDiskNames and
                    ' FillChartDataFromDB, because the Access branch of FillChartDataFromDB reads
                    ' it instead of its path argument. The file name is built from TaskName, e.g.
                    ' "HOST1_HyperVCollector.lst".
                    _collectorPath = CStr(GetListFilePath(nameValue, "DataCollector", CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strTableName = GetMonitorTableFullName(strMonitorName, nameValue)
                End If

                ' A fresh list is needed per VM, since GetHardDiskNames appends to whatever list
                ' it is given.
                objCounterInstance = New List(Of String)
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    ' Access takes date literals between # signs, while SQL Server takes them as
                    ' quoted strings. Both format the bounds as yyyy-MM-dd HH:mm:ss.
                    strFullQuery = "Select Distinct [Hard Disk Name]  From " & strTableName & " Where [Host Name] =" & Quotes(HostName) & " AND [VM Name]= " & Quotes(VMName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strFullQuery = "Select Distinct [Hard Disk Name]  From " & strTableName & " Where [Host Name] =" & Quotes(HostName) & " AND [VM Name]= " & Quotes(VMName) & " AND [Time Stamped Recorded] >= " & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & "AND [Time Stamped Recorded] <= " & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If

                GetHardDiskNames(_collectorPath, strFullQuery, objCounterInstance)

                ' The shared CounterInstance list collects disks across all VMs. It is keyed by VM
                ' name for VM reports and by host name otherwise, so a disk seen twice under the
                ' same key is added once.
                For Each instance In objCounterInstance
                    If Not checkInstanceNameDuplication(instance, VMName, HostName) Then
                        If _isVmReport Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = instance, .VMName = VMName})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = instance, .HostName = HostName})
                        End If
                    End If
                Next

                objProcessingDlg.SetMaxProgressBarValue(dnt)

                For loopvalue = 0 To intSetProgress

                    If mblnReportCollectionCanceled = True Then Exit For
                    ' Day bounds are made by formatting the date and parsing it back, giving a
                    ' window from midnight to 23:59:59 of startdate.
                    Dim strstartdate As String = startdate.ToShortDateString() + " 00:00:00"
                    Dim strenddate As String = startdate.ToShortDateString() + " 23:59:59"
                    Dim sqlStartdate As Date = DateTime.Parse(strstartdate)
                    Dim sqlEnddate As Date = DateTime.Parse(strenddate)
                    Dim preDate As Date = startdate.AddDays(1)
                    objProcessingDlg.SetProgress(intProgress, dnt)
                    ' With disks, one average is taken per disk, counter and day. With none, the
                    ' else branch averages over all of the VM's rows and stores an empty disk
                    ' name.
                    If objCounterInstance.Count > 0 Then
                        For Each InstanceName In objCounterInstance
                            For Each obj In SelectedCounters
                                Dim strColName As String = obj.Key
                                Dim strColName1 As String = strColName

                                ' strColName only loses its dots and addresses the source column,
                                ' while strColName1 gets the full replacement used when the table
                                ' was created. For "Disk.Reads/sec", the query reads
                                ' "DiskReads/sec" and the value is stored under "Disk Reads sec".
                                If strColName.Contains(".") Then
                                    strColName = strColName.Replace(".", "")
                                End If
                                If strColName1.Contains(".") Or strColName1.Contains("\") Or strColName1.Contains("/") Then
                                    strColName1 = strColName1.Replace(".", " ")
                                    strColName1 = strColName1.Replace("\", " ")
                                    strColName1 = strColName1.Replace("/", " ")
                                End If

                                dtTable = New DataTable

                                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                    strValueQuery = "Select AVG([" & strColName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(HostName) & " AND [VM Name]= " & Quotes(VMName) & " AND [Hard Disk Name] =" & Quotes(InstanceName) & " AND [Time Stamped Recorded] >= #" & sqlStartdate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & sqlEnddate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                    strValueQuery = "Select AVG([" & strColName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(HostName) & " AND [VM Name]= " & Quotes(VMName) & " AND [Hard Disk Name] =" & Quotes(InstanceName) & " AND [Time Stamped Recorded] >= " & Quotes(sqlStartdate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(sqlEnddate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                                ' FillChartDataFromDB replaces dtTable with a new table. On error
                                ' it logs and leaves the empty table made above, so the row count
                                ' check skips that counter.
                                FillChartDataFromDB(dtTable, strValueQuery, HostName)
                                If dtTable.Rows.Count > 0 Then
                                    For Each rowdtTable As DataRow In dtTable.Rows
                                        ' AVG without GROUP BY returns one row even when no
                                        ' samples fall in the day, with NULL as the value. The
                                        ' DBNull check is what skips such days.
                                        If Not IsDBNull(rowdtTable.Item(0)) Then
                                            Dim doubCounterValue = CType(rowdtTable.Item(0), Double)
                                            ' The day name comes from the loop date (0 gives
                                            ' "Sunday"), so every Monday in the range gets the
                                            ' same WeekDay text.
                                            Dim strDayOfWeek As String = DayOfWeek(startdate.DayOfWeek)
                                            StoreDayOfWeek(HostName, VMName, strColName1, doubCounterValue, InstanceName, strDayOfWeek, _connectionString, strNewTableName, True)
                                        End If
                                    Next
                                End If

                            Next

                        Next
                    Else
                        For Each obj In SelectedCounters
                            Dim strColName As String = obj.Key
                            Dim strColName1 As String = strColName

                            If strColName.Contains(".") Then
                                strColName = strColName.Replace(".", "")
                            End If
                            If strColName1.Contains(".") Or strColName1.Contains("\") Or strColName1.Contains("/") Then
                                strColName1 = strColName1.Replace(".", " ")
                                strColName1 = strColName1.Replace("\", " ")
                                strColName1 = strColName1.Replace("/", " ")
                            End If

                            dtTable = New DataTable

                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                strValueQuery = "Select AVG([" & strColName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(HostName) & " AND [VM Name]= " & Quotes(VMName) & " AND [Time Stamped Recorded] >= #" & sqlStartdate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & sqlEnddate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                strValueQuery = "Select AVG([" & strColName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(HostName) & " AND [VM Name]= " & Quotes(VMName) & " AND [Time Stamped Recorded] >= " & Quotes(sqlStartdate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(sqlEnddate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                            FillChartDataFromDB(dtTable, strValueQuery, HostName)

                            If dtTable.Rows.Count > 0 Then
                                For Each rowdtTable As DataRow In dtTable.Rows
                                    If Not IsDBNull(rowdtTable.Item(0)) Then
                                        Dim doubCounterValue = CType(rowdtTable.Item(0), Double)
                                        Dim strDayOfWeek As String = DayOfWeek(startdate.DayOfWeek)
                                        ' Stores the value as in the disk branch but with an empty
                                        ' disk name, since no disk rows were found for this VM.
                                        StoreDayOfWeek(HostName, VMName, strColName1, doubCounterValue, "", strDayOfWeek, _connectionString, strNewTableName, True)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' preDate was taken before the inner loops, so the next pass starts exactly
                    ' one day later.
                    intProgress += 1
                    startdate = preDate
                Next
            Next
            ' Runs after all VMs, or as soon as a cancel breaks the loops. It receives the shared
            ' CounterInstance list and the name of the table filled above.
            AggregateDayOfWeekSummary(lstPerformanceCollection, CounterInstance, SelectedCounters, blnIsFromVM, strReportTableName, strNewTableName)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectVMSummaryDayofWeekReport")
            ' Unlike the helpers it calls, this method rethrows after logging, so the caller sees
            ' the failure.
            Throw
        End Try
    End Sub

End Class
