Imports Hyper_V_Suite_Common
Partial Public Class PerformanceReport
    Inherits Hyper_V_Suite_Common.DataCollectionBase



    ''' <summary>
    ''' Works like SummarizeReport but is keyed by hard disk. For each item it finds the distinct
    ''' Hard Disk Name values for the host and VM in the _startTime to _endTime window. Then, for
    ''' each disk and each key of Counters, it reads values with their recorded times, merging
    ''' values of one disk that share a time into one row of dtSummary. Each value is also appended
    ''' to Valuelist, which is returned after dtSummary is written to strReportTableName.
    ''' </summary>
    Private Function SummarizeVmReport(ByVal strMonitorName As String, ByVal strCompareField As String, ByVal strInstanceName As String, ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, _
    ByVal lstPerformanceCollection As List(Of PerformanceCollection)) As Object
        Try
            Dim StrSQL As String = "" : Dim dtHardDisk As DataTable : Dim dtSummary As DataTable
            Dim HyperV As Object = Nothing : Dim Table As Object = Nothing
            Dim Hasrowvalue As Boolean = False : Dim HadPerformancevalue As Boolean = False
            Dim TempTable As String = String.Empty : dtHardDisk = New DataTable
            Dim timeRows As New Dictionary(Of String, DataRow) : Dim lstdiskNames As List(Of String)
            Dim StarDateTime As DateTime = _startTime : Dim EndDateTime As DateTime = _endTime
            Dim strSummary As String = "" : Dim strDate As String = "" : Dim ChartDateTime As String = "" : Dim HardDiskName As String = ""
            Dim i As Integer = 0 : Dim Coldata As Boolean = False : dtSummary = New DataTable
            Dim diskname As String = String.Empty : Dim strVMName As String = String.Empty : Dim strHostName As String = String.Empty
            lstdiskNames = New List(Of String)
            ' The fixed columns are Host Name, VM Name (when blnIsFromVM), Hard Disk Name and
            ' Summarize(Raw Data), in that order. The positional Rows.Add calls below depend on
            ' this order and put the recorded time in Summarize(Raw Data).
            If Not dtSummary.Columns.Contains("Host Name") Then
                dtSummary.Columns.Add("Host Name", GetType(String))
            End If
            If blnIsFromVM AndAlso Not dtSummary.Columns.Contains("VM Name") Then
                dtSummary.Columns.Add("VM Name", GetType(String))
            End If
            If Not dtSummary.Columns.Contains("Hard Disk Name") Then
                dtSummary.Columns.Add("Hard Disk Name", GetType(String))
            End If
            If Not dtSummary.Columns.Contains("Summarize(Raw Data)") Then
                dtSummary.Columns.Add("Summarize(Raw Data)", GetType(String))
            End If
            For Each pcinfo As PerformanceCollection In lstPerformanceCollection
                ' StarDateTime is reset per item and, with EndDateTime, bounds the value queries;
                ' strSQLVMName is rebuilt for each item.
                Dim strSQLVMName As String = "" : StarDateTime = _startTime
                ' When blnIsFromVM is False, strVMName is not set here, yet every query below
                ' still filters on VM Name with it. It therefore holds the value from an earlier
                ' item, or an empty string on the first.
                If blnIsFromVM Then
                    strVMName = pcinfo.VMName
                    strHostName = pcinfo.HostName
                    diskname = pcinfo.TaskName
                Else
                    strHostName = pcinfo.HostName
                    diskname = pcinfo.TaskName
                End If

                ' The Access back end takes the table from the monitor name and refreshes
                ' _collectorPath for the item's task. MsSql names the table from the monitor and
                ' the task and leaves _collectorPath as it was. Access queries write the window
                ' bounds as #...# date literals, while MsSql queries write them as quoted text.
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    TempTable = GetMonitorTableName(strMonitorName)
                    _collectorPath = CStr(Me.GetListFilePath(diskname, "DataCollector", CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    TempTable = GetMonitorTableFullName(strMonitorName, diskname)
                End If
                ' A new list is made per item, so the disk names of one item are not reused for
                ' the next.
                lstdiskNames = New List(Of String)
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    strSQLVMName = "Select Distinct [Hard Disk Name]  From " & TempTable & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Time Stamped Recorded] >= #" & _startTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _endTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    strSQLVMName = "Select Distinct [Hard Disk Name]  From " & TempTable & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Time Stamped Recorded] >= " & Quotes(_startTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(_endTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If
                ' GetHardDiskNames fills lstdiskNames using the distinct-disk query built above.
                GetHardDiskNames(_collectorPath, strSQLVMName, lstdiskNames)
                For Each InstanceName As String In lstdiskNames
                    ' A disk is added to CounterInstance, always with the VM name, only when
                    ' checkInstanceNameDuplication returns False for it with the current VM and
                    ' host.
                    If checkInstanceNameDuplication(InstanceName, strVMName, strHostName) = False Then
                        CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = InstanceName, .VMName = strVMName})
                    End If
                Next
                If lstdiskNames.Count > 0 Then
                    For Each diskName2 As String In lstdiskNames
                        ' timeRows is cleared per disk, so rows merge by time only within one
                        ' disk; two disks recorded at the same time get separate rows.
                        timeRows.Clear() : Hasrowvalue = False
                        For Each CounterName As String In Counters.Keys
                            ' The counter key gives two names. CounterName, with dots turned into
                            ' spaces, is the query column, and HardDiskName, with backslashes,
                            ' dots and slashes turned into spaces, is the summary column. For
                            ' example, "Disk.Reads/sec" reads [Disk Reads/sec] and is stored in
                            ' "Disk Reads sec". This differs from SummarizeReport, which drops
                            ' dots from the query column.
                            HardDiskName = CounterName
                            If CounterName.Contains(".") Then CounterName = CounterName.Replace(".", " ")
                            If HardDiskName.Contains(".") Or HardDiskName.Contains("\") Or HardDiskName.Contains("/") Then
                                HardDiskName = HardDiskName.Replace("\", " ")
                                HardDiskName = HardDiskName.Replace(".", " ")
                                HardDiskName = HardDiskName.Replace("/", " ")
                            End If
                            ' Each counter column is added once, as Double, on first use; rows
                            ' created earlier hold DBNull in it.
                            If Not dtSummary.Columns.Contains(HardDiskName) Then
                                dtSummary.Columns.Add(HardDiskName, GetType(Double))
                            End If
                            dtHardDisk = New DataTable
                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                StrSQL = "Select Distinct [" & CounterName & "],[Time Stamped Recorded]  From  " & TempTable & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Hard Disk Name] =" & Quotes(diskName2) & " AND [Time Stamped Recorded] >= #" & StarDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & EndDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                StrSQL = "Select Distinct [" & CounterName & "],[Time Stamped Recorded]  From  " & TempTable & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Hard Disk Name] =" & Quotes(diskName2) & " AND [Time Stamped Recorded] >= " & Quotes(StarDateTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(EndDateTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                            ' Column 0 of dtHardDisk is the counter value and column 1 the
                            ' recorded time; null values are skipped and create no row.
                            FillChartDataFromDB(dtHardDisk, StrSQL, strHostName)
                            If dtHardDisk.Rows.Count > 0 Then
                                For Each ldrDate As DataRow In dtHardDisk.Rows
                                    If Not IsDBNull(ldrDate.Item(0)) Then
                                        i = i + 1
                                        If Hasrowvalue = False Then Hasrowvalue = True
                                        ' The value goes through CDbl and the time through CStr.
                                        ' The time string is both the merge key and the text
                                        ' stored in the row, and the label is the short date of
                                        ' StarDateTime followed by the time in parentheses.
                                        Dim numvalue As Double = CDbl(ldrDate.Item(0))
                                        Dim DatTimevalue As String = CStr(ldrDate.Item(1))
                                        ChartDateTime = StarDateTime.ToShortDateString & "(" & DatTimevalue & ")"
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(ChartDateTime, numvalue))
                                        ' Each value goes into the row of its recorded time in
                                        ' this disk's rows.
                                        If timeRows.ContainsKey(DatTimevalue) Then
                                            timeRows(DatTimevalue).Item(HardDiskName) = numvalue
                                        Else
                                            If blnIsFromVM Then
                                                ' Rows.Add fills the fixed columns by position and
                                                ' returns the new row, whose counter column is then
                                                ' set; the row is kept under its time. For example,
                                                ' counters A and B both at t1 on disk D give one row
                                                ' (host, vm, D, t1) with both A and B set.
                                                dtSummary.Rows.Add(strHostName, strVMName, diskName2, DatTimevalue).Item(HardDiskName) = numvalue
                                            Else
                                                dtSummary.Rows.Add(strHostName, diskName2, DatTimevalue).Item(HardDiskName) = numvalue
                                            End If
                                            timeRows(DatTimevalue) = dtSummary.Rows(dtSummary.Rows.Count - 1)
                                        End If
                                    End If
                                Next
                            End If

                        Next
                    Next
                Else
                    ' This VM's rows by recorded time.
                    timeRows.Clear()
                    ' Without disk names, each counter is read for the host and VM with no Hard
                    ' Disk Name filter and no Distinct, and all counters of the item share one set
                    ' of rows by recorded time.
                    For Each CounterName As String In Counters.Keys
                        HardDiskName = CounterName
                        If CounterName.Contains(".") Then CounterName = CounterName.Replace(".", " ")
                        If HardDiskName.Contains(".") Or HardDiskName.Contains("\") Or HardDiskName.Contains("/") Then
                            HardDiskName = HardDiskName.Replace("\", " ")
                            HardDiskName = HardDiskName.Replace(".", " ")
                            HardDiskName = HardDiskName.Replace("/", " ")
                        End If
                        If Not dtSummary.Columns.Contains(HardDiskName) Then
                            dtSummary.Columns.Add(HardDiskName, GetType(Double))
                        End If
                        dtHardDisk = New DataTable
                        If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                            StrSQL = "Select [" & CounterName & "],[Time Stamped Recorded]  From  " & TempTable & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Time Stamped Recorded] >= #" & StarDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & EndDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                        ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                            StrSQL = "Select [" & CounterName & "],[Time Stamped Recorded]  From  " & TempTable & " Where [Host Name] =" & Quotes(strHostName) & " AND [VM Name]= " & Quotes(strVMName) & " AND [Time Stamped Recorded] >= " & Quotes(StarDateTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(EndDateTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                        End If
                        FillChartDataFromDB(dtHardDisk, StrSQL, strHostName)
                        If dtHardDisk.Rows.Count > 0 Then
                            For Each ldrDate As DataRow In dtHardDisk.Rows
                                If Not IsDBNull(ldrDate.Item(0)) Then
                                    i = i + 1
                                    If Not Hasrowvalue Then Hasrowvalue = True
                                    Dim numvalue As Double = CDbl(ldrDate.Item(0))
                                    Dim DatTimevalue As String = CStr(ldrDate.Item(1))
                                    ChartDateTime = StarDateTime.ToShortDateString & "(" & DatTimevalue & ")"
                                    Valuelist.Add(New KeyValuePair(Of String, Double)(ChartDateTime, numvalue))
                                    If timeRows.ContainsKey(DatTimevalue) Then
                                        timeRows(DatTimevalue).Item(HardDiskName) = numvalue
                                    Else
                                        If blnIsFromVM Then
                                            ' These rows carry an empty Hard Disk Name; otherwise
                                            ' merging works as in the disk branch.
                                            dtSummary.Rows.Add(strHostName, strVMName, "", DatTimevalue).Item(HardDiskName) = numvalue
                                        Else
                                            dtSummary.Rows.Add(strHostName, "", DatTimevalue).Item(HardDiskName) = numvalue
                                        End If
                                        timeRows(DatTimevalue) = dtSummary.Rows(dtSummary.Rows.Count - 1)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If

            Next
            ' dtSummary is written only once every item is done, so an exception on any item skips
            ' the write.
            FillDataTableInDB(dtSummary, _connectionString, strReportTableName)
        Catch ex As Exception
            ' The error is logged under the name SummarizeVMSummaryReport, then rethrown with
            ' Throw, which keeps the original stack trace.
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "SummarizeVMSummaryReport")
            Throw
        End Try
        ' Valuelist is not local and is only appended to here, so the returned list also keeps
        ' pairs from before the call.
        Return Valuelist
    End Function

End Class
