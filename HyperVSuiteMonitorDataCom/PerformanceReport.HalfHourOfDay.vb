Imports System.Data
Imports System.Data.OleDb
Imports System.Management
Imports Microsoft.VisualBasic
Imports Hyper_V_Suite_Common


Partial Public Class PerformanceReport
    Inherits DataCollectionBase
#Region "Variable Declaration"
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Creates the half-hour report table with one numeric column per counter. Then, for each host
    ''' or VM, it averages every counter per instance over consecutive 30-minute slots of the
    ''' aligned window and stores each non-null result through StoreHalfAnHour. Finally it passes
    ''' the gathered instances and slot labels to AggregateByHalfHourOfDay. The shared _startTime
    ''' and _endTime fields are aligned in place before anything else.
    ''' </summary>
    Private Sub CollectHalfHourofDay(ByVal strReportTableName As String, ByVal strMonitorName As String, ByVal blnIsFromVM As Boolean, ByVal lstPerformanceCollection As List(Of PerformanceCollection))
        Dim strCreateSQLQuery As String = ""
        Dim objDS As Object = Nothing
        Dim objConn As Object = Nothing
        Dim Success As Boolean = False
        Dim blnAllCounter As Boolean = False
        Dim strValue As String = String.Empty
        Dim objDTPerfData As New DataTable
        Dim intCounter As Integer = 0
        Dim strWhereCondition As String = ""
        Dim strTimeStamp As String = ""
        Dim strTimeInterval As String = ""
        Dim strColumns As String = ""
        Dim strTableName As String = ""
        ' objCounter, not this list, is what receives the instance names below.
        Dim objInstanceList As New List(Of String)
        Dim intInstanceCount As Integer = 0
        Dim blnCounterExists As Boolean = False
        Dim strTaskName As String = String.Empty
        Dim strHost As String = String.Empty
        Dim strVM As String = String.Empty
        Dim objCounter As List(Of String) = Nothing
        ' Distinct slot labels across all collections, in first-seen order, later passed to the
        ' aggregation step.
        Dim objAllCounterInstanceList As New List(Of String)
        Dim intMinutes As Integer
        Dim intProgress As Integer
        Dim strSQLQuery As String
        Try
            'Alligning to start of the time by Minutes
            intMinutes = _startTime.Minute
            ' Start truncated to its hour, so 10:20 becomes 10:00; seconds are untouched.
            _startTime = _startTime.AddMinutes(-intMinutes)
            intMinutes = _endTime.Minute
            ' An end inside an hour moves to the next hour, so 14:10 becomes 15:00. An end already
            ' on the hour is pushed 30 minutes further, so 14:00 becomes 14:30.
            intMinutes = If(intMinutes > 0, 60 - intMinutes, 30)
            _endTime = _endTime.AddMinutes(intMinutes)
            ' Whole hours between the bounds. For 10:00 to 14:30 this is 4, so the extra half hour
            ' widens only the instance query range and adds no slot.
            intCounter = CInt(DateAndTime.DateDiff(DateInterval.Hour, _startTime, _endTime))
            Dim objStartDate As Date

            objStartDate = _startTime
            ' Two 30-minute slots per hour: 4 hours give 8 slots, which is also the progress
            ' maximum per collection.
            Dim intTotal As Integer = intCounter * 2
            For Each ct As String In Counters.Keys
                ' Backslash, dot and slash become spaces in report column names, the same mapping
                ' applied to OriCnt before each value is stored.
                If ct.Contains("\") Or ct.Contains(".") Or ct.Contains("/") Then
                    ct = ct.Replace("\", " ")
                    ct = ct.Replace(".", " ")
                    ct = ct.Replace("/", " ")
                End If
                ' Counter columns are Double on Access and Float on SQL Server. The trailing comma
                ' precedes the fixed text columns appended below.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strColumns = strColumns & "[" & ct & "] " & "Double" & ","
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strColumns = strColumns & "[" & ct & "] " & "Float" & ","
                End If
            Next
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                strTableName = "tblPerformanceHalfanHour"
                ' VM reports add [VM Name]; [HalfanHour] holds the slot label.
                If blnIsFromVM Then
                    strColumns = strColumns & "[Host Name] " & "Text(255)" & "," & "[VM Name] " & "Text(255)" & "," & "[Instance Name] " & "Text(255)" & "," & "[HalfanHour] " & "Text(255)"
                Else
                    strColumns = strColumns & "[Host Name] " & "Text(255)" & "," & "[Instance Name] " & "Text(255)" & "," & "[HalfanHour] " & "Text(255)"
                End If
                CreateTableForMdb(_connectionString, strTableName, strColumns)
            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                ' On SQL Server the report table name carries the GetSQLTablesName prefix.
                strTableName = ADConnectionManager.GetSQLTablesName() & "tblPerformanceHalfanHour"
                If blnIsFromVM Then
                    strColumns = strColumns & "[Host Name] " & "nvarchar(255)" & "," & "[VM Name] " & "nvarchar(255)" & "," & "[Instance Name] " & "nvarchar(255)" & "," & "[HalfanHour] " & "nvarchar(255)"
                Else
                    strColumns = strColumns & "[Host Name] " & "nvarchar(255)" & "," & "[Instance Name] " & "nvarchar(255)" & "," & "[HalfanHour] " & "nvarchar(255)"
                End If
                CreateTableForSql(_connectionString, strTableName, strColumns)
            End If
            For Each objLstPerfCollection As PerformanceCollection In lstPerformanceCollection
                ' Checked before each host or VM; stopping here still runs the aggregation at the
                ' end.
                If mblnReportCollectionCanceled = True Then
                    Exit For
                End If
                ' Reset so each collection walks the same slots from the aligned start.
                objStartDate = _startTime
                intProgress = 0
                If blnIsFromVM Then
                    strVM = objLstPerfCollection.VMName
                    strHost = objLstPerfCollection.HostName
                    strTaskName = objLstPerfCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for Selected VM " & mGlob.Quotes(strVM) & Space(1) & "in" & Space(1) & mGlob.Quotes(strHost) & "...")
                Else
                    strHost = objLstPerfCollection.HostName
                    strTaskName = objLstPerfCollection.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for Selected Host " & mGlob.Quotes(strHost) & Space(1) & "...")
                End If
                objProcessingDlg.SetMaxProgressBarValue(intTotal)
                strSQLQuery = ""
                'Get the Instance names
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    ' Despite its name, strCreateSQLQuery holds the source table name. Access
                    ' resolves it by monitor name and sets _collectorPath from the task's
                    ' DataCollector list path. SQL Server uses monitor and task name and leaves
                    ' _collectorPath unchanged.
                    strCreateSQLQuery = GetMonitorTableName(strMonitorName)
                    _collectorPath = CStr(GetListFilePath(strTaskName, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strCreateSQLQuery = GetMonitorTableFullName(strMonitorName, strTaskName)
                End If
                objCounter = New List(Of String)
                ' Instance lookup over the whole window, inclusive at both ends. It filters by VM
                ' name for VM reports, or by SelectedCounterCategory otherwise.
                If _isVmReport Then
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        strSQLQuery = "Select Distinct [Instance Name]  From " & strCreateSQLQuery & " Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [VM Name]= " & mGlob.Quotes(strVM) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                        strSQLQuery = "Select Distinct [Instance Name]  From " & strCreateSQLQuery & " Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [VM Name]= " & mGlob.Quotes(strVM) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss"))
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        strSQLQuery = "Select Distinct [Instance Name]  From " & strCreateSQLQuery & " Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                        strSQLQuery = "Select Distinct [Instance Name]  From " & strCreateSQLQuery & " Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss"))
                    End If
                End If
                ' objCounter receives the distinct instance names for this host or VM.
                GetInstanceNames(_collectorPath, strSQLQuery, objCounter)
                For Each Instance As String In objCounter
                    ' Registers each instance only once in the shared CounterInstance list, tagged
                    ' with the VM or the host name.
                    If Not checkInstanceNameDuplication(Instance, strVM, strHost) Then
                        If _isVmReport Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = Instance, .VMName = strVM})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = Instance, .HostName = strHost})
                        End If
                    End If
                Next
                ' One pass per 30-minute slot; an inner cancellation exits here, and the outer
                ' check then stops the remaining collections.
                For intLoopIndex As Integer = 1 To intCounter * 2
                    If mblnReportCollectionCanceled = True Then
                        Exit For
                    End If
                    ' Start label in the culture's short time format; objEndTime, 30 minutes
                    ' later, supplies the end label and the exclusive bound.
                    strTimeStamp = objStartDate.ToShortTimeString
                    Dim objEndTime As DateTime = objStartDate.AddMinutes(30)
                    objProcessingDlg.SetProgress(intProgress, intTotal)
                    ' With no instances, the else branch averages only rows with an empty instance
                    ' name.
                    If objCounter.Count > 0 Then
                        For Each ContInstance As String In objCounter
                            For Each cnt As String In Counters.Keys
                                ' cnt loses its dots to name the source column. OriCnt turns dot,
                                ' backslash and slash into spaces to match the report column.
                                ' Example: "Reads/sec.Total" reads [Reads/secTotal] and stores to
                                ' "Reads sec Total".
                                Dim OriCnt As String = cnt
                                If cnt.Contains(".") Then
                                    cnt = cnt.Replace(".", "")
                                End If
                                If OriCnt.Contains(".") Or OriCnt.Contains("\") Or OriCnt.Contains("/") Then
                                    OriCnt = OriCnt.Replace(".", " ")
                                    OriCnt = OriCnt.Replace("\", " ")
                                    OriCnt = OriCnt.Replace("/", " ")
                                End If
                                objDTPerfData = New DataTable
                                If blnIsFromVM Then
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        ' strWhereCondition holds the full query. The half-open
                                        ' range [objStartDate, objEndTime) counts a boundary
                                        ' sample in one slot only. Access uses # date literals;
                                        ' SQL Server uses quoted strings.
                                        strWhereCondition = "Select AVG([" & cnt & "]) AS TEST From " & strCreateSQLQuery & "  Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [VM Name]= " & mGlob.Quotes(strVM) & " AND [Instance Name] =" & mGlob.Quotes(ContInstance) & " AND [Time Stamped Recorded] >= #" & objStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & objEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        strWhereCondition = "Select AVG([" & cnt & "]) AS TEST From " & strCreateSQLQuery & "  Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [VM Name]= " & mGlob.Quotes(strVM) & " AND [Instance Name] =" & mGlob.Quotes(ContInstance) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(objStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & mGlob.Quotes(objEndTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        strWhereCondition = "Select AVG([" & cnt & "]) AS TEST From " & strCreateSQLQuery & "  Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [Instance Name] =" & mGlob.Quotes(ContInstance) & " AND [Time Stamped Recorded] >= #" & objStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & objEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        strWhereCondition = "Select AVG([" & cnt & "]) AS TEST From " & strCreateSQLQuery & "  Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [Instance Name] =" & mGlob.Quotes(ContInstance) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(objStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & mGlob.Quotes(objEndTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                    End If
                                End If
                                strTimeInterval = objEndTime.ToShortTimeString
                                ' A fresh DataTable per query keeps earlier results out.
                                FillChartDataFromDB(objDTPerfData, strWhereCondition, HostName)
                                If objDTPerfData.Rows.Count > 0 Then
                                    For Each row As DataRow In objDTPerfData.Rows
                                        ' A NULL average means no samples in the slot, so nothing
                                        ' is stored and no label is added.
                                        If Not IsDBNull(row.Item(0)) Then
                                            Dim lngTotalCounter As Double = CDbl(row.Item(0))
                                            ' Slot label; 10:00 to 10:30 gives "10:00 AM-10:30 AM"
                                            ' under an en-US culture.
                                            Dim strDateAllignment As String = strTimeStamp & "-" & strTimeInterval
                                            If objAllCounterInstanceList.Contains(strDateAllignment) = False Then
                                                objAllCounterInstanceList.Add(strDateAllignment)
                                            End If
                                            ' Writes the average into the report table under
                                            ' OriCnt for this host, VM, instance and slot.
                                            StoreHalfAnHour(strHost, strVM, OriCnt, lngTotalCounter, ContInstance, strDateAllignment, _connectionString, strTableName, False)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        For Each cnt As String In Counters.Keys
                            Dim OriCnt As String = cnt
                            If cnt.Contains(".") Then
                                cnt = cnt.Replace(".", "")
                            End If
                            If OriCnt.Contains(".") Or OriCnt.Contains("\") Or OriCnt.Contains("/") Then
                                OriCnt = OriCnt.Replace(".", " ")
                                OriCnt = OriCnt.Replace("\", " ")
                                OriCnt = OriCnt.Replace("/", " ")
                            End If
                            objDTPerfData = New DataTable
                            If blnIsFromVM Then
                                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                    strWhereCondition = "Select AVG([" & cnt & "]) AS TEST From  " & strCreateSQLQuery & " Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [VM Name]= " & mGlob.Quotes(strVM) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & objStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & objEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                    strWhereCondition = "Select AVG([" & cnt & "]) AS TEST From  " & strCreateSQLQuery & " Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [VM Name]= " & mGlob.Quotes(strVM) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(objStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & mGlob.Quotes(objEndTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                    strWhereCondition = "Select AVG([" & cnt & "]) AS TEST From  " & strCreateSQLQuery & " Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & objStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & objEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                    strWhereCondition = "Select AVG([" & cnt & "]) AS TEST From  " & strCreateSQLQuery & " Where [Host Name] =" & mGlob.Quotes(strHost) & " AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(objStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & mGlob.Quotes(objEndTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                End If
                            End If
                            strTimeInterval = objEndTime.ToShortTimeString
                            FillChartDataFromDB(objDTPerfData, strWhereCondition, HostName)
                            If objDTPerfData.Rows.Count > 0 Then
                                For Each row As DataRow In objDTPerfData.Rows
                                    If Not IsDBNull(row.Item(0)) Then
                                        Dim lngTotalCounter As Double = CDbl(row.Item(0))
                                        Dim strDateAllignment As String = strTimeStamp & "-" & strTimeInterval
                                        If objAllCounterInstanceList.Contains(strDateAllignment) = False Then
                                            objAllCounterInstanceList.Add(strDateAllignment)
                                        End If
                                        ' Stored with an empty instance name, matching the filter
                                        ' of this branch.
                                        StoreHalfAnHour(strHost, strVM, OriCnt, lngTotalCounter, "", strDateAllignment, _connectionString, strTableName, False)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' The previous slot's exclusive end becomes the next inclusive start.
                    objStartDate = objEndTime
                    intProgress += 1
                Next
            Next
            ' Runs once after all collections, including after cancellation, with the instances
            ' and labels gathered so far.
            AggregateByHalfHourOfDay(lstPerformanceCollection, CounterInstance, blnIsFromVM, strReportTableName, strTableName, objAllCounterInstanceList)
        Catch ex As Exception
            ' Logs the error number and message, then rethrows the same exception.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CollectHourofDay")
            Throw
        End Try
    End Sub
#End Region
End Class
