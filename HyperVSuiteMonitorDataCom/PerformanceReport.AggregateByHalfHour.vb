Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Management
Imports Microsoft.VisualBasic
Imports Microsoft.Win32

Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports System.Collections.Generic


Partial Public Class PerformanceReport
    Inherits DataCollectionBase


#Region "Global Var"

    'Used to mention for Specific types of Report(i.e: Host Summary by Name, VM Summary by Name )

    'Report starts with Date

    'Report ends with Date

    'Path of the data collector list file

#End Region

    'Function used to average every counter for each half hour of the report period by host, VM and instance,
    'store the summary in the database and return the values for the chart
    Private Function AggregateByHalfHour(ByVal tableName As String, ByVal GrpbyClmn As String, ByVal Querynstng As String, ByVal isVM As Boolean, ByVal tname As String, ByVal strPerformColl As List(Of PerformanceCollection))

        Dim strTableName As String = ""
        ' Comes from DateDiff with DateInterval.Hour, which counts hour boundaries crossed and
        ' ignores minutes; it is doubled below to give the number of half-hour slots.
        Dim intTotal As Integer = 0
        ' The slot count for one item, used as the progress bar maximum; e.g. a period from 08:00
        ' to 20:00 gives intTotal 12 and Clmnstr 24.
        Dim Clmnstr As Integer

        Dim strSQL As String = ""
        ' Holds the most recent non-null average, converted with CDbl, before it goes into
        ' Valuelist and the summary row.
        Dim resultvalue As Object = Nothing

        'Data-TABLE used for the average of a single counter
        Dim objTable As New DataTable()
        Dim strHostName As String = ""
        Dim strVMName As String = ""
        Dim strTaskName As String = ""

        ' Start of the current half-hour slot; it is reset to _startTime for each item and moved
        ' forward 30 minutes after each slot.
        Dim CutOffDte = _startTime
        Dim CntByday As String = ""
        Dim TimStmp As String
        Dim TimStmpRec As String

        Dim instancelst As New List(Of String)()
        Dim counterName As String

        Dim tst As String = ""
        ' Counts the (instance, slot) pairs that gave at least one non-null average. It is
        ' compared with rwsCnt to decide between adding a row and filling the last one, and
        ' neither counter is reset between items, so they stay comparable for the whole run.
        Dim resultvaluenew As Integer
        ' Number of rows added to objFinalTable so far; rwsCnt - 1 is the index of the last added
        ' row.
        Dim rwsCnt As Integer = 0

        Dim NxtTimStmp As Date

        ' Slots finished for the current item, passed to the progress bar before each slot.
        Dim c As Integer

        'Final-TABLE holding the half hourly summary of every PerformanceCollection
        Dim objFinalTable As New DataTable()

        Dim vcnt As Integer
        ' True once the current instance has claimed a row in the current slot, so later counters
        ' fill that row instead of adding another.
        Dim TestPer As Boolean = False
        Try

            'Column added to main table since  multiple VM have comes  same for Avoiding duplicate column
            If Not objFinalTable.Columns.Contains("Host Name") Then
                objFinalTable.Columns.Add("Host Name", GetType(String))
            End If
            If isVM Then

                If Not objFinalTable.Columns.Contains("VM Name") Then
                    objFinalTable.Columns.Add("VM Name", GetType(String))
                End If

            End If


            If Not objFinalTable.Columns.Contains("Instance Name") Then
                objFinalTable.Columns.Add("Instance Name", GetType(String))
            End If

            If Not objFinalTable.Columns.Contains("Summarize(Every Half Hourly)") Then
                objFinalTable.Columns.Add("Summarize(Every Half Hourly)", GetType(String))
            End If


            intTotal = CInt(DateDiff(DateInterval.Hour, _startTime, _endTime))

            Clmnstr = intTotal * 2
            For Each pzc In strPerformColl
                strSQL = ""
                ' Each item starts again at the beginning of the report period with its progress
                ' count at zero.
                CutOffDte = _startTime
                c = 0
                If isVM Then
                    strVMName = pzc.VMName
                    strHostName = pzc.HostName
                    strTaskName = pzc.TaskName
                    Me.objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for VM " & Quotes(strVMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")

                Else
                    strHostName = pzc.HostName
                    strTaskName = pzc.TaskName
                    Me.objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for Host " & Quotes(strHostName) & Space(1) & "...")

                End If

                ' Backend 0 writes dates as #...# (Access/Jet date literal syntax) and looks up
                ' _collectorPath; backend 1 quotes dates as strings and uses the full monitor
                ' table name for the task.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strTableName = Me.GetMonitorTableName(tableName)
                    Me._collectorPath = CStr(Me.GetListFilePath(strTaskName, "DataCollector", CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strTableName = Me.GetMonitorTableFullName(tableName, strTaskName)
                End If
                instancelst = New List(Of String)()
                'If Check forCounterInstance  if Avalibale in the DataBase values stored into Collection
                If _isVmReport Then


                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' The range covers the whole report period with both ends included, so an
                        ' instance with data anywhere in the period is queried in every slot.
                        strSQL = "Select Distinct [Instance Name]  From " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then

                        strSQL = "Select Distinct [Instance Name]  From " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Time Stamped Recorded] >= " & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        strSQL = "Select Distinct [Instance Name]  From " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Counter Category]= " & Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then

                        strSQL = "Select Distinct [Instance Name]  From " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Counter Category]= " & Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If


                End If

                ' Fills instancelst from the distinct query. _collectorPath is set only on backend
                ' 0; on backend 1 whatever value it already holds is passed.
                Me.GetInstanceNames(Me._collectorPath, strSQL, instancelst)
                For Each iz In instancelst
                    ' Each new instance is registered with only one name set, the VM name for VM
                    ' reports or the host name otherwise; AggregateByFifteenMinutesOfDay accepts
                    ' an instance when either name matches.
                    If Not checkInstanceNameDuplication(iz, strVMName, strHostName) Then

                        If _isVmReport Then
                            CounterInstance.Add(New CounterInstance With {.InstanceName = iz, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New CounterInstance With {.InstanceName = iz, .HostName = strHostName})

                        End If

                    End If

                Next

                ' The progress bar is rescaled for each item, so it shows progress through that
                ' item's slots only.
                Me.objProcessingDlg.SetMaxProgressBarValue(Clmnstr)

                ' Runs once per half-hour slot; when the period spans less than one hour boundary,
                ' intTotal is 0 and the item adds no rows or values.
                For vcnt = 1 To intTotal * 2

                    Me.objProcessingDlg.SetProgress(c, Clmnstr)

                    ' The slot label pieces use the current culture's short time format, taken
                    ' from the slot start and its end 30 minutes later.
                    CntByday = CutOffDte.ToShortTimeString
                    NxtTimStmp = CutOffDte.AddMinutes(30)

                    TestPer = False

                    If instancelst.Count > 0 Then
                        For Each z In instancelst
                            ' Reset for each instance, so the first non-null average of this
                            ' instance in this slot starts a new row.
                            TestPer = False
                            For Each y In Me.Counters.Keys
                                counterName = y
                                Dim actCntName = y
                                ' counterName only drops dots and is the column queried in the
                                ' monitor table, while actCntName turns ".", "\" and "/" into
                                ' spaces for the report column; e.g. "a.b/c" gives "ab/c" and "a b
                                ' c".
                                If y.Contains(".") Then
                                    counterName = y.Replace(".", "")
                                End If
                                If actCntName.Contains(".") Or actCntName.Contains("\") Or actCntName.Contains("/") Then
                                    actCntName = actCntName.Replace("\", " ")
                                    actCntName = actCntName.Replace(".", " ")
                                    actCntName = actCntName.Replace("/", " ")
                                End If
                                ' Counter columns are added once and shared by every item, so each
                                ' row has a column for every counter; cells with no average stay
                                ' DBNull.
                                If Not objFinalTable.Columns.Contains(actCntName) Then
                                    objFinalTable.Columns.Add(actCntName, GetType(System.Double))
                                End If

                                objTable = New DataTable()

                                If isVM Then
                                    If ADConnectionManager.BackEndDatabase = 0 Then

                                        ' Both bounds are inclusive, so a sample stamped exactly
                                        ' 08:30:00 counts in both the 08:00 and the 08:30 slot.
                                        strSQL = "Select AVG([" & counterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name] =" & Quotes(strVMName) & " AND [Instance Name] = " & Quotes(z) & " AND [Time Stamped Recorded] >= #" & CutOffDte.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & NxtTimStmp.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then

                                        strSQL = "Select AVG([" & counterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name] =" & Quotes(strVMName) & " AND [Instance Name] = " & Quotes(z) & " AND [Time Stamped Recorded] >= " & Quotes(CutOffDte.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(NxtTimStmp.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        strSQL = "Select AVG([" & counterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Instance Name] = " & Quotes(z) & " AND [Time Stamped Recorded] >= #" & CutOffDte.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & NxtTimStmp.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then

                                        strSQL = "Select AVG([" & counterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Instance Name] = " & Quotes(z) & " AND [Time Stamped Recorded] >= " & Quotes(CutOffDte.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(NxtTimStmp.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                    End If

                                End If
                                tst = NxtTimStmp.ToShortTimeString

                                ' AVG without GROUP BY returns one row even when nothing matches;
                                ' that value is NULL and is skipped below.
                                Call FillChartDataFromDB(objTable, strSQL, Me.HostName)

                                If objTable.Rows.Count > 0 Then

                                    For Each xy As DataRow In objTable.Rows
                                        If Not IsDBNull(xy(0)) Then
                                            ' Only the first non-null counter of this instance and
                                            ' slot raises resultvaluenew, which is what makes it
                                            ' exceed rwsCnt and add a row.
                                            If Not TestPer Then
                                                resultvaluenew = resultvaluenew + 1
                                                TestPer = True
                                            End If
                                            resultvalue = CDbl(xy(0))
                                            ' The record label is the slot start's short date
                                            ' followed by "(start-end)", so a slot starting at
                                            ' 23:30 carries that day's date with an end time past
                                            ' midnight.
                                            TimStmp = CntByday & "-" & tst
                                            TimStmpRec = CutOffDte.ToShortDateString & "(" & TimStmp & ")"

                                            ' One pair is added per non-null average, keyed by the
                                            ' slot label, so the same label appears once per
                                            ' counter and instance.
                                            Me.Valuelist.Add(New KeyValuePair(Of String, Double)(TimStmpRec, resultvalue))

                                            ' Example with counters A and B for one instance: A
                                            ' gives 5.0, resultvaluenew becomes 1 while rwsCnt is
                                            ' 0, so a row is added and rwsCnt becomes 1; B gives
                                            ' 7.0, 1 <= 1, so B is written into that same row.
                                            If resultvaluenew <= rwsCnt Then
                                                objFinalTable.Rows(rwsCnt - 1)(actCntName) = resultvalue
                                            Else
                                                If isVM Then
                                                    objFinalTable.Rows.Add(strHostName, strVMName, z, TimStmpRec)
                                                Else
                                                    objFinalTable.Rows.Add(strHostName, z, TimStmpRec)
                                                End If
                                                rwsCnt = rwsCnt + 1
                                                objFinalTable.Rows(rwsCnt - 1)(actCntName) = resultvalue
                                            End If

                                        End If

                                    Next
                                End If

                            Next
                        Next
                    Else
                        ' Used when the distinct query found no instances: at most one row per
                        ' slot, with an empty instance name. TestPer was reset at the start of the
                        ' slot, so the first non-null counter starts the row.
                        For Each y As String In Me.Counters.Keys
                            'Careating new column in a FinalTable
                            counterName = y
                            Dim actCntName = y
                            If y.Contains(".") Then
                                counterName = y.Replace(".", "")
                            End If
                            If actCntName.Contains(".") Or actCntName.Contains("\") Or actCntName.Contains("/") Then
                                actCntName = actCntName.Replace("\", " ")
                                actCntName = actCntName.Replace(".", " ")
                                actCntName = actCntName.Replace("/", " ")
                            End If
                            If Not objFinalTable.Columns.Contains(actCntName) Then
                                objFinalTable.Columns.Add(actCntName, GetType(System.Double))
                            End If

                            'Get the average of each counter and store it in a Datatable
                            objTable = New DataTable()
                            If isVM Then


                                If ADConnectionManager.BackEndDatabase = 0 Then

                                    ' The filter uses Quotes(String.Empty), so only rows whose
                                    ' Instance Name matches that empty value are averaged.
                                    strSQL = "Select AVG([" & counterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name] =" & Quotes(strVMName) & " AND [Instance Name] = " & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & CutOffDte.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & NxtTimStmp.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then

                                    strSQL = "Select AVG([" & counterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name] =" & Quotes(strVMName) & " AND [Instance Name] = " & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & Quotes(CutOffDte.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(NxtTimStmp.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                End If
                            Else

                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    strSQL = "Select AVG([" & counterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Instance Name] = " & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & CutOffDte.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & NxtTimStmp.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then

                                    strSQL = "Select AVG([" & counterName & "]) AS TEST From  " & strTableName & " Where [Host Name] =" & Quotes(strHostName) & " AND [Instance Name] = " & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & Quotes(CutOffDte.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(NxtTimStmp.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                End If
                            End If
                            tst = NxtTimStmp.ToShortTimeString

                            Call FillChartDataFromDB(objTable, strSQL, Me.HostName)

                            If objTable.Rows.Count > 0 Then

                                For Each xy As DataRow In objTable.Rows
                                    If Not IsDBNull(xy(0)) Then
                                        If Not TestPer Then
                                            resultvaluenew = resultvaluenew + 1
                                            TestPer = True
                                        End If
                                        resultvalue = CDbl(xy(0))
                                        TimStmp = CntByday & "-" & tst
                                        TimStmpRec = CutOffDte.ToShortDateString & "(" & TimStmp & ")"

                                        Me.Valuelist.Add(New KeyValuePair(Of String, Double)(TimStmpRec, resultvalue))

                                        If resultvaluenew <= rwsCnt Then
                                            objFinalTable.Rows(rwsCnt - 1)(actCntName) = resultvalue
                                        Else
                                            If isVM Then
                                                objFinalTable.Rows.Add(strHostName, strVMName, "", TimStmpRec)
                                            Else
                                                objFinalTable.Rows.Add(strHostName, "", TimStmpRec)
                                            End If
                                            rwsCnt = rwsCnt + 1
                                            objFinalTable.Rows(rwsCnt - 1)(actCntName) = resultvalue
                                        End If

                                    End If

                                Next

                            End If

                        Next
                    End If


                    ' Moves to the next slot; slots are back to back, each starting where the
                    ' previous one ended.
                    CutOffDte = NxtTimStmp

                    c = c + 1

                Next

            Next


            'Store the summarized report data in the database
            Call FillDataTableInDB(objFinalTable, Me._connectionString, tname)

        Catch ex As Exception

            ' Errors are logged and not rethrown; the summary table is then not written, since
            ' FillDataTableInDB runs only after every item finished.
            Call WriteToLog(Err.Number, ex.Message(), "DataCollection-PerformanceReports", "AggregateByhalfanHour")

        End Try
        ' Runs even after an exception, so the caller gets whatever values were gathered.
        ' Valuelist is not cleared in this function, so entries added before the call are returned
        ' too.
        Return Me.Valuelist

    End Function


End Class
