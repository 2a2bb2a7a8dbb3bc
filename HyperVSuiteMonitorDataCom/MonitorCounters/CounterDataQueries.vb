' Reads rows of the selected-counters table filtered by domain, task, host and counter (and, in
' one variant, a VM), and merges the Counter Variable and Counter Name columns into a collection
' the caller supplies. Every function follows the same sequence: choose the connection and
' recordset helpers from ADConnectionManager.BackEndDatabase, open the connection, build the table
' name and WHERE clause, walk the recordset forward once, then close the recordset before the
' connection. The caller's collection is passed ByRef and only grows, because entries already
' present are skipped, so repeated calls accumulate without duplicates. On an exception the error
' is logged under MODULE_NAME and a procedure name, and both objects are closed through the same
' backend-specific helpers.
Imports Hyper_V_Suite_Monitor_DataCom
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Management
Imports System.Threading
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports System.Xml.XPath
Imports Hyper_V_Suite_Common

Namespace Global.MonitorCounters
Module CounterDataQueries
#Region "Module Declarations"
    ''' <summary>
    ''' Passed as the module label to WriteToLog in every catch block of this module.
    ''' </summary>
    Public Const MODULE_NAME = "Monitor-mfunctions"
#End Region
    
    ''' <summary>
    ''' Adds one entry per distinct Counter Variable, mapped to its Counter Name, and returns the
    ''' same dictionary the caller passed in. If the connection does not open, the dictionary comes
    ''' back unchanged.
    ''' </summary>
    Public Function GetCountersVariablesFromDB(ByVal strDataBaseName As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal CounterName As String, ByVal strTaskName As String, ByRef HostCounters As Dictionary(Of String, String))
        Const PROC_NAME = "GetCountersVariablesFromDB"
        ' Only the Access branch creates a connection object here; the SQL Server branch hands
        ' this still unassigned variable to OpenDBConnectionEx.
        Dim cn
        Dim rs = Nothing
        ' Stays False when BackEndDatabase is neither Access nor MsSql, so no query runs and the
        ' collection is returned as it was passed in.
        Dim OpenCN = False
        Dim OpenRS = False
        Dim strTableprefix = String.Empty
        Dim SQLTable As String = ""
        Dim SQLWhereClause As String = ""
        Try
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                cn = CreateObject("ADODB.Connection")
                OpenCN = OpenConnection(cn, strDataBaseName)
            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                ' The SQL Server branch uses the Ex helpers throughout, so every later close must
                ' use the matching Ex helper too.
                OpenCN = OpenDBConnectionEx(cn, strDataBaseName)
                ' Only SQL Server tables carry the MonitorInfo prefix. For example, SQL Server gives
                ' "[" & GetSQLTablesName() & "MonitorInfotblSelectedCounters]", while Access gives
                ' "[" & GetSQLTablesName() & "tblSelectedCounters]".
                strTableprefix = "MonitorInfo"
            End If
            If OpenCN Then
                ' The bracketed name is GetSQLTablesName, then the backend prefix, then the fixed
                ' suffix; its closing bracket also separates it from the WHERE clause, which is
                ' appended with no leading space.
                SQLTable = "[" & ADConnectionManager.GetSQLTablesName() & strTableprefix & "tblSelectedCounters" & "]"
                SQLWhereClause = "WHERE [Domain Name]=" & Quotes(strDomainName) & ""
                ' The narrower filters are added only when ISEmpty reports the domain as
                ' non-empty; otherwise the query matches every row for the given Domain Name value
                ' whatever its task, host or counter.
                If Not ISEmpty(strDomainName) Then SQLWhereClause = SQLWhereClause & " AND [Task Name] = " & Quotes(strTaskName) & " AND [Host Name] = " & Quotes(strHostName) & " AND [Counters] = " & Quotes(CounterName)
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    rs = CreateObject("ADODB.Recordset")
                    ' A forward-only, read-only, client-side cursor is enough because rows are
                    ' read once, in order, and never updated.
                    OpenRS = OpenRecordSet(rs, "SELECT [Counter Name],[Counter Variable] FROM " & SQLTable & SQLWhereClause, cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    OpenRS = OpenRecordsetEx(cn, rs, "SELECT [Counter Name],[Counter Variable] FROM " & SQLTable & SQLWhereClause)
                End If
                If OpenRS Then
                    ' MoveNext must run on every pass or the loop never reaches EOF.
                    Do While Not rs.EOF
                        ' Dictionary keys must be unique, so the first row for a Counter Variable
                        ' wins and keys added by an earlier call are kept. For example, rows (v1,
                        ' A) and (v1, B) yield only v1 mapped to A.
                        If Not HostCounters.ContainsKey(rs("Counter Variable").Value) Then HostCounters.Add(rs("Counter Variable").Value, rs("Counter Name").Value)
                        rs.MoveNext()
                    Loop
                    ' The recordset is closed before its connection, using the helper that matches
                    ' the backend that opened it.
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        CloseRecordset(rs, True)
                    Else
                        CloseRecordsetEx(rs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    CloseConnection(cn)
                Else
                    CloseDBConnectionEx(cn)
                End If
            End If
        Catch ex As Exception
            ' Cleanup runs even when the failure happened before the recordset was created, so the
            ' close helpers may receive rs still set to Nothing.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, PROC_NAME)
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If
        End Try
        ' The same object the caller passed ByRef is returned, so the result is available either
        ' way.
        Return HostCounters
    End Function
    ''' <summary>
    ''' Runs the same query as GetCountersVariablesFromDB but stores each row as a single string of
    ''' the variable, a pipe and the name. Duplicates are judged on the whole pair, so rows (v1, A)
    ''' and (v1, B) give two entries "v1|A" and "v1|B", whereas the dictionary variant keeps only
    ''' the first.
    ''' </summary>
    Public Function GetProcessorCountersVariablesFromDB(ByVal strDataBaseName As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal CounterName As String, ByVal strTaskName As String, ByRef HostCounters As List(Of String))
        Const PROC_NAME = "GetCountersVariablesFromDB"
        Dim cn
        Dim rs = Nothing
        Dim OpenCN = False
        Dim OpenRS = False
        Dim strTableprefix = String.Empty
        Dim SQLTable As String = ""
        Dim SQLWhereClause As String = ""
        Try
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                cn = CreateObject("ADODB.Connection")
                OpenCN = OpenConnection(cn, strDataBaseName)
            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                OpenCN = OpenDBConnectionEx(cn, strDataBaseName)
                strTableprefix = "MonitorInfo"
            End If
            ' Nothing is queried unless the backend-specific open succeeded.
            If OpenCN Then
                SQLTable = "[" & ADConnectionManager.GetSQLTablesName() & strTableprefix & "tblSelectedCounters" & "]"
                SQLWhereClause = "WHERE [Domain Name]=" & Quotes(strDomainName) & ""
                ' With a non-empty domain the four conditions domain, task, host and counter are
                ' combined with AND.
                If Not ISEmpty(strDomainName) Then SQLWhereClause = SQLWhereClause & " AND [Task Name] = " & Quotes(strTaskName) & " AND [Host Name] = " & Quotes(strHostName) & " AND [Counters] = " & Quotes(CounterName)
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    rs = CreateObject("ADODB.Recordset")
                    OpenRS = OpenRecordSet(rs, "SELECT [Counter Name],[Counter Variable] FROM " & SQLTable & SQLWhereClause, cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    OpenRS = OpenRecordsetEx(cn, rs, "SELECT [Counter Name],[Counter Variable] FROM " & SQLTable & SQLWhereClause)
                End If
                ' If the recordset failed to open, only the connection is closed below.
                If OpenRS Then
                    Do While Not rs.EOF
                        ' The combined string is built twice per row, once for the Contains check
                        ' and once for Add, so both use the same text.
                        If Not HostCounters.Contains(rs("Counter Variable").Value & "|" & rs("Counter Name").Value) Then HostCounters.Add(rs("Counter Variable").Value & "|" & rs("Counter Name").Value)
                        rs.MoveNext()
                    Loop
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        CloseRecordset(rs, True)
                    Else
                        CloseRecordsetEx(rs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    CloseConnection(cn)
                Else
                    CloseDBConnectionEx(cn)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, PROC_NAME)
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If
        End Try
        Return HostCounters
    End Function
    ''' <summary>
    ''' Gathers the distinct Counter Name values of matching rows into lstCategory; the Counter
    ''' Variable column is selected but never read. The collected names reach the caller through the
    ''' ByRef list.
    ''' </summary>
    Public Function GetCountersCategoryFromDB(ByVal strDatabaseName As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal Counter As String, ByVal strTaskName As String, ByRef lstCategory As List(Of String))
        Const PROC_NAME = "GetCountersCategoryFromDB"
        Dim cn
        Dim rs = Nothing
        Dim OpenCN = False
        Dim OpenRS = False
        Dim strTableprefix = String.Empty
        Dim SQLTable As String = ""
        Dim SQLWhereClause As String = ""
        Try
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                cn = CreateObject("ADODB.Connection")
                OpenCN = OpenConnection(cn, strDatabaseName)
            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                OpenCN = OpenDBConnectionEx(cn, strDatabaseName)
                strTableprefix = "MonitorInfo"
            End If
            ' Same open check, table name and filter construction as the two functions above.
            If OpenCN Then
                SQLTable = "[" & ADConnectionManager.GetSQLTablesName() & strTableprefix & "tblSelectedCounters" & "]"
                SQLWhereClause = "WHERE [Domain Name]=" & Quotes(strDomainName) & ""
                If Not ISEmpty(strDomainName) Then SQLWhereClause = SQLWhereClause & " AND [Task Name] = " & Quotes(strTaskName) & " AND [Host Name] = " & Quotes(strHostName) & " AND [Counters] = " & Quotes(Counter)
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    rs = CreateObject("ADODB.Recordset")
                    OpenRS = OpenRecordSet(rs, "SELECT [Counter Name],[Counter Variable] FROM " & SQLTable & SQLWhereClause, cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    OpenRS = OpenRecordsetEx(cn, rs, "SELECT [Counter Name],[Counter Variable] FROM " & SQLTable & SQLWhereClause)
                End If
                If OpenRS Then
                    Do While Not rs.EOF
                        ' List.Contains is a linear scan, so each row costs time proportional to
                        ' the names already gathered; names keep the order in which they first
                        ' appear.
                        If Not lstCategory.Contains(rs("Counter Name").Value) Then lstCategory.Add(rs("Counter Name").Value)
                        rs.MoveNext()
                    Loop
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        CloseRecordset(rs, True)
                    Else
                        CloseRecordsetEx(rs)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    CloseConnection(cn)
                Else
                    CloseDBConnectionEx(cn)
                End If
            End If
        Catch ex As Exception
            ' Logged under this function's own name, then the recordset and connection are closed.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, PROC_NAME)
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same as GetCountersVariablesFromDB with an added VM Name filter, so it adds only the counter
    ''' variables selected for one virtual machine on the host. The dictionary follows the same
    ''' first-row-wins rule.
    ''' </summary>
    Public Function GetCountersVariablesForVMInDB(ByVal strDataBaseName As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal strVMName As String, ByVal CounterName As String, ByVal strTaskName As String, ByRef HostCounters As Dictionary(Of String, String))
        Const PROC_NAME = "GetCountersVariablesFromDB"
        Dim cn
        Dim rs = Nothing
        Dim OpenCN = False
        Dim OpenRS = False
        Dim strTableprefix = String.Empty
        Dim SQLTable As String = ""
        Dim SQLWhereClause As String = ""
        Try
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                cn = CreateObject("ADODB.Connection")
                OpenCN = OpenConnection(cn, strDataBaseName)
            ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                OpenCN = OpenDBConnectionEx(cn, strDataBaseName)
                strTableprefix = "MonitorInfo"
            End If
            If OpenCN Then
                SQLTable = "[" & ADConnectionManager.GetSQLTablesName() & strTableprefix & "tblSelectedCounters" & "]"
                SQLWhereClause = "WHERE [Domain Name]=" & Quotes(strDomainName) & ""
                ' With a non-empty domain, five conditions are combined: domain, task, host, VM
                ' and counter.
                If Not ISEmpty(strDomainName) Then SQLWhereClause = SQLWhereClause & "AND [Task Name] = " & Quotes(strTaskName) & " AND [Host Name] = " & Quotes(strHostName) & "AND [VM Name] = " & Quotes(strVMName) & " AND [Counters] = " & Quotes(CounterName)
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    rs = CreateObject("ADODB.Recordset")
                    OpenRS = OpenRecordSet(rs, "SELECT [Counter Name],[Counter Variable] FROM " & SQLTable & SQLWhereClause, cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.MsSql Then
                    OpenRS = OpenRecordsetEx(cn, rs, "SELECT [Counter Name],[Counter Variable] FROM " & SQLTable & SQLWhereClause)
                End If
                If OpenRS Then
                    Do While Not rs.EOF
                        ' Keys already in the caller's dictionary, including ones added by a
                        ' host-level call, are left untouched.
                        If Not HostCounters.ContainsKey(rs("Counter Variable").Value) Then HostCounters.Add(rs("Counter Variable").Value, rs("Counter Name").Value)
                        rs.MoveNext()
                    Loop
                    If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                        CloseRecordset(rs, True)
                    Else
                        CloseRecordsetEx(rs)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                    CloseConnection(cn)
                Else
                    CloseDBConnectionEx(cn)
                End If
            End If
        Catch ex As Exception
            ' Here the recordset and connection are closed first and the error is logged
            ' afterwards, the reverse of the other functions.
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
            If ADConnectionManager.BackEndDatabase = Enumeration.BackEndDB.Access Then
                CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, PROC_NAME)
        End Try
        ' Returned in the same way as GetCountersVariablesFromDB, so both can feed the same caller
        ' code.
        Return HostCounters
    End Function
End Module
End Namespace
