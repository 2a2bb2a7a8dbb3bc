' Writes one performance sample per call as a single new row into a report table, keyed by host,
' optional VM, instance or hard disk, and a period value. Each of the three Access writers first
' checks ADConnectionManager.BackEndDatabase, fills the row through a late-bound recordset when
' the back end is Access, and otherwise passes its unchanged arguments to a separate storage
' method. The three SQL writers instead open a SqlConnection on the database named by
' ADConnectionManager.GetSQLDBName and run one parameterised INSERT. No writer returns a result:
' failures are written through mGlob.WriteToLog, and the connection is closed on both the normal
' and the exception path.
Imports System.Collections.ObjectModel
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports System.Management
Imports System.ComponentModel
Imports Pelvera.Common.Utilities

Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Data Collection"
    ''' <summary>
    ''' Adds one row holding a metric value for a month. For example, a call with strPropertyName
    ''' "Memory Usage", 512.5, host "HV01", VM "Web1", instance "Total" and month "March" sets those
    ''' five columns on a single new row. Callers must pass a table that has a column with the same
    ''' name as strPropertyName.
    ''' </summary>
    Private Sub StoreMonthlyPropertiesIntoDB(ByVal strHostName As String, ByVal strVMName As String, ByVal strPropertyName As String, ByVal strPropInst As Double, ByVal strInstanceName As String, ByVal month As String, ByVal ConnectionString As String, ByVal strTableName As String, Optional ByVal bHardDisk As Boolean = False)
        Dim bInsert As Boolean = False
        ' Declared as Object so the mGlob helpers can fill these ByRef, and so members such as
        ' AddNew and Update are resolved late at run time.
        Dim dbcon As Object = Nothing
        Dim rsDB As Object = Nothing
        Dim sSQL As String = ""
        Try
            ' The Access path is used only when the configured back end is Access; any other back
            ' end goes to the Else branch with every argument unchanged.
            If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then
                If (mGlob.OpenConnection(dbcon, ConnectionString)) Then

                    ' The condition 1=2 is never true, so the recordset opens empty but still
                    ' carries the table's column layout, which is enough for AddNew to append a
                    ' row without reading existing data.
                    sSQL = "SELECT * FROM " + strTableName + " Where 1=2"

                    ' A client-side cursor with optimistic locking is opened so that the rows
                    ' added afterwards can be written back by Update.
                    If (mGlob.OpenRecordSet(rsDB, sSQL, dbcon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic,
                                        CursorLocationEnum.adUseClient)) Then

                        rsDB.AddNew()

                        ' The metric column is chosen at run time by strPropertyName, so one
                        ' writer can serve any metric column in the target table.
                        rsDB(strPropertyName) = strPropInst
                        rsDB("Host Name") = strHostName

                        ' When the sample is for the host itself (an empty or Nothing VM name), VM
                        ' Name is not set and is left to whatever default the table gives it.
                        If (Not String.IsNullOrEmpty(strVMName)) Then
                            rsDB("VM Name") = strVMName
                        End If


                        ' bHardDisk decides whether the instance text goes into Hard Disk Name or
                        ' Instance Name, so the target table must contain the matching column.
                        If (bHardDisk) Then
                            rsDB("Hard Disk Name") = strInstanceName
                        Else
                            rsDB("Instance Name") = strInstanceName
                        End If

                        rsDB("Month") = month

                        ' Err is the Visual Basic error object; a nonzero number here makes the
                        ' code cancel the pending row and log the number and description under
                        ' this method's tag.
                        If (Err.Number <> 0) Then
                            bInsert = False
                            rsDB.CancelUpdate()
                            mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreMontlyPropertiesIntoDB")
                        End If

                        rsDB.Update()
                        bInsert = True
                    End If
                    ' The second argument is passed as True here and in the exception handler.
                    mGlob.CloseRecordset(rsDB, True)
                End If
                ' The connection is closed whether or not the recordset opened; if OpenConnection
                ' failed, dbcon may still be Nothing when it reaches CloseConnection.
                mGlob.CloseConnection(dbcon)
            Else
                ' Any non-Access back end gets the same arguments, including bHardDisk, so the
                ' choice between hard disk and instance columns is made there as well.
                StoreMonthlyProperties(strHostName, strVMName, strPropertyName, strPropInst, strInstanceName, month, ConnectionString, strTableName, bHardDisk)
            End If

        Catch ex As Exception
            ' Cleanup runs through the same helpers as the normal path, so a failure at any step,
            ' AddNew included, still releases the recordset and connection.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "StoreMontlyPropertiesIntoDB")
            mGlob.CloseRecordset(rsDB, True)
            mGlob.CloseConnection(dbcon)
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as the monthly writer, but the period value goes into the HourDay column.
    ''' Log entries from this method carry the tag StoreDayofWeekPropertiesIntoDB, so search the log
    ''' under that name.
    ''' </summary>
    Private Sub StoreHourDayPropertiesIntoDB(ByVal strHostName As String, ByVal strVMName As String, ByVal strPropertyName As String, ByVal strPropInst As Double, ByVal strInstanceName As String, ByVal HourDay As String, ByVal ConnectionString As String, ByVal strTableName As String, Optional ByVal bHardDisk As Boolean = False)
        Dim bInsert As Boolean = False
        Dim dbcon As Object = Nothing
        Dim rsDB As Object = Nothing
        Dim sSQL As String = ""
        Try

            If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then

                If (mGlob.OpenConnection(dbcon, ConnectionString)) Then

                    ' An empty recordset carrying the table's columns is opened, as in the monthly
                    ' writer, so AddNew starts from a blank row.
                    sSQL = "SELECT * FROM " + strTableName + " Where 1=2"

                    If (mGlob.OpenRecordSet(rsDB, sSQL, dbcon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic,
                                        CursorLocationEnum.adUseClient)) Then

                        rsDB.AddNew()

                        rsDB(strPropertyName) = strPropInst
                        rsDB("Host Name") = strHostName

                        If (Not String.IsNullOrEmpty(strVMName)) Then
                            rsDB("VM Name") = strVMName
                        End If


                        ' The row gets either Hard Disk Name or Instance Name, never both.
                        If (bHardDisk) Then
                            rsDB("Hard Disk Name") = strInstanceName
                        Else
                            rsDB("Instance Name") = strInstanceName
                        End If

                        ' The HourDay text is stored as given and is not parsed or checked here.
                        rsDB("HourDay") = HourDay

                        If (Err.Number <> 0) Then
                            bInsert = False
                            rsDB.CancelUpdate()
                            mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreDayofWeekPropertiesIntoDB")
                        End If

                        rsDB.Update()

                        bInsert = True
                    End If
                    mGlob.CloseRecordset(rsDB, True)
                End If
                mGlob.CloseConnection(dbcon)
            Else
                ' Non-Access back ends go to StoreDayOfHourProperties with the same argument
                ' order.
                StoreDayOfHourProperties(strHostName, strVMName, strPropertyName, strPropInst, strInstanceName, HourDay, ConnectionString, strTableName, bHardDisk)
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "StoreDayofWeekPropertiesIntoDB")
            mGlob.CloseRecordset(rsDB, True)
            mGlob.CloseConnection(dbcon)
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as the monthly writer, but fills the Week column and logs under
    ''' StoreWeeklyPropertiesIntoDB.
    ''' </summary>
    Private Sub StoreWeeklyPropertiesIntoDB(ByVal strHostName As String, ByVal strVMName As String, ByVal strPropertyName As String, ByVal strPropInst As Double, ByVal strInstanceName As String, ByVal week As String, ByVal ConnectionString As String, ByVal strTableName As String, Optional ByVal bHardDisk As Boolean = False)
        Dim bInsert As Boolean = False
        Dim dbcon As Object = Nothing
        Dim rsDB As Object = Nothing
        Dim sSQL As String = ""
        Try
            If (ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access) Then

                If (mGlob.OpenConnection(dbcon, ConnectionString)) Then

                    ' The same empty-result query trick supplies a blank row to add into.
                    sSQL = "SELECT * FROM " + strTableName + " Where 1=2"

                    If (mGlob.OpenRecordSet(rsDB, sSQL, dbcon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic,
                                        CursorLocationEnum.adUseClient)) Then

                        rsDB.AddNew()

                        rsDB(strPropertyName) = strPropInst
                        rsDB("Host Name") = strHostName

                        If (Not String.IsNullOrEmpty(strVMName)) Then
                            rsDB("VM Name") = strVMName
                        End If


                        If (bHardDisk) Then
                            rsDB("Hard Disk Name") = strInstanceName
                        Else
                            rsDB("Instance Name") = strInstanceName
                        End If

                        ' week is written as a string, so the caller decides how weeks are
                        ' labelled.
                        rsDB("Week") = week

                        If (Err.Number <> 0) Then
                            bInsert = False
                            rsDB.CancelUpdate()
                            mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreWeeklyPropertiesIntoDB")
                        End If

                        rsDB.Update()

                        bInsert = True
                    End If
                    mGlob.CloseRecordset(rsDB, True)
                End If
                mGlob.CloseConnection(dbcon)
            Else
                ' When the back end is not Access, the whole write is handed to
                ' StoreWeeklyProperties.
                StoreWeeklyProperties(strHostName, strVMName, strPropertyName, strPropInst, strInstanceName, week, ConnectionString, strTableName, bHardDisk)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "StoreWeeklyPropertiesIntoDB")
            mGlob.CloseRecordset(rsDB, True)
            mGlob.CloseConnection(dbcon)
        End Try
    End Sub


#End Region

#Region "Store Data To SQL DB"


    ''' <summary>
    ''' Inserts one row into a SQL Server table, with the period text in FifteenMinutesofDay. It
    ''' does not check the back-end type, and the database name always comes from
    ''' ADConnectionManager.GetSQLDBName.
    ''' </summary>
    Private Sub StoreFifteenMinutesOfDayPropertiesIntoSQLDB(ByVal strHostName As String, ByVal strVMName As String, ByVal strPropertyName As String, ByVal strPropInst As Double, ByVal strInstanceName As String, ByVal fifteenmin As String, ByVal ConnectionString As String, ByVal strTableName As String, Optional ByVal bHardDisk As Boolean = False)

        Dim bInsert As Boolean
        Dim dbcon As New SqlConnection
        Dim dbcmd As SqlCommand

        Dim sSQL As String = String.Empty
        Dim strCheckData As String = String.Empty
        Dim sSqlInsert As String = String.Empty
        Dim sSqlUpdate As String = ""
        Dim sSQLFilter As String = ""

        Try

            ' Brackets the table name so that names with spaces are valid in T-SQL; for example,
            ' "CPU Report" becomes "[CPU Report]" and the statement targets [db].dbo.[CPU Report].
            strTableName = "[" + strTableName + "]"

            sSQL = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & " Where 1=2"

            ' If the connection cannot be opened, the method leaves at once without logging
            ' anything here and without reaching the exception handler.
            If Not mGlob.OpenSQLConnection(dbcon, ADConnectionManager.GetSQLDBName) Then Exit Sub

            ' There are three possible column lists. With a VM name, bHardDisk picks Hard Disk
            ' Name or Instance Name. With no VM name, the instance text always goes to Instance
            ' Name, even when bHardDisk is True.
            If (Not String.IsNullOrEmpty(strVMName)) Then

                If (bHardDisk) Then
                    ' Only the metric column name is placed into the SQL text; all values travel
                    ' as parameters, and @InstanceName fills whichever name column was chosen.
                    sSqlInsert = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([" & strPropertyName & "],[Host Name],[VM Name],[Hard Disk Name],[FifteenMinutesofDay]) Values (@PropValue,@HostName,@VMName,@InstanceName,@Period)"
                Else
                    sSqlInsert = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([" & strPropertyName & "],[Host Name],[VM Name],[Instance Name],[FifteenMinutesofDay]) Values (@PropValue,@HostName,@VMName,@InstanceName,@Period)"
                End If

            Else
                sSqlInsert = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([" & strPropertyName & "],[Host Name],[Instance Name],[FifteenMinutesofDay]) Values (@PropValue,@HostName,@InstanceName,@Period)"
            End If

            dbcmd = New SqlCommand(sSqlInsert, dbcon)
            ' AddWithValue infers the parameter type from the .NET value, so the Double metric is
            ' sent as a floating-point value.
            dbcmd.Parameters.AddWithValue("@PropValue", strPropInst)
            ' Each Nothing string is replaced with an empty string, so the parameter still carries
            ' a value instead of being sent with none.
            dbcmd.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
            ' @VMName is added on every path, including when the chosen INSERT text does not refer
            ' to it.
            dbcmd.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
            dbcmd.Parameters.AddWithValue("@InstanceName", If(strInstanceName, String.Empty))
            dbcmd.Parameters.AddWithValue("@Period", If(fifteenmin, String.Empty))
            ' One call runs one INSERT, so each call adds exactly one row.
            dbcmd.ExecuteNonQuery()

            If (Err.Number <> 0) Then
                bInsert = False
                dbcmd.Cancel()
                mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreFifteenMinutesofDayPropertiesIntoSQLDB")
            End If

            bInsert = True
            ' The normal path closes the connection through the shared helper, with the same True
            ' argument that the Access path uses for recordsets.
            mGlob.CloseSQLConnection(dbcon, True)

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreFifteenMinutesofDayPropertiesIntoSQLDB")
            ' The state check skips CloseSQLConnection when the connection is already closed, for
            ' example when the failure happened before it was opened.
            If dbcon.State <> System.Data.ConnectionState.Closed Then mGlob.CloseSQLConnection(dbcon, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as the fifteen-minute writer, but the period goes into the HalfanHour column, and
    ''' log entries use the tag StoreDayofHourPropertiesIntoSQLDB.
    ''' </summary>
    Private Sub StoreHalfAnHourPropertiesIntoSQLDB(ByVal strHostName As String, ByVal strVMName As String, ByVal strPropertyName As String, ByVal strPropInst As Double, ByVal strInstanceName As String, ByVal halfanhour As String, ByVal ConnectionString As String, ByVal strTableName As String, Optional ByVal bHardDisk As Boolean = False)

        Dim bInsert As Boolean
        Dim dbcon As New SqlConnection
        Dim dbcmd As SqlCommand

        Dim sSQL As String = String.Empty
        Dim strCheckData As String = String.Empty
        Dim sSqlInsert As String = String.Empty
        Dim sSqlUpdate As String = ""
        Dim sSQLFilter As String = ""

        Try

            ' Brackets the table name before it is placed in the qualified name
            ' [database].dbo.[table].
            strTableName = "[" + strTableName + "]"

            sSQL = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & " Where 1=2"

            If Not mGlob.OpenSQLConnection(dbcon, ADConnectionManager.GetSQLDBName) Then Exit Sub

            ' With no VM name the row goes to Instance Name whatever bHardDisk says; with a VM
            ' name, bHardDisk chooses the column.
            If (Not String.IsNullOrEmpty(strVMName)) Then
                If (bHardDisk) Then
                    sSqlInsert = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([" & strPropertyName & "],[Host Name],[VM Name],[Hard Disk Name],[HalfanHour]) Values (@PropValue,@HostName,@VMName,@InstanceName,@Period)"
                Else
                    sSqlInsert = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([" & strPropertyName & "],[Host Name],[VM Name],[Instance Name],[HalfanHour]) Values (@PropValue,@HostName,@VMName,@InstanceName,@Period)"
                End If

            Else
                sSqlInsert = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([" & strPropertyName & "],[Host Name],[Instance Name],[HalfanHour]) Values (@PropValue,@HostName,@InstanceName,@Period)"
            End If

            ' The parameters are bound by name, so their order does not have to match the order of
            ' the columns in the statement.
            dbcmd = New SqlCommand(sSqlInsert, dbcon)
            dbcmd.Parameters.AddWithValue("@PropValue", strPropInst)
            dbcmd.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
            dbcmd.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
            dbcmd.Parameters.AddWithValue("@InstanceName", If(strInstanceName, String.Empty))
            ' halfanhour is sent as text, so its format is whatever the caller built.
            dbcmd.Parameters.AddWithValue("@Period", If(halfanhour, String.Empty))
            dbcmd.ExecuteNonQuery()

            If (Err.Number <> 0) Then
                bInsert = False
                dbcmd.Cancel()
                mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreDayofHourPropertiesIntoSQLDB")
            End If

            bInsert = True
            mGlob.CloseSQLConnection(dbcon, True)

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreDayofHourPropertiesIntoSQLDB")
            ' The connection is closed only when it is not already in the Closed state.
            If dbcon.State <> System.Data.ConnectionState.Closed Then mGlob.CloseSQLConnection(dbcon, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the other SQL writers, but the period goes into the WeekDay column, and log
    ''' entries use the tag StoreDayofWeekPropertiesIntoSQLDB.
    ''' </summary>
    Private Sub StoreDayOfWeekPropertiesIntoSQLDB(ByVal strHostName As String, ByVal strVMName As String, ByVal strPropertyName As String, ByVal strPropInst As Double, ByVal strInstanceName As String, ByVal dayweek As String, ByVal ConnectionString As String, ByVal strTableName As String, Optional ByVal bHardDisk As Boolean = False)

        Dim bInsert As Boolean
        Dim dbcon As New SqlConnection
        Dim dbcmd As SqlCommand

        Dim sSQL As String = String.Empty
        Dim strCheckData As String = String.Empty
        Dim sSqlInsert As String = String.Empty
        Dim sSqlUpdate As String = ""
        Dim sSQLFilter As String = ""

        Try

            ' Brackets the table name so that names with spaces or reserved words still work in
            ' the INSERT.
            strTableName = "[" + strTableName + "]"

            sSQL = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & " Where 1=2"

            If Not mGlob.OpenSQLConnection(dbcon, ADConnectionManager.GetSQLDBName) Then Exit Sub

            '08/27/12 - Replaced Day of Week with Week Day in table for two reasons.
            '1:- To avoid exceeding 30 characters from Dynamic table creation.
            '2:- 30 Characters - Dynamic Table Creation - WeekDay is a new column

            If (Not String.IsNullOrEmpty(strVMName)) Then
                ' With a VM name present, bHardDisk picks the name column; the host-only INSERT
                ' below has no VM Name column and always uses Instance Name.
                If (bHardDisk) Then
                    sSqlInsert = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([" & strPropertyName & "],[Host Name],[VM Name],[Hard Disk Name],[WeekDay]) Values (@PropValue,@HostName,@VMName,@InstanceName,@Period)"
                Else
                    sSqlInsert = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([" & strPropertyName & "],[Host Name],[VM Name],[Instance Name],[WeekDay]) Values (@PropValue,@HostName,@VMName,@InstanceName,@Period)"
                End If
            Else
                sSqlInsert = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([" & strPropertyName & "],[Host Name],[Instance Name],[WeekDay]) Values (@PropValue,@HostName,@InstanceName,@Period)"
            End If

            ' The command uses the connection that was opened above.
            dbcmd = New SqlCommand(sSqlInsert, dbcon)
            dbcmd.Parameters.AddWithValue("@PropValue", strPropInst)
            dbcmd.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
            dbcmd.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
            dbcmd.Parameters.AddWithValue("@InstanceName", If(strInstanceName, String.Empty))
            ' dayweek is stored as given in WeekDay, and a Nothing value becomes an empty string.
            dbcmd.Parameters.AddWithValue("@Period", If(dayweek, String.Empty))
            dbcmd.ExecuteNonQuery()

            If (Err.Number <> 0) Then
                bInsert = False
                dbcmd.Cancel()
                mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreDayofWeekPropertiesIntoSQLDB")
            End If

            bInsert = True
            mGlob.CloseSQLConnection(dbcon, True)

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "StoreDayofWeekPropertiesIntoSQLDB")
            ' Cleanup matches the other SQL writers: the error is logged, then the connection is
            ' closed if it is still open.
            If dbcon.State <> System.Data.ConnectionState.Closed Then mGlob.CloseSQLConnection(dbcon, True)
        End Try
    End Sub

#End Region

End Class
