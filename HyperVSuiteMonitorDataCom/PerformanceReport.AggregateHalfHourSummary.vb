Imports System
Imports Hyper_V_Suite_Common
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient

Imports System.Windows.Forms
Imports mGlob = Hyper_V_Suite_Common.mGlob

Imports System.Management
Imports Hyper_V_Suite_Common.Constant
Imports Hyper_V_Suite_Common.Enumeration
Imports System.Linq

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Every Half hour"

    ''' <summary>
    ''' Builds a half-hourly summary table of averaged performance counters for each VM or host in
    ''' CounterList and stores it with FillDataTableInDB; it returns Valuelist, a list of labelled
    ''' averages. For each entry it looks up the monitor table for the back end, collects the
    ''' distinct hard disk names seen between _startTime and _endTime, and registers each new disk
    ''' in CounterInstance. It then walks 30-minute slots from _startTime. For each disk (or once
    ''' when none are found) and each key in Counters, it queries AVG of that column for the slot.
    ''' Non-null averages either start a new row in dtresult2 or fill another column of the row just
    ''' added.
    ''' </summary>
    Private Function AggregateHalfHourSummary(FilePath As String, TableName As String, HeaderText As String, objgroup As Boolean, _
                                            htWhere As String, CounterList As List(Of PerformanceCollection)) As Object

        Dim dtResults As New DataTable
        ' dtresult2 collects every row for all entries in CounterList and is written to the
        ' database once, after the outer loop ends.
        Dim dtresult2 As New DataTable
        Dim Hour As Integer = 0
        Dim sqlcmd As String = ""
        ' condflag counts the rows added to dtresult2 so far and is never reset, so Rows(condflag
        ' - 1) is always the most recently added row.
        Dim condflag As Integer = 0
        Dim strVmName As String = ""
        Dim updatetime As DateTime = _startTime
        Dim nexttime As DateTime
        Dim stime As String = ""
        Dim etime As String = ""
        Dim Sno As Integer
        Dim objexecflag As Boolean = False
        Dim tableassuming As String = ""
        Dim Host As String = ""
        Dim internalTaskName As String = ""
        Dim lstHDDNames As New List(Of String)
        Dim Total As Integer

        Try


            ' These four identity columns are created first, so the positional Rows.Add calls
            ' below fill them in this order; any counter value passed there lands in the fifth
            ' column.
            If Not dtresult2.Columns.Contains("Host Name") Then
                dtresult2.Columns.Add("Host Name", GetType(String))
            End If
            If Not dtresult2.Columns.Contains("VM Name") Then
                dtresult2.Columns.Add("VM Name", GetType(String))
            End If
            If Not dtresult2.Columns.Contains("Hard Disk Name") Then
                dtresult2.Columns.Add("Hard Disk Name", GetType(String))
            End If
            If Not dtresult2.Columns.Contains("Summarize(Every Half Hourly)") Then
                dtresult2.Columns.Add("Summarize(Every Half Hourly)", GetType(String))
            End If

            ' DateDiff gives the hour count between the report bounds; a range from 08:00 to 10:00
            ' gives 2, so 4 half-hour slots are processed for each entry.
            Hour = CInt(DateDiff(DateInterval.Hour, _startTime, _endTime))

            Total = Hour * 2

            For Each pc In CounterList

                Dim SqlWhereClause As String = ""
                ' The slot cursor and progress step restart for every entry, so each VM or host is
                ' scanned over the full report range.
                updatetime = _startTime
                Sno = 0
                ' Only the grouped (per-VM) path sets strVmName from the entry; the host path
                ' keeps whatever value strVmName already holds.
                If objgroup = True Then
                    strVmName = pc.VMName
                    Host = pc.HostName
                    internalTaskName = pc.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for VM " + Hyper_V_Suite_Common.mGlob.Quotes(strVmName) + Space(1) + "in" + Space(1) + Hyper_V_Suite_Common.mGlob.Quotes(Host) + "...")
                Else
                    Host = pc.HostName
                    internalTaskName = pc.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for Host " + Hyper_V_Suite_Common.mGlob.Quotes(Host) + Space(1) + "...")
                End If

                ' Access uses a short table name plus a collector file path for the disk lookup,
                ' while SQL Server uses a full table name built from the task name.
                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.Enumeration.BackEndDB.Access Then
                    tableassuming = GetMonitorTableName(FilePath)
                    _collectorPath = CStr(GetListFilePath(internalTaskName, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.Enumeration.BackEndDB.MsSql Then
                    tableassuming = GetMonitorTableFullName(FilePath, internalTaskName)
                End If

                lstHDDNames = New List(Of String)
                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.Enumeration.BackEndDB.Access Then
                    ' Access date literals are wrapped in # signs, while the SQL Server branch
                    ' below passes the same formatted timestamp as a quoted string.
                    SqlWhereClause = "Select Distinct [Hard Disk Name]  From " & tableassuming & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(Host) & " AND [VM Name]= " & Hyper_V_Suite_Common.mGlob.Quotes(strVmName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.Enumeration.BackEndDB.MsSql Then
                    SqlWhereClause = "Select Distinct [Hard Disk Name]  From " & tableassuming & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(Host) & " AND [VM Name]= " & Hyper_V_Suite_Common.mGlob.Quotes(strVmName) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Hyper_V_Suite_Common.mGlob.Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If
                ' GetHardDiskNames fills lstHDDNames from the distinct-disk query; when it stays
                ' empty, the slot loop takes the per-VM or per-host branch instead of the per-disk
                ' one.
                GetHardDiskNames(_collectorPath, SqlWhereClause, lstHDDNames)

                For Each SQLdr In lstHDDNames

                    ' Disks already registered for this VM and host are skipped. New ones are
                    ' keyed by VM name in a VM report and by host name otherwise.
                    If Not checkInstanceNameDuplication(SQLdr, strVmName, Host) Then
                        If _isVmReport Then

                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = SQLdr, .VMName = strVmName})
                        Else

                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = SQLdr, .HostName = Host})
                        End If
                    End If
                Next

                objProcessingDlg.SetMaxProgressBarValue(Total)
                ' Each pass covers one slot from updatetime to updatetime plus 30 minutes, and
                ' updatetime is advanced at the end of the pass.
                For i As Integer = 1 To Hour * 2
                    objProcessingDlg.SetProgress(Sno, Total)
                    stime = updatetime.ToShortTimeString()

                    nexttime = updatetime.AddMinutes(30)

                    objexecflag = False

                    ' rno has no initializer, so under VB rules it keeps its value across loop
                    ' passes instead of returning to zero. This keeps it in step with condflag for
                    ' the whole call.
                    Dim rno As Integer

                    If lstHDDNames.Count > 0 Then

                        For Each SQLdr In lstHDDNames
                            ' Resetting the flag per disk makes the first non-null average of each
                            ' disk in a slot claim a new row number.
                            objexecflag = False
                            For Each fistcolumn As String In Counters.Keys
                                Dim strname2 As String = fistcolumn
                                ' The SQL column name only has dots removed, so "Disk.Read/sec" is
                                ' queried as "DiskRead/sec".
                                If fistcolumn.Contains(".") Then
                                    fistcolumn = fistcolumn.Replace(".", "")
                                End If

                                ' The result column name has dots, backslashes and slashes turned
                                ' into spaces, so "Disk.Read/sec" becomes the dtresult2 column
                                ' "Disk Read sec".
                                If strname2.Contains(".") Or strname2.Contains("\") Or strname2.Contains("/") Then
                                    strname2 = strname2.Replace("\", " ")
                                    strname2 = strname2.Replace(".", " ")
                                    strname2 = strname2.Replace("/", " ")
                                End If

                                If Not dtresult2.Columns.Contains(strname2) Then
                                    dtresult2.Columns.Add(strname2, GetType(Double))
                                End If

                                dtResults = New DataTable
                                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.Enumeration.BackEndDB.Access Then
                                    ' Both slot bounds are inclusive, so a sample stamped exactly
                                    ' on a half-hour boundary is averaged into both adjacent
                                    ' slots.
                                    sqlcmd = "Select AVG([" & fistcolumn & "]) AS TEST From  " & tableassuming & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(Host) & " AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strVmName) & " AND [Hard Disk Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(SQLdr) & " AND [Time Stamped Recorded] >= #" & updatetime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & nexttime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.Enumeration.BackEndDB.MsSql Then
                                    sqlcmd = "Select AVG([" & fistcolumn & "]) AS TEST From  " & tableassuming & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(Host) & " AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strVmName) & " AND [Hard Disk Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(SQLdr) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(updatetime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(nexttime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If

                                etime = nexttime.ToShortTimeString()

                                ' dtResults is recreated before each query so that only this
                                ' counter's single AVG row is read.
                                FillChartDataFromDB(dtResults, sqlcmd, HostName)

                                If dtResults.Rows.Count > 0 Then
                                    For Each dtrow As DataRow In dtResults.Rows

                                        ' AVG returns NULL when the slot has no samples for this
                                        ' disk, and such slots add neither a row nor a Valuelist
                                        ' entry.
                                        If Not IsDBNull(dtrow(0)) Then
                                            ' Trace: rno and condflag start at 0. Counter A for
                                            ' disk C gives rno 1 > 0, so a row is added and
                                            ' condflag becomes 1. Counter B gives 1 <= 1 and fills
                                            ' Rows(0). Disk D then gives rno 2, which starts a
                                            ' second row.
                                            If Not objexecflag Then
                                                rno = rno + 1

                                                objexecflag = True
                                            End If

                                            Dim dblValue As Double = CDbl(dtrow(0))

                                            Dim Timervalue As String = stime & "-" & etime

                                            Dim timestrValue As String = updatetime.ToShortDateString() & "(" & Timervalue & ")"

                                            ' Valuelist is filled only in the per-disk branch,
                                            ' labelled with date and slot times, for example a
                                            ' short date followed by "(08:00-08:30)".
                                            Valuelist.Add(New KeyValuePair(Of String, Double)(timestrValue, dblValue))

                                            If rno <= condflag Then

                                                ' The value goes into the current counter's column
                                                ' of the row created for this disk and slot.
                                                dtresult2.Rows(condflag - 1)(strname2) = dblValue


                                            Else

                                                ' In grouped mode the row carries the VM name, and
                                                ' in host mode the VM cell is left empty. In both
                                                ' cases dblValue goes into the first counter column
                                                ' added to dtresult2.
                                                If objgroup Then

                                                    dtresult2.Rows.Add(Host, strVmName, SQLdr, timestrValue, dblValue)
                                                Else

                                                    dtresult2.Rows.Add(Host, "", SQLdr, timestrValue, dblValue)
                                                End If

                                                condflag = condflag + 1

                                            End If

                                        End If
                                    Next

                                End If

                            Next

                        Next


                    Else

                        ' With no disk names, one row per slot is built for the whole VM or host,
                        ' and the hard disk cell is left empty.
                        For Each fistcolumn As String In Counters.Keys

                            Dim strname2 As String = fistcolumn
                            If fistcolumn.Contains(".") Then
                                fistcolumn = fistcolumn.Replace(".", "")
                            End If

                            If strname2.Contains(".") Or strname2.Contains("\") Or strname2.Contains("/") Then
                                strname2 = strname2.Replace("\", " ")
                                strname2 = strname2.Replace(".", " ")
                                strname2 = strname2.Replace("/", " ")
                            End If

                            If Not dtresult2.Columns.Contains(strname2) Then
                                dtresult2.Columns.Add(strname2, GetType(Double))
                            End If

                            dtResults = New DataTable
                            ' The same averaging query as the disk branch is used here, but
                            ' without the hard disk filter.
                            If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.Enumeration.BackEndDB.Access Then
                                sqlcmd = "Select AVG([" & fistcolumn & "]) AS TEST From  " & tableassuming & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(Host) & " AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strVmName) & " AND [Time Stamped Recorded] >= #" & updatetime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & nexttime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.Enumeration.BackEndDB.MsSql Then
                                sqlcmd = "Select AVG([" & fistcolumn & "]) AS TEST From  " & tableassuming & " Where [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(Host) & " AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strVmName) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(updatetime.ToString("yyyy-MM-dd HH:mm:ss")) & "AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(nexttime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If

                            etime = nexttime.ToShortTimeString()


                            FillChartDataFromDB(dtResults, sqlcmd, HostName)

                            If dtResults.Rows.Count > 0 Then
                                For Each dtrow As DataRow In dtResults.Rows
                                    If Not IsDBNull(dtrow(0)) Then

                                        If Not objexecflag Then
                                            rno = rno + 1

                                            objexecflag = True
                                        End If

                                        Dim dblValue As Double = CDbl(dtrow(0))

                                        Dim Timervalue As String = stime & "-" & etime

                                        Dim timestrValue As String = updatetime.ToShortDateString() & "(" & Timervalue & ")"
                                        ' As in the disk branch, a row is only added for the first
                                        ' non-null counter of the slot, and later counters fill
                                        ' Rows(condflag - 1).
                                        If rno <= condflag Then

                                            dtresult2.Rows(condflag - 1)(strname2) = dblValue
                                        Else

                                            If objgroup Then

                                                dtresult2.Rows.Add(Host, strVmName, "", timestrValue, dblValue)
                                            Else

                                                dtresult2.Rows.Add(Host, "", "", timestrValue, dblValue)
                                            End If

                                            condflag = condflag + 1

                                        End If

                                    End If
                                Next

                            End If

                        Next

                    End If
                    ' The next slot starts exactly where this one ended, so slots are contiguous.
                    updatetime = nexttime

                    ' Sno drives the progress bar and is reset for each entry in CounterList.
                    Sno = Sno + 1
                Next



            Next

            ' The accumulated table is written once with htWhere, so an exception in any entry
            ' skips the write for all of them.
            FillDataTableInDB(dtresult2, _connectionString, htWhere)

        Catch ex As Exception
            ' Failures are logged with the error number and message and are not rethrown, so
            ' callers still receive whatever Valuelist holds.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateVMSummaryByhalfanHour")

        End Try

        ' Valuelist is returned even after an error, and it holds only entries from the per-disk
        ' branch.
        Return Valuelist
    End Function


#End Region


End Class
