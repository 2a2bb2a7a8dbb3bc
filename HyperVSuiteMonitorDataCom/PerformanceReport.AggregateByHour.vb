Imports Microsoft.Win32
Imports System.Management
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Summarize(By Hourly) Reports"
    ''' <summary>
    ''' Builds an hourly average report, one row per collection, instance and whole-hour slot
    ''' between _startTime and _endTime, with one Double column per counter in Counters. Every
    ''' non-null average is also appended to Valuelist, which is returned. The table is written to
    ''' ReportTableName once all collections are done. Rows accumulate across collections because
    ''' the row bookkeeping is never reset between them.
    ''' </summary>
    Private Function AggregateByHour(ByVal TaskName As String, ByVal CounterCategory As String, ByVal aggrFormulae As String, ByVal isMultipleVM As Boolean, ByVal ReportTableName As String, ByVal ListPerfCollection As List(Of PerformanceCollection)) As Object

        ' recordcnt starts at 0 (the VB default). It counts groups that produced at least one
        ' non-null average. A group is one hour slot for one instance.
        Dim recordcnt As Integer
        Dim CounterTable As String = ""
        Dim ds As New DataTable
        Dim RowCount As Integer = 0
        ' StartTime is the moving start of the current hour slot. It is reset to _startTime for
        ' each collection and advanced one hour per slot.
        Dim StartTime As DateTime = Me._startTime
        Dim ExecutedSqlWithNewCounter As String = ""
        Dim CounterInstnace As String = ""
        Dim StrInstance As String = ""
        ' dtPerfTable is the single report table shared by every collection. Its fixed text
        ' columns come first, so that the positional Rows.Add calls below line up with them.
        Dim dtPerfTable As New DataTable
        ' iColIndex counts rows added to dtPerfTable. Together with recordcnt it decides whether a
        ' value goes into the last row or starts a new one.
        Dim iColIndex As Integer = 0
        Dim isNewRowAdded As Boolean = False
        Dim StrHostName As String = String.Empty
        Dim StrTaskName As String = String.Empty
        Dim TempVMName As String = String.Empty
        Dim InstanceList As New List(Of String)

        Try

            If (Not dtPerfTable.Columns.Contains("Host Name")) Then
                dtPerfTable.Columns.Add("Host Name", GetType(String))
            End If

            If (isMultipleVM = True) Then
                If (Not dtPerfTable.Columns.Contains("VM Name")) Then
                    dtPerfTable.Columns.Add("VM Name", GetType(String))
                End If
            End If

            If (Not dtPerfTable.Columns.Contains("Instance Name")) Then
                dtPerfTable.Columns.Add("Instance Name", GetType(String))
            End If

            If (Not dtPerfTable.Columns.Contains("Summarize(By Hourly)")) Then
                dtPerfTable.Columns.Add("Summarize(By Hourly)", GetType(String))
            End If

            ' Number of one-hour slots to query. For example, 08:00 to 11:00 gives 3 slots:
            ' 08:00-09:00, 09:00-10:00 and 10:00-11:00.
            RowCount = CInt(DateDiff(DateInterval.Hour, _startTime, _endTime))
            For Each performanceCollection As PerformanceCollection In ListPerfCollection

                ' Progress position within the current collection. It counts hour slots, not
                ' queries, and restarts at 0 for each collection.
                Dim iResultCount As Integer = 0
                ''Report Description Progerssbra
                If (isMultipleVM = True) Then
                    TempVMName = performanceCollection.VMName
                    StrHostName = performanceCollection.HostName
                    StrTaskName = performanceCollection.TaskName
                    Me.objProcessingDlg.SetReportDescription("Collecting Hourly Report for Selected VM " + Hyper_V_Suite_Common.mGlob.Quotes(TempVMName) + Space(1) + "in" + Space(1) + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + "...")
                Else
                    StrHostName = performanceCollection.HostName
                    StrTaskName = performanceCollection.TaskName
                    Me.objProcessingDlg.SetReportDescription("Collecting Hourly Report for Selected Host " + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + Space(1) + "...")
                End If

                'increased progressbar max value
                Dim NewRowcount As Integer = RowCount
                Me.objProcessingDlg.SetMaxProgressBarValue(NewRowcount)
                ' Each collection walks the same time range from the start, so the slot start left
                ' over from the previous collection must be discarded.
                StartTime = Me._startTime
                Dim Question As String = ""

                ' Backend 0 uses Access-style #date# literals and sets _collectorPath, which
                ' GetInstanceNames receives below. Backend 1 builds a full table name and uses
                ' quoted date strings; _collectorPath keeps whatever value it already had.
                If (ADConnectionManager.BackEndDatabase = 0) Then

                    CounterTable = GetMonitorTableName(TaskName)
                    Me._collectorPath = CStr(Me.GetListFilePath(StrTaskName, "DataCollector", Hyper_V_Suite_Common.mGlob.CurrentPath("", True)))

                ElseIf (ADConnectionManager.BackEndDatabase = 1) Then

                    CounterTable = GetMonitorTableFullName(TaskName, StrTaskName)

                End If
                ' A fresh list per collection keeps one host's or VM's instances out of the next
                ' one's queries.
                InstanceList = New List(Of String)()

                ' The distinct instance names cover the whole report range, including samples
                ' stamped exactly at _endTime. VM reports filter by VM name; host reports filter
                ' by the selected counter category instead.
                If (Me._isVmReport = True) Then
                    If (ADConnectionManager.BackEndDatabase = 0) Then
                        Question = "Select Distinct [Instance Name]  From " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [VM Name]= " + Hyper_V_Suite_Common.mGlob.Quotes(TempVMName) + " AND [Time Stamped Recorded] >= #" + _startTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + _endTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"
                    ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                        Question = "Select Distinct [Instance Name]  From " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [VM Name]= " + mGlob.Quotes(TempVMName) + " AND [Time Stamped Recorded] >= " + mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <=" + mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                    End If
                Else
                    If (ADConnectionManager.BackEndDatabase = 0) Then
                        Question = "Select Distinct [Instance Name]  From " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [Counter Category]= " + Hyper_V_Suite_Common.mGlob.Quotes(Me.SelectedCounterCategory) + " AND [Time Stamped Recorded] >= #" + _startTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + _endTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"
                    ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                        Question = "Select Distinct [Instance Name]  From " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [Counter Category]= " + Hyper_V_Suite_Common.mGlob.Quotes(Me.SelectedCounterCategory) + " AND [Time Stamped Recorded] >=" + mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <=" + mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                    End If
                End If
                Me.GetInstanceNames(Me._collectorPath, Question, InstanceList)

                ' Newly seen instances are recorded once in CounterInstance. The entry carries the
                ' VM name for VM reports and the host name otherwise.
                For Each strInstanceName As String In InstanceList
                    If Not Me.checkInstanceNameDuplication(strInstanceName, TempVMName, StrHostName) Then
                        If (Me._isVmReport = True) Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = strInstanceName, .VMName = TempVMName})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = strInstanceName, .HostName = StrHostName})
                        End If
                    End If
                Next

                ' Each pass handles one hour slot, [StartTime, StartTime + 1h).
                For iRow As Integer = 1 To RowCount

                    isNewRowAdded = False
                    ' The slot's start time label is taken before StartTime advances. It forms the
                    ' left side of the row label.
                    CounterInstnace = StartTime.ToShortTimeString
                    Dim ToTime As DateTime = StartTime.AddHours(1)
                    ' Progress is reported before the slot's queries run, so the bar shows
                    ' completed slots.
                    Me.objProcessingDlg.SetProgress(iResultCount, NewRowcount)

                    ' With no instances found, each counter is queried once per slot with an empty
                    ' instance name. The resulting rows carry an empty Instance Name.
                    If (InstanceList.Count > 0) Then
                        For Each Instance As String In InstanceList
                            ' Clearing the flag for each instance makes every instance-and-hour
                            ' pair its own group, and so its own row.
                            isNewRowAdded = False
                            For Each KeyPair As String In Counters.Keys
                                ' Two names come from one counter key. The query uses the key with
                                ' only dots removed; the report column turns ".", "\" and "/" into
                                ' spaces. For example, "a.b/c" is queried as [ab/c] and stored in
                                ' column "a b c".
                                Dim strCounterOriginal As String = KeyPair

                                If (KeyPair.Contains(".")) Then
                                    KeyPair = KeyPair.Replace(".", "")
                                End If

                                If strCounterOriginal.Contains(".") Or strCounterOriginal.Contains("\") Or strCounterOriginal.Contains("/") Then
                                    strCounterOriginal = strCounterOriginal.Replace("\", " ")
                                    strCounterOriginal = strCounterOriginal.Replace(".", " ")
                                    strCounterOriginal = strCounterOriginal.Replace("/", " ")
                                End If

                                ' Counter columns are shared by all collections, instances and
                                ' hours, so each is added only on its first pass.
                                If Not dtPerfTable.Columns.Contains(strCounterOriginal) Then
                                    dtPerfTable.Columns.Add(strCounterOriginal, GetType(Double))
                                End If

                                ' A new table per query keeps each AVG result separate from the
                                ' previous one.
                                ds = New DataTable

                                ' The AVG range is half-open (>= start, < end), so a sample
                                ' stamped exactly on an hour boundary is counted in one slot only.
                                If (isMultipleVM = True) Then
                                    If (ADConnectionManager.BackEndDatabase = 0) Then
                                        ExecutedSqlWithNewCounter = "Select AVG([" + KeyPair + "]) AS TEST From  " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [VM Name]= " + Hyper_V_Suite_Common.mGlob.Quotes(TempVMName) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(Instance) + " AND [Time Stamped Recorded] >= #" + StartTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] < #" + ToTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"
                                    ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                                        ExecutedSqlWithNewCounter = "Select AVG([" + KeyPair + "]) AS TEST From  " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [VM Name]= " + mGlob.Quotes(TempVMName) + " AND [Instance Name] =" + mGlob.Quotes(Instance) + " AND [Time Stamped Recorded] >= " + mGlob.Quotes(StartTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] < " + mGlob.Quotes(ToTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                                    End If
                                Else
                                    If (ADConnectionManager.BackEndDatabase = 0) Then
                                        ExecutedSqlWithNewCounter = "Select AVG([" + KeyPair + "]) AS TEST From  " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(Instance) + " AND [Time Stamped Recorded] >= #" + StartTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] < #" + ToTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"
                                    ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                                        ExecutedSqlWithNewCounter = "Select AVG([" + KeyPair + "]) AS TEST From  " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(Instance) + " AND [Time Stamped Recorded] >= " + Hyper_V_Suite_Common.mGlob.Quotes(StartTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] < " + Hyper_V_Suite_Common.mGlob.Quotes(ToTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                                    End If
                                End If

                                ' The end time of the slot is the right side of the label.
                                StrInstance = ToTime.ToShortTimeString

                                Me.FillChartDataFromDB(ds, ExecutedSqlWithNewCounter, HostName)

                                ' AVG returns NULL when no sample falls in the slot. Those results
                                ' are skipped, so a group whose every counter is NULL gets no row.
                                If ds.Rows.Count > 0 Then

                                    For Each DatarowVal As DataRow In ds.Rows

                                        If IsDBNull(DatarowVal.Item(0)) = False Then

                                            ' recordcnt rises once per group, on its first
                                            ' non-null average. While recordcnt <= iColIndex, the
                                            ' group's row already exists. Example: the first group
                                            ' gives recordcnt 1 and iColIndex 0, so a row is added
                                            ' and iColIndex becomes 1. The next counter sees 1 <=
                                            ' 1 and writes into row 0. The next group gives 2 > 1
                                            ' and adds a row.
                                            If (isNewRowAdded = False) Then
                                                recordcnt = recordcnt + 1
                                                isNewRowAdded = True
                                            End If
                                            Dim CounterValue As Double = CDbl(DatarowVal.Item(0))
                                            ' The label is the slot's short date followed by
                                            ' "(start-end)" short times. Both parts follow the
                                            ' current culture's formats.
                                            Dim strDate As String = StartTime.ToShortDateString + "(" + String.Concat(CounterInstnace + "-", StrInstance) + ")"
                                            ' Every non-null average is recorded under its slot
                                            ' label, whether it starts a row or fills one in.
                                            Me.Valuelist.Add(New KeyValuePair(Of String, Double)(strDate, CounterValue))
                                            If (recordcnt <= iColIndex) Then
                                                dtPerfTable.Rows(iColIndex - 1).Item(strCounterOriginal) = CounterValue
                                            Else
                                                If (isMultipleVM = True) Then
                                                    ' Rows.Add fills columns by position: host, optional
                                                    ' VM name, instance, label. Only the current
                                                    ' counter's column is then set; other counters fill
                                                    ' the same row later.
                                                    dtPerfTable.Rows.Add(StrHostName, TempVMName, Instance, strDate).Item(strCounterOriginal) = CounterValue
                                                Else
                                                    dtPerfTable.Rows.Add(StrHostName, Instance, strDate).Item(strCounterOriginal) = CounterValue
                                                End If
                                                iColIndex = iColIndex + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next

                    Else

                        ' This branch mirrors the per-instance branch, but isNewRowAdded is reset
                        ' only once per slot. All counters for the hour therefore share one row.
                        For Each KeyPair As String In Counters.Keys
                            Dim strCounterOriginal As String = KeyPair

                            If (KeyPair.Contains(".")) Then
                                KeyPair = KeyPair.Replace(".", "")
                            End If

                            If strCounterOriginal.Contains(".") Or strCounterOriginal.Contains("\") Or strCounterOriginal.Contains("/") Then
                                strCounterOriginal = strCounterOriginal.Replace("\", " ")
                                strCounterOriginal = strCounterOriginal.Replace(".", " ")
                                strCounterOriginal = strCounterOriginal.Replace("/", " ")
                            End If

                            If Not dtPerfTable.Columns.Contains(strCounterOriginal) Then
                                dtPerfTable.Columns.Add(strCounterOriginal, GetType(Double))
                            End If

                            ds = New DataTable

                            If (isMultipleVM = True) Then
                                If (ADConnectionManager.BackEndDatabase = 0) Then
                                    ' The empty instance name is both the query filter here and
                                    ' the Instance Name written to the row below.
                                    ExecutedSqlWithNewCounter = "Select AVG([" + KeyPair + "]) AS TEST From  " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [VM Name]= " + Hyper_V_Suite_Common.mGlob.Quotes(TempVMName) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) + " AND [Time Stamped Recorded] >= #" + StartTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] < #" + ToTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"
                                ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                                    ExecutedSqlWithNewCounter = "Select AVG([" + KeyPair + "]) AS TEST From  " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [VM Name]= " + mGlob.Quotes(TempVMName) + " AND [Instance Name] =" + mGlob.Quotes(String.Empty) + " AND [Time Stamped Recorded] >= " + mGlob.Quotes(StartTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] < " + mGlob.Quotes(ToTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                                End If
                            Else
                                If (ADConnectionManager.BackEndDatabase = 0) Then
                                    ExecutedSqlWithNewCounter = "Select AVG([" + KeyPair + "]) AS TEST From  " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) + " AND [Time Stamped Recorded] >= #" + StartTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] < #" + ToTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"
                                ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                                    ExecutedSqlWithNewCounter = "Select AVG([" + KeyPair + "]) AS TEST From  " + CounterTable + " Where [Host Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(StrHostName) + " AND [Instance Name] =" + Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) + " AND [Time Stamped Recorded] >= " + Hyper_V_Suite_Common.mGlob.Quotes(StartTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] < " + Hyper_V_Suite_Common.mGlob.Quotes(ToTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                                End If
                            End If

                            StrInstance = ToTime.ToShortTimeString
                            Me.FillChartDataFromDB(ds, ExecutedSqlWithNewCounter, HostName)

                            If ds.Rows.Count > 0 Then

                                For Each DatarowVal As DataRow In ds.Rows

                                    If IsDBNull(DatarowVal.Item(0)) = False Then

                                        If (isNewRowAdded = False) Then
                                            recordcnt = recordcnt + 1
                                            isNewRowAdded = True
                                        End If
                                        Dim CounterValue As Double = CDbl(DatarowVal.Item(0))
                                        Dim strDate As String = StartTime.ToShortDateString + "(" + String.Concat(CounterInstnace + "-", StrInstance) + ")"
                                        Me.Valuelist.Add(New KeyValuePair(Of String, Double)(strDate, CounterValue))

                                        If (recordcnt <= iColIndex) Then
                                            dtPerfTable.Rows(iColIndex - 1).Item(strCounterOriginal) = CounterValue
                                        Else
                                            If (isMultipleVM = True) Then
                                                ' An empty string fills the Instance Name position,
                                                ' so the label still lands in the "Summarize(By
                                                ' Hourly)" column.
                                                dtPerfTable.Rows.Add(StrHostName, TempVMName, "", strDate).Item(strCounterOriginal) = CounterValue
                                            Else
                                                dtPerfTable.Rows.Add(StrHostName, "", strDate).Item(strCounterOriginal) = CounterValue
                                            End If
                                            iColIndex = iColIndex + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' The next slot starts where this one ended, so the slots are contiguous with
                    ' no gaps or overlaps.
                    StartTime = ToTime
                    iResultCount = iResultCount + 1
                Next
            Next

            ' The report is saved only after every collection is processed. An exception anywhere
            ' earlier skips the save.
            Me.FillDataTableInDB(dtPerfTable, Me._connectionString, ReportTableName)

        Catch ex As Exception
            ' Failures are only logged. The caller still receives Valuelist with whatever was
            ' added before the exception.
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateByHour")
        End Try

        ' Valuelist is the instance's own list and is only appended to here. Its contents
        ' therefore depend on what it held before this call.
        Return Valuelist

    End Function

#End Region


End Class
