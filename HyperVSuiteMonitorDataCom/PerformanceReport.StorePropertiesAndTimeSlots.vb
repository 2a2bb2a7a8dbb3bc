' Writes single performance samples into per-period SQL Server tables, and supplies the lookup
' data used around them: fixed time-slot label lists and mappings from a report name to a monitor
' table name. The three Store methods follow one pattern. Each one quotes the table and
' value-column names, chooses a column list from the VM name and disk flag, binds the values as
' parameters, and runs one INSERT on a freshly opened connection that it then closes. They differ
' only in which period column they fill: Month, HourDay or Week. Errors are logged and swallowed,
' so callers never receive an exception from these methods.
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common
Imports System.Data.SqlClient
Partial Public Class PerformanceReport
    Inherits DataCollectionBase


    ''' <summary>
    ''' Inserts one row holding NumObj into the monthly table named by PerformanceTableName. The
    ''' numeric value goes into the column named by strObjectName, and the month label goes into
    ''' [Month]. Each call opens and closes its own connection, so writing many samples means many
    ''' round trips.
    ''' </summary>
    Private Sub StoreMonthlyProperties(ByVal strHostName As String, ByVal strVMName As String, ByVal strObjectName As String, ByVal NumObj As Double, ByVal strInstanceName As String, ByVal strHardDiskName As String, ByVal strVirtualMachineName As String, ByVal PerformanceTableName As String, Optional ByVal CheckHardDiskName As Boolean = False)
        Dim sqlConnection1 As New SqlConnection
        Dim Exist As Boolean = False
        Dim sqlCmd As SqlCommand
        Dim sqlstr As String = ""
        Dim SelQuery As String = ""
        Dim InsQuery As String = String.Empty
        Dim Qry As String = String.Empty
        Dim strRes As String = String.Empty


        Try

            ' Turns the raw table name into one delimited identifier by doubling any "]" and
            ' wrapping the result in brackets; for example, tbl]X becomes [tbl]]X]. The name must
            ' therefore arrive unbracketed, because brackets already present would be kept as
            ' literal characters of the name.
            PerformanceTableName = "[" + Replace(PerformanceTableName, "]", "]]") + "]"

            Qry = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & " Where 1=2"

            ' If the connection cannot be opened, the method returns without inserting anything,
            ' and nothing is logged in this method.
            If OpenSQLConnection(sqlConnection1, ADConnectionManager.GetSQLDBName()) Then
                ' The column list depends on the inputs. A non-empty VM name adds [VM Name].
                ' CheckHardDiskName then chooses whether the fourth key column is [Hard Disk Name]
                ' or [Instance Name]. An empty or null VM name gives the host-level shape without
                ' a VM column.
                If Not String.IsNullOrEmpty(strVMName) Then
                    If CheckHardDiskName Then
                        ' Even in the disk variant, the [Hard Disk Name] column receives
                        ' @InstanceName, which is bound from strInstanceName.
                        InsQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & "([" & Replace(strObjectName, "]", "]]") & "],[Host Name],[VM Name],[Hard Disk Name],[Month]) Values (@Value,@HostName,@VMName,@InstanceName,@Period)"
                    Else
                        InsQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & "([" & Replace(strObjectName, "]", "]]") & "],[Host Name],[VM Name],[Instance Name],[Month]) Values (@Value,@HostName,@VMName,@InstanceName,@Period)"
                    End If
                Else
                    ' No [VM Name] column appears here. The @VMName parameter is still added below
                    ' but is not referenced by this statement.
                    InsQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & "([" & Replace(strObjectName, "]", "]]") & "],[Host Name],[Instance Name],[Month]) Values (@Value,@HostName,@InstanceName,@Period)"
                End If

                sqlCmd = New SqlCommand(InsQuery, sqlConnection1)
                ' AddWithValue infers the SQL type from the argument, so the value is sent as a
                ' floating-point (Double) parameter.
                sqlCmd.Parameters.AddWithValue("@Value", NumObj)
                ' The If(x, String.Empty) coalescing turns a null argument into an empty string,
                ' so a key column receives '' rather than NULL.
                sqlCmd.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                sqlCmd.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                sqlCmd.Parameters.AddWithValue("@InstanceName", If(strInstanceName, String.Empty))
                ' The period column ([Month] here) is filled from strHardDiskName, not from a
                ' separate period argument. Callers must pass the period label in that position.
                sqlCmd.Parameters.AddWithValue("@Period", If(strHardDiskName, String.Empty))

                ' This is a plain INSERT with no existence check. Calling it twice with the same
                ' keys adds two rows unless a constraint on the table rejects the second one.
                sqlCmd.ExecuteNonQuery()

                If Err.Number <> 0 Then
                    Exist = False
                    sqlCmd.Cancel()
                    WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreMontlyPropertiesIntoSQLDB")
                End If

                Exist = True

                ' The connection is closed here only on the normal path. If an exception is
                ' thrown, control skips to the Catch block, which disposes the connection instead.
                CloseSQLConnection(sqlConnection1, True)

            End If

        Catch ex As Exception
            ' In VB.NET, entering a Catch block loads the caught exception into the Err object, so
            ' Err.Number and Err.Description describe that exception. After logging, the
            ' connection is disposed and the error does not propagate.
            WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreMontlyPropertiesIntoSQLDB")
            sqlConnection1.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Same steps as the monthly store, except the period label goes into [HourDay]. It is still
    ''' taken from the strHardDiskName argument. The table name is bracket-quoted here, so it must
    ''' arrive unbracketed.
    ''' </summary>
    Private Sub StoreDayOfHourProperties(ByVal strHostName As String, ByVal strVMName As String, ByVal strObjectName As String, ByVal NumObj As Double, ByVal strInstanceName As String, ByVal strHardDiskName As String, ByVal strVirtualMachineName As String, ByVal PerformanceTableName As String, Optional ByVal CheckHardDiskName As Boolean = False)
        Dim sqlConnection1 As New SqlConnection
        Dim Exist As Boolean = False
        Dim sqlCmd As SqlCommand
        Dim sqlstr As String = ""
        Dim SelQuery As String = ""
        Dim InsQuery As String = String.Empty
        Dim Qry As String = String.Empty
        Dim strRes As String = String.Empty


        Try

            PerformanceTableName = "[" + Replace(PerformanceTableName, "]", "]]") + "]"

            Qry = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & " Where 1=2"

            If OpenSQLConnection(sqlConnection1, ADConnectionManager.GetSQLDBName()) Then
                ' Same column choice as the monthly store: a VM name adds [VM Name], and
                ' CheckHardDiskName picks [Hard Disk Name] or [Instance Name] as the fourth key
                ' column.
                If Not String.IsNullOrEmpty(strVMName) Then
                    If CheckHardDiskName Then
                        InsQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & "([" & Replace(strObjectName, "]", "]]") & "],[Host Name],[VM Name],[Hard Disk Name],[HourDay]) Values (@Value,@HostName,@VMName,@InstanceName,@Period)"
                    Else
                        InsQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & "([" & Replace(strObjectName, "]", "]]") & "],[Host Name],[VM Name],[Instance Name],[HourDay]) Values (@Value,@HostName,@VMName,@InstanceName,@Period)"
                    End If
                Else
                    ' Host-level row with no VM column. @InstanceName and @Period supply the
                    ' instance and hour-of-day values.
                    InsQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & "([" & Replace(strObjectName, "]", "]]") & "],[Host Name],[Instance Name],[HourDay]) Values (@Value,@HostName,@InstanceName,@Period)"
                End If

                sqlCmd = New SqlCommand(InsQuery, sqlConnection1)
                sqlCmd.Parameters.AddWithValue("@Value", NumObj)
                sqlCmd.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                sqlCmd.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                sqlCmd.Parameters.AddWithValue("@InstanceName", If(strInstanceName, String.Empty))
                ' The [HourDay] value is bound from strHardDiskName. It must match whatever label
                ' format the table's readers expect, such as the time-slot strings built further
                ' down.
                sqlCmd.Parameters.AddWithValue("@Period", If(strHardDiskName, String.Empty))

                ' A single INSERT adds exactly one row per call, with no check for an existing
                ' row.
                sqlCmd.ExecuteNonQuery()

                If Err.Number <> 0 Then
                    Exist = False
                    sqlCmd.Cancel()
                    WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreDayofHourPropertiesIntoSQLDB")
                End If

                Exist = True

                CloseSQLConnection(sqlConnection1, True)

            End If

        Catch ex As Exception
            ' Logs under a method label distinct from the monthly and weekly stores, so entries in
            ' the log show which period table failed.
            WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreDayofHourPropertiesIntoSQLDB")
            sqlConnection1.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Same steps as the other two stores, except the period label goes into [Week], again taken
    ''' from the strHardDiskName argument.
    ''' </summary>
    Private Sub StoreWeeklyProperties(ByVal strHostName As String, ByVal strVMName As String, ByVal strObjectName As String, ByVal NumObj As Double, ByVal strInstanceName As String, ByVal strHardDiskName As String, ByVal strVirtualMachineName As String, ByVal PerformanceTableName As String, Optional ByVal CheckHardDiskName As Boolean = False)
        Dim sqlConnection1 As New SqlConnection
        Dim Exist As Boolean = False
        Dim sqlCmd As SqlCommand
        Dim sqlstr As String = ""
        Dim SelQuery As String = ""
        Dim InsQuery As String = String.Empty
        Dim Qry As String = String.Empty
        Dim strRes As String = String.Empty


        Try

            ' Doubling "]" keeps a table name that contains a closing bracket inside the delimited
            ' identifier instead of ending it early.
            PerformanceTableName = "[" + Replace(PerformanceTableName, "]", "]]") + "]"

            Qry = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & " Where 1=2"

            If OpenSQLConnection(sqlConnection1, ADConnectionManager.GetSQLDBName()) Then
                If Not String.IsNullOrEmpty(strVMName) Then
                    If CheckHardDiskName Then
                        InsQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & "([" & Replace(strObjectName, "]", "]]") & "],[Host Name],[VM Name],[Hard Disk Name],[Week]) Values (@Value,@HostName,@VMName,@InstanceName,@Period)"
                    Else
                        InsQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & "([" & Replace(strObjectName, "]", "]]") & "],[Host Name],[VM Name],[Instance Name],[Week]) Values (@Value,@HostName,@VMName,@InstanceName,@Period)"
                    End If
                Else
                    ' Host-level variant without a VM column. Only the value, host, instance and
                    ' week parameters appear in the statement.
                    InsQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & PerformanceTableName & "([" & Replace(strObjectName, "]", "]]") & "],[Host Name],[Instance Name],[Week]) Values (@Value,@HostName,@InstanceName,@Period)"
                End If

                sqlCmd = New SqlCommand(InsQuery, sqlConnection1)
                sqlCmd.Parameters.AddWithValue("@Value", NumObj)
                sqlCmd.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                sqlCmd.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                sqlCmd.Parameters.AddWithValue("@InstanceName", If(strInstanceName, String.Empty))
                ' The [Week] column receives strHardDiskName, or an empty string when that
                ' argument is null.
                sqlCmd.Parameters.AddWithValue("@Period", If(strHardDiskName, String.Empty))

                sqlCmd.ExecuteNonQuery()

                If Err.Number <> 0 Then
                    Exist = False
                    sqlCmd.Cancel()
                    WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreWeeklyPropertiesIntoSQLDB")
                End If

                Exist = True

                ' The connection opened above is released here once the insert has completed
                ' without an exception.
                CloseSQLConnection(sqlConnection1, True)

            End If

        Catch ex As Exception
            ' The caught exception is logged and the connection disposed. The caller gets no
            ' indication that the row was not written.
            WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreWeeklyPropertiesIntoSQLDB")
            sqlConnection1.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Appends 24 one-hour labels to the caller's list in chronological order, starting at
    ''' midnight. Each label has the form "h:mm AM-h:mm PM" with no spaces around the dash. The list
    ''' is appended to, not cleared, so calling this twice on one list yields 48 entries with
    ''' repeats.
    ''' </summary>
    Private Sub AddHourlyTimeSlots(ByRef AList As List(Of String))
        Try
            AList.Add("12:00 AM-1:00 AM")
            AList.Add("1:00 AM-2:00 AM")
            AList.Add("2:00 AM-3:00 AM")
            AList.Add("3:00 AM-4:00 AM")
            AList.Add("4:00 AM-5:00 AM")
            AList.Add("5:00 AM-6:00 AM")
            AList.Add("6:00 AM-7:00 AM")
            AList.Add("7:00 AM-8:00 AM")
            AList.Add("8:00 AM-9:00 AM")
            AList.Add("9:00 AM-10:00 AM")
            AList.Add("10:00 AM-11:00 AM")
            AList.Add("11:00 AM-12:00 PM")
            AList.Add("12:00 PM-1:00 PM")
            AList.Add("1:00 PM-2:00 PM")
            AList.Add("2:00 PM-3:00 PM")
            AList.Add("3:00 PM-4:00 PM")
            AList.Add("4:00 PM-5:00 PM")
            AList.Add("5:00 PM-6:00 PM")
            AList.Add("6:00 PM-7:00 PM")
            AList.Add("7:00 PM-8:00 PM")
            AList.Add("8:00 PM-9:00 PM")
            AList.Add("9:00 PM-10:00 PM")
            AList.Add("10:00 PM-11:00 PM")
            ' The last slot ends at "12:00 AM", which wraps to the next midnight. The end time is
            ' therefore not always later than the start time as text or clock value.
            AList.Add("11:00 PM-12:00 AM")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends 48 half-hour labels in order from "12:00 AM-12:30 AM" to "11:30 PM-12:00 AM". Index
    ''' n covers minutes 30n to 30n+30 of the day; for example, index 3 is "1:30 AM-2:00 AM".
    ''' Existing entries in the list are kept.
    ''' </summary>
    Private Sub AddHalfHourTimeSlots(ByRef AList As List(Of String))
        Try
            AList.Add("12:00 AM-12:30 AM")
            AList.Add("12:30 AM-1:00 AM")
            AList.Add("1:00 AM-1:30 AM")
            AList.Add("1:30 AM-2:00 AM")
            AList.Add("2:00 AM-2:30 AM")
            AList.Add("2:30 AM-3:00 AM")
            AList.Add("3:00 AM-3:30 AM")
            AList.Add("3:30 AM-4:00 AM")
            AList.Add("4:00 AM-4:30 AM")
            AList.Add("4:30 AM-5:00 AM")
            AList.Add("5:00 AM-5:30 AM")
            AList.Add("5:30 AM-6:00 AM")
            AList.Add("6:00 AM-6:30 AM")
            AList.Add("6:30 AM-7:00 AM")
            AList.Add("7:00 AM-7:30 AM")
            AList.Add("7:30 AM-8:00 AM")
            AList.Add("8:00 AM-8:30 AM")
            AList.Add("8:30 AM-9:00 AM")
            AList.Add("9:00 AM-9:30 AM")
            AList.Add("9:30 AM-10:00 AM")
            AList.Add("10:00 AM-10:30 AM")
            AList.Add("10:30 AM-11:00 AM")
            AList.Add("11:00 AM-11:30 AM")
            ' The morning-to-afternoon boundary: this slot starts in AM and ends at "12:00 PM",
            ' and the next slot starts the PM half of the day.
            AList.Add("11:30 AM-12:00 PM")
            AList.Add("12:00 PM-12:30 PM")
            AList.Add("12:30 PM-1:00 PM")
            AList.Add("1:00 PM-1:30 PM")
            AList.Add("1:30 PM-2:00 PM")
            AList.Add("2:00 PM-2:30 PM")
            AList.Add("2:30 PM-3:00 PM")
            AList.Add("3:00 PM-3:30 PM")
            AList.Add("3:30 PM-4:00 PM")
            AList.Add("4:00 PM-4:30 PM")
            AList.Add("4:30 PM-5:00 PM")
            AList.Add("5:00 PM-5:30 PM")
            AList.Add("5:30 PM-6:00 PM")
            AList.Add("6:00 PM-6:30 PM")
            AList.Add("6:30 PM-7:00 PM")
            AList.Add("7:00 PM-7:30 PM")
            AList.Add("7:30 PM-8:00 PM")
            AList.Add("8:00 PM-8:30 PM")
            AList.Add("8:30 PM-9:00 PM")
            AList.Add("9:00 PM-9:30 PM")
            AList.Add("9:30 PM-10:00 PM")
            AList.Add("10:00 PM-10:30 PM")
            AList.Add("10:30 PM-11:00 PM")
            AList.Add("11:00 PM-11:30 PM")
            AList.Add("11:30 PM-12:00 AM")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends 96 quarter-hour labels covering the whole day. Index n covers minutes 15n to 15n+15;
    ''' for example, index 5 is "1:15 AM-1:30 AM" and index 95 is "11:45 PM-12:00 AM". Any exception
    ''' is swallowed, so the list could end up only partly filled.
    ''' </summary>
    Private Sub AddQuarterHourTimeSlots(ByRef AList As List(Of String))
        Try
            AList.Add("12:00 AM-12:15 AM")
            AList.Add("12:15 AM-12:30 AM")
            AList.Add("12:30 AM-12:45 AM")
            AList.Add("12:45 AM-1:00 AM")
            AList.Add("1:00 AM-1:15 AM")
            AList.Add("1:15 AM-1:30 AM")
            AList.Add("1:30 AM-1:45 AM")
            AList.Add("1:45 AM-2:00 AM")
            AList.Add("2:00 AM-2:15 AM")
            AList.Add("2:15 AM-2:30 AM")
            AList.Add("2:30 AM-2:45 AM")
            AList.Add("2:45 AM-3:00 AM")
            AList.Add("3:00 AM-3:15 AM")
            AList.Add("3:15 AM-3:30 AM")
            AList.Add("3:30 AM-3:45 AM")
            AList.Add("3:45 AM-4:00 AM")
            AList.Add("4:00 AM-4:15 AM")
            AList.Add("4:15 AM-4:30 AM")
            AList.Add("4:30 AM-4:45 AM")
            AList.Add("4:45 AM-5:00 AM")
            AList.Add("5:00 AM-5:15 AM")
            AList.Add("5:15 AM-5:30 AM")
            AList.Add("5:30 AM-5:45 AM")
            AList.Add("5:45 AM-6:00 AM")
            AList.Add("6:00 AM-6:15 AM")
            AList.Add("6:15 AM-6:30 AM")
            AList.Add("6:30 AM-6:45 AM")
            AList.Add("6:45 AM-7:00 AM")
            AList.Add("7:00 AM-7:15 AM")
            AList.Add("7:15 AM-7:30 AM")
            AList.Add("7:30 AM-7:45 AM")
            AList.Add("7:45 AM-8:00 AM")
            AList.Add("8:00 AM-8:15 AM")
            AList.Add("8:15 AM-8:30 AM")
            AList.Add("8:30 AM-8:45 AM")
            AList.Add("8:45 AM-9:00 AM")
            AList.Add("9:00 AM-9:15 AM")
            AList.Add("9:15 AM-9:30 AM")
            AList.Add("9:30 AM-9:45 AM")
            AList.Add("9:45 AM-10:00 AM")
            AList.Add("10:00 AM-10:15 AM")
            AList.Add("10:15 AM-10:30 AM")
            AList.Add("10:30 AM-10:45 AM")
            AList.Add("10:45 AM-11:00 AM")
            AList.Add("11:00 AM-11:15 AM")
            AList.Add("11:15 AM-11:30 AM")
            AList.Add("11:30 AM-11:45 AM")
            AList.Add("11:45 AM-12:00 PM")
            AList.Add("12:00 PM-12:15 PM")
            AList.Add("12:15 PM-12:30 PM")
            AList.Add("12:30 PM-12:45 PM")
            AList.Add("12:45 PM-1:00 PM")
            AList.Add("1:00 PM-1:15 PM")
            AList.Add("1:15 PM-1:30 PM")
            AList.Add("1:30 PM-1:45 PM")
            AList.Add("1:45 PM-2:00 PM")
            AList.Add("2:00 PM-2:15 PM")
            AList.Add("2:15 PM-2:30 PM")
            AList.Add("2:30 PM-2:45 PM")
            AList.Add("2:45 PM-3:00 PM")
            AList.Add("3:00 PM-3:15 PM")
            AList.Add("3:15 PM-3:30 PM")
            AList.Add("3:30 PM-3:45 PM")
            AList.Add("3:45 PM-4:00 PM")
            AList.Add("4:00 PM-4:15 PM")
            AList.Add("4:15 PM-4:30 PM")
            AList.Add("4:30 PM-4:45 PM")
            AList.Add("4:45 PM-5:00 PM")
            AList.Add("5:00 PM-5:15 PM")
            AList.Add("5:15 PM-5:30 PM")
            AList.Add("5:30 PM-5:45 PM")
            AList.Add("5:45 PM-6:00 PM")
            AList.Add("6:00 PM-6:15 PM")
            AList.Add("6:15 PM-6:30 PM")
            AList.Add("6:30 PM-6:45 PM")
            AList.Add("6:45 PM-7:00 PM")
            AList.Add("7:00 PM-7:15 PM")
            AList.Add("7:15 PM-7:30 PM")
            AList.Add("7:30 PM-7:45 PM")
            AList.Add("7:45 PM-8:00 PM")
            AList.Add("8:00 PM-8:15 PM")
            AList.Add("8:15 PM-8:30 PM")
            AList.Add("8:30 PM-8:45 PM")
            AList.Add("8:45 PM-9:00 PM")
            AList.Add("9:00 PM-9:15 PM")
            AList.Add("9:15 PM-9:30 PM")
            AList.Add("9:30 PM-9:45 PM")
            AList.Add("9:45 PM-10:00 PM")
            AList.Add("10:00 PM-10:15 PM")
            AList.Add("10:15 PM-10:30 PM")
            AList.Add("10:30 PM-10:45 PM")
            AList.Add("10:45 PM-11:00 PM")
            AList.Add("11:00 PM-11:15 PM")
            AList.Add("11:15 PM-11:30 PM")
            AList.Add("11:30 PM-11:45 PM")
            AList.Add("11:45 PM-12:00 AM")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps an exact report name to its bracketed base table name. Nine names are recognized, four
    ''' host and five VM reports. Any other name, including null, matches no case and returns
    ''' Nothing.
    ''' </summary>
    Private Function GetMonitorTableName(ByVal ReportName As String) As String
        Dim strTableMapping As String = Nothing
        ' The names must match the case labels exactly, including spacing; "Host memory" or
        ' "HostMemory" falls through to Nothing.
        Select Case ReportName
            Case "Host Memory"
                strTableMapping = "[tblHostMonitorMemory]"
            Case "Host Processor"
                strTableMapping = "[tblHostMonitorProcessor]"
            Case "Host Network"
                strTableMapping = "[tblHostMonitorNetwork]"
            Case "Host Storage"
                strTableMapping = "[tblHostMonitorStorage]"
            Case "VM Memory"
                strTableMapping = "[tblVMMonitorMemory]"
            Case "VM Processor"
                strTableMapping = "[tblVMMonitorProcessor]"
            Case "VM Network"
                strTableMapping = "[tblVMMonitorNetwork]"
            Case "VM Storage"
                strTableMapping = "[tblVMMonitorStorage]"
            Case "VM Summary"
                strTableMapping = "[tblVMSummaryMonitor]"
        End Select
        ' Callers must handle Nothing for an unknown report before using the result in SQL text.
        ' The names returned here are already bracketed, unlike the raw names the Store methods
        ' expect.
        Return strTableMapping
    End Function

    ''' <summary>
    ''' Builds the bracketed, host-specific table name for a report. It concatenates the tables
    ''' prefix from ADConnectionManager, the "DataCollector" resource part, the host name, an
    ''' underscore and the base table name. An unrecognized report name returns an empty string, not
    ''' Nothing as GetMonitorTableName does.
    ''' </summary>
    Private Function GetMonitorTableFullName(ByVal ReportName As String, ByVal strHostName As String) As String

        Dim strTableMapping As String = ""
        Select Case ReportName
            Case "Host Memory"
                ' For host "HV01" and "Host Memory", the result is "[" + prefix + resource part +
                ' "HV01_tblHostMonitorMemory]". The host name is inserted unchanged, without
                ' doubling "]".
                strTableMapping = "[" & ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strHostName & "_" & "tblHostMonitorMemory" & "]"
            Case "Host Processor"
                strTableMapping = "[" & ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strHostName & "_" & "tblHostMonitorProcessor" & "]"
            Case "Host Network"
                strTableMapping = "[" & ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strHostName & "_" & "tblHostMonitorNetwork" & "]"
            Case "Host Storage"
                strTableMapping = "[" & ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strHostName & "_" & "tblHostMonitorStorage" & "]"
            Case "VM Memory"
                strTableMapping = "[" & ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strHostName & "_" & "tblVMMonitorMemory" & "]"
            Case "VM Processor"
                strTableMapping = "[" & ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strHostName & "_" & "tblVMMonitorProcessor" & "]"
            Case "VM Network"
                strTableMapping = "[" & ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strHostName & "_" & "tblVMMonitorNetwork" & "]"
            Case "VM Storage"
                strTableMapping = "[" & ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strHostName & "_" & "tblVMMonitorStorage" & "]"
            Case "VM Summary"
                strTableMapping = "[" & ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strHostName & "_" & "tblVMSummaryMonitor" & "]"
        End Select
        ' Each recognized report uses the same prefix rule and differs only in the base table
        ' suffix. A new report name needs a matching case here and in GetMonitorTableName to keep
        ' the two mappings consistent.
        Return strTableMapping
    End Function

End Class
