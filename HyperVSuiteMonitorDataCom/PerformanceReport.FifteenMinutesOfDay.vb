Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Chooses how distinct instances are looked up. When True the instance query filters by VM
    ''' name; otherwise it filters by the selected counter category.
    ''' </summary>
    Private _isVmReport As Boolean
    ''' <summary>
    ''' Lower bound of the report window. The collector truncates it in place to the start of its
    ''' hour, so later code in the class sees the aligned value.
    ''' </summary>
    Private _startTime As DateTime
    ''' <summary>
    ''' Upper bound of the report window. The collector rounds it in place up to the next whole hour
    ''' unless it already sits on one.
    ''' </summary>
    Private _endTime As DateTime
    ''' <summary>
    ''' Connection string of the database that receives the created report table and every stored
    ''' interval average.
    ''' </summary>
    Private _connectionString As String
    ''' <summary>
    ''' Path handed to GetInstanceNames. It is only reassigned on the Access back end, from the
    ''' task's DataCollector list path; otherwise it keeps whatever value it already holds.
    ''' </summary>
    Private _collectorPath As String

#Region "Iternal "

    ''' <summary>
    ''' Builds the per-15-minute report. It creates the output table with one numeric column per
    ''' counter. Then, for every host or VM in the list, it averages each counter per instance over
    ''' consecutive 15-minute slots of the aligned window and stores each non-null average. Finally
    ''' it hands the collected instances and slot labels to AggregateByFifteenMinutesOfDay.
    ''' Cancellation is checked per collection and per slot, and any exception is logged and
    ''' rethrown.
    ''' </summary>
    Private Sub CollectFifteenMinutesofDay(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean, ByVal lstPerformanceCollection As List(Of PerformanceCollection))
        Dim strdbtable As String = ""
        Dim objDatatable As New DataTable
        Dim dsThValues As DateTime
        Dim intHourDiff As Integer = 0
        Dim strSelectCommand As String = ""
        Dim strremaininghours As String = ""
        Dim hDifference As String = ""
        Dim strColumnNames As String = ""
        Dim strSqlTable As String = ""
        Dim strTaskName As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim colReportDet As List(Of String) = Nothing
        ' Despite its name, this list gathers the distinct slot labels (start-end times) in
        ' first-seen order for the aggregation step.
        Dim colInstanceName As New List(Of String)
        Try
            ' Drop the minutes from the start, so 10:20 becomes 10:00; seconds are left as they
            ' are.
            Dim intRemaingMinutes As Integer = _startTime.Minute
            _startTime = _startTime.AddMinutes(-intRemaingMinutes)
            intRemaingMinutes = _endTime.Minute
            ' Minutes needed to reach the next hour. Mod 60 turns an end already on the hour into
            ' 0 instead of 60. Example: end 12:40 gives (60-40) Mod 60 = 20, so the end becomes
            ' 13:00; end 13:00 gives 0 and stays.
            intRemaingMinutes = (60 - intRemaingMinutes) Mod 60
            _endTime = _endTime.AddMinutes(intRemaingMinutes)
            ' Whole hours between the aligned bounds, e.g. 10:00 to 13:00 gives 3.
            intHourDiff = CInt(DateDiff(DateInterval.Hour, _startTime, _endTime))
            Dim RepDateTime As DateTime = _startTime
            ' Four 15-minute slots per hour, so 3 hours give 12 slots. This is also the progress
            ' bar maximum for each collection.
            Dim intTotalRecordsCount As Integer = intHourDiff * 4
            colInstanceName.Clear()
            For Each strCounterName As String In Counters.Keys
                ' Backslash, dot and slash in a counter name each become a space for the report
                ' column. The same mapping is applied to strColumn when values are stored, keeping
                ' both names in step.
                If strCounterName.Contains("\") Or strCounterName.Contains(".") Or strCounterName.Contains("/") Then
                    strCounterName = strCounterName.Replace("\", " ")
                    strCounterName = strCounterName.Replace(".", " ")
                    strCounterName = strCounterName.Replace("/", " ")
                End If
                ' Counter columns are Double on Access and Float on SQL Server. Each definition
                ' ends with a comma because the fixed text columns are appended after the loop.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strColumnNames += "[" & strCounterName & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strColumnNames += "[" & strCounterName & "] Float,"
                End If
            Next
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                strSqlTable = "tblPerformanceFifteenMinutesofDay"
                ' VM reports carry an extra [VM Name] column; [FifteenMinutesofDay] holds the slot
                ' label.
                If blnIsFromVM = True Then
                    strColumnNames += "[Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[FifteenMinutesofDay] Text(255)"
                Else
                    strColumnNames += "[Host Name] Text(255),[Instance Name] Text(255),[FifteenMinutesofDay] Text(255)"
                End If
                CreateTableForMdb(_connectionString, strSqlTable, strColumnNames)
            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                ' On SQL Server the report table name is prefixed with the value from
                ' GetSQLTablesName.
                strSqlTable = ADConnectionManager.GetSQLTablesName & "tblPerformanceFifteenMinutesofDay"
                If blnIsFromVM = True Then
                    strColumnNames += "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[FifteenMinutesofDay] nvarchar(255)"
                Else
                    strColumnNames += "[Host Name] nvarchar(255),[Instance Name] nvarchar(255),[FifteenMinutesofDay] nvarchar(255)"
                End If
                CreateTableForSql(_connectionString, strSqlTable, strColumnNames)
            End If
            For Each objPerform As PerformanceCollection In lstPerformanceCollection
                If mblnReportCollectionCanceled = True Then
                    Exit For
                End If
                ' Each host or VM restarts at the aligned start, so every collection walks the
                ' same slots.
                RepDateTime = _startTime
                Dim intCount As Integer = 0
                ' In host mode strVMName is never assigned in this method and stays empty for the
                ' whole call.
                If blnIsFromVM = True Then
                    strVMName = objPerform.VMName
                    strHostName = objPerform.HostName
                    strTaskName = objPerform.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every 15 minutes of the day summarize report for Selected VM " & Hyper_V_Suite_Common.mGlob.Quotes(strVMName) & Space(1) & "in" & Space(1) & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & "...")
                Else
                    strHostName = objPerform.HostName
                    strTaskName = objPerform.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every 15 minutes of the day summarize report for Selected Host " & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & Space(1) & "...")
                End If
                objProcessingDlg.SetMaxProgressBarValue(intTotalRecordsCount)
                Dim Instencename As String = ""
                ' The source table depends on the back end: Access looks it up by monitor name
                ' alone, while SQL Server also uses the task name.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strdbtable = GetMonitorTableName(strMonitorName)
                    _collectorPath = CStr(GetListFilePath(strTaskName, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strdbtable = GetMonitorTableFullName(strMonitorName, strTaskName)
                End If
                colReportDet = New List(Of String)
                ' Lists the distinct instances recorded within the whole aligned window, inclusive
                ' at both ends. The filter is this host plus the VM for VM reports, or plus the
                ' counter category otherwise. Access needs #-delimited date literals, while SQL
                ' Server gets quoted strings.
                If _isVmReport = True Then
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        Instencename = "Select Distinct [Instance Name]  From " & strdbtable & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [VM Name]= " & Hyper_V_Suite_Common.mGlob.Quotes(strVMName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                        Instencename = "Select Distinct [Instance Name]  From " & strdbtable & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [VM Name]= " & Hyper_V_Suite_Common.mGlob.Quotes(strVMName) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        Instencename = "Select Distinct [Instance Name]  From " & strdbtable & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [Counter Category]= " & Hyper_V_Suite_Common.mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                        Instencename = "Select Distinct [Instance Name]  From " & strdbtable & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [Counter Category]= " & Hyper_V_Suite_Common.mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If
                ' Fills colReportDet with the instance names the query returns.
                GetInstanceNames(_collectorPath, Instencename, colReportDet)
                For Each Ins As String In colReportDet
                    ' Each instance is added to the shared CounterInstance list only once, tagged
                    ' with the VM name for VM reports and with the host name otherwise.
                    If checkInstanceNameDuplication(Ins, strVMName, strHostName) = False Then
                        If _isVmReport = True Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = Ins, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = Ins, .HostName = strHostName})
                        End If
                    End If
                Next

                ' One pass per 15-minute slot; the count equals intTotalRecordsCount.
                For intc As Integer = 1 To (intHourDiff * 4)
                    If mblnReportCollectionCanceled = True Then
                        Exit For
                    End If
                    ' Start label of the slot in the current culture's short time format, later
                    ' paired with the end label.
                    strremaininghours = RepDateTime.ToShortTimeString()
                    ' Slot end. The queries use [RepDateTime, dsThValues), start inclusive and end
                    ' exclusive, so a sample exactly on a boundary falls into one slot only.
                    dsThValues = RepDateTime.AddMinutes(15)
                    objProcessingDlg.SetProgress(intCount, intTotalRecordsCount)

                    ' With no instances found, the else branch averages only rows whose instance
                    ' name is empty and stores them without an instance.
                    If colReportDet.Count > 0 Then
                        For Each strInst As String In colReportDet
                            For Each strCounterName As String In Counters.Keys
                                ' Two forms of the counter name are used. strCounterName, with
                                ' dots removed, names the source column. strColumn, with dot,
                                ' backslash and slash turned into spaces, matches the report
                                ' column created above. Example: "Reads/sec.Total" queries
                                ' [Reads/secTotal] and is stored under "Reads sec Total".
                                Dim strColumn As String = strCounterName
                                If strCounterName.Contains(".") = True Then
                                    strCounterName = strCounterName.Replace(".", "")
                                End If
                                If strColumn.Contains(".") Or strColumn.Contains("\") Or strColumn.Contains("/") Then
                                    strColumn = strColumn.Replace(".", " ")
                                    strColumn = strColumn.Replace("\", " ")
                                    strColumn = strColumn.Replace("/", " ")
                                End If
                                objDatatable = New DataTable
                                If blnIsFromVM = True Then
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        ' AVG of one counter for one instance in one slot; the
                                        ' TEST alias is only read by position below.
                                        strSelectCommand = "Select AVG([" & strCounterName & "]) AS TEST From " & strdbtable & "  Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [VM Name]= " & Hyper_V_Suite_Common.mGlob.Quotes(strVMName) & " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strInst) & " AND [Time Stamped Recorded] >= #" & RepDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dsThValues.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        strSelectCommand = "Select AVG([" & strCounterName & "]) AS TEST From  " & strdbtable & "  Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [VM Name]= " & Hyper_V_Suite_Common.mGlob.Quotes(strVMName) & " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strInst) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(RepDateTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Hyper_V_Suite_Common.mGlob.Quotes(dsThValues.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        strSelectCommand = "Select AVG([" & strCounterName & "]) AS TEST From " & strdbtable & "  Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strInst) & " AND [Time Stamped Recorded] >= #" & RepDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dsThValues.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        strSelectCommand = "Select AVG([" & strCounterName & "]) AS TEST From " & strdbtable & "  Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strInst) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(RepDateTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Hyper_V_Suite_Common.mGlob.Quotes(dsThValues.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If
                                hDifference = dsThValues.ToShortTimeString
                                ' Runs the query into the fresh DataTable created for this
                                ' counter, so rows from earlier counters never mix in.
                                FillChartDataFromDB(objDatatable, strSelectCommand, HostName)
                                If objDatatable.Rows.Count > 0 Then
                                    For Each objDatarow As DataRow In objDatatable.Rows
                                        ' AVG returns NULL when no samples fall in the slot, so
                                        ' such slots store nothing and add no label.
                                        If Not (IsDBNull(objDatarow(0))) Then
                                            Dim strvalue As Double = CDbl(objDatarow(0))
                                            ' Slot label; start 10:00 and end 10:15 give "10:00
                                            ' AM-10:15 AM" under an en-US culture.
                                            Dim strRemaining As String = strremaininghours & "-" & hDifference
                                            If Not colInstanceName.Contains(strRemaining) Then
                                                colInstanceName.Add(strRemaining)
                                            End If
                                            ' Writes one averaged value into the report table
                                            ' under strColumn for this host, VM, instance and
                                            ' slot.
                                            StoreFifteenMinutesOfDay(strHostName, strVMName, strColumn, strvalue, strInst, strRemaining, _connectionString, strSqlTable, False)
                                        End If
                                    Next
                                End If
                            Next strCounterName
                        Next strInst
                    Else
                        ' Same per-slot averaging as above, for counters recorded without an
                        ' instance.
                        For Each strCounterName As String In Counters.Keys
                            Dim strColumn As String = strCounterName
                            If strCounterName.Contains(".") = True Then
                                strCounterName = strCounterName.Replace(".", "")
                            End If
                            If strColumn.Contains(".") Or strColumn.Contains("\") Or strColumn.Contains("/") Then
                                strColumn = strColumn.Replace(".", " ")
                                strColumn = strColumn.Replace("\", " ")
                                strColumn = strColumn.Replace("/", " ")
                            End If
                            objDatatable = New DataTable
                            If blnIsFromVM = True Then
                                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                    strSelectCommand = "Select AVG([" & strCounterName & "]) AS TEST From " & strdbtable & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [VM Name]= " & Hyper_V_Suite_Common.mGlob.Quotes(strVMName) & " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & RepDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dsThValues.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                    strSelectCommand = "Select AVG([" & strCounterName & "]) AS TEST From " & strdbtable & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [VM Name]= " & Hyper_V_Suite_Common.mGlob.Quotes(strVMName) & " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(RepDateTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Hyper_V_Suite_Common.mGlob.Quotes(dsThValues.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                    strSelectCommand = "Select AVG([" & strCounterName & "]) AS TEST From " & strdbtable & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & RepDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dsThValues.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                    strSelectCommand = "Select AVG([" & strCounterName & "]) AS TEST From " & strdbtable & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(RepDateTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Hyper_V_Suite_Common.mGlob.Quotes(dsThValues.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            End If
                            hDifference = dsThValues.ToShortTimeString
                            FillChartDataFromDB(objDatatable, strSelectCommand, HostName)
                            If objDatatable.Rows.Count > 0 Then
                                For Each objDatarow As DataRow In objDatatable.Rows
                                    If Not (IsDBNull(objDatarow(0))) Then
                                        Dim strvalue As Double = CDbl(objDatarow(0))
                                        Dim strRemaining As String = strremaininghours & "-" & hDifference
                                        If Not colInstanceName.Contains(strRemaining) Then
                                            colInstanceName.Add(strRemaining)
                                        End If
                                        ' Stored with an empty instance name, matching the query
                                        ' filter.
                                        StoreFifteenMinutesOfDay(strHostName, strVMName, strColumn, strvalue, "", strRemaining, _connectionString, strSqlTable, False)
                                    End If
                                Next
                            End If
                        Next strCounterName
                    End If

                    ' Advance to the next slot; the old exclusive end becomes the next inclusive
                    ' start.
                    RepDateTime = dsThValues
                    ' Counts finished slots for the current collection; the value is shown at the
                    ' top of the next pass.
                    intCount = intCount + 1
                Next
            Next
            ' Runs once after all collections, also after cancellation, with every instance and
            ' slot label gathered so far.
            AggregateByFifteenMinutesOfDay(lstPerformanceCollection, CounterInstance, blnIsFromVM, strReportTableName, strSqlTable, colInstanceName)
            Exit Sub
        Catch ex As Exception
            ' Logs the error number and message, then rethrows the same exception to the caller.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectFifteenMinutesofDay")
            Throw
        End Try
    End Sub
#End Region
End Class
