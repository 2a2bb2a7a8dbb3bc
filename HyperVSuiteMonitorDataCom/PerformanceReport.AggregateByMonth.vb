' Builds and stores a month-by-month summary of performance counters for hosts or virtual
' machines. AggregateByMonth first lays out a report table with identity columns and one numeric
' column per counter. Then, for each collected entry, each of the twelve months and each matching
' counter instance, it runs one AVG query per counter against the monitor table. Queries go to Jet
' OLE DB or SQL Server depending on ADConnectionManager.BackEndDatabase. AggregateParameterName
' writes the placeholders and AddAggregateParameters binds the values in the same index order. The
' finished table is passed to FillDataTableInDB under the report table name.
Imports Hyper_V_Suite_Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' When blnIsFromVM is true, the report gets a VM Name column and every query gets a VM filter.
    ''' Any exception is logged and swallowed, which skips the save at the end. The value returned
    ''' is Valuelist, which this method never assigns.
    ''' </summary>
    Private Function AggregateByMonth(ByVal lstPerformanceCollection As List(Of PerformanceCollection), _
                                      ByVal lstCounterInstance As List(Of Hyper_V_Suite_Common.CounterInstance), _
                                      ByVal blnIsFromVM As Boolean, _
                                      ByVal strReportTableName As String, _
                                      ByVal strMonitorTableName As String)

        Try

            Dim intCount As Integer
            Dim strTemp As String = ""
            Dim objtempConnection As Object = Nothing
            Dim SQLConnection As Object = Nothing
            ' Marks whether the current group has already added its row. A group is one counter
            ' instance in one month, or just one month when there are no counter instances.
            Dim CounterDataExists As Boolean
            Dim HourExist As Boolean = False
            Dim strAggregateSQLString As String
            Dim DtPerformnaceReport As DataTable
            ' Counts the rows added to FinalReportList so far and starts at 0. Together with
            ' intCount, the number of groups started, it decides whether a result adds a row or
            ' fills the last row.
            Dim skipCount As New Integer
            Dim strFinalSQLString As String = ""
            Dim DT As New DataTable
            Dim intDataCount As Integer = 0
            Dim MonthVal As String = ""
            Dim FinalReportList As New DataTable
            Dim strvmname As String = String.Empty
            Dim strhostname As String = String.Empty
            Dim strTaskname As String = String.Empty
            Dim strPerffile As String = String.Empty
            Dim strTavsvyvalue As String = String.Empty
            Dim intrecordsaved As Integer = 0
            Dim strInstanceCounterName As String
            Dim aggregateValues As String()
            objtempConnection = Nothing

            'Add Column to FinalReportList Table
            If Not FinalReportList.Columns.Contains("Host Name") Then
                ' Column order matters because later Rows.Add calls fill cells by position: Host
                ' Name, optional VM Name, Instance Name, the month, then the counter columns.
                FinalReportList.Columns.Add("Host Name", GetType(System.String))
            End If

            If blnIsFromVM = True Then
                If Not FinalReportList.Columns.Contains("VM Name") Then
                    FinalReportList.Columns.Add("VM Name", GetType(System.String))
                End If
            End If

            If Not FinalReportList.Columns.Contains("Instance Name") Then
                FinalReportList.Columns.Add("Instance Name", GetType(System.String))
            End If

            If Not FinalReportList.Columns.Contains("Summarize(By Month)") Then
                FinalReportList.Columns.Add("Summarize(By Month)", GetType(System.String))
            End If
            ' Each entry yields up to twelve rows per matching counter instance, all appended to
            ' the same report table.
            For Each si As PerformanceCollection In lstPerformanceCollection
                If blnIsFromVM Then
                    strvmname = si.VMName
                    strhostname = si.HostName
                    strTaskname = si.TaskName
                Else
                    strhostname = si.HostName
                    strTaskname = si.TaskName
                End If

                ' Drives the progress bar and is reset for each entry so the bar restarts at zero.
                intDataCount = 0

                If blnIsFromVM = True Then
                    objProcessingDlg.SetReportDescription("Aggregating Monthly summarize report for Selected VM " + mGlob.Quotes(strvmname) + Space(1) + "in" + Space(1) + mGlob.Quotes(strhostname) + "...")

                Else
                    objProcessingDlg.SetReportDescription("Aggregating Monthly summarize report for Host " + mGlob.Quotes(strhostname) + Space(1) + "...")
                End If

                Dim endvalue As Integer = 12
                Dim yearrepeat As Integer

                ' The bar's maximum is the twelve months, and SetProgress is called before the
                ' increment, so it reports 0 through 11 for each entry.
                objProcessingDlg.SetMaxProgressBarValue(endvalue)
                For yearrepeat = 1 To endvalue
                    objProcessingDlg.SetProgress(intDataCount, endvalue)
                    ' The query compares [Month] for equality with this value, so monitor rows are
                    ' found only if they store months in the form GetMonthName returns.
                    MonthVal = GetMonthName(yearrepeat)

                    ' Reset per month so the fallback branch below starts one new row per month.
                    CounterDataExists = False

                    If lstCounterInstance.Count > 0 Then
                        For Each icounter As Hyper_V_Suite_Common.CounterInstance In lstCounterInstance
                            ' An instance is used when either its host name or its VM name matches
                            ' the current entry, ignoring case.
                            If String.Equals(strhostname, icounter.HostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(strvmname, icounter.VMName, StringComparison.InvariantCultureIgnoreCase) Then

                                ' Reset per matching instance, so each instance gets its own row
                                ' for the month instead of sharing the previous one.
                                CounterDataExists = False

                                For Each sc As String In Counters.Keys
                                    strInstanceCounterName = sc
                                    ' Counter keys are turned into column names by replacing dots
                                    ' and slashes with spaces. For example, "Processor\% Time"
                                    ' becomes "Processor % Time". The monitor table must have a
                                    ' column with that same name.
                                    If strInstanceCounterName.Contains(".") Or strInstanceCounterName.Contains("\") Or strInstanceCounterName.Contains("/") Then
                                        strInstanceCounterName = strInstanceCounterName.Replace(".", " ")
                                        strInstanceCounterName = strInstanceCounterName.Replace("\", " ")
                                        strInstanceCounterName = strInstanceCounterName.Replace("/", " ")
                                    End If

                                    ' Each counter column is added only on first sight, so later
                                    ' months and instances reuse it.
                                    If FinalReportList.Columns.Contains(strInstanceCounterName) = False Then
                                        FinalReportList.Columns.Add(strInstanceCounterName, GetType(System.Double))
                                    End If


                                    ' A fresh table per query keeps one counter's average from
                                    ' piling onto the previous result set.
                                    DtPerformnaceReport = New DataTable


                                    If (blnIsFromVM) Then
                                        ' The column and table names go into the text in brackets
                                        ' because parameters can carry only values. Host, VM,
                                        ' instance and month are passed as parameters.
                                        strAggregateSQLString = "Select AVG([" + strInstanceCounterName + "]) AS TEST From  " + "[" + strMonitorTableName + "]" + _
                                                                "  Where [Host Name] = " + AggregateParameterName(0) + _
                                                                " AND [VM Name] = " + AggregateParameterName(1) + _
                                                                " AND [Instance Name] =" + AggregateParameterName(2) + _
                                                                " AND [Month] =" + AggregateParameterName(3) + ""
                                        ' The array order must follow the placeholder indexes 0 to
                                        ' 3. Jet binds "?" by position and SQL Server binds by the
                                        ' @p names, so a reordering here would shift filters onto
                                        ' the wrong columns.
                                        aggregateValues = New String() {strhostname, strvmname, icounter.InstanceName, MonthVal}
                                    Else
                                        strAggregateSQLString = "Select AVG([" + strInstanceCounterName + "]) AS TEST From  " + "[" + strMonitorTableName + "]" + _
                                                                "  Where [Host Name] = " + AggregateParameterName(0) + _
                                                                " AND [Instance Name] =" + AggregateParameterName(1) + _
                                                                " AND [Month] =" + AggregateParameterName(2) + ""
                                        aggregateValues = New String() {strhostname, icounter.InstanceName, MonthVal}
                                    End If

                                    ' An adapter built from a connection string opens and closes
                                    ' its own connection during Fill, so no explicit cleanup is
                                    ' needed on this path.
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + _connectionString
                                        Dim oledbAdapter As New OleDbDataAdapter(strAggregateSQLString, strConnection)
                                        AddAggregateParameters(oledbAdapter.SelectCommand, aggregateValues)
                                        Dim odplcb As New OleDbCommandBuilder(oledbAdapter)
                                        oledbAdapter.Fill(DtPerformnaceReport)

                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        ' The SQL Server connection is opened for each single
                                        ' query. It is closed in Finally even when Fill throws, so
                                        ' a failed query does not leave it open before the catch
                                        ' logs the error.
                                        mGlob.OpenSQLConnection(SQLConnection, ADConnectionManager.GetSQLDBName())
                                        Try
                                            Dim mySQLCommand As New SqlCommand(strAggregateSQLString, SQLConnection)
                                            AddAggregateParameters(mySQLCommand, aggregateValues)
                                            Dim MySqlAdapter As New SqlDataAdapter(mySQLCommand)
                                            MySqlAdapter.Fill(DtPerformnaceReport)
                                        Finally
                                            mGlob.CloseSQLConnection(SQLConnection, False)
                                        End Try
                                    End If


                                    ' AVG without GROUP BY returns exactly one row, holding NULL
                                    ' when no monitor rows match, so each query normally reaches
                                    ' the loop once.
                                    If DtPerformnaceReport.Rows.Count > 0 Then
                                        For Each dr As DataRow In DtPerformnaceReport.Rows
                                            If Not IsDBNull(dr.ItemArray(0)) Then
                                                ' Worked trace: intCount and skipCount start at 0.
                                                ' The first counter of a group raises intCount to 1;
                                                ' since 1 is not at most 0, a row is added and
                                                ' skipCount becomes 1. Later counters see
                                                ' CounterDataExists true and 1 at most 1, so they
                                                ' fill row 0. The next group raises intCount to 2,
                                                ' which adds row 1.
                                                If CounterDataExists = False Then
                                                    intCount += 1
                                                    CounterDataExists = True
                                                End If
                                                Dim testval As Double = CType(dr.ItemArray(0), Double)
                                                If intCount <= skipCount Then
                                                    ' Row skipCount - 1 is always the most recently
                                                    ' added row, which belongs to the current group.
                                                    FinalReportList.Rows(skipCount - 1).Item(strInstanceCounterName) = testval
                                                Else
                                                    If blnIsFromVM Then
                                                        ' The trailing value goes into the first column
                                                        ' after the month, which is the first counter
                                                        ' column, because the group's row is created by the
                                                        ' first counter that returns a result.
                                                        FinalReportList.Rows.Add(strhostname, strvmname, icounter.InstanceName, MonthVal, testval)
                                                    Else
                                                        FinalReportList.Rows.Add(strhostname, icounter.InstanceName, MonthVal, testval)
                                                    End If
                                                    skipCount += 1
                                                End If
                                            Else

                                                ' A NULL average, meaning no samples for that month,
                                                ' is recorded as 0, so the row still appears with a
                                                ' numeric cell.
                                                If CounterDataExists = False Then
                                                    intCount += 1
                                                    CounterDataExists = True
                                                End If
                                                If intCount <= skipCount Then
                                                    FinalReportList.Rows(skipCount - 1).Item(strInstanceCounterName) = 0
                                                Else
                                                    If blnIsFromVM Then
                                                        FinalReportList.Rows.Add(strhostname, strvmname, icounter.InstanceName, MonthVal, 0)
                                                    Else
                                                        FinalReportList.Rows.Add(strhostname, icounter.InstanceName, MonthVal, 0)
                                                    End If
                                                    skipCount += 1
                                                End If

                                            End If

                                        Next
                                    End If

                                Next
                            End If
                        Next
                    Else
                        ' With no counter instances, each entry gets one row per month. The
                        ' instance filter and the Instance Name cell are both the empty string,
                        ' and the same row-or-fill logic applies with the month as the group.
                        For Each sc As String In Counters.Keys
                            strInstanceCounterName = sc
                            If strInstanceCounterName.Contains(".") Or strInstanceCounterName.Contains("\") Or strInstanceCounterName.Contains("/") Then
                                strInstanceCounterName = strInstanceCounterName.Replace("/", " ")
                                strInstanceCounterName = strInstanceCounterName.Replace(".", " ")
                                ' The replacements run in a different order than above, but each
                                ' character is replaced with a space, so the resulting column name
                                ' is identical.
                                strInstanceCounterName = strInstanceCounterName.Replace("\", " ")
                            End If

                            If FinalReportList.Columns.Contains(strInstanceCounterName) = False Then
                                FinalReportList.Columns.Add(strInstanceCounterName, GetType(System.Double))
                            End If

                            DtPerformnaceReport = New DataTable

                            If blnIsFromVM = True Then
                                strAggregateSQLString = "Select AVG([" + strInstanceCounterName + "]) AS TEST From  " + "[" + strMonitorTableName + "]" + _
                                                        "  Where [Host Name] = " + AggregateParameterName(0) + _
                                                        " AND [VM Name] = " + AggregateParameterName(1) + _
                                                        " AND [Instance Name] =" + AggregateParameterName(2) + _
                                                        " AND [Month] =" + AggregateParameterName(3) + ""
                                ' Same index order as the placeholders, with the instance slot
                                ' empty.
                                aggregateValues = New String() {strhostname, strvmname, "", MonthVal}
                            Else
                                strAggregateSQLString = "Select AVG([" + strInstanceCounterName + "]) AS TEST From  " + "[" + strMonitorTableName + "]" + _
                                                        "  Where [Host Name] = " + AggregateParameterName(0) + _
                                                        " AND [Instance Name] =" + AggregateParameterName(1) + _
                                                        " AND [Month] =" + AggregateParameterName(2) + ""
                                aggregateValues = New String() {strhostname, "", MonthVal}
                            End If

                            ' A BackEndDatabase value other than 0 or 1 runs no query. The empty
                            ' table then adds nothing for this counter.
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + _connectionString
                                Dim oledbAdapter As New OleDbDataAdapter(strAggregateSQLString, strConnection)
                                AddAggregateParameters(oledbAdapter.SelectCommand, aggregateValues)
                                Dim odplcb As New OleDbCommandBuilder(oledbAdapter)
                                oledbAdapter.Fill(DtPerformnaceReport)

                            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                mGlob.OpenSQLConnection(SQLConnection, ADConnectionManager.GetSQLDBName())
                                Try
                                    Dim mySQLCommand As New SqlCommand(strAggregateSQLString, SQLConnection)
                                    AddAggregateParameters(mySQLCommand, aggregateValues)
                                    Dim MySqlAdapter As New SqlDataAdapter(mySQLCommand)
                                    MySqlAdapter.Fill(DtPerformnaceReport)
                                Finally
                                    mGlob.CloseSQLConnection(SQLConnection, False)
                                End Try
                            End If

                            ' As above, the single AVG row decides whether this month's row is
                            ' added or filled, and NULL becomes 0.
                            If DtPerformnaceReport.Rows.Count > 0 Then
                                For Each dr As DataRow In DtPerformnaceReport.Rows
                                    If Not IsDBNull(dr.ItemArray(0)) Then
                                        If CounterDataExists = False Then
                                            intCount += 1
                                            CounterDataExists = True
                                        End If
                                        Dim testval As Double = CType(dr.ItemArray(0), Double)
                                        If intCount <= skipCount Then
                                            FinalReportList.Rows(skipCount - 1).Item(strInstanceCounterName) = testval
                                        Else
                                            If blnIsFromVM Then
                                                FinalReportList.Rows.Add(strhostname, strvmname, "", MonthVal, testval)
                                            Else
                                                FinalReportList.Rows.Add(strhostname, "", MonthVal, testval)
                                            End If
                                            skipCount += 1
                                        End If
                                    Else

                                        If CounterDataExists = False Then
                                            intCount += 1
                                            CounterDataExists = True
                                        End If
                                        If intCount <= skipCount Then
                                            FinalReportList.Rows(skipCount - 1).Item(strInstanceCounterName) = 0
                                        Else
                                            If blnIsFromVM Then
                                                FinalReportList.Rows.Add(strhostname, strvmname, "", MonthVal, 0)
                                            Else
                                                FinalReportList.Rows.Add(strhostname, "", MonthVal, 0)
                                            End If
                                            skipCount += 1
                                        End If

                                    End If

                                Next
                            End If

                        Next


                    End If
                    ' Counts months processed for the progress bar only; it plays no part in the
                    ' row logic.
                    intDataCount += 1
                Next
                intDataCount = 0

            Next


            ' Runs once after all entries. An exception earlier skips it, so a failed query means
            ' nothing is stored for the whole report.
            FillDataTableInDB(FinalReportList, _connectionString, strReportTableName)


        Catch ex As Exception
            ' Errors are only logged, with Err.Number and the message; callers get no signal
            ' beyond the missing report table.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateByMonth")
        End Try

        Return Valuelist
    End Function

    Private Function AggregateParameterName(ByVal index As Integer) As String
        If ADConnectionManager.BackEndDatabase = 0 Then
            Return "?"
        End If
        Return "@p" & index.ToString()
    End Function

    Private Sub AddAggregateParameters(ByVal command As System.Data.Common.DbCommand, ByVal values As String())
        For i As Integer = 0 To values.Length - 1
            Dim prm As System.Data.Common.DbParameter = command.CreateParameter()
            prm.ParameterName = "@p" & i.ToString()
            prm.DbType = DbType.String
            ' A Nothing value is sent as String.Empty, so every placeholder always receives a
            ' value.
            prm.Value = If(values(i), String.Empty)
            command.Parameters.Add(prm)
        Next
    End Sub

End Class
