Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' Builds the hour-of-day performance table: it widens the report window to whole hours and
    ''' creates a result table with one column per counter. For each collection, it looks up the
    ''' distinct instance names, then walks the window one hour at a time. For each slot it averages
    ''' every counter per instance and stores one value per counter, instance and hour. Last, it
    ''' hands the collected instances and hour labels to AggregateByHourOfDay.
    ''' </summary>
    Private Sub CollectHourOfDay(strReportTableName As String, strMonitorName As String, blnIsFromVM As Boolean, lstPerformanceCollection As List(Of PerformanceCollection))

        Dim strDataTableName As String = ""
        Dim strCollectionCommand As String = ""

        Dim cmdCommand1 As Object = Nothing
        Dim cmdCommand2 As Object = Nothing


        Dim blnProcess As Boolean = False
        Dim blnVMSelected As Boolean = False

        Dim strExcludeWorkloads As String = String.Empty

        Dim dtCollection As New DataTable


        Dim lngRows As Integer = 0

        Dim strStartTime As String = ""

        Dim strColumns As String = ""

        Dim strTableName As String = ""
        Dim strEndTime As String = ""

        Dim iCount As Integer = 0
        Dim blnSOFS As Boolean = False
        Dim strHostName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim strTaskName As String = String.Empty
        Dim lstHours As List(Of String) = New List(Of String)

        Try

            ' Rounds _startTime down to the start of its hour, so 10:25 becomes 10:00; seconds are
            ' not touched.
            Dim intMinute As Integer = _startTime.Minute

            _startTime = _startTime.AddMinutes(-intMinute)

            intMinute = _endTime.Minute

            ' Rounds _endTime up to the next hour: 13:10 gives (60 - 10) Mod 60 = 50 and becomes
            ' 14:00, while 13:00 gives 0 and stays as it is.
            intMinute = (60 - intMinute) Mod 60
            _endTime = _endTime.AddMinutes(intMinute)

            ' Number of one-hour slots in the rounded window, so 10:00 to 14:00 gives 4; when
            ' start and end match after rounding this is 0 and the hour loop below never runs.
            lngRows = DateDiff(DateInterval.Hour, _startTime, _endTime)

            Dim dblCollectionStartTime As DateTime = _startTime
            ' The slot count also serves as the progress bar maximum for each collection.
            Dim iMax As Integer = lngRows
            ' Builds the column list from the counter names; backslash, dot and slash each become
            ' a space, so "Processor.Time" becomes the column [Processor Time].
            For Each ctrName As String In Counters.Keys
                If (ctrName.Contains("\") Or ctrName.Contains(".") Or ctrName.Contains("/")) Then
                    ctrName = ctrName.Replace("\", " ")
                    ctrName = ctrName.Replace(".", " ")
                    ctrName = ctrName.Replace("/", " ")
                End If
                ' BackEndDatabase 0 gets Access-style types (Double, Text) and 1 gets SQL Server
                ' types (Float, nvarchar); any other value adds no columns and leaves strTableName
                ' empty.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strColumns = strColumns + "[" + ctrName + "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strColumns = strColumns + "[" + ctrName + "] Float,"
                End If
            Next

            If ADConnectionManager.BackEndDatabase = 0 Then

                strTableName = "tblPerformanceDayofHour"
                ' VM-sourced reports get an extra [VM Name] column; both layouts end with
                ' [HourDay], which holds the slot label.
                If blnIsFromVM Then
                    strColumns = strColumns & "[Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[HourDay] Text(255)"
                Else
                    strColumns = strColumns & "[Host Name] Text(255),[Instance Name] Text(255),[HourDay] Text(255)"
                End If
                CreateTableForMdb(_connectionString, strTableName, strColumns)


            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                ' On SQL Server the table name is the result of GetSQLTablesName followed by the
                ' fixed name.
                strTableName = ADConnectionManager.GetSQLTablesName() & "tblPerformanceDayofHour"
                If blnIsFromVM Then
                    strColumns = strColumns & "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[HourDay] nvarchar(255)"
                Else
                    strColumns = strColumns & "[Host Name] nvarchar(255),[Instance Name] nvarchar(255),[HourDay] nvarchar(255)"
                End If
                CreateTableForSql(_connectionString, strTableName, strColumns)
            End If

            For Each prdCollection As PerformanceCollection In lstPerformanceCollection

                ' Cancelling stops the remaining collections, but control still falls through to
                ' AggregateByHourOfDay with whatever was stored so far.
                If mblnReportCollectionCanceled Then Exit For

                ' Resets the hour cursor so each collection walks the same rounded window from its
                ' start.
                dblCollectionStartTime = _startTime
                Dim iTtimeTakingMinute As Integer = 0

                ' strVMName is only assigned here; in host mode it keeps its initial empty value
                ' and is passed that way to the duplicate check and the store calls.
                If (blnIsFromVM) Then
                    strVMName = prdCollection.VMName
                    strHostName = prdCollection.HostName
                    strTaskName = prdCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Hour of Day Report for Selected VM " & Quotes(strVMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")
                Else
                    strHostName = prdCollection.HostName
                    strTaskName = prdCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Hour of Day Report for Selected Host " & Quotes(strHostName) & Space(1) & "...")
                End If
                objProcessingDlg.SetMaxProgressBarValue(iMax)
                Dim strDailyInstanceCondition As String = ""
                ' With back end 0 the data table name comes from the monitor alone and
                ' _collectorPath is re-pointed at the task's DataCollector list file; with back
                ' end 1 the table name includes the task, and _collectorPath keeps whatever value
                ' it already had.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strDataTableName = GetMonitorTableName(strMonitorName)

                    _collectorPath = CStr(GetListFilePath(strTaskName, "DataCollector", mGlob.CurrentPath("", True)))


                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strDataTableName = GetMonitorTableFullName(strMonitorName, strTaskName)
                End If
                Dim dvcCollection As List(Of String) = New List(Of String)
                ' _isVmReport, not blnIsFromVM, picks the instance query: host reports filter on
                ' the selected counter category, VM reports filter on the VM name.
                If (Not _isVmReport) Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' Access dates are wrapped in # delimiters, while the SQL Server form
                        ' quotes them as strings; both bound the whole window inclusively at both
                        ' ends.
                        strDailyInstanceCondition = "Select Distinct [Instance Name]  From " & strDataTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Counter Category]= " & Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        strDailyInstanceCondition = "Select Distinct [Instance Name]  From " & strDataTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Counter Category]= " & Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        strDailyInstanceCondition = "Select Distinct [Instance Name]  From " & strDataTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        strDailyInstanceCondition = "Select Distinct [Instance Name]  From " & strDataTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Time Stamped Recorded] >= " & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If


                ' Fills dvcCollection with the distinct instance names found in the window; the
                ' list decides which branch the hour loop takes.
                GetInstanceNames(_collectorPath, strDailyInstanceCondition, dvcCollection)

                ' Each instance not already recorded is added to the shared CounterInstance list,
                ' keyed with the VM name for VM reports or the host name for host reports;
                ' AggregateByHourOfDay receives this list later.
                For Each VMinstrow As String In dvcCollection
                    If Not (checkInstanceNameDuplication(VMinstrow, strVMName, strHostName)) Then
                        If (_isVmReport) Then
                            CounterInstance.Add(New CounterInstance() With {.InstanceName = VMinstrow, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New CounterInstance() With {.InstanceName = VMinstrow, .HostName = strHostName})
                        End If

                    End If
                Next
                For hourCount As Integer = 1 To lngRows
                    If mblnReportCollectionCanceled Then Exit For
                    ' The slot label uses the short time format of the current culture, for
                    ' example "10:00 AM" under en-US.
                    strStartTime = dblCollectionStartTime.ToShortTimeString()
                    Dim dblEndTime1 As DateTime = dblCollectionStartTime.AddHours(1)
                    ' iTtimeTakingMinute counts completed hour slots, not minutes, so progress
                    ' runs from 0 up to iMax.
                    objProcessingDlg.SetProgress(iTtimeTakingMinute, iMax)
                    ' When no instances were found, each counter is averaged once per hour with an
                    ' instance filter built from an empty string instead of once per instance.
                    If dvcCollection.Count > 0 Then


                        ' dateValue holds an instance name from dvcCollection.
                        For Each dateValue As String In dvcCollection

                            For Each counterName As String In Counters.Keys

                                ' Two forms of the counter name are kept: counterName drops dots
                                ' to match the source column, while OriginalCounterName turns
                                ' dots, backslashes and slashes into spaces to match the result
                                ' column created above.
                                Dim OriginalCounterName As String = counterName
                                If (counterName.Contains(".")) Then
                                    counterName = counterName.Replace(".", "")
                                End If
                                If (OriginalCounterName.Contains(".") = True Or OriginalCounterName.Contains("\") Or OriginalCounterName.Contains("/")) Then
                                    OriginalCounterName = OriginalCounterName.Replace(".", " ")
                                    OriginalCounterName = OriginalCounterName.Replace("\", " ")
                                    OriginalCounterName = OriginalCounterName.Replace("/", " ")
                                End If

                                ' A new table for each query, so rows from the previous counter or
                                ' instance are not read again.
                                dtCollection = New DataTable
                                If blnIsFromVM = True Then
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        ' The slot is half-open, start inclusive and end
                                        ' exclusive, so a sample stamped exactly on the hour falls
                                        ' into only one slot.
                                        strCollectionCommand = "Select AVG([" & counterName & "]) AS TEST From  " & strDataTableName & "  Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Instance Name] =" & Quotes(dateValue) & " AND [Time Stamped Recorded] >= #" & dblCollectionStartTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dblEndTime1.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        strCollectionCommand = "Select AVG([" & counterName & "]) AS TEST From  " & strDataTableName & "  Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Instance Name] =" & Quotes(dateValue) & " AND [Time Stamped Recorded] >= " & Quotes(dblCollectionStartTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(dblEndTime1.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If


                                Else

                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        strCollectionCommand = "Select AVG([" & counterName & "]) AS TEST From  " & strDataTableName & "  Where [Host Name] =" & Quotes(strHostName) & " AND [Instance Name] =" & Quotes(dateValue) & " AND [Time Stamped Recorded] >= #" & dblCollectionStartTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dblEndTime1.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        strCollectionCommand = "Select AVG([" & counterName & "]) AS TEST From  " & strDataTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Instance Name] =" & Quotes(dateValue) & " AND [Time Stamped Recorded] >= " & Quotes(dblCollectionStartTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(dblEndTime1.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If

                                strEndTime = dblEndTime1.ToShortTimeString()

                                ' Runs the AVG query and fills dtCollection; Me.HostName is passed
                                ' here, not the collection's host name.
                                FillChartDataFromDB(dtCollection, strCollectionCommand, Me.HostName)

                                If (dtCollection.Rows.Count > 0) Then

                                    For Each c As DataRow In dtCollection.Rows
                                        ' AVG returns NULL when no samples fall in the slot, so
                                        ' empty hours store nothing.
                                        If Not IsDBNull(c.Item(0)) Then
                                            Dim dblValue As Double = c.Item(0)
                                            ' The display label joins both ends of the slot, for
                                            ' example "10:00 AM-11:00 AM", and becomes the HourDay
                                            ' value.
                                            Dim strDisplayName = strStartTime & "-" & strEndTime

                                            ' lstHours keeps each label once, in the order first
                                            ' seen, and it is shared across all collections and
                                            ' counters.
                                            If (Not lstHours.Contains(strDisplayName)) Then
                                                lstHours.Add(strDisplayName)
                                            End If

                                            ' Stores one averaged value for this host, VM,
                                            ' counter, instance and hour into strTableName.
                                            StoreHourDayPropertiesIntoDB(strHostName, strVMName, OriginalCounterName, dblValue, dateValue, strDisplayName, _connectionString, strTableName, False)
                                        End If
                                    Next
                                End If


                            Next
                        Next

                    Else
                        ' Repeats the per-counter averaging for the no-instance case, with the
                        ' same name handling, half-open slot and NULL skipping as the branch
                        ' above.
                        For Each counterName As String In Counters.Keys

                            Dim OriginalCounterName As String = counterName
                            If (counterName.Contains(".")) Then
                                counterName = counterName.Replace(".", "")
                            End If
                            If (OriginalCounterName.Contains(".") = True Or OriginalCounterName.Contains("\") Or OriginalCounterName.Contains("/")) Then
                                OriginalCounterName = OriginalCounterName.Replace(".", " ")
                                OriginalCounterName = OriginalCounterName.Replace("\", " ")
                                OriginalCounterName = OriginalCounterName.Replace("/", " ")
                            End If
                            dtCollection = New DataTable

                            If blnIsFromVM = True Then
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    ' The instance filter here uses Quotes applied to an empty
                                    ' string instead of a found instance name.
                                    strCollectionCommand = "Select AVG([" & counterName & "]) AS TEST From " & strDataTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Instance Name] =" & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & dblCollectionStartTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dblEndTime1.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    strCollectionCommand = "Select AVG([" & counterName & "]) AS TEST From  " & strDataTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Instance Name] =" & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & Quotes(dblCollectionStartTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(dblEndTime1.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    strCollectionCommand = "Select AVG([" & counterName & "]) AS TEST From  " & strDataTableName & "  Where [Host Name] =" & Quotes(strHostName) & " AND [Instance Name] =" & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & dblCollectionStartTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dblEndTime1.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    strCollectionCommand = "Select AVG([" & counterName & "]) AS TEST From  " & strDataTableName & "  Where [Host Name] =" & Quotes(strHostName) & " AND [Instance Name] =" & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & Quotes(dblCollectionStartTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(dblEndTime1.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            End If


                            strEndTime = dblEndTime1.ToShortTimeString()

                            FillChartDataFromDB(dtCollection, strCollectionCommand, Me.HostName)

                            If (dtCollection.Rows.Count > 0) Then

                                For Each c As DataRow In dtCollection.Rows
                                    If Not IsDBNull(c.Item(0)) Then
                                        Dim dblValue As Double = c.Item(0)
                                        Dim strDisplayName = strStartTime & "-" & strEndTime

                                        If (Not lstHours.Contains(strDisplayName)) Then
                                            lstHours.Add(strDisplayName)
                                        End If

                                        ' Stored with an empty instance name, matching the
                                        ' instance filter used in this branch.
                                        StoreHourDayPropertiesIntoDB(strHostName, strVMName, OriginalCounterName, dblValue, "", strDisplayName, _connectionString, strTableName, False)
                                    End If
                                Next
                            End If

                        Next
                    End If

                    ' Moves to the next slot; dblEndTime1 is exactly one hour after the previous
                    ' start, so slots never overlap or leave gaps.
                    dblCollectionStartTime = dblEndTime1
                    iTtimeTakingMinute += 1
                Next
            Next
            ' Runs once after every collection has been processed or the run was cancelled,
            ' turning the per-hour rows in strTableName into the final report table.
            AggregateByHourOfDay(lstPerformanceCollection, CounterInstance, blnIsFromVM, strReportTableName, strTableName, lstHours)
        Catch ex As Exception

            ' Logs the error number and message, then rethrows with Throw so the caller still sees
            ' the original exception and stack trace.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectHourofDay")
            Throw

        End Try

    End Sub
End Class
