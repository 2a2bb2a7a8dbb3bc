' Builds a weekly summary table for the selected hosts or VMs by running one AVG query for each
' entry, week (1 to 52), matched counter instance and counter against the monitor table, then
' saves the whole table to the report table in one call. AggregateByWeek runs the loops and builds
' the query text. AddWeekParameters and AddStringParameter bind the filter values through the
' provider-neutral DbCommand, so the same code serves the Access (OleDb) and SQL Server paths.
' Each report row is built across the counter loop: the first counter of a group adds the row, and
' later counters fill its columns. Progress is reported through objProcessingDlg once per week.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Aggregate Data by Week"

    ''' <summary>
    ''' Builds one report row per entry, week and matched instance, averaging every counter from
    ''' strMonitorTableName and saving the result as strReportTableName. E.g. 2 hosts with 3 matched
    ''' instances each give 2 × 52 × 3 = 312 rows; with no counter instances each entry gets 52
    ''' rows.
    ''' </summary>
    Private Function AggregateByWeek(ByVal objPerformanceCollection As List(Of PerformanceCollection), ByVal objCounterInstances As List(Of CounterInstance), ByVal boolVMIncluded As Boolean, ByVal strReportTableName As String, ByVal strMonitorTableName As String)
        Dim strHostName As String = "", strVMName As String = "", intCurrentRowCount As Integer = 0, strCounterInstanceNameCol As String
        Dim dtPerformanceReport As New DataTable, intProgressBarValue As Integer, boolValueRead As Boolean, rowValues As Object
        Dim strQuery As String = "", intStartRowIndex As Integer, intCurrentRow As Integer, strPerColName As String, dtWeekValues As New DataTable
        Dim strWeek As String, ModifiedColName As String, rowValue As DataRow, doubleValue, dbValue As Double, dbVal As Boolean
        Dim strCounterName As String, strColumnName As String, cmd As SqlCommand, dA As SqlDataAdapter, dTblPerformance As New DataTable
        Dim boolHostMachineIncluded As Boolean, dataAd As OleDbDataAdapter, cBuilder As OleDbCommandBuilder, oleCn As OleDbConnection
        Dim sqlCn As SqlConnection, strTaskName As String = "", strReportTitle As String = ""
        Dim strSourceTable As String, count As Integer, listColumns As New List(Of KeyValuePair(Of String, Double))
        Dim objKeyPair As KeyValuePair(Of String, Double), strHostNameCol As String, strColumnNameValRead As String

        ' Any exception below is logged and skips FillDataTableInDB, so a failure part way through
        ' saves nothing.
        Try
            ' Include Host Name Column
            If Not dtPerformanceReport.Columns.Contains("Host Name") Then
                ' The fixed columns are created before any counter column, because the positional
                ' Rows.Add calls below assume the first counter value lands right after Host Name,
                ' optional VM Name, Instance Name and the week column.
                dtPerformanceReport.Columns.Add("Host Name", GetType(String))
            End If
            ' Include VM Name Column
            If boolVMIncluded Then
                If Not dtPerformanceReport.Columns.Contains("VM Name") Then
                    dtPerformanceReport.Columns.Add("VM Name", GetType(String))
                End If
            End If
            ' Include Instance name column
            If Not dtPerformanceReport.Columns.Contains("Instance Name") Then
                dtPerformanceReport.Columns.Add("Instance Name", GetType(String))
            End If
            ' Include aggregate column
            If Not dtPerformanceReport.Columns.Contains("Summarize(By Week)") Then
                ' The week column holds the week number as text, taken from the loop counter, not
                ' a date.
                dtPerformanceReport.Columns.Add("Summarize(By Week)", GetType(String))
            End If
            ' strVMName is assigned only in VM mode, so in host mode it keeps its initial empty
            ' value, which is what the instance match below compares against.
            For Each drowPerformance As PerformanceCollection In objPerformanceCollection
                If boolVMIncluded Then
                    strVMName = drowPerformance.VMName
                    strHostName = drowPerformance.HostName
                    strTaskName = drowPerformance.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly summarize report for Selected VM " & Quotes(strVMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")
                Else
                    strHostName = drowPerformance.HostName
                    strTaskName = drowPerformance.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Weekly summarize report for Selected Host " & Quotes(strHostName) & Space(1) & "...")
                End If
                'set the progress maximum to the number of weeks
                intProgressBarValue = 52
                ' The maximum is reset for every entry, and intCurrentRow is reset after each
                ' entry, so the bar runs 0 to 52 once per host or VM.
                objProcessingDlg.SetMaxProgressBarValue(intProgressBarValue)
                ' Weeks are fixed at 1 to 52 regardless of what data exists; a week with no
                ' samples still produces a row, filled with 0.0 values.
                For count = 1 To 52
                    boolValueRead = False
                    strWeek = count.ToString
                    ' Progress is reported before the week is processed, so week 1 shows 0 of 52
                    ' and the bar never reports 52 inside this loop.
                    objProcessingDlg.SetProgress(intCurrentRow, intProgressBarValue)
                    If objCounterInstances.Count > 0 Then
                        For Each objCounterinstance As CounterInstance In objCounterInstances
                            ' An instance is used when either its host name or its VM name equals
                            ' the current entry's, compared case-insensitively, so one instance
                            ' list can serve many entries.
                            If String.Equals(objCounterinstance.HostName, strHostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(objCounterinstance.VMName, strVMName, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Reset per matched instance so that each instance starts its own
                                ' report row within the week.
                                boolValueRead = False
                                For Each objCol As String In Counters.Keys
                                    strQuery = ""
                                    strPerColName = objCol
                                    ' Replacing '.', '\' and '/' with spaces turns a counter key
                                    ' into its column name, e.g. "Memory\Available MBytes" becomes
                                    ' "Memory Available MBytes"; the same name is used for both
                                    ' the report column and the monitor-table column in the query.
                                    If strPerColName.Contains(".") Or strPerColName.Contains("\") Or strPerColName.Contains("/") Then
                                        strPerColName = strPerColName.Replace(".", " ")
                                        strPerColName = strPerColName.Replace("\", " ")
                                        strPerColName = strPerColName.Replace("/", " ")
                                    End If
                                    ModifiedColName = strPerColName
                                    ' Add the counter column if it does not exist yet
                                    If Not dtPerformanceReport.Columns.Contains(ModifiedColName) Then
                                        ' Counter columns are added in Counters.Keys order on
                                        ' first sight, so the first key is always the column right
                                        ' after the fixed ones, where Rows.Add puts its last
                                        ' value.
                                        dtPerformanceReport.Columns.Add(ModifiedColName, GetType(Double))
                                    End If
                                    ' A fresh table per query keeps earlier results from being
                                    ' read again by the row loop below.
                                    dtWeekValues = New DataTable
                                    If boolVMIncluded Then
                                        ' Column and table names are concatenated inside brackets,
                                        ' while the filter values go in as parameters; the
                                        ' parameter order here (host, VM, instance, week) matches
                                        ' the order AddWeekParameters adds them, which OleDb
                                        ' relies on because it binds by position.
                                        strQuery = "Select AVG([" & ModifiedColName & "]) AS TEST From  " & "[" & strMonitorTableName & "]" & " " & _
                                                   " Where [Host Name] = @HostName AND [VM Name] =@VMName AND [Instance Name]=@InstanceName AND [Week] =@Week"
                                    Else
                                        strQuery = "Select AVG([" & ModifiedColName & "]) AS TEST From  " & "[" & strMonitorTableName & "]" & " " & _
                                                   " Where [Host Name] = @HostName AND [Instance Name]=@InstanceName AND [Week] =@Week"
                                    End If

                                    ' Access is reached through the Jet provider with
                                    ' _connectionString as the data source, so in that mode
                                    ' _connectionString is a database file path rather than a full
                                    ' connection string.
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        strSourceTable = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                        dataAd = New OleDbDataAdapter(strQuery, strSourceTable)
                                        AddWeekParameters(dataAd.SelectCommand, boolVMIncluded, strHostName, strVMName, objCounterinstance.InstanceName, strWeek)
                                        cBuilder = New OleDbCommandBuilder(dataAd)
                                        dataAd.Fill(dtWeekValues)
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        ' Each counter query opens and closes its own connection,
                                        ' so one entry costs 52 × instances × counters round
                                        ' trips.
                                        OpenSQLConnection(sqlCn, ADConnectionManager.GetSQLDBName())
                                        cmd = New SqlCommand(strQuery, sqlCn)
                                        AddWeekParameters(cmd, boolVMIncluded, strHostName, strVMName, objCounterinstance.InstanceName, strWeek)
                                        dA = New SqlDataAdapter(cmd)
                                        dA.Fill(dtWeekValues)
                                        CloseSQLConnection(sqlCn, False)
                                    End If
                                    ' An AVG with no GROUP BY returns one row even when no samples
                                    ' match, with NULL as its value, so this block normally runs
                                    ' once per query.
                                    If dtWeekValues.Rows.Count > 0 Then
                                        For Each rowValue In dtWeekValues.Rows
                                            If Not IsDBNull(rowValue.Item(0)) Then
                                                If Not boolValueRead Then
                                                    ' intStartRowIndex counts groups (week and instance)
                                                    ' that have started, and intCurrentRowCount counts
                                                    ' rows added. For counters C1 and C2 and instances A
                                                    ' and B in week 1: A/C1 makes start 1 > 0 rows, so a
                                                    ' row is added (count 1); A/C2 finds 1 <= 1 and
                                                    ' writes into row 0; B/C1 makes start 2 > 1, so a
                                                    ' second row is added.
                                                    intStartRowIndex += 1
                                                    boolValueRead = True
                                                End If
                                                doubleValue = CDbl(rowValue.Item(0))
                                                ' When the group already has its row, the value goes
                                                ' into the last row added, which is always the
                                                ' current group's row because groups are processed
                                                ' one at a time.
                                                If intStartRowIndex <= intCurrentRowCount Then
                                                    dtPerformanceReport.Rows(intCurrentRowCount - 1).Item(ModifiedColName) = doubleValue
                                                Else
                                                    If boolVMIncluded Then
                                                        ' Positional add: with VM Name present, the fifth
                                                        ' value fills the first counter column; the
                                                        ' four-value form below does the same when VM Name
                                                        ' is absent.
                                                        dtPerformanceReport.Rows.Add(strHostName, strVMName, objCounterinstance.InstanceName, strWeek, doubleValue)
                                                    Else
                                                        dtPerformanceReport.Rows.Add(strHostName, objCounterinstance.InstanceName, strWeek, doubleValue)
                                                    End If
                                                    intCurrentRowCount = intCurrentRowCount + 1
                                                End If
                                            Else
                                                ' A NULL average (no samples for that week, instance
                                                ' and counter) is stored as 0.0, so a report cell
                                                ' cannot tell an idle counter from missing data.
                                                If Not boolValueRead Then
                                                    intStartRowIndex += 1
                                                    boolValueRead = True
                                                End If
                                                If intStartRowIndex <= intCurrentRowCount Then
                                                    dtPerformanceReport.Rows(intCurrentRowCount - 1).Item(ModifiedColName) = 0.0
                                                Else
                                                    If boolVMIncluded Then
                                                        dtPerformanceReport.Rows.Add(strHostName, strVMName, objCounterinstance.InstanceName, strWeek, 0.0)
                                                    Else
                                                        dtPerformanceReport.Rows.Add(strHostName, objCounterinstance.InstanceName, strWeek, 0.0)
                                                    End If
                                                    intCurrentRowCount = intCurrentRowCount + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If

                        Next
                    Else
                        ' Without counter instances, each week gets a single row per entry,
                        ' because boolValueRead is reset only at the start of the week.
                        For Each objCol As String In Counters.Keys
                            strQuery = ""
                            strPerColName = objCol
                            If strPerColName.Contains(".") Or strPerColName.Contains("\") Or strPerColName.Contains("/") Then
                                strPerColName = strPerColName.Replace(".", " ")
                                strPerColName = strPerColName.Replace("\", " ")
                                strPerColName = strPerColName.Replace("/", " ")
                            End If
                            ModifiedColName = strPerColName
                            ' Add the counter column if it does not exist yet
                            If Not dtPerformanceReport.Columns.Contains(ModifiedColName) Then
                                dtPerformanceReport.Columns.Add(ModifiedColName, GetType(Double))
                            End If
                            dtWeekValues = New DataTable
                            If boolVMIncluded Then
                                strQuery = "Select AVG([" & ModifiedColName & "]) AS TEST From  " & "[" & strMonitorTableName & "]" & " " & _
                                           " Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND [Week] =@Week"
                            Else
                                strQuery = "Select AVG([" & ModifiedColName & "]) AS TEST From  " & "[" & strMonitorTableName & "]" & " " & _
                                           " Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND [Week] =@Week"
                            End If

                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                strSourceTable = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _connectionString
                                dataAd = New OleDbDataAdapter(strQuery, strSourceTable)
                                ' The query filters on an instance name of a single space, while
                                ' the rows added below store an empty instance name.
                                AddWeekParameters(dataAd.SelectCommand, boolVMIncluded, strHostName, strVMName, " ", strWeek)
                                cBuilder = New OleDbCommandBuilder(dataAd)
                                dataAd.Fill(dtWeekValues)
                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                OpenSQLConnection(sqlCn, ADConnectionManager.GetSQLDBName())
                                cmd = New SqlCommand(strQuery, sqlCn)
                                AddWeekParameters(cmd, boolVMIncluded, strHostName, strVMName, " ", strWeek)
                                dA = New SqlDataAdapter(cmd)
                                dA.Fill(dtWeekValues)
                                CloseSQLConnection(sqlCn, False)
                            End If
                            If dtWeekValues.Rows.Count > 0 Then
                                For Each rowValue In dtWeekValues.Rows
                                    If Not IsDBNull(rowValue.Item(0)) Then
                                        If Not boolValueRead Then
                                            intStartRowIndex += 1
                                            boolValueRead = True
                                        End If
                                        doubleValue = CDbl(rowValue.Item(0))
                                        If intStartRowIndex <= intCurrentRowCount Then
                                            dtPerformanceReport.Rows(intCurrentRowCount - 1).Item(ModifiedColName) = doubleValue
                                        Else
                                            If boolVMIncluded Then
                                                dtPerformanceReport.Rows.Add(strHostName, strVMName, "", strWeek, doubleValue)
                                            Else
                                                dtPerformanceReport.Rows.Add(strHostName, "", strWeek, doubleValue)
                                            End If
                                            intCurrentRowCount = intCurrentRowCount + 1
                                        End If
                                    Else
                                        If Not boolValueRead Then
                                            intStartRowIndex += 1
                                            boolValueRead = True
                                        End If
                                        If intStartRowIndex <= intCurrentRowCount Then
                                            dtPerformanceReport.Rows(intCurrentRowCount - 1).Item(ModifiedColName) = 0.0
                                        Else
                                            If boolVMIncluded Then
                                                dtPerformanceReport.Rows.Add(strHostName, strVMName, "", strWeek, 0.0)
                                            Else
                                                dtPerformanceReport.Rows.Add(strHostName, "", strWeek, 0.0)
                                            End If
                                            intCurrentRowCount = intCurrentRowCount + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Counts weeks processed for the progress bar only; it plays no part in row
                    ' placement.
                    intCurrentRow = intCurrentRow + 1
                Next
                intCurrentRow = 0

            Next

            ' The finished table, with one row per week and group and one column per counter, is
            ' written under strReportTableName using the same _connectionString.
            FillDataTableInDB(dtPerformanceReport, _connectionString, strReportTableName)
        Catch ex As Exception
            ' Errors are only logged; the caller gets no exception and still receives the return
            ' value below.
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateByWeek")
        End Try
        ' The function returns Valuelist, not dtPerformanceReport; the built table reaches the
        ' caller only through the saved report table.
        Return Valuelist
    End Function

    Private Sub AddWeekParameters(ByVal objCommand As DbCommand, ByVal boolVMIncluded As Boolean, ByVal strHostName As String, ByVal strVMName As String, ByVal strInstanceName As String, ByVal strWeek As String)
        AddStringParameter(objCommand, "@HostName", strHostName)
        If boolVMIncluded Then
            AddStringParameter(objCommand, "@VMName", strVMName)
        End If
        AddStringParameter(objCommand, "@InstanceName", strInstanceName)
        AddStringParameter(objCommand, "@Week", strWeek)
    End Sub

    ''' <summary>
    ''' CreateParameter gives the provider's own parameter type, so this works unchanged for
    ''' OleDbCommand and SqlCommand.
    ''' </summary>
    Private Sub AddStringParameter(ByVal objCommand As DbCommand, ByVal strName As String, ByVal strValue As String)
        Dim objParameter As DbParameter = objCommand.CreateParameter()
        objParameter.ParameterName = strName
        objParameter.DbType = DbType.String
        ' A Nothing value is sent as an empty string, so the parameter always has a value rather
        ' than being left unset.
        objParameter.Value = If(strValue, String.Empty)
        objCommand.Parameters.Add(objParameter)
    End Sub

#End Region

End Class
