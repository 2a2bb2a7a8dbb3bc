' Produces an hour-of-day performance summary. For each host or VM collection and each hour label,
' it asks the monitor table for the average of every tracked counter and gathers the results into
' one in-memory table, which is then written to the report table. Each query runs through OLE DB
' for an Access back end or SqlClient for SQL Server, depending on the configured back end. Both
' paths bind their filter values through AddHourDayParameters, which calls AddQueryParameter for
' each typed string parameter.
Imports Hyper_V_Suite_Common
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports System.Security
Imports Pelvera.Windows.Application
Imports System.Drawing

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Fields of Class Report"

#End Region
    ''' <summary>
    ''' Builds one summary row per host (and VM), instance and hour label in lstTimeSlots. Each row
    ''' holds the average of every counter in Counters. All collections share counter and
    ''' groupCounter, so rows keep accumulating across hosts.
    ''' </summary>
    Private Sub AggregateByHourOfDay(ByVal lstPerformanceCollection As List(Of PerformanceCollection), ByVal lstCounterInstance As List(Of CounterInstance), ByVal blnIsFromVM As Boolean, ByVal strReportTableName As String, ByVal strMonitorTableName As String, ByVal lstTimeSlots As List(Of String))

        ' dt is replaced before every query, while dtSummary1 collects results for all collections
        ' and is written once at the end.
        Dim dt As New DataTable
        Dim dtSummary1 As New DataTable
        ' counter is the number of rows added to dtSummary1 so far. bool records whether the
        ' current group has already taken a group number.
        Dim counter As Integer = 0
        Dim bool As Boolean = False

        Try

            Dim CmdString As String
            Dim objconn As Object = Nothing
            Dim hostname As String = String.Empty
            Dim VMNAME As String = String.Empty
            Dim tname As String = String.Empty
            Dim Counter1 As Integer
            Dim i As Integer
            ' groupCounter starts at 0 by default and numbers each group that yielded at least one
            ' non-null average. Comparing it with counter tells whether that group's row already
            ' exists.
            Dim groupCounter As Integer

            ' Counter columns are appended later, so these leading columns keep fixed positions: 0
            ' to 2, or 0 to 3 when the VM column is present.
            If Not dtSummary1.Columns.Contains("Host Name") Then
                dtSummary1.Columns.Add("Host Name", GetType(System.String))
            End If

            If blnIsFromVM = True Then
                If Not dtSummary1.Columns.Contains("VM Name") Then
                    dtSummary1.Columns.Add("VM Name", GetType(System.String))
                End If
            End If
            If Not dtSummary1.Columns.Contains("Instance Name") Then
                dtSummary1.Columns.Add("Instance Name", GetType(System.String))
            End If
            If Not dtSummary1.Columns.Contains("Summarize(By Every Hour of the day)") Then
                dtSummary1.Columns.Add("Summarize(By Every Hour of the day)", GetType(System.String))
            End If

            For Each cmbobj As PerformanceCollection In lstPerformanceCollection
                i = 0
                ' In host mode VMNAME is never assigned, so it keeps its empty initial value.
                If blnIsFromVM = True Then
                    VMNAME = cmbobj.VMName
                    hostname = cmbobj.HostName
                    tname = cmbobj.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Hour of Day Report for Selected VM " & mGlob.Quotes(VMNAME) & Space(1) & "in" & Space(1) & mGlob.Quotes(hostname) & "...")
                Else
                    hostname = cmbobj.HostName
                    tname = cmbobj.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Hour of Day Report for Host " & mGlob.Quotes(hostname) & Space(1) & "...")
                End If
                ' The progress bar is rescaled for each collection to the number of hour labels,
                ' and i restarts at 0.
                Counter1 = lstTimeSlots.Count
                objProcessingDlg.SetMaxProgressBarValue(Counter1)
                For Each list As String In lstTimeSlots
                    objProcessingDlg.SetProgress(i, Counter1)
                    ' Resetting bool for each hour label starts a new group, so every hour label
                    ' gets its own row.
                    bool = False
                    ' With no instances listed, the Else branch queries with an empty instance
                    ' name instead.
                    If lstCounterInstance.Count > 0 Then
                        For Each Instanceval As CounterInstance In lstCounterInstance
                            ' An instance is used when either its host name or its VM name equals
                            ' the current one, compared case-insensitively.
                            If String.Equals(Instanceval.HostName, hostname, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(Instanceval.VMName, VMNAME, StringComparison.InvariantCultureIgnoreCase) Then
                                Dim val As String
                                ' Resetting bool again per matching instance makes each pair of
                                ' hour label and instance a separate group, and so a separate row.
                                bool = False
                                For Each pair As String In Counters.Keys
                                    val = pair
                                    ' Separator characters become spaces. For example,
                                    ' "Memory\Available MBytes" becomes "Memory Available MBytes".
                                    ' The same cleaned name serves as both the summary column and
                                    ' the monitor-table column queried below.
                                    If val.Contains(".") Or val.Contains("\") Or val.Contains("/") Then
                                        val = val.Replace(".", " ")
                                        val = val.Replace("\", " ")
                                        val = val.Replace("/", " ")
                                    End If

                                    ' Each counter column is created on its first pass, typed
                                    ' Double, and reused by every later group.
                                    If (dtSummary1.Columns.Contains(val) = False) Then
                                        dtSummary1.Columns.Add(val, GetType(System.Double))
                                    End If


                                    dt = New DataTable
                                    If blnIsFromVM = True Then
                                        ' The counter and table names are bracketed into the SQL
                                        ' text, while all filter values are passed as parameters.
                                        ' AVG returns one row, whose value is null when no monitor
                                        ' rows match.
                                        CmdString = "Select AVG([" + val + "]) AS TEST From  [" + strMonitorTableName + "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND  [HourDay] = @HourDay"
                                    Else
                                        CmdString = "Select AVG([" + val + "]) AS TEST From  [" + strMonitorTableName + "]  Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND  [HourDay] = @HourDay"
                                    End If

                                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                        Dim oledbconnection As String
                                        ' Uses the Jet OLE DB provider, with _connectionString as
                                        ' the data source.
                                        oledbconnection = "Provider=" & "Microsoft.Jet.OLEDB.4.0" & ";" & "Data Source=" & _connectionString & ""
                                        Dim DBCmd = New OleDbDataAdapter(CmdString, oledbconnection)
                                        ' OLE DB binds parameters by position, so they are added
                                        ' in the same order as the placeholders. @VMName is added
                                        ' only for the VM query, which is the only query that
                                        ' contains it.
                                        AddHourDayParameters(DBCmd.SelectCommand, blnIsFromVM, hostname, VMNAME, Instanceval.InstanceName, list)
                                        Dim DBCmdBuilder As OleDbCommandBuilder = New OleDbCommandBuilder(DBCmd)
                                        DBCmd.Fill(dt)
                                    ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                        ' The SQL Server path opens objconn for each single query
                                        ' and closes it right after the fill.
                                        mGlob.OpenSQLConnection(objconn, ADConnectionManager.GetSQLDBName())
                                        Dim DBCmd = New SqlCommand(CmdString, objconn)
                                        AddHourDayParameters(DBCmd, blnIsFromVM, hostname, VMNAME, Instanceval.InstanceName, list)
                                        Dim DBCmdBuilder As SqlDataAdapter = New SqlDataAdapter(DBCmd)
                                        DBCmdBuilder.Fill(dt)
                                        mGlob.CloseSQLConnection(objconn, False)
                                    End If
                                    If dt.Rows.Count > 0 Then
                                        For Each R1 As DataRow In dt.Rows()
                                            ' A null average is skipped, so a group whose counters
                                            ' all average to null never produces a row.
                                            If Not IsDBNull(R1(0)) Then
                                                ' The first non-null average in a group takes the
                                                ' next group number. Later counters in the same
                                                ' group reuse it.
                                                If bool = False Then
                                                    groupCounter = groupCounter + 1
                                                    bool = True
                                                End If
                                                Dim value As Double = CDbl(R1(0))
                                                ' Every non-null average is also recorded in
                                                ' Valuelist, keyed by its hour label.
                                                Valuelist.Add(New KeyValuePair(Of String, Double)(list, value))
                                                ' Trace: with counter = 3, a new group raises
                                                ' groupCounter to 4, which is greater than 3, so a
                                                ' row is added and counter becomes 4. The next
                                                ' counter in the same group finds 4 <= 4 and writes
                                                ' into row index 3, the row just added.
                                                If (groupCounter <= counter) Then
                                                    dtSummary1.Rows(counter - 1)(val) = value
                                                Else
                                                    If blnIsFromVM = True Then
                                                        ' Rows.Add fills columns by position, so the value
                                                        ' order must match the column order built above; the
                                                        ' average goes into its counter's column. The VM Name
                                                        ' value is present only when that column was added.
                                                        dtSummary1.Rows.Add(hostname, VMNAME, Instanceval.InstanceName, list).Item(val) = value
                                                    Else
                                                        dtSummary1.Rows.Add(hostname, Instanceval.InstanceName, list).Item(val) = value
                                                    End If
                                                    counter = counter + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' Mirrors the instance branch, but bool is reset only per hour label, so
                        ' all counters for one hour label fill a single row.
                        Dim val As String
                        For Each pair As String In Counters.Keys
                            val = pair
                            If val.Contains(".") Or val.Contains("\") Or val.Contains("/") Then
                                val = val.Replace(".", " ")
                                val = val.Replace("\", " ")
                                val = val.Replace("/", " ")
                            End If

                            If (dtSummary1.Columns.Contains(val) = False) Then
                                dtSummary1.Columns.Add(val, GetType(System.Double))
                            End If


                            dt = New DataTable
                            If blnIsFromVM = True Then
                                CmdString = "Select AVG([" + val + "]) AS TEST From  [" + strMonitorTableName + "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND  [HourDay] = @HourDay"
                            Else
                                CmdString = "Select AVG([" + val + "]) AS TEST From  [" + strMonitorTableName + "]  Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND  [HourDay] = @HourDay"
                            End If

                            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                                Dim oledbconnection As String
                                oledbconnection = "Provider=" & "Microsoft.Jet.OLEDB.4.0" & ";" & "Data Source=" & _connectionString & ""
                                Dim DBCmd = New OleDbDataAdapter(CmdString, oledbconnection)
                                ' An empty instance name is bound, so only monitor rows whose
                                ' [Instance Name] equals the empty string are averaged.
                                AddHourDayParameters(DBCmd.SelectCommand, blnIsFromVM, hostname, VMNAME, String.Empty, list)
                                Dim DBCmdBuilder As OleDbCommandBuilder = New OleDbCommandBuilder(DBCmd)
                                DBCmd.Fill(dt)
                            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                                mGlob.OpenSQLConnection(objconn, ADConnectionManager.GetSQLDBName())
                                Dim DBCmd = New SqlCommand(CmdString, objconn)
                                AddHourDayParameters(DBCmd, blnIsFromVM, hostname, VMNAME, String.Empty, list)
                                Dim DBCmdBuilder As SqlDataAdapter = New SqlDataAdapter(DBCmd)
                                DBCmdBuilder.Fill(dt)
                                mGlob.CloseSQLConnection(objconn, False)
                            End If
                            If dt.Rows.Count > 0 Then
                                For Each R1 As DataRow In dt.Rows()
                                    If Not IsDBNull(R1(0)) Then
                                        If bool = False Then
                                            groupCounter = groupCounter + 1
                                            bool = True
                                        End If
                                        Dim value As Double = CDbl(R1(0))
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(list, value))
                                        ' The same rule as the instance branch applies: the value
                                        ' goes into the group's existing row or starts a new one.
                                        If (groupCounter <= counter) Then
                                            dtSummary1.Rows(counter - 1)(val) = value
                                        Else
                                            If blnIsFromVM = True Then
                                                ' The instance column receives an empty string,
                                                ' which keeps the hour label in its positional slot.
                                                dtSummary1.Rows.Add(hostname, VMNAME, String.Empty, list).Item(val) = value
                                            Else
                                                dtSummary1.Rows.Add(hostname, String.Empty, list).Item(val) = value
                                            End If
                                            counter = counter + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Advances the progress index once per hour label, after every query for that
                    ' label has run.
                    i = i + 1
                Next
            Next

            ' The combined table for all collections is written once, only after every collection
            ' has been processed.
            Me.FillDataTableInDB(dtSummary1, _connectionString, strReportTableName)

        Catch ex As Exception
            ' Any exception is logged with Err.Number and skips the write above, so partial
            ' results are not stored.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "AggregateByHourofDay")

        End Try
    End Sub

    ''' <summary>
    ''' Adds the filter values in the order HostName, optional VMName, InstanceName, HourDay. This
    ''' order matches the placeholders in both query strings, which positional OLE DB binding
    ''' requires. The VM parameter is added only when boolVMReport is True.
    ''' </summary>
    Private Shared Sub AddHourDayParameters(ByVal command As IDbCommand, ByVal boolVMReport As Boolean, ByVal hostname As String, ByVal VMNAME As String, ByVal instanceName As String, ByVal hourDay As String)
        AddQueryParameter(command, "@HostName", hostname)
        If boolVMReport = True Then
            AddQueryParameter(command, "@VMName", VMNAME)
        End If
        AddQueryParameter(command, "@InstanceName", instanceName)
        AddQueryParameter(command, "@HourDay", hourDay)
    End Sub

    ''' <summary>
    ''' Creates the parameter through the command itself, so it has the provider-specific type for
    ''' either OLE DB or SqlClient. Every value is typed as a string, and Nothing is sent as an
    ''' empty string instead of a null.
    ''' </summary>
    Private Shared Sub AddQueryParameter(ByVal command As IDbCommand, ByVal name As String, ByVal value As String)
        Dim parameter As IDbDataParameter = command.CreateParameter()
        parameter.ParameterName = name
        parameter.DbType = DbType.String
        parameter.Value = If(value, String.Empty)
        command.Parameters.Add(parameter)
    End Sub

End Class
