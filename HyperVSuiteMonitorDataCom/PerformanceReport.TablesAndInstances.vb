' Moves performance-report data between DataTables and the collector store, which is either a Jet
' database file opened through OLE DB and ADO COM objects or a SQL Server database reached through
' SqlClient, chosen on each call by ADConnectionManager.BackEndDatabase. The table helpers drop
' any existing table of the same name before creating it again from a caller-supplied column
' definition list. Rows go in through FillDataTableInDB, which handles the Jet case itself and
' hands every other backend value to FillDataTableInSqlDB. The name readers append distinct values
' to a caller-owned list. Small helpers map day and month numbers to names, build the collector
' list file path and check CounterInstance for duplicates.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob

Partial Public Class PerformanceReport
    Inherits Hyper_V_Suite_Common.DataCollectionBase


#Region "File Related Function"

    ''' <summary>
    ''' Replaces adotblQry with a new table filled by strSQL. Value 0 reads the Jet file at
    ''' _collectorPath, value 1 uses the SQL database named by ADConnectionManager, and any other
    ''' value leaves adotblQry as it was. Errors are logged, not rethrown, so a failed query can
    ''' leave adotblQry empty or partly filled.
    ''' </summary>
    Private Sub FillChartDataFromDB(ByRef adotblQry As DataTable, strSQL As String, strFilePath As String)
        Dim strProviderString As String = ""
        Dim objCon As Object = Nothing
        Dim sqlCon As SqlConnection
        Try
            If (ADConnectionManager.BackEndDatabase = 0) Then
                ' The Jet provider string points at _collectorPath; strFilePath plays no part in
                ' this query.
                strProviderString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _collectorPath
                Dim adatp As New OleDbDataAdapter(strSQL, strProviderString)
                Dim cbl As New OleDbCommandBuilder(adatp)
                adotblQry = New DataTable
                adatp.Fill(adotblQry)

            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                sqlCon = CType(objCon, SqlConnection)
                OpenSQLConnection(sqlCon, ADConnectionManager.GetSQLDBName)
                objCon = sqlCon

                Dim Cmd As New SqlCommand(strSQL, CType(objCon, SqlConnection))
                Dim smdp As New SqlDataAdapter(Cmd)
                adotblQry = New DataTable
                smdp.Fill(adotblQry)

                sqlCon = CType(objCon, SqlConnection)
                CloseSQLConnection(sqlCon, False)
                objCon = sqlCon

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "FillChartDataFromDB")
        Finally
            ' Runs even after a logged failure, so the SQL connection is closed whenever it is
            ' still open.
            If sqlCon IsNot Nothing AndAlso sqlCon.State <> ConnectionState.Closed Then CloseSQLConnection(sqlCon, False)
        End Try
    End Sub
    ''' <summary>
    ''' Only "DataCollector" is mapped, to "CollectorInfo"; any other name returns Nothing, because
    ''' the function's return value is never assigned.
    ''' </summary>
    Public Function GetTableResName(strResourceName As String) As String
        Select Case strResourceName
            Case "DataCollector"
                GetTableResName = "CollectorInfo"
        End Select
    End Function
    ''' <summary>
    ''' Drops any table of the same name and then creates it again, so earlier rows are lost.
    ''' strColoumnName is placed inside the parentheses as it is; for example "[A] Text(50), [B]
    ''' Double" with table T gives "Create Table [T] ([A] Text(50), [B] Double)". Errors are logged
    ''' and not rethrown.
    ''' </summary>
    Private Sub CreateTableForMdb(ByVal strFilePath As String, ByVal strTableName As String, ByVal strColoumnName As String)
        Dim objCon As Object = Nothing
        Try

            ' Both the check and the drop open their own connections to the file, and this happens
            ' before this method opens its own.
            If (TableExistsInMdb(strFilePath, strTableName) = True) Then ZapTable(strTableName, strFilePath)

            objCon = CreateObject("ADODB.Connection")
            objCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFilePath)


            ' 128 is ADO's adExecuteNoRecords option, so Execute does not build a recordset for
            ' the DDL statement.
            objCon.execute("Create Table [" & strTableName & "] " & "(" & strColoumnName & ")", , 128S)


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CreateTableForMDB")
        Finally
            If objCon IsNot Nothing AndAlso objCon.State <> 0 Then CloseConnection(objCon)
        End Try
    End Sub

    ''' <summary>
    ''' This is the SQL version of CreateTableForMdb. strFilePath is only handed to
    ''' OpenDBConnectionEx and ZapTableSQL. If the connection does not open, nothing is created and
    ''' nothing is logged.
    ''' </summary>
    Private Sub CreateTableForSql(ByVal strFilePath As String, ByVal strTableName As String, ByVal strColoumnName As String)
        Dim objCon As Object = Nothing
        Try

            If (OpenDBConnectionEx(objCon, strFilePath) = True) Then

                ' The existence check reuses the open connection, but the drop is given only the
                ' path and table name.
                If (TableExistsInSql(objCon, strTableName) = True) Then ZapTableSQL(strTableName, strFilePath)

                objCon.Execute("Create Table [" & strTableName & "] " & "(" & strColoumnName & ")", , 128S)
                CloseDBConnectionEx(objCon)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "CreateTableForSql")
        Finally
            If objCon IsNot Nothing AndAlso objCon.State <> 0 Then CloseDBConnectionEx(objCon)
        End Try
    End Sub
    ''' <summary>
    ''' Returns False at once for an empty path. There is no Catch here, so connection or catalog
    ''' errors reach the caller after Finally has closed the connection.
    ''' </summary>
    Private Function TableExistsInMdb(ByVal strFilePath As String, ByRef strTableName As String) As Boolean
        Dim objCatalog As Object
        Dim objCon As Object = Nothing
        Dim objTable As Object
        Dim blnReturn As Boolean = False
        If (Len(strFilePath)) Then
          Try

            objCatalog = CreateObject("ADOX.Catalog")
            objTable = CreateObject("ADOX.Table")
            objCon = CreateObject("ADODB.Connection")
            objCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFilePath)
            objCatalog.ActiveConnection = objCon

            ' Only entries whose ADOX Type is "TABLE" count, so views and system tables with a
            ' matching name do not. The loop keeps going after a match, and the result stays True.
            For Each objTable In objCatalog.Tables
                If objTable.Type = "TABLE" AndAlso objTable.Name = strTableName Then
                    blnReturn = True
                End If
            Next
            objCatalog = Nothing
            objTable = Nothing
            ' On normal exit the connection is closed here and set to Nothing, so the Finally
            ' check does nothing. The Finally check matters only when an exception skips these
            ' lines.
            CloseConnection(objCon)
            objCon = Nothing
          Finally
            If objCon IsNot Nothing AndAlso objCon.State <> 0 Then CloseConnection(objCon)
          End Try
        End If
        Return blnReturn
    End Function
    ''' <summary>
    ''' The caller owns the connection, which must already be open; only the recordset is closed
    ''' here. sys.objects holds every schema-scoped object, so a view, procedure or constraint with
    ''' this name also gives True.
    ''' </summary>
    Private Function TableExistsInSql(ByVal ObjConnection As Object, ByRef strTableName As String) As Boolean
        Dim ObjRecordSet As Object = Nothing
        Dim strSQLQuery As String

        Dim blnReturn As Boolean = False

        ObjRecordSet = CreateObject("ADODB.Recordset")
        strSQLQuery = "Select count(*) as FldCount from sys.objects where name = " & Quotes(strTableName)
        ObjRecordSet = ObjConnection.Execute(strSQLQuery)

        ' If the Execute result is not open, the state is 0 and the method returns False without
        ' reading FldCount.
        If ObjRecordSet.state Then
            If ObjRecordSet("FldCount").Value = 0 Then
                blnReturn = False
            ElseIf ObjRecordSet("FldCount").Value > 0 Then
                blnReturn = True
            End If
        End If
        CloseRecordsetEx(ObjRecordSet)

        Return blnReturn
    End Function
    ''' <summary>
    ''' Values 0 to 6 map to Sunday through Saturday, so 3 gives "Wednesday". Any other value
    ''' returns Nothing.
    ''' </summary>
    Public Function DayOfWeek(ByVal value As Integer) As String
        Try

            Select Case value

                Case 0
                    DayOfWeek = "Sunday"
                Case 1
                    DayOfWeek = "Monday"
                Case 2
                    DayOfWeek = "Tuesday"
                Case 3
                    DayOfWeek = "Wednesday"
                Case 4
                    DayOfWeek = "Thursday"
                Case 5
                    DayOfWeek = "Friday"
                Case 6
                    DayOfWeek = "Saturday"
            End Select

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "DayOfWeek")
        End Try
    End Function
    ''' <summary>
    ''' 1 is January and 12 is December, so 7 gives "July". Values outside 1 to 12 return Nothing.
    ''' </summary>
    Private Function GetMonthName(ByVal value As Integer) As String
        Select Case value
            Case 1
                GetMonthName = "January"
            Case 2
                GetMonthName = "February"
            Case 3
                GetMonthName = "March"
            Case 4
                GetMonthName = "April"
            Case 5
                GetMonthName = "May"
            Case 6
                GetMonthName = "June"
            Case 7
                GetMonthName = "July"
            Case 8
                GetMonthName = "August"
            Case 9
                GetMonthName = "September"
            Case 10
                GetMonthName = "October"
            Case 11
                GetMonthName = "November"
            Case 12
                GetMonthName = "December"
        End Select
    End Function
    ''' <summary>
    ''' Copies every row of dtData into an existing table whose column names must match the
    ''' DataTable's. On backends other than 0, all of the work goes to FillDataTableInSqlDB.
    ''' </summary>
    Private Sub FillDataTableInDB(ByVal dtData As DataTable, ByVal strFilePath As String, ByVal strTableName As String)
        Dim objCon As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnNoError As Boolean = False
        Dim strSql As String = ""
        Dim dr As DataRow
        Dim i As Integer
        Dim strValue As String

        Try
            If (ADConnectionManager.BackEndDatabase = 0) Then
                If OpenConnection(objCon, strFilePath) Then

                    ' The condition 1=2 is never true, so the recordset opens with the table's
                    ' columns but no rows, ready for AddNew.
                    strSql = "SELECT * FROM [" & strTableName & "] Where 1=2"
                    If OpenRecordSet(objRS, strSql, objCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) = True Then
                        For Each dr In dtData.Rows
                            objRS.AddNew()
                            For i = 0 To dtData.Columns.Count - 1
                                strValue = dr.ItemArray(i).ToString
                                ' Blank values in numeric columns are stored as 0. "Instance Name"
                                ' is left blank because it holds text. A DBNull value also counts
                                ' as blank, because its ToString is empty.
                                If (String.IsNullOrEmpty(strValue) And dtData.Columns(i).ColumnName <> "Instance Name") Then
                                    ' Assigning the Double 0.0 to the String variable stores "0".
                                    strValue = 0.0
                                End If
                                objRS(dtData.Columns(i).ColumnName) = strValue
                            Next
                            If Err.Number <> 0 Then
                                blnNoError = False
                                objRS.CancelUpdate()
                                WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "FillDataTableinDB")

                            End If
                            objRS.Update()
                            blnNoError = True
                        Next
                    End If
                    CloseRecordset(objRS, True)
                End If
                CloseConnection(objCon)
            Else

                FillDataTableInSqlDB(dtData, strFilePath, strTableName)

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "fillDataTableinDB")
        Finally
            ' If an exception hits in the middle of a row, EditMode is nonzero. The pending AddNew
            ' is then cancelled before the recordset closes, so a half-filled row is not written.
            If objRS IsNot Nothing AndAlso objRS.State <> 0 Then
                If objRS.EditMode <> 0 Then objRS.CancelUpdate()
                CloseRecordset(objRS, True)
            End If
            If objCon IsNot Nothing AndAlso objCon.State <> 0 Then CloseConnection(objCon)
        End Try
    End Sub
    ''' <summary>
    ''' Inserts each row with its own parameterised INSERT statement on one connection. An exception
    ''' from any insert goes to the Catch block, so the rows after it are not inserted. Rows already
    ''' inserted stay in the table.
    ''' </summary>
    Private Sub FillDataTableInSqlDB(ByVal dtData As DataTable, ByVal strFilePath As String, ByVal strTableName As String)

        Dim sqlcon As New SqlConnection
        Dim sqlCmd As SqlCommand

        Dim blnNoError As Boolean = False

        Dim strSQl As String = String.Empty
        Dim strSql2 As String = String.Empty
        Dim strSql1 As String = String.Empty
        Dim strSql3 As String = ""
        Dim strSql4 As String = ""
        Dim i As Integer
        Dim dr As DataRow
        Try
            'Create Connection to Database
            strSQl = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "] Where 1=2"


            If OpenSQLConnection(sqlcon, ADConnectionManager.GetSQLDBName) Then


                For Each dr In dtData.Rows

                    strSql3 = ""
                    strSql4 = ""

                    For i = 0 To dtData.Columns.Count - 1

                        ' Collects the bracketed column names and the matching placeholders @p0,
                        ' @p1 and so on. For columns "Instance Name" and "CPU", this gives
                        ' "[Instance Name],[CPU]" and "@p0,@p1".
                        strSql3 = strSql3 + "[" & dtData.Columns(i).ColumnName & "]" + ","
                        strSql4 = strSql4 + "@p" & i & ","
                    Next
                    strSql3 = strSql3.TrimEnd(","c)
                    strSql4 = strSql4.TrimEnd(","c)

                    ' The database name comes from ADConnectionManager, not from strFilePath. The
                    ' text is built again for every row even though it is the same each time.
                    strSql1 = "Insert into [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "](" & strSql3 & ") Values (" + strSql4 + ")"

                    sqlCmd = New SqlCommand(strSql1, CType(sqlcon, SqlConnection))
                    For i = 0 To dtData.Columns.Count - 1
                        ' Every value is bound as a string, and DBNull becomes an empty string.
                        ' Unlike the Jet path, blanks are not changed to 0.
                        sqlCmd.Parameters.AddWithValue("@p" & i, dr.ItemArray(i).ToString)
                    Next
                    sqlCmd.ExecuteNonQuery()
                    If Err.Number <> 0 Then
                        blnNoError = False
                        sqlCmd.Cancel()
                        WriteToLog(Err.Number, Err.Description, "DataCollection-PerformanceReports", "FillDataTableinSQLDB")

                    End If
                    blnNoError = True
                Next
                CloseSQLConnection(sqlcon, True)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-PerformanceReports", "FillDataTableinSQLDB")
        Finally
            If sqlcon IsNot Nothing AndAlso sqlcon.State <> ConnectionState.Closed Then CloseSQLConnection(sqlcon, True)
        End Try
    End Sub
    ''' <summary>
    ''' Appends each "Instance Name" value returned by strSql that strList does not already hold,
    ''' and keeps entries the caller put there earlier. For example, rows A, B, A added to a list
    ''' holding B leave the list as B, A. strSql must return a column named exactly "Instance Name".
    ''' </summary>
    Private Sub GetInstanceNames(ByVal strFilePath As String, ByVal strSql As String, ByRef strList As List(Of String))

        Dim blnReturn As Boolean
        Dim objCon As Object = Nothing
        blnReturn = False
        Dim ObjRecordset As Object = Nothing
        Dim blnRs As Boolean = False

        Try
            ' Backend 0 uses the plain ADO helpers on a new connection. Any other value uses the
            ' Ex helpers, and the recordset is closed with the helper that matches how it was
            ' opened.
            If (ADConnectionManager.BackEndDatabase = 0) Then
                objCon = CreateObject("ADODB.Connection")
                blnReturn = OpenConnection(objCon, strFilePath)
            Else
                blnReturn = OpenDBConnectionEx(objCon, strFilePath)
            End If

            If blnReturn = True Then

                If (ADConnectionManager.BackEndDatabase = 0) Then
                    ObjRecordset = CreateObject("ADODB.Recordset")
                    blnRs = OpenRecordSet(ObjRecordset, strSql, objCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else
                    blnRs = OpenRecordsetEx(objCon, ObjRecordset, strSql)
                End If

                If blnRs = True Then

                    ' Contains scans the whole list, so the time grows with the square of the
                    ' number of distinct names.
                    Do While Not ObjRecordset.EOF
                        If Not strList.Contains(ObjRecordset("Instance Name").Value) Then
                            strList.Add(ObjRecordset("Instance Name").Value)
                        End If
                        ObjRecordset.MoveNext()
                    Loop

                    If (ADConnectionManager.BackEndDatabase = 0) Then
                        CloseRecordset(ObjRecordset, True)
                    Else
                        CloseRecordsetEx(ObjRecordset)
                    End If

                End If

                If (ADConnectionManager.BackEndDatabase = 0) Then
                    CloseConnection(objCon)
                Else
                    CloseDBConnectionEx(objCon)
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Works the same way as GetInstanceNames, but reads the "Hard Disk Name" column, which strSql
    ''' must return.
    ''' </summary>
    Private Sub GetHardDiskNames(ByVal strFilePath As String, ByVal strSql As String, ByRef strList As List(Of String))

        Dim blnReturn As Boolean
        Dim objCon As Object = Nothing
        blnReturn = False
        Dim ObjRecordset As Object = Nothing
        Dim blnRs As Boolean = False

        Try
            If (ADConnectionManager.BackEndDatabase = 0) Then
                objCon = CreateObject("ADODB.Connection")
                blnReturn = OpenConnection(objCon, strFilePath)
            Else
                blnReturn = OpenDBConnectionEx(objCon, strFilePath)
            End If

            If blnReturn = True Then

                If (ADConnectionManager.BackEndDatabase = 0) Then
                    ObjRecordset = CreateObject("ADODB.Recordset")
                    blnRs = OpenRecordSet(ObjRecordset, strSql, objCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else
                    blnRs = OpenRecordsetEx(objCon, ObjRecordset, strSql)
                End If

                If blnRs = True Then

                    Do While Not ObjRecordset.EOF
                        If Not strList.Contains(ObjRecordset("Hard Disk Name").Value) Then
                            strList.Add(ObjRecordset("Hard Disk Name").Value)
                        End If
                        ObjRecordset.MoveNext()
                    Loop

                    If (ADConnectionManager.BackEndDatabase = 0) Then
                        CloseRecordset(ObjRecordset, True)
                    Else
                        CloseRecordsetEx(ObjRecordset)
                    End If

                End If

                If (ADConnectionManager.BackEndDatabase = 0) Then
                    CloseConnection(objCon)
                Else
                    CloseDBConnectionEx(objCon)
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Joins the parts with no separator, so strPath must end with one. For example, "C:\Data\" and
    ''' "HOST1" give "C:\Data\HOST1_HyperVCollector.lst". The result is a String returned as Object.
    ''' </summary>
    Private Function GetListFilePath(ByVal strComputerName As String, ByVal strUserName As String, ByVal strPath As String) As Object
        Dim strSchedulerFilePath As String = strPath & strComputerName & "_HyperVCollector.lst"

        Return strSchedulerFilePath
    End Function
    ''' <summary>
    ''' True when CounterInstance already lists the instance for this VM (VM reports) or this host.
    ''' </summary>
    Private Function checkInstanceNameDuplication(ByVal strInstanceName As String, ByVal strVMName As String, ByVal strHostName As String) As Boolean
        ' Exists stops at the first match. In VM reports the host name is ignored, and in host
        ' reports the VM name is ignored. The instance name has to match exactly in both cases.
        Return CounterInstance.Exists(Function(objInstance) objInstance.InstanceName = strInstanceName AndAlso
                                          If(_isVmReport, objInstance.VMName = strVMName, objInstance.HostName = strHostName))
    End Function

#End Region
    ''' <summary>
    ''' Runs when objProcessingDlg raises onReportCollectionCanceled. It only sets the shared cancel
    ''' flag; nothing here stops work already running or clears the flag again.
    ''' </summary>
    Private Sub CancelReportCollection() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

End Class
