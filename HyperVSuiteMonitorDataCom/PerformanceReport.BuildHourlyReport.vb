Imports Hyper_V_Suite_Common
Imports System.Data.OleDb
Imports System.Management
Imports System.Management.Automation

Partial Public Class PerformanceReport
    Inherits DataCollectionBase


    ''' <summary>
    ''' Builds an hourly summary for each entry of objPerfCollList. It steps from _startTime in
    ''' one-hour buckets and runs one AVG query per counter in Counters, per hard disk when disk
    ''' names are found. Each non-null average is appended to Valuelist and written into dtValue.
    ''' dtValue is then saved once through FillDataTableInDB with mIsVM, and Valuelist is returned.
    ''' </summary>
    Private Function BuildHourlyReport(ByVal mTableName As String, ByVal VtblName As String, ByVal DstblName As String, ByVal mIsGroup As Boolean, ByVal mIsVM As String, ByVal objPerfCollList As List(Of PerformanceCollection))

        Dim iVal As Integer
        ' Counts the (hour, disk) groups that produced at least one non-null average. Compared
        ' with iRow, it decides whether a value opens a new dtValue row or fills the current one.
        ' It is never reset, so it stays in step with iRow across all collections.
        Dim iFoundCount As Integer
        Dim mValue As Double
        Dim IsFound As Boolean = False
        Dim AvgAdd, AvgSubtract As Object
        Dim SQL As String
        AvgAdd = Nothing
        AvgSubtract = Nothing
        Dim mHostName, mVMName, sHourlyReading, strTaskName, strTableName As String
        Dim eHourlyReading As String
        Dim IsHardDisk As Boolean = False
        Dim IsSpaceFound As Boolean = False
        Dim vSpaceCaption As String
        Dim dtMay As New DataTable
        Dim Keycount As Integer = 0
        Dim startTime As DateTime
        Dim endTime As DateTime
        startTime = _startTime
        SQL = ""
        sHourlyReading = ""
        Dim strTime As String = ""
        Dim dtValue As New DataTable
        ' Number of rows added to dtValue so far, so iRow - 1 indexes the row currently being
        ' filled.
        Dim iRow As Integer = 0
        Dim iProgressMax As Integer
        vSpaceCaption = String.Empty
        mHostName = String.Empty
        strTaskName = String.Empty
        mVMName = String.Empty
        strTableName = ""
        Dim instanceList As New List(Of String)
        Dim VolumeName As String
        Dim strCounter As String
        Dim qValue As String

        Try

            If Not dtValue.Columns.Contains("Host Name") Then

                dtValue.Columns.Add("Host Name", GetType(String))
            End If
            ' The column order Host Name, optional VM Name, Hard Disk Name, Summarize(By Hourly)
            ' must match the positional dtValue.Rows.Add calls below; counter columns are appended
            ' after these.
            If mIsGroup = True Then
                If Not dtValue.Columns.Contains("VM Name") Then

                    dtValue.Columns.Add("VM Name", GetType(String))
                End If
            End If
            If Not dtValue.Columns.Contains("Hard Disk Name") Then
                dtValue.Columns.Add("Hard Disk Name", GetType(String))
            End If
            If Not dtValue.Columns.Contains("Summarize(By Hourly)") Then

                dtValue.Columns.Add("Summarize(By Hourly)", GetType(String))
            End If

            ' Number of one-hour buckets. For example, 08:00 to 14:00 on the same day gives 6
            ' buckets, 08:00-09:00 through 13:00-14:00.
            Keycount = CInt(DateDiff(DateInterval.Hour, _startTime, _endTime))

            For Each objPerfCollection As PerformanceCollection In objPerfCollList

                iVal = 0

                If mIsGroup = True Then
                    mVMName = objPerfCollection.VMName
                    mHostName = objPerfCollection.HostName

                    strTaskName = objPerfCollection.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Hourly Report for Selected VM " & Quotes(mVMName) & Space(1) & "in" & Space(1) & Quotes(mHostName) & "...")
                Else
                    mHostName = objPerfCollection.HostName

                    strTaskName = objPerfCollection.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Hourly Report for Selected Host " & Quotes(mHostName) & Space(1) & "...")
                End If

                ' Progress restarts for each collection, with one step per hour bucket.
                iProgressMax = Keycount

                objProcessingDlg.SetMaxProgressBarValue(iProgressMax)

                ' Each collection walks the full range again because the hour loop below advances
                ' startTime.
                startTime = _startTime

                Dim strSearch As String = ""

                ' Access reads a per-task table name plus the task's DataCollector path into
                ' _collectorPath. SQL Server uses a full table name built from the task name, and
                ' _collectorPath keeps its previous value.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strTableName = GetMonitorTableName(mTableName)
                    Dim strPath As String = ""
                    _collectorPath = CStr(GetListFilePath(strTaskName, "DataCollector", mGlob.CurrentPath(strPath, True)))
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then

                    strTableName = GetMonitorTableFullName(mTableName, strTaskName)

                End If
                instanceList = New List(Of String)

                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    ' Access needs #...# date literals while SQL Server takes quoted strings. Both
                    ' span the whole report range with both ends included and return the distinct
                    ' hard disk names for this host and VM.
                    strSearch = "Select Distinct [Hard Disk Name]  From " & (strTableName) & " Where [Host Name] =" & Quotes(mHostName) & " AND [VM Name]= " & Quotes(mVMName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strSearch = "Select Distinct [Hard Disk Name]  From " & (strTableName) & " Where [Host Name] =" & Quotes(mHostName) & " AND [VM Name]= " & Quotes(mVMName) & " AND [Time Stamped Recorded] >= " & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If

                GetHardDiskNames(_collectorPath, strSearch, instanceList)
                For Each strInstance As String In instanceList

                    ' Each disk name is registered in CounterInstance at most once, tied to the VM
                    ' name for a VM report (_isVmReport) or to the host name otherwise.
                    If Not checkInstanceNameDuplication(strInstance, mVMName, mHostName) Then
                        If _isVmReport = True Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strInstance, .VMName = mVMName})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strInstance, .HostName = mHostName})
                        End If

                    End If
                Next

                ' Hour loop: bucket i covers startTime to startTime plus one hour, and startTime
                ' moves forward at the end of each pass.
                For i As Integer = 1 To Keycount

                    ' IsFound is reset here per hour and again per disk inside the disk loop,
                    ' which fixes what counts as one row group.
                    IsFound = False
                    sHourlyReading = startTime.ToShortTimeString
                    endTime = startTime.AddHours(1)

                    objProcessingDlg.SetProgress(iVal, iProgressMax)

                    ' With disk names, each disk gets its own rows per hour; without them, one row
                    ' per hour is written with an empty Hard Disk Name.
                    If instanceList.Count > 0 Then

                        For Each strInstanceList As String In instanceList
                            IsFound = False
                            ' Each counter key yields two names. strCounter, with dots removed, is
                            ' the database column averaged in SQL. VolumeName, with backslash, dot
                            ' and slash turned into spaces, is the dtValue column. For example,
                            ' "Avg.Disk sec/Read" gives "AvgDisk sec/Read" in the query and "Avg
                            ' Disk sec Read" in the table.
                            For Each strCounter In Counters.Keys

                                VolumeName = strCounter

                                If strCounter.Contains(".") Then
                                    strCounter = strCounter.Replace(".", "")
                                End If

                                If VolumeName.Contains(".") Or VolumeName.Contains("\") Or VolumeName.Contains("/") Then
                                    VolumeName = VolumeName.Replace("\", " ")

                                    VolumeName = VolumeName.Replace(".", " ")

                                    VolumeName = VolumeName.Replace("/", " ")
                                End If

                                ' A counter column is added the first time it is met and reused
                                ' for later hours, disks and collections.
                                If dtValue.Columns.Contains(VolumeName) = False Then
                                    dtValue.Columns.Add(VolumeName, GetType(System.Double))
                                End If

                                ' A new table per query keeps the result of the previous counter
                                ' from being read again.
                                dtMay = New DataTable

                                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then

                                    ' The upper bound is exclusive here, so a sample stamped
                                    ' exactly on the hour falls only into the following bucket.
                                    SQL = "Select AVG([" & strCounter & "]) AS TEST From " & (strTableName) & " Where [Host Name] =" & Quotes(mHostName) & " AND [VM Name]= " & Quotes(mVMName) & " AND [Hard Disk Name] =" & Quotes(strInstanceList) & " AND [Time Stamped Recorded] >= #" & startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & (endTime.ToString("yyyy-MM-dd HH:mm:ss")) & "#"

                                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then

                                    SQL = "Select AVG([" & strCounter & "]) AS TEST From  " & (strTableName) & " Where [Host Name] =" & Quotes(mHostName) & " AND [VM Name]= " & Quotes(mVMName) & " AND [Hard Disk Name] =" & Quotes(strInstanceList) & " AND [Time Stamped Recorded] >= " & Quotes(startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                End If

                                strTime = endTime.ToShortTimeString
                                FillChartDataFromDB(dtMay, SQL, HostName)
                                If dtMay.Rows.Count > 0 Then
                                    For Each drrow As DataRow In dtMay.Rows
                                        ' AVG over no matching rows returns NULL. Such counters
                                        ' add nothing, and an hour with no data for a disk adds no
                                        ' row.
                                        If Not IsDBNull(drrow(0)) Then

                                            ' The first non-null counter of this hour and disk
                                            ' marks a new group, which forces a new row below.
                                            If IsFound = False Then
                                                iFoundCount = iFoundCount + 1
                                                IsFound = True
                                            End If
                                            mValue = CDbl(drrow(0))
                                            eHourlyReading = sHourlyReading + "-" + strTime
                                            ' The label is the bucket's short date followed by its
                                            ' start and end short times in parentheses, so its
                                            ' text follows the current culture.
                                            qValue = startTime.ToShortDateString + "(" + eHourlyReading + ")"
                                            ' One entry is added per counter per bucket, so the
                                            ' same label appears once for each counter and disk
                                            ' that had data.
                                            Valuelist.Add(New KeyValuePair(Of String, Double)(qValue, mValue))
                                            ' Example: the first value of a group raises
                                            ' iFoundCount to 1 while iRow is 0, so a row is added
                                            ' and iRow becomes 1. The next counter of the same
                                            ' group finds 1 <= 1 and writes into row 0. The next
                                            ' group raises iFoundCount to 2 and adds row 1.
                                            If iFoundCount <= iRow Then
                                                dtValue.Rows(iRow - 1)(VolumeName) = mValue
                                            Else
                                                If mIsGroup = True Then
                                                    dtValue.Rows.Add(mHostName, mVMName, strInstanceList, qValue)
                                                Else
                                                    dtValue.Rows.Add(mHostName, strInstanceList, qValue)
                                                End If

                                                iRow = iRow + 1
                                                dtValue.Rows(iRow - 1)(VolumeName) = mValue

                                            End If
                                        End If
                                    Next
                                End If

                            Next
                        Next

                    Else
                        ' Same per-counter averaging as the disk path, but without a Hard Disk
                        ' Name filter, and IsFound is only reset per hour.
                        For Each Countr As String In Counters.Keys
                            strCounter = Countr

                            VolumeName = strCounter

                            If strCounter.Contains(".") Then
                                strCounter = strCounter.Replace(".", "")
                            End If

                            If VolumeName.Contains(".") Or VolumeName.Contains("\") Or VolumeName.Contains("/") Then
                                VolumeName = VolumeName.Replace("\", " ")

                                VolumeName = VolumeName.Replace(".", " ")

                                VolumeName = VolumeName.Replace("/", " ")
                            End If

                            If dtValue.Columns.Contains(VolumeName) = False Then
                                dtValue.Columns.Add(VolumeName, GetType(System.Double))
                            End If

                            dtMay = New DataTable

                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then

                                SQL = "Select AVG([" & strCounter & "]) AS TEST From  " & (strTableName) & " Where [Host Name] =" & Quotes(mHostName) & " AND [VM Name]= " & Quotes(mVMName) & " AND [Time Stamped Recorded] >= #" & startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & (endTime.ToString("yyyy-MM-dd HH:mm:ss")) & "#"

                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then

                                SQL = "Select AVG([" & strCounter & "]) AS TEST From  " & (strTableName) & " Where [Host Name] =" & Quotes(mHostName) & " AND [VM Name]= " & Quotes(mVMName) & " AND [Time Stamped Recorded] >= " & Quotes(startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                            End If

                            ' The end time of the bucket forms the second half of the hourly
                            ' label.
                            strTime = endTime.ToShortTimeString
                            FillChartDataFromDB(dtMay, SQL, HostName)
                            If dtMay.Rows.Count > 0 Then
                                For Each drrow As DataRow In dtMay.Rows
                                    If Not IsDBNull(drrow(0)) Then

                                        If IsFound = False Then
                                            iFoundCount = iFoundCount + 1
                                            IsFound = True
                                        End If

                                        mValue = CDbl(drrow(0))

                                        eHourlyReading = sHourlyReading + "-" + strTime
                                        qValue = startTime.ToShortDateString + "(" + eHourlyReading + ")"
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(qValue, mValue))
                                        If iFoundCount <= iRow Then
                                            dtValue.Rows(iRow - 1)(VolumeName) = mValue
                                        Else
                                            If mIsGroup = True Then
                                                ' An empty string fills the Hard Disk Name column so
                                                ' the positional values still line up with the
                                                ' columns.
                                                dtValue.Rows.Add(mHostName, mVMName, "", qValue)
                                            Else
                                                dtValue.Rows.Add(mHostName, "", qValue)
                                            End If

                                            iRow = iRow + 1
                                            dtValue.Rows(iRow - 1)(VolumeName) = mValue
                                        End If

                                    End If

                                Next
                            End If

                        Next
                    End If

                    ' The next bucket starts where this one ended.
                    startTime = endTime
                    iVal = iVal + 1
                Next

            Next

            ' dtValue is written only here, after all collections, so a failure earlier in the
            ' method means no rows from this call reach the database.
            FillDataTableInDB(dtValue, _connectionString, mIsVM)

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller still gets Valuelist with whatever
            ' was added before the failure.
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateVMSummaryByHour")
        End Try
        ' Valuelist is not cleared in this method, so entries from earlier calls remain in it.
        Return Valuelist
    End Function


End Class
