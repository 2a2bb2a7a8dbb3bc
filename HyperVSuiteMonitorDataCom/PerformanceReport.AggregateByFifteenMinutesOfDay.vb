' Builds a report that averages collected performance counters over each fifteen-minute slot of
' the day and saves it as a table. AggregateByFifteenMinutesOfDay loops over each collection, each
' slot and each counter. For each combination it runs one AVG query against the monitor table, on
' either Access (OleDb) or SQL Server, and gathers the results into one row per host (and VM),
' instance and slot. FifteenMinutesParameter picks the placeholder syntax for the active back end.
' AddFifteenMinutesParameters binds the values in the same order the placeholders appear, which
' Access's positional parameters depend on. Each non-null average is also appended to the shared
' Valuelist, and the finished table goes to FillDataTableInDB.
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Fifteen Minutes of a day"

    ''' <summary>
    ''' Builds one summary table for all items in lstPerformanceCollection and stores it under
    ''' strReportTableName. Each row is one host (and VM when blnIsFromVM), one instance and one
    ''' slot from ColFifteenMinutesofDay, with one Double column per counter holding the AVG from
    ''' strMonitorTableName.
    ''' </summary>
    Private Sub AggregateByFifteenMinutesOfDay(ByVal lstPerformanceCollection As List(Of PerformanceCollection), ByVal CounterInstance As List(Of CounterInstance), ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal strMonitorTableName As String, ByVal ColFifteenMinutesofDay As List(Of String))

        ' dt is replaced before every query and only ever holds the single result row of one AVG.
        Dim dt As New DataTable
        Dim NewDT As New DataTable
        ' inscnt counts rows added to NewDT, and CurrentRow (a local that starts at 0) counts
        ' slots that produced at least one non-null average. Comparing the two decides whether a
        ' value opens a new row or fills the last one.
        Dim inscnt As Integer = 0
        ' flg records whether the current slot has already claimed a row through CurrentRow, so
        ' later counters of the same slot reuse that row.
        Dim flg As Boolean = 0
        Dim TotalRows As Integer
        Dim Rowcount As Integer
        Dim SqlCon As [Object] = Nothing
        Dim strSQL As String
        Dim HostName As String = String.Empty
        Dim TaskName As String = String.Empty
        Dim VMName As String = String.Empty
        Dim CurrentRow As Integer
        Dim perf As PerformanceCollection
        Dim val As String

        Dim DBCommand1 As SqlClient.SqlCommand
        Dim adapter1 As SqlClient.SqlDataAdapter

        Try

            ' Column order matters: the positional Rows.Add calls below fill Host Name, VM Name
            ' (only when blnIsFromVM), Instance Name and the slot, in the order the columns were
            ' created; the value goes into the column of the counter being read.
            If Not NewDT.Columns.Contains("Host Name") Then
                NewDT.Columns.Add("Host Name", GetType(System.String))
            End If

            If blnIsFromVM = True AndAlso Not NewDT.Columns.Contains("VM Name") Then
                NewDT.Columns.Add("VM Name", GetType(System.String))
            End If

            If Not NewDT.Columns.Contains("Instance Name") Then
                NewDT.Columns.Add("Instance Name", GetType(System.String))
            End If

            If Not NewDT.Columns.Contains("Summarize(By Every 15 minutes of the day)") Then
                NewDT.Columns.Add("Summarize(By Every 15 minutes of the day)", GetType(System.String))
            End If

            ' VMName is only assigned in VM mode. For host reports it stays empty for the whole
            ' call.
            For Each perf In lstPerformanceCollection

                TotalRows = 0
                If blnIsFromVM = True Then

                    VMName = perf.VMName
                    HostName = perf.HostName
                    TaskName = perf.TaskName

                    objProcessingDlg.SetReportDescription("Aggregating Every 15 minutes of the day summarize report for Selected VM " & Quotes(VMName) & Space(1) & "in" & Space(1) & Quotes(HostName) & "...")

                Else

                    HostName = perf.HostName
                    TaskName = perf.TaskName

                    objProcessingDlg.SetReportDescription("Aggregating Every 15 minutes of the day summarize report for Host " & (Quotes(HostName)) & Space(1) & "...")

                End If

                ' The progress maximum is the number of slots, and it restarts for each collection
                ' because TotalRows is reset to 0 above.
                Rowcount = ColFifteenMinutesofDay.Count
                objProcessingDlg.SetMaxProgressBarValue(Rowcount)

                For Each d As String In ColFifteenMinutesofDay

                    objProcessingDlg.SetProgress(TotalRows, Rowcount)

                    ' Reset per slot, so the first non-null average in each slot opens a new row.
                    flg = False

                    If (CounterInstance.Count > 0) Then
                        For Each c As CounterInstance In CounterInstance
                            ' An instance is used when its host name or its VM name matches,
                            ' ignoring case. In host mode VMName is empty, so an instance whose
                            ' VMName is empty also matches.
                            If (String.Equals(c.HostName, HostName, StringComparison.InvariantCultureIgnoreCase) = True Or String.Equals(c.VMName, VMName, StringComparison.InvariantCultureIgnoreCase) = True) Then

                                ' Reset again for each matching instance, so every instance gets
                                ' its own row within the same slot.
                                flg = False

                                For Each Cntr As String In Counters.Keys

                                    ' The counter key becomes the column name by turning ".", "\"
                                    ' and "/" into spaces. For example, "Processor\% Time" becomes
                                    ' "Processor % Time". The same name is queried in the monitor
                                    ' table, so its columns must carry these cleaned names.
                                    val = Cntr

                                    If val.Contains(".") = True Or val.Contains("\") = True Or val.Contains("/") = True Then

                                        val = val.Replace(".", " ")
                                        val = val.Replace("\", " ")
                                        val = val.Replace("/", " ")

                                    End If

                                    ' Added the first time the counter appears, as a Double, so
                                    ' every later row has a cell for it.
                                    If Not NewDT.Columns.Contains(val) Then
                                        NewDT.Columns.Add(val, GetType(System.Double))

                                    End If

                                    dt = New DataTable

                                    If blnIsFromVM = True Then

                                        ' The placeholders come from FifteenMinutesParameter. The
                                        ' values are bound afterwards in the order Host, VM,
                                        ' Instance, slot, matching their order in this text.
                                        strSQL = "Select AVG([" & val & "]) AS TEST From  [" & strMonitorTableName & "]  Where [Host Name] = " & FifteenMinutesParameter("HostName") & _
                                        " AND [VM Name] = " & FifteenMinutesParameter("VMName") & " AND [Instance Name] = " & FifteenMinutesParameter("InstanceName") & " AND  [FifteenMinutesofDay] =" & FifteenMinutesParameter("FifteenMinutesofDay") & ""
                                    Else

                                        strSQL = "Select AVG([" & val & "]) AS TEST From  [" & strMonitorTableName & "]  Where [Host Name] = " & FifteenMinutesParameter("HostName") & _
                                        " AND [Instance Name] = " & FifteenMinutesParameter("InstanceName") & " AND  [FifteenMinutesofDay] =" & FifteenMinutesParameter("FifteenMinutesofDay") & ""
                                    End If

                                    ' On Access the query runs through the Jet OLE DB provider,
                                    ' using _connectionString as the database file path.
                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        Dim accessConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _
                                                 _connectionString
                                        Dim adapter As New OleDb.OleDbDataAdapter(strSQL, accessConnection)
                                        AddFifteenMinutesParameters(adapter.SelectCommand, HostName, VMName, c.InstanceName, d, blnIsFromVM)
                                        Dim builder As New OleDb.OleDbCommandBuilder(adapter)
                                        adapter.Fill(dt)
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        ' A SQL Server connection is opened and closed around
                                        ' every single query rather than kept for the whole loop.
                                        OpenSQLConnection(SqlCon, ADConnectionManager.GetSQLDBName)
                                        DBCommand1 = New SqlClient.SqlCommand(strSQL, SqlCon)
                                        AddFifteenMinutesParameters(DBCommand1, HostName, VMName, c.InstanceName, d, blnIsFromVM)
                                        adapter1 = New SqlClient.SqlDataAdapter(DBCommand1)

                                        adapter1.Fill(dt)
                                        CloseSQLConnection(SqlCon, False)
                                    End If

                                    ' AVG returns one row. Its value is DBNull when nothing
                                    ' matches, and such a value is skipped, so a slot with no data
                                    ' for any counter adds no row.
                                    If dt.Rows.Count > 0 Then
                                        For Each rc As DataRow In dt.Rows

                                            If (Not (IsDBNull(rc.Item(0)))) Then

                                                ' Example: in slot "00:15", counter A is non-null,
                                                ' so CurrentRow becomes 1 while inscnt is 0, and a
                                                ' row is added (inscnt becomes 1). Counter B then
                                                ' finds CurrentRow 1 <= 1 and writes into row 0. In
                                                ' the next slot CurrentRow becomes 2 > 1, so a new
                                                ' row is started.
                                                If flg = False Then
                                                    CurrentRow = CurrentRow + 1
                                                    flg = True
                                                End If

                                                Dim val1 As Double
                                                val1 = rc.Item(0)
                                                ' Valuelist collects every non-null average keyed
                                                ' only by slot, across all hosts, instances and
                                                ' counters.
                                                Valuelist.Add(New KeyValuePair(Of String, Double)(d, val1))

                                                ' Rows are only ever appended, so the row being
                                                ' filled is always the last one, at index inscnt -
                                                ' 1.
                                                If (CurrentRow <= inscnt) Then
                                                    NewDT.Rows(inscnt - 1)(val) = val1
                                                Else
                                                    If blnIsFromVM = True Then
                                                        ' Rows.Add fills columns by position: Host, VM,
                                                        ' Instance, slot. The returned row then gets this
                                                        ' counter's value by name.
                                                        NewDT.Rows.Add(HostName, VMName, c.InstanceName, d).Item(val) = val1
                                                    Else
                                                        NewDT.Rows.Add(HostName, c.InstanceName, d).Item(val) = val1
                                                    End If

                                                    inscnt = inscnt + 1
                                                End If

                                            End If

                                        Next

                                    End If

                                Next

                            End If

                        Next
                    Else

                        ' With no counter instances the same queries run with an empty instance
                        ' name. Only rows whose Instance Name is empty match, and the report row
                        ' shows an empty instance.
                        For Each Cntr As String In Counters.Keys

                            val = Cntr

                            If val.Contains(".") = True Or val.Contains("\") = True Or val.Contains("/") = True Then

                                val = val.Replace(".", " ")
                                val = val.Replace("\", " ")
                                val = val.Replace("/", " ")

                            End If

                            If Not NewDT.Columns.Contains(val) Then
                                NewDT.Columns.Add(val, GetType(System.Double))

                            End If

                            dt = New DataTable

                            If blnIsFromVM = True Then

                                strSQL = "Select AVG([" & val & "]) AS TEST From  [" & strMonitorTableName & "]  Where [Host Name] = " & FifteenMinutesParameter("HostName") & _
                                  " AND [VM Name] = " & FifteenMinutesParameter("VMName") & " AND [Instance Name] = " & FifteenMinutesParameter("InstanceName") & " AND  [FifteenMinutesofDay] =" & FifteenMinutesParameter("FifteenMinutesofDay") & ""
                            Else

                                strSQL = "Select AVG([" & val & "]) AS TEST From  [" & strMonitorTableName & "]  Where [Host Name] = " & FifteenMinutesParameter("HostName") & _
                                " AND [Instance Name] = " & FifteenMinutesParameter("InstanceName") & " AND  [FifteenMinutesofDay] =" & FifteenMinutesParameter("FifteenMinutesofDay") & ""
                            End If

                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                Dim accessConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _
                                         _connectionString
                                Dim adapter As New OleDb.OleDbDataAdapter(strSQL, accessConnection)
                                ' The empty instance name is bound in the instance position, so
                                ' the filter compares against "".
                                AddFifteenMinutesParameters(adapter.SelectCommand, HostName, VMName, String.Empty, d, blnIsFromVM)
                                Dim builder As New OleDb.OleDbCommandBuilder(adapter)
                                adapter.Fill(dt)
                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                OpenSQLConnection(SqlCon, ADConnectionManager.GetSQLDBName)
                                DBCommand1 = New SqlClient.SqlCommand(strSQL, SqlCon)
                                AddFifteenMinutesParameters(DBCommand1, HostName, VMName, String.Empty, d, blnIsFromVM)
                                adapter1 = New SqlClient.SqlDataAdapter(DBCommand1)

                                adapter1.Fill(dt)
                                CloseSQLConnection(SqlCon, False)
                            End If

                            If dt.Rows.Count > 0 Then
                                For Each rc As DataRow In dt.Rows

                                    If (Not (IsDBNull(rc.Item(0)))) Then

                                        If flg = False Then
                                            CurrentRow = CurrentRow + 1
                                            flg = True
                                        End If

                                        Dim val1 As Double
                                        val1 = rc.Item(0)
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(d, val1))

                                        If (CurrentRow <= inscnt) Then
                                            NewDT.Rows(inscnt - 1)(val) = val1
                                        Else
                                            If blnIsFromVM = True Then
                                                NewDT.Rows.Add(HostName, VMName, "", d).Item(val) = val1
                                            Else
                                                NewDT.Rows.Add(HostName, "", d).Item(val) = val1
                                            End If

                                            inscnt = inscnt + 1
                                        End If

                                    End If

                                Next

                            End If

                        Next

                    End If

                    ' TotalRows counts the slots finished so far, which drives SetProgress at the
                    ' top of the next slot.
                    TotalRows = TotalRows + 1

                Next

            Next

            ' The table is written once, after every collection is processed. An exception
            ' anywhere earlier jumps to the Catch, and nothing is saved.
            FillDataTableInDB(NewDT, _connectionString, strReportTableName)

        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller continues as if the report were
            ' built.
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateByHalfanHourofDay")
        End Try

    End Sub

    ''' <summary>
    ''' Access through OleDb uses unnamed "?" markers matched by position, while SqlClient needs
    ''' named "@" markers that match the names bound in AddFifteenMinutesParameters.
    ''' </summary>
    Private Function FifteenMinutesParameter(ByVal name As String) As String
        If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
            Return "?"
        End If
        Return "@" & name
    End Function

    ''' <summary>
    ''' Binding order must follow the placeholder order in the query text: Host, then VM (only when
    ''' ByVM), then Instance, then slot. Access matches by position, so reordering these calls would
    ''' shift the values.
    ''' </summary>
    Private Sub AddFifteenMinutesParameters(ByVal command As System.Data.Common.DbCommand, ByVal HostName As String, ByVal VMName As String, ByVal InstanceName As String, ByVal FifteenMinutesofDay As String, ByVal ByVM As Boolean)
        AddFifteenMinutesParameter(command, "@HostName", HostName)
        If ByVM = True Then
            AddFifteenMinutesParameter(command, "@VMName", VMName)
        End If
        AddFifteenMinutesParameter(command, "@InstanceName", InstanceName)
        AddFifteenMinutesParameter(command, "@FifteenMinutesofDay", FifteenMinutesofDay)
    End Sub

    Private Sub AddFifteenMinutesParameter(ByVal command As System.Data.Common.DbCommand, ByVal name As String, ByVal value As String)
        Dim parameter As System.Data.Common.DbParameter = command.CreateParameter()
        parameter.ParameterName = name
        ' A Nothing value is bound as an empty string, so the comparison in the query is always
        ' against a string.
        parameter.Value = If(value, String.Empty)
        command.Parameters.Add(parameter)
    End Sub

#End Region
End Class
