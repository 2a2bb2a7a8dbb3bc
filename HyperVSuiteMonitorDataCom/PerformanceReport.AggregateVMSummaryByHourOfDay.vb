' Builds an hour-of-day summary of average counter values for each monitored VM or host and saves
' it as a report table. For each entry and each hour-day value, it averages every counter column
' of the monitor table. When counter instances match the host or VM, the averages are split by
' hard disk; otherwise they are taken over the whole host and VM. Each group with at least one
' non-null average becomes one row, and later queries for the same group fill that row's counter
' columns. The table is written to the database once, at the end, and every average is also
' appended to the shared Valuelist.
Imports Hyper_V_Suite_Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Partial Public Class PerformanceReport
    Inherits DataCollectionBase


    ''' <summary>
    ''' The blnIsFromVM argument decides whether a VM Name column exists and so how many positional
    ''' values each new row takes. Averages are read from strMonitorTableName, and the finished
    ''' table is written to strReportTableName. Each HourDaysList value is both a query filter and
    ''' the text stored in the summary column.
    ''' </summary>
    Private Sub AggregateVMSummaryByHourofDay(ByVal lstPerformanceCollection As List(Of PerformanceCollection), ByVal lstCounterInstance As List(Of CounterInstance), ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal strMonitorTableName As String, ByVal HourDaysList As List(Of String))
        Dim RepTable As New DataTable
        Dim repTable2 As New DataTable
        ' This counts the rows added to repTable2 across all VMs and hours, so row cnt - 1 is
        ' always the most recently added row.
        Dim cnt As Integer = 0
        ' This is True once the current group (a disk instance, or an hour when no instances
        ' match) has produced a non-null average and so owns a row.
        Dim Flag As Boolean = False
        Dim recno As Integer
        Dim RowCount As Integer
        Dim SQLcon As Object = Nothing
        Dim VMQuery As String
        Dim taskname1 As String = String.Empty
        Dim HostDescription As String = String.Empty
        Dim ReportDescription As String = String.Empty
        ' This counts the groups that have produced a non-null average. Comparing it with cnt
        ' decides whether a value fills the latest row or starts a new one.
        Dim flgreccnt As Integer = 0
        Try
            ' These columns (VM Name only in a VM report) must stay first and in this order, because
            ' Rows.Add below places its values by column position, not by name.
            If Not repTable2.Columns.Contains("Host Name") Then
                repTable2.Columns.Add("Host Name", GetType(String))
            End If
            If blnIsFromVM AndAlso Not repTable2.Columns.Contains("VM Name") Then
                repTable2.Columns.Add("VM Name", GetType(String))
            End If
            If Not repTable2.Columns.Contains("Hard Disk Name") Then
                repTable2.Columns.Add("Hard Disk Name", GetType(String))
            End If
            If Not repTable2.Columns.Contains("Summarize(By Every Hour of the day)") Then
                repTable2.Columns.Add("Summarize(By Every Hour of the day)", GetType(String))
            End If
            For Each obj As PerformanceCollection In lstPerformanceCollection
                recno = 0
                ReportDescription = obj.VMName
                HostDescription = obj.HostName
                taskname1 = obj.TaskName
                objProcessingDlg.SetReportDescription("Aggregating Every Hour of the day summarize report for Selected VM " & Quotes(ReportDescription) & Space(1) & "in" & Space(1) & Quotes(HostDescription) & "...")
                ' The progress bar is sized per VM and counts hour-day values, so recno restarts
                ' at zero for each entry.
                RowCount = HourDaysList.Count
                objProcessingDlg.SetMaxProgressBarValue(RowCount)
                For Each Col As String In HourDaysList
                    objProcessingDlg.SetProgress(recno, RowCount)
                    Flag = False
                    ' A match on either the host name or the VM name is enough, so instances of
                    ' other VMs on the same host are also tried. The query below still filters on
                    ' this VM, so only disks with data for it yield rows.
                    If lstCounterInstance.Exists(Function(i) String.Equals(i.HostName, HostDescription, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(i.VMName, ReportDescription, StringComparison.InvariantCultureIgnoreCase)) Then
                        For Each objCorderInstance As CounterInstance In lstCounterInstance
                            If String.Equals(objCorderInstance.HostName, HostDescription, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(objCorderInstance.VMName, ReportDescription, StringComparison.InvariantCultureIgnoreCase) Then
                                ' This is reset for each instance so that each disk instance gets
                                ' its own row.
                                Flag = False
                                For Each Key As String In Counters.Keys
                                    'Exists Column will be avoided
                                    Dim strKey As String = Key
                                    'Replace the dot values into space
                                    If strKey.Contains(".") Or strKey.Contains("\") Or strKey.Contains("/") Then
                                        ' The cleaned name is used both as the DataTable column
                                        ' and as the bracketed SQL column name, so the monitor
                                        ' table's columns must carry the same cleaned names. For
                                        ' example, "Disk.Read/sec" becomes "Disk Read sec".
                                        strKey = strKey.Replace(".", " ")
                                        strKey = strKey.Replace("\", " ")
                                        strKey = strKey.Replace("/", " ")
                                    End If

                                    If Not repTable2.Columns.Contains(strKey) Then
                                        'Each Counters Applied as a Column for DataTable
                                        repTable2.Columns.Add(strKey, GetType(Double))
                                    End If
                                    ' A fresh table is used for each query so that row(0) holds
                                    ' only this query's average.
                                    RepTable = New DataTable
                                    ' AVG returns a single row, which is NULL when no monitor rows
                                    ' match the filters; that case is skipped below.
                                    Dim strQ As String = "Select AVG([" & strKey & "]) AS TEST From  [" & strMonitorTableName & "] " & " Where [Host Name] = @HostName AND [VM Name] = " _
                                                & "@VMName AND [Hard Disk Name] = @HardDiskName AND  [HourDay] = @HourDay"
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        VMQuery = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                        Dim FromCommand As New OleDbDataAdapter(strQ, VMQuery)
                                        Dim CommandBuilder As New OleDbCommandBuilder(FromCommand)
                                        ' OleDb binds these parameters by position, so the
                                        ' AddWithValue calls must stay in the same order as the
                                        ' placeholders in strQ. A Nothing name is bound as an
                                        ' empty string.
                                        FromCommand.SelectCommand.Parameters.AddWithValue("@HostName", If(HostDescription, String.Empty))
                                        FromCommand.SelectCommand.Parameters.AddWithValue("@VMName", If(ReportDescription, String.Empty))
                                        FromCommand.SelectCommand.Parameters.AddWithValue("@HardDiskName", If(objCorderInstance.InstanceName, String.Empty))
                                        FromCommand.SelectCommand.Parameters.AddWithValue("@HourDay", If(Col, String.Empty))
                                        FromCommand.Fill(RepTable)
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        ' The connection is opened and closed around every single
                                        ' query.
                                        OpenSQLConnection(SQLcon, ADConnectionManager.GetSQLDBName())
                                        Dim strSQLCommand As SqlCommand = New SqlCommand(strQ, SQLcon)
                                        strSQLCommand.Parameters.AddWithValue("@HostName", If(HostDescription, String.Empty))
                                        strSQLCommand.Parameters.AddWithValue("@VMName", If(ReportDescription, String.Empty))
                                        strSQLCommand.Parameters.AddWithValue("@HardDiskName", If(objCorderInstance.InstanceName, String.Empty))
                                        strSQLCommand.Parameters.AddWithValue("@HourDay", If(Col, String.Empty))
                                        Dim SQLAdp As SqlDataAdapter = New SqlDataAdapter(strSQLCommand)
                                        SQLAdp.Fill(RepTable)
                                        CloseSQLConnection(SQLcon, False)
                                    End If
                                    If RepTable.Rows.Count > 0 Then
                                        For Each row As DataRow In RepTable.Rows
                                            If Not IsDBNull(row(0)) Then
                                                If Not Flag Then
                                                    ' For example, with cnt = 0, the first non-null
                                                    ' average of a group raises flgreccnt to 1. Because
                                                    ' 1 > 0, a row is added and cnt becomes 1. The
                                                    ' group's next counter sees 1 <= 1 and writes into
                                                    ' Rows(0). The next group raises flgreccnt to 2,
                                                    ' which starts Rows(1).
                                                    flgreccnt = flgreccnt + 1
                                                    Flag = True
                                                End If
                                                Dim dblAverage As Double = CDbl(row(0))
                                                ' Each non-null average is recorded with its
                                                ' hour-day value, independently of where it lands in
                                                ' the table.
                                                Valuelist.Add(New KeyValuePair(Of String, Double)(Col, dblAverage))
                                                If flgreccnt <= cnt Then
                                                    ' Counters whose average is NULL leave this column
                                                    ' as DBNull in the row.
                                                    repTable2.Rows(cnt - 1)(strKey) = dblAverage
                                                Else
                                                    '3.each rows added include one selected vm
                                                    If blnIsFromVM Then
                                                        ' Rows.Add returns the new row, so the counter that
                                                        ' created the row is stored on it at once. The other
                                                        ' counter columns stay empty until later queries in
                                                        ' the same group fill them.
                                                        repTable2.Rows.Add(HostDescription, ReportDescription, objCorderInstance.InstanceName, Col).Item(strKey) = dblAverage
                                                    Else
                                                        repTable2.Rows.Add(HostDescription, objCorderInstance.InstanceName, Col).Item(strKey) = dblAverage
                                                    End If
                                                    ' Incrementing cnt after the add keeps flgreccnt
                                                    ' equal to cnt, so the same group's later counters
                                                    ' fall into the branch above.
                                                    cnt = cnt + 1
                                                End If
                                            End If
                                        Next
                                    End If

                                Next
                            End If
                        Next
                    Else
                        ' With no counter instances of this host or VM, the query has no
                        ' hard-disk filter and the disk column is left empty.
                        For Each Key As String In Counters.Keys
                            'Exists Column will be avoided
                            Dim strKey As String = Key
                            'Replace the dot values into space
                            If strKey.Contains(".") Or strKey.Contains("\") Or strKey.Contains("/") Then
                                strKey = strKey.Replace(".", " ")
                                strKey = strKey.Replace("\", " ")
                                strKey = strKey.Replace("/", " ")
                            End If

                            If Not repTable2.Columns.Contains(strKey) Then
                                'Each Counters Applied as a Column for DataTable
                                repTable2.Columns.Add(strKey, GetType(Double))
                            End If
                            ' The query has no disk filter, so each average covers every disk of
                            ' this host and VM for the hour.
                            RepTable = New DataTable
                            Dim strQ As String = "Select AVG([" & strKey & "]) AS TEST From  [" & strMonitorTableName & "] " & " Where [Host Name] = @HostName AND [VM Name] = " _
                                        & "@VMName AND  [HourDay] = @HourDay"
                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                VMQuery = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                Dim FromCommand As New OleDbDataAdapter(strQ, VMQuery)
                                Dim CommandBuilder As New OleDbCommandBuilder(FromCommand)
                                FromCommand.SelectCommand.Parameters.AddWithValue("@HostName", If(HostDescription, String.Empty))
                                FromCommand.SelectCommand.Parameters.AddWithValue("@VMName", If(ReportDescription, String.Empty))
                                FromCommand.SelectCommand.Parameters.AddWithValue("@HourDay", If(Col, String.Empty))
                                FromCommand.Fill(RepTable)
                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                OpenSQLConnection(SQLcon, ADConnectionManager.GetSQLDBName())
                                Dim strSQLCommand As SqlCommand = New SqlCommand(strQ, SQLcon)
                                strSQLCommand.Parameters.AddWithValue("@HostName", If(HostDescription, String.Empty))
                                strSQLCommand.Parameters.AddWithValue("@VMName", If(ReportDescription, String.Empty))
                                strSQLCommand.Parameters.AddWithValue("@HourDay", If(Col, String.Empty))
                                Dim SQLAdp As SqlDataAdapter = New SqlDataAdapter(strSQLCommand)
                                SQLAdp.Fill(RepTable)
                                CloseSQLConnection(SQLcon, False)
                            End If
                            If RepTable.Rows.Count > 0 Then
                                For Each row As DataRow In RepTable.Rows
                                    If Not IsDBNull(row(0)) Then
                                        ' Here Flag is reset only once per hour, so each VM gets
                                        ' at most one row per hour-day value in this branch.
                                        If Not Flag Then
                                            flgreccnt = flgreccnt + 1
                                            Flag = True
                                        End If
                                        Dim dblAverage As Double = CDbl(row(0))
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(Col, dblAverage))
                                        If flgreccnt <= cnt Then
                                            repTable2.Rows(cnt - 1)(strKey) = dblAverage
                                        Else
                                            '3.each rows added include one selected vm
                                            If blnIsFromVM Then
                                                ' An empty string takes the Hard Disk Name position
                                                ' so that the hour-day value still lands in the
                                                ' summary column.
                                                repTable2.Rows.Add(HostDescription, ReportDescription, "", Col).Item(strKey) = dblAverage
                                            Else
                                                repTable2.Rows.Add(HostDescription, "", Col).Item(strKey) = dblAverage
                                            End If
                                            cnt = cnt + 1
                                        End If
                                    End If
                                Next
                            End If

                        Next
                    End If
                    ' Progress advances once per hour-day value, after every counter query for
                    ' that hour has finished.
                    recno = recno + 1
                Next
            Next

            ' The table is saved only after all VMs and hours are processed. Any exception before
            ' this point skips the save, so no partial report is written.
            FillDataTableInDB(repTable2, _connectionString, strReportTableName)
        Catch ex As Exception
            ' Errors are logged rather than rethrown, so the caller is not told that the report
            ' table was left unwritten.
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateVMSummaryByHourofDay")
        End Try
    End Sub


End Class
