' Holds the back-end settings for one session (database engine, SQL Server name, authentication
' mode, credentials and a report export folder) and offers helpers that read the schedule-task
' tables behind a monitoring schedule. Each lookup method builds a bracketed table name and a
' WHERE clause, then opens a connection: through OpenConnectionDX when BackEndDatabase is 0, or
' through OpenDBConnectionEx when it is 1. It then opens a recordset, copies rows into ByRef
' collections or strings supplied by the caller, and closes everything at a shared cleanup label.
' The settings properties must be set before any lookup runs, because the lookups read
' BackEndDatabase on each call and OpenDBConnectionEx reads the server and credential values. Most
' failures are written to a text log, through WriteToLogFile or the common library, and are not
' raised. Callers therefore see a failure only as a False return or as outputs left unchanged.
Imports Hyper_V_Suite_Common
Imports System.IO

Public Class mGlob
    ''' <summary>
    ''' Passed as the module name in this class's WriteToLogFile calls, so it becomes the first half
    ''' of the module-function tag in each log line.
    ''' </summary>
    Public Const MODULE_NAME As String = "Monitor-Schedule"
    ''' <summary>
    ''' Win32 LockWindowUpdate: passing a window handle suspends drawing in that window and passing
    ''' 0 resumes it; the handle is declared here as a 32-bit Integer.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer

    ''' <summary>
    ''' Back-end selector read by every lookup: 0 routes to the Jet path and 1 to SQL Server through
    ''' sqloledb, matching DatabaseOption.MDB and DatabaseOption.SQL.
    ''' </summary>
    Private m_DatabaseOption As Integer = 0
    Private m_strSQLServerUserName As String = String.Empty
    Private m_strSQlServerName As String = String.Empty
    ''' <summary>
    ''' Compared with AuthenticationMode in OpenDBConnectionEx: 1 builds a user-name and password
    ''' connection string, and 0 builds an integrated-security one.
    ''' </summary>
    Private m_AuthenticationMode As Integer = 0
    Private m_strSQlServerpassword As String = String.Empty
    ''' <summary>
    ''' Has no initializer, so it is Nothing until ReportExportPath is set; FindDatabase and
    ''' FindScheduleInterval build their log path from it, and ReportExportFolderPath joins file
    ''' names onto it.
    ''' </summary>
    Private m_strReportExportPath As String
    ''' <summary>
    ''' Shared, so one value is seen by every instance of this class rather than being stored per
    ''' object.
    ''' </summary>
    Public Shared Property SQLExportTimeStamp As String
    Public Property BackEndDatabase() As Integer
        Get
            Return m_DatabaseOption
        End Get
        Set(ByVal Value As Integer)
            m_DatabaseOption = Value
        End Set
    End Property

    Public Property SQLServerName() As String
        Get
            Return m_strSQlServerName
        End Get
        Set(ByVal Value As String)
            m_strSQlServerName = Value
        End Set
    End Property
    Public Property SQLServerUserPassword() As String
        Get
            Return m_strSQlServerpassword
        End Get
        Set(ByVal Value As String)
            m_strSQlServerpassword = Value
        End Set
    End Property
    Public Property SQLServerUserName() As String
        Get
            Return m_strSQLServerUserName
        End Get
        Set(ByVal Value As String)
            m_strSQLServerUserName = Value
        End Set
    End Property
    Public Property CurrentAuthMode As Integer
        Get
            Return m_AuthenticationMode
        End Get
        Set(value As Integer)
            m_AuthenticationMode = value
        End Set
    End Property
    Public Property ReportExportPath As String
        Get
            Dim strResult As String
            strResult = m_strReportExportPath
            Return strResult
        End Get
        Set(value As String)
            m_strReportExportPath = value
        End Set
    End Property
    ''' <summary>
    ''' Appends one line to the log named by strLogFilePathName, first letting InitializeLogFile
    ''' write a header if the file is new. The line holds the month-day-year date, a space and the
    ''' hh:mm:ss time, then three spaces and the module and function joined by a hyphen, then host,
    ''' error number and message separated by tabs. For example, module Monitor-Schedule and
    ''' function FindDatabase give the tag Monitor-Schedule-FindDatabase. An empty path writes
    ''' nothing, and any error jumps to CleanUp, so logging itself never raises.
    ''' </summary>
    Public Sub WriteToLogFile(ByVal strLogFilePathName As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String, Optional ByVal strHostName As String = "")
        Dim intDestinationLogFile As Short

        On Error GoTo Error_Handler
        If Hyper_V_Suite_Common.mGlob.ISEmpty(strLogFilePathName) = False Then
            ' Write message into log file.
            InitializeLogFile(strLogFilePathName)
            ' FreeFile is called only after InitializeLogFile has closed its own file number, so
            ' the number it hands out here is not still held by the header writer.
            intDestinationLogFile = CShort(FreeFile())
            FileOpen(intDestinationLogFile, strLogFilePathName, OpenMode.Append)
            Dim iCount As Short
            iCount = 90 - (Len(strModuleName & "-" & strFunctionName))
            ' Print writes no line break, so the date, the time and the PrintLine text below all
            ' land on a single log line.
            Print(intDestinationLogFile, Format(Month(Now), "0#") & "-" & Format(Microsoft.VisualBasic.Day(Now), "0#") & "-" & Format(Year(Now), "####"))
            Print(intDestinationLogFile, " " & Format(Hour(Now), "0#") & ":" & Format(Minute(Now), "0#") & ":" & Format(Second(Now), "0#"))
            PrintLine(intDestinationLogFile, Space(3) & strModuleName & "-" & strFunctionName & vbTab & strHostName & vbTab & lngErrorNumber & vbTab & strErrorMessage)
        End If
CleanUp:
        ' Nothing compares as 0 for a Short, so the close is skipped when no file number was ever
        ' taken, as with an empty path.
        If intDestinationLogFile <> Nothing Then FileClose(intDestinationLogFile)
        Exit Sub
Error_Handler:
        ' Resume clears the error and jumps to the close, so a failed write still releases the
        ' file number.
        Resume CleanUp
    End Sub
    Public Enum ProfileTypeEnum
        spUnknownProfile
        spExternalDataSourceProfile
        spBrowsedComputerListProfile
        spOSVersionProfile
    End Enum
    ''' <summary>
    ''' Values line up with BackEndDatabase: MDB is 0 and SQL is 1.
    ''' </summary>
    Public Enum DatabaseOption
        MDB
        SQL
    End Enum
    ''' <summary>
    ''' The e-prefixed members are aliases with the same values (0 and 1), so either spelling
    ''' compares equal to CurrentAuthMode.
    ''' </summary>
    Public Enum AuthenticationMode
        WindowsAuthentication
        SQLAuthentication
        eWindowsAuthentication = WindowsAuthentication
        eSQLAuthentication = SQLAuthentication
    End Enum
    ''' <summary>
    ''' Same numbering as ADO's cursor types; OpenRecordsetEx and OpenRecordsetEx_WithLocation pass
    ''' adOpenKeyset (1).
    ''' </summary>
    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum
    ''' <summary>
    ''' ADO execute option value that tells a command not to build a result set.
    ''' </summary>
    Public Const adExecuteNoRecords As Short = 128

    ''' <summary>
    ''' Opens the file in Append mode, which creates it when missing, and writes a banner only when
    ''' Dir found no file beforehand. The attribute mask lets Dir also see read-only, hidden and
    ''' system files, so such an existing log is not treated as new. On Error Resume Next means a
    ''' bad path or a locked file is skipped silently, leaving WriteToLogFile to attempt the write
    ''' on its own.
    ''' </summary>
    Public Sub InitializeLogFile(ByRef strLogFilePathName As String)
        Dim intFileNumber As Short

        On Error Resume Next
        Dim blnWriteheader As Boolean

        intFileNumber = CShort(FreeFile())
        blnWriteheader = (Len(Dir(strLogFilePathName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System)) = 0)
        FileOpen(intFileNumber, strLogFilePathName, OpenMode.Append)
        If blnWriteheader = True Then
            PrintLine(intFileNumber, Space(24) & "Pelvera Virtualization Management Suite" & Space(1) & "v2.0" & Space(1))
            PrintLine(intFileNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(intFileNumber, "Copyright © 2015-2016 Pelvera Software Systems Private Limited. All Rights Reserved.")
            PrintLine(intFileNumber, "-----------------------------------------------------------------------------------------------------------")
            ' The header records the machine name from the COMPUTERNAME environment variable and
            ' the OS name; a blank line then separates it from the entries that follow.
            PrintLine(intFileNumber, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(intFileNumber, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(intFileNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(intFileNumber)
        End If
        FileClose(intFileNumber)
    End Sub

    ''' <summary>
    ''' Reads an XML settings file into a DataSet and returns the DATABASE value of the first row in
    ''' the "Database Details" table whose DATABASE passes the filter, filling the three ByRef
    ''' outputs from that same row. A missing file, a file with no tables or a file with no
    ''' qualifying row returns an empty string and leaves the outputs as they were. Errors,
    ''' including a file whose tables do not include "Database Details", are logged to the file
    ''' under ReportExportPath rather than raised.
    ''' </summary>
    Public Function FindDatabase(ByVal FilePath As String, ByRef blnIsWindows As Boolean, ByRef strSQLServerName As String, ByRef strSQlServerUserName As String) As String
        Dim ret As String = String.Empty
        Dim ds As New DataSet("DATABASEPROFILE")
        Dim dRow As DataRow
        Dim dRows() As DataRow
        Try
            If File.Exists(FilePath) = True Then
                ds.ReadXml(FilePath)
                If ds.Tables.Count > 0 Then
                    dRows = ds.Tables("Database Details").Select("[DATABASE]<>" & Hyper_V_Suite_Common.mGlob.Quotes(""))
                    For Each dRow In dRows
                        ret = dRow("DATABASE").ToString
                        ' Iswindows is stored as text and converted implicitly to Boolean on
                        ' assignment; text that does not convert raises into the Catch after ret
                        ' has already been set, so the database name is still returned.
                        blnIsWindows = (dRow("Iswindows").ToString())
                        strSQLServerName = dRow("SQLServerName").ToString
                        strSQlServerUserName = dRow("SQLServerUserName").ToString
                        ' Only the first qualifying row is used.
                        Exit For
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ReportExportPath & "\Pelvera Virtualization Management Suite.Log", Err.Number, Err.Description, MODULE_NAME, "FindDatabase")
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Opens a late-bound ADO connection to SQL Server only when BackEndDatabase is 1; for any
    ''' other value it returns False with objCnSrc set to Nothing. The connection string uses the
    ''' sqloledb provider with strDestDBId as the catalog. On failure the error is logged with
    ''' CallingFunction appended to the function name, for example
    ''' OpenDBConnectionEx-GetSelectedHosts, and False is returned.
    ''' </summary>
    Public Function OpenDBConnectionEx(ByRef objCnSrc As Object, ByVal strDestDBId As String, Optional ByVal CallingFunction As String = "") As Boolean
        Dim strDBPW As String
        Dim strDBUser As String
        Dim strSQL As String
        Dim strDataSource As String
        Dim lngErrorNumber As Integer
        strDataSource = ""
        strDBPW = ""
        strDBUser = ""
        OpenDBConnectionEx = False
        ' Cleared first, so an open skipped because of the back-end setting hands back Nothing.
        objCnSrc = Nothing
        Try
            If BackEndDatabase = 1 Then
                objCnSrc = CreateObject("ADODB.Connection")
                ' Only SQLAuthentication (1) places SQLServerUserName and SQLServerUserPassword in
                ' the string; WindowsAuthentication (0) uses SSPI, which authenticates as the
                ' account the process runs under.
                If (CurrentAuthMode = mGlob.AuthenticationMode.SQLAuthentication) Then
                    objCnSrc.ConnectionString = "Provider=sqloledb;" & "Data Source=" & SQLServerName & ";" & "Initial Catalog=" & strDestDBId & ";" & "User ID=" & SQLServerUserName & ";" & "Password=" & SQLServerUserPassword
                ElseIf (CurrentAuthMode = mGlob.AuthenticationMode.WindowsAuthentication) Then
                    objCnSrc.ConnectionString = "Provider=sqloledb;" & "Data Source=" & SQLServerName & ";" & "Initial Catalog=" & strDestDBId & ";" & "Integrated Security=SSPI"
                End If
                objCnSrc.open
                OpenDBConnectionEx = True
            End If
        Catch ex As Exception
            lngErrorNumber = Err.Number
            strSQL = Err.Description
            OpenDBConnectionEx = False
            WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenDBConnectionEx-" & CallingFunction)
        End Try

    End Function
    ''' <summary>
    ''' Closes and releases a connection only on the SQL Server path; with BackEndDatabase 0 the
    ''' object is left untouched for the common library's CloseConnection. State 1 is ADO's
    ''' adStateOpen, so a connection that is already closed is not closed again. Errors are logged
    ''' and Resume Next carries on to the following statement, so the variable is still set to
    ''' Nothing after a failed Close.
    ''' </summary>
    Public Sub CloseDBConnectionEx(ByRef objCnSrc As Object)
        On Error GoTo Error_Handler
        If BackEndDatabase = 1 Then
            Err.Clear()
            If (objCnSrc Is Nothing) = False Then
                Err.Clear()
                If (objCnSrc.state = 1) Then
                    objCnSrc.Close()
                End If
                Err.Clear()
                objCnSrc = Nothing
            End If
        End If
        Exit Sub
Error_Handler:
        WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log", True), Err.Number, Err.Description, MODULE_NAME, "CloseDBConnectionEx")
        Resume Next
    End Sub
    ''' <summary>
    ''' Mirrors CloseDBConnectionEx for recordsets: it acts only when BackEndDatabase is 1, closes
    ''' when State is 1 (open), logs and continues past errors, and sets the caller's variable to
    ''' Nothing, so a later call on that Nothing does nothing.
    ''' </summary>
    Public Sub CloseRecordsetEx(ByRef objRsSrc As Object)
        On Error GoTo Error_Handler
        If BackEndDatabase = 1 Then
            Err.Clear()
            If (objRsSrc Is Nothing) = False Then
                Err.Clear()
                If (objRsSrc.state = 1) Then
                    objRsSrc.Close()
                End If
                Err.Clear()
                objRsSrc = Nothing
            End If
        End If
        Exit Sub
Error_Handler:
        WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log", True), Err.Number, Err.Description, MODULE_NAME, "CloseRecordsetEx")
        Resume Next
    End Sub
    ''' <summary>
    ''' Opens strQuery on the SQL Server path with a keyset cursor and the common library's
    ''' optimistic lock type, creating an ADODB.Recordset when the caller passes Nothing and reusing
    ''' the object otherwise. A recordset that is still open (State 1) is closed first, because ADO
    ''' will not open a recordset that is already open. Returns False without opening anything when
    ''' BackEndDatabase is not 1, and logs and returns False on any error.
    ''' </summary>
    Public Function OpenRecordsetEx(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String) As Boolean
        OpenRecordsetEx = False
        Try
            If BackEndDatabase = 1 Then
                If (objRsSrc Is Nothing) Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                End If
                If (objRsSrc.state = 1) Then objRsSrc.Close()
                Err.Clear()
                objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, Hyper_V_Suite_Common.mGlob.LockTypeEnum.LTOptimistic)
                OpenRecordsetEx = True
            End If
        Catch ex As Exception
            OpenRecordsetEx = False
            WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenRecordsetEx")
        End Try
    End Function
    ''' <summary>
    ''' Works like OpenRecordsetEx, except that a newly created recordset gets Location as its
    ''' CursorLocation before opening, while a recordset passed in keeps whatever location it
    ''' already has. Errors are logged under the name OpenRecordsetExWithLocation, without the
    ''' underscore.
    ''' </summary>
    Public Function OpenRecordsetEx_WithLocation(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String, Location As Hyper_V_Suite_Common.mGlob.CursorLocationEnum) As Boolean
        OpenRecordsetEx_WithLocation = False
        Try
            If BackEndDatabase = 1 Then
                If (objRsSrc Is Nothing) Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                    ' ADO lets CursorLocation change only while the recordset is closed, and
                    ' straight after creation it is guaranteed to be closed.
                    objRsSrc.CursorLocation = Location
                End If
                If (objRsSrc.state = 1) Then objRsSrc.Close()
                Err.Clear()
                objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, Hyper_V_Suite_Common.mGlob.LockTypeEnum.LTOptimistic)
                OpenRecordsetEx_WithLocation = True
            End If
        Catch ex As Exception
            OpenRecordsetEx_WithLocation = False
            WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenRecordsetExWithLocation")
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the settings file exists, then has the common library's CreateDatabaseXMLFile
    ''' record the database name, authentication flag, server and user in it. A missing file is
    ''' first written from an empty DataSet named DATABASEPROFILE, the same DataSet name that
    ''' FindDatabase reads into. The fixed arguments Nothing, 0 and "ShowAll" are passed through as
    ''' they are, and errors are logged, not raised.
    ''' </summary>
    Public Sub CheckandCreateDatabaseSettings(ByVal SettingsFileName As String, ByVal Database As String, Optional ByVal IsWindows As Boolean = False, Optional ByVal SQLServerName As String = "", Optional ByVal SQLServerUserName As String = "")
        Dim ds As New DataSet("DATABASEPROFILE")
        Try


            If File.Exists(SettingsFileName) = False Then
                ds.WriteXml(SettingsFileName)
            End If
            Hyper_V_Suite_Common.mGlob.CreateDatabaseXMLFile(SettingsFileName, Database, IsWindows, SQLServerName, SQLServerUserName, Nothing, 0, "ShowAll")
            Exit Sub
        Catch ex As Exception
            WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log", True), Err.Number, Err.Description, MODULE_NAME, "CheckandCreateDatabaseSettings")
        Finally
            ds = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Opens a Jet database file through a late-bound ADO connection with the
    ''' Microsoft.Jet.OLEDB.4.0 provider, creating the connection object if the caller passed
    ''' Nothing. Each error is logged through the common library's WriteToLog, and the open is
    ''' retried from TryAgain: intRetryCount goes from 0 to 1 on the first failure, which retries,
    ''' and from 1 to 2 on the second, which exits with False. At most two attempts are made.
    ''' </summary>
    Public Function OpenConnectionDX(ByRef objConnection As Object, ByVal strDatabaseName As String, Optional ByVal callingFunction As String = "") As Boolean
        Dim intRetryCount As Integer
        On Error GoTo Error_Handler
TryAgain:
        OpenConnectionDX = False
        ' An object that already exists is reused, so a retry reopens the same connection object,
        ' and the lookups can create the object before calling.
        If objConnection Is Nothing Then objConnection = CreateObject("ADODB.Connection")
        If objConnection Is Nothing = False Then
            With objConnection
                ' The provider is set before Open, and strDatabaseName then serves as the data
                ' source passed to Open.
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)
            End With
            OpenConnectionDX = True
        End If
        Exit Function
Error_Handler:
        OpenConnectionDX = False
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "OpenConnectionDX -" & callingFunction)
        intRetryCount = intRetryCount + 1
        If intRetryCount > 1 Then Exit Function
        Resume TryAgain
    End Function
    ''' <summary>
    ''' Creates one folder with MkDir and returns True; any error is logged and the function returns
    ''' False through the Resume to TryAgain.
    ''' </summary>
    Public Function CreateFolder(ByVal strFolderPathName As String) As Boolean
        On Error GoTo Error_Handler
        MkDir(strFolderPathName)
        CreateFolder = True
TryAgain:
        Exit Function
Error_Handler:
        ' Nothing for the optional host name concatenates as empty text, so that tab-separated
        ' field is blank in the log line.
        WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("Pelvera Virtualization Management Suite.Log", True), Err.Number, Err.Description, MODULE_NAME, "CreateFolder", Nothing)
        CreateFolder = False
        Resume TryAgain
    End Function
    ''' <summary>
    ''' Returns True unless Kill raises an error. A path containing * goes straight to Kill as a
    ''' file pattern. A plain path is deleted only if Dir finds it with any of the read-only,
    ''' hidden, system or archive attributes, so a missing file also counts as success. Errors set
    ''' the result to False without logging.
    ''' </summary>
    Public Function DeleteFile(ByVal strPathName As String) As Boolean
        'Added condition to check whether path contains Filepattern
        Dim lngS As Boolean
        On Error GoTo Error_Handler
        'Set default value with True
        DeleteFile = True
        If InStr(strPathName, "*") > 0 Then
            lngS = True
        Else
            lngS = False
        End If
        If lngS = False Then
            ' Check whether the file exists
            If Len(Dir(strPathName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Archive)) Then
                Kill(strPathName)
            End If
        Else
            Kill(strPathName)
        End If
TryAgain:
        Exit Function
Error_Handler:
        DeleteFile = False
        Resume TryAgain
    End Function

    ''' <summary>
    ''' Adds to lstVMs the non-empty VM names recorded in tblScheduleTaskDetails for one task,
    ''' restricted to strHostName when a task name is given. Entries already in the list are kept,
    ''' and no name is added twice. Whether the query succeeds or fails, control reaches TryAgain,
    ''' which closes the recordset and connection with the routine that matches the back end.
    ''' </summary>
    Public Sub GetSelectedHostVMS(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef lstVMs As List(Of String))
        On Error GoTo Error_Handler
        Dim rs As Object = Nothing
        Dim db As Object = Nothing
        Dim blnDbOpen As Boolean = False
        Dim blnRsOpen As Boolean = False
        Dim strCondition As String
        Dim strSQLServerName As String = String.Empty
        If BackEndDatabase = 1 Then
            strSQLServerName = "MonitorInfo"
        End If
        ' For BackEndDatabase 1 the infix MonitorInfo sits between the prefix from
        ' ADConnectionManager.GetSQLTablesName and the table, giving "[" + prefix +
        ' "MonitorInfotblScheduleTaskDetails]"; for 0 the name is "[" + prefix +
        ' "tblScheduleTaskDetails]".
        Dim strTableName As String = "[" & ADConnectionManager.GetSQLTablesName & strSQLServerName & "tblScheduleTaskDetails]"
        ' Values are wrapped by the common Quotes helper and concatenated directly into the SQL
        ' text.
        strCondition = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        ' The host filter is appended only when strTaskName is not empty, so an empty task name
        ' leaves just the TaskName condition.
        If Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) = False Then strCondition = strCondition & " And [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strHostName)
        If BackEndDatabase = 0 Then
            ' On the Jet path the connection object is created here and OpenConnectionDX reuses
            ' it; on the SQL path OpenDBConnectionEx creates its own object.
            db = CreateObject("ADODB.Connection")
            blnDbOpen = OpenConnectionDX(db, strDatabaseName, "GetSelectedHostVMS")
        Else
            blnDbOpen = OpenDBConnectionEx(db, strDatabaseName, "GetSelectedHostVMS")
        End If
        If blnDbOpen = True Then
            If BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                ' On the Jet path the common library opens a read-only, client-side recordset with
                ' its ODBC-settings cursor type.
                blnRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, "SELECT [VM Name] FROM " & strTableName & strCondition, db, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.CTUseODBCSettings, Hyper_V_Suite_Common.mGlob.LockTypeEnum.LTReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.CLUseClient)
            Else
                blnRsOpen = OpenRecordsetEx(db, rs, "SELECT [VM Name] FROM " & strTableName & strCondition)
            End If
            If blnRsOpen = True Then
                Do While Not rs.EOF
                    ' Null or empty names are skipped, and Contains keeps each VM only once even
                    ' when several rows repeat it.
                    If (String.IsNullOrEmpty(rs("VM Name").Value)) = False Then
                        If (lstVMs.Contains(rs("VM Name").Value)) = False Then
                            lstVMs.Add(rs("VM Name").Value)
                        End If
                    End If
                    rs.MoveNext()
                Loop
                If BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If
            If BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If
' Reached after normal completion and, via Resume, after any error; on the SQL path a second close
' is harmless, because the close routines set the variables to Nothing and then skip them.
TryAgain:
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)
        End If
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(db)
        Else
            CloseDBConnectionEx(db)
        End If
        Exit Sub
Error_Handler:
        ' Resume clears the pending error and jumps to cleanup, so the caller keeps whatever was
        ' added to lstVMs before the failure.
        Resume TryAgain
    End Sub
    ''' <summary>
    ''' Fills lstHosts with host name → IsHostResource value from tblScheduleTaskDetails for the
    ''' given task. When strTaskName is empty no WHERE clause is built, so every row is read. The
    ''' first row seen for a host decides its value; later rows for that host, and hosts already in
    ''' the dictionary, are skipped.
    ''' </summary>
    Public Sub GetSelectedHosts(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByRef lstHosts As Dictionary(Of String, String))
        On Error GoTo Error_Handler
        Dim strSQL As String, strCondition As String = ""
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        Dim blnDbOpen As Boolean = False
        Dim blnRsOpen As Boolean = False
        Dim strSQLServerName As String = String.Empty
        If BackEndDatabase = 1 Then
            strSQLServerName = "MonitorInfo"
        End If
        Dim strTableName As String = "[" & ADConnectionManager.GetSQLTablesName & strSQLServerName & "tblScheduleTaskDetails]"
        If Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) = False Then strCondition = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        If BackEndDatabase = 0 Then
            db = CreateObject("ADODB.Connection")
            blnDbOpen = OpenConnectionDX(db, strDatabaseName, "GetSelectedHosts")
        Else
            blnDbOpen = OpenDBConnectionEx(db, strDatabaseName, "GetSelectedHosts")
        End If
        If blnDbOpen = True Then
            If BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                blnRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, "SELECT [Host Name], [IsHostResource] FROM " & strTableName & strCondition, db, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.CTUseODBCSettings, Hyper_V_Suite_Common.mGlob.LockTypeEnum.LTReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.CLUseClient)
            Else
                blnRsOpen = OpenRecordsetEx(db, rs, "SELECT [Host Name], [IsHostResource] FROM " & strTableName & strCondition)
            End If
            If blnRsOpen = True Then
                Do While Not rs.EOF
                    If (lstHosts.ContainsKey(rs("Host Name").Value)) = False Then
                        lstHosts.Add(rs("Host Name").Value, rs("IsHostResource").Value)
                    End If
                    rs.MoveNext()
                Loop
                If BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)

                End If
            End If
            If BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(db)
            Else
                CloseDBConnectionEx(db)

            End If
        End If
TryAgain:
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)

        End If
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(db)
        Else
            CloseDBConnectionEx(db)

        End If
        Exit Sub
Error_Handler:
        ' Unlike the SQL-path helpers, this handler writes nothing to the log; it only keeps the
        ' error description before cleanup.
        strSQL = Err.Description
        Resume TryAgain
    End Sub
    ''' <summary>
    ''' Sets strDomainName from the [Domain Name] column of tblScheduleTaskDetails for a task,
    ''' narrowed to strHostName when a task name is given. When several rows match, the last one
    ''' read wins; when none match, strDomainName keeps the value the caller passed in. Connection
    ''' failures are logged under the name GetHostDomain.
    ''' </summary>
    Public Sub GetHsotDomain(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef strDomainName As String)
        On Error GoTo Error_Handler
        Dim strSQLServerName As String = String.Empty
        Dim strCondition As String
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        Dim blnDbOpen As Boolean = False
        Dim blnRsOpen As Boolean = False
        If BackEndDatabase = 1 Then
            strSQLServerName = "MonitorInfo"
        End If
        Dim strTableName As String = "[" & ADConnectionManager.GetSQLTablesName & strSQLServerName & "tblScheduleTaskDetails]"
        strCondition = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        If Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) = False Then strCondition = strCondition & " And [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strHostName)
        If BackEndDatabase = 0 Then
            db = CreateObject("ADODB.Connection")
            blnDbOpen = OpenConnectionDX(db, strDatabaseName, "GetHostDomain")
        Else
            blnDbOpen = OpenDBConnectionEx(db, strDatabaseName, "GetHostDomain")
        End If
        If blnDbOpen = True Then
            If BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                blnRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, "SELECT [Domain Name] FROM " & strTableName & strCondition, db, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.CTUseODBCSettings, Hyper_V_Suite_Common.mGlob.LockTypeEnum.LTReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.CLUseClient)
            Else
                blnRsOpen = OpenRecordsetEx(db, rs, "SELECT [Domain Name] FROM " & strTableName & strCondition)
            End If
            If blnRsOpen = True Then
                Do While Not rs.EOF
                    strDomainName = rs("Domain Name").Value
                    rs.MoveNext()
                Loop
            End If
            If BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)

            End If
        End If
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(db)
        Else
            CloseDBConnectionEx(db)

        End If
TryAgain:
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)

        End If
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(db)
        Else
            CloseDBConnectionEx(db)

        End If
        Exit Sub
Error_Handler:
        Resume TryAgain
    End Sub
    ''' <summary>
    ''' Reads [User Name] and [Password] from tblHostsCredential for a task, narrowed to
    ''' strDomainName when a task name is given, and writes them to the ByRef outputs. As in
    ''' GetHsotDomain, the last matching row wins, and no match leaves both outputs unchanged.
    ''' </summary>
    Public Sub GetDomainCredential(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strDomainName As String, ByRef strUserName As String, ByRef strPassword As String)
        On Error GoTo Error_Handler
        Dim strSQLServerName As String = String.Empty
        Dim strCondition As String
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        Dim blnDbOpen As Boolean = False
        Dim blnRsOpen As Boolean = False
        If BackEndDatabase = 1 Then
            strSQLServerName = "MonitorInfo"
        End If
        Dim strTableName As String = "[" & ADConnectionManager.GetSQLTablesName & strSQLServerName & "tblHostsCredential]"
        strCondition = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        If Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) = False Then strCondition = strCondition & " And [Domain Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strDomainName)
        If BackEndDatabase = 0 Then
            db = CreateObject("ADODB.Connection")
            blnDbOpen = OpenConnectionDX(db, strDatabaseName, "GetDomainCredential")
        Else
            blnDbOpen = OpenDBConnectionEx(db, strDatabaseName, "GetDomainCredential")
        End If
        If blnDbOpen = True Then
            If BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                blnRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, "SELECT [User Name],[Password], [IsLocal] FROM " & strTableName & strCondition, db, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.CTUseODBCSettings, Hyper_V_Suite_Common.mGlob.LockTypeEnum.LTReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.CLUseClient)
            Else
                blnRsOpen = OpenRecordsetEx(db, rs, "SELECT [User Name],[Password], [IsLocal] FROM " & strTableName & strCondition)
            End If
            If blnRsOpen = True Then
                Do While Not rs.EOF
                    strUserName = rs("User Name").Value
                    strPassword = rs("Password").Value
                    rs.MoveNext()
                Loop
                If BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)

                End If
            End If
            If BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(db)
            Else
                CloseDBConnectionEx(db)

            End If
        End If
TryAgain:
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)

        End If
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(db)
        Else
            CloseDBConnectionEx(db)

        End If
        Exit Sub
Error_Handler:
        Resume TryAgain
    End Sub
    ''' <summary>
    ''' Reads ScanProfileName from tblScanProfile, filtering on report name and, when one is given,
    ''' on task name. On the SQL path this table uses the infix Info rather than MonitorInfo, so the
    ''' name becomes "[" + prefix + "InfotblScanProfile]". Only the first row is read, and no row
    ''' leaves strProfileName unchanged.
    ''' </summary>
    Public Sub GetSelectedScanProfile(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByRef strProfileName As String)
        On Error GoTo Error_Handler
        Dim strSQLServerName As String = String.Empty
        Dim strCondition As String
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        Dim blnDbOpen As Boolean = False
        Dim blnRsOpen As Boolean = False
        If BackEndDatabase = 1 Then
            strSQLServerName = "Info"
        End If
        Dim strTableName As String = "[" & ADConnectionManager.GetSQLTablesName & strSQLServerName & "tblScanProfile]"
        strCondition = " WHERE [Report Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strReportName)
        If Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) = False Then strCondition = strCondition & " And [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        If BackEndDatabase = 0 Then
            db = CreateObject("ADODB.Connection")
            blnDbOpen = OpenConnectionDX(db, strDatabaseName, "GetSelectedScanProfile")
        Else
            blnDbOpen = OpenDBConnectionEx(db, strDatabaseName, "GetSelectedScanProfile")
        End If
        If blnDbOpen = True Then
            If BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                blnRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, "SELECT [ScanProfileName] FROM " & strTableName & strCondition, db, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.CTUseODBCSettings, Hyper_V_Suite_Common.mGlob.LockTypeEnum.LTReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.CLUseClient)
            Else
                blnRsOpen = OpenRecordsetEx(db, rs, "SELECT [ScanProfileName] FROM " & strTableName & strCondition)
            End If
            If blnRsOpen = True Then
                If Not rs.EOF Then
                    strProfileName = rs("ScanProfileName").Value
                End If
                If BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)

                End If
            End If
            If BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(db)
            Else
                CloseDBConnectionEx(db)

            End If
        End If
TryAgain:
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)

        End If
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(db)
        Else
            CloseDBConnectionEx(db)

        End If
        Exit Sub
Error_Handler:
        Resume TryAgain
    End Sub
    ''' <summary>
    ''' Joins strFileName onto the export folder, adding a backslash only when the folder does not
    ''' already end with one: "D:\Out" and "r.csv" give "D:\Out\r.csv", and "D:\Out\" gives the same
    ''' result without doubling the separator. An unset folder (Nothing) has no last character, so
    ''' the result is "\" followed by the file name.
    ''' </summary>
    Public Function ReportExportFolderPath(ByRef strFileName As String) As String
        Dim retPath As String
        retPath = m_strReportExportPath & IIf((Right(m_strReportExportPath, 1)) <> "\", "\", "") & strFileName
        Return retPath
    End Function

    ''' <summary>
    ''' Adds distinct report names from tblScheduleTaskDetails for a task to lstReports and sets
    ''' intCount to the recordset's RecordCount. The host filter applies only when strTaskName is
    ''' not empty and frmhost is True; otherwise rows for every host of the task are returned.
    ''' intCount counts rows, not distinct names: three rows naming two new reports give intCount 3
    ''' but only two new list entries.
    ''' </summary>
    Public Sub GetSelectedReports(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strhost As String, ByRef lstReports As List(Of String), Optional ByRef intCount As Integer = 0, Optional ByVal frmhost As Boolean = False)
        On Error GoTo Error_Handler
        Dim strSQL As String
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        Dim blnDbOpen As Boolean = False
        Dim blnRsOpen As Boolean = False
        Dim strCondition As String
        Dim strSQLServerName As String = String.Empty
        If BackEndDatabase = 1 Then
            strSQLServerName = "MonitorInfo"
        End If
        Dim strTableName As String = "[" & ADConnectionManager.GetSQLTablesName & strSQLServerName & "tblScheduleTaskDetails]"
        strCondition = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        If Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) = False Then
            If frmhost = True Then strCondition = strCondition & " And [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strhost)
        End If
        If BackEndDatabase = 0 Then
            db = CreateObject("ADODB.Connection")
            blnDbOpen = OpenConnectionDX(db, strDatabaseName, "GetSelectedReports")
        Else
            blnDbOpen = OpenDBConnectionEx(db, strDatabaseName, "GetSelectedReports")
        End If
        If blnDbOpen = True Then
            If BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                blnRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, "SELECT [Report Name] FROM " & strTableName & strCondition, db, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.CTUseODBCSettings, Hyper_V_Suite_Common.mGlob.LockTypeEnum.LTReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.CLUseClient)
            Else
                blnRsOpen = OpenRecordsetEx(db, rs, "SELECT [Report Name] FROM " & strTableName & strCondition)
            End If
            If blnRsOpen = True Then
                intCount = rs.RecordCount
                Do While Not rs.EOF
                    If lstReports.Contains(rs("Report Name").Value) = False Then
                        lstReports.Add(rs("Report Name").Value)
                    End If
                    rs.MoveNext()
                Loop
                If BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)

                End If
            End If
            If BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(db)
            Else
                CloseDBConnectionEx(db)

            End If
        End If
TryAgain:
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)

        End If
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(db)
        Else
            CloseDBConnectionEx(db)

        End If
        Exit Sub
Error_Handler:
        strSQL = Err.Description
        Resume TryAgain
    End Sub
    ''' <summary>
    ''' Reads [Interval] and [Unit] for a task from tblScheduleInterval into the ByRef outputs; the
    ''' last matching row wins, and no match leaves both unchanged. Unlike the other lookups it uses
    ''' Try/Catch: an error logs ex.Message to the file under ReportExportPath and then closes
    ''' whatever was opened. If BackEndDatabase is neither 0 nor 1, no connection is opened and
    ''' nothing is read.
    ''' </summary>
    Public Sub FindScheduleInterval(ByVal strDatabaseName As String, ByVal strTaskName As String, ByRef strIntervals As Integer, ByRef strUnits As String)
        Dim strSQLServerName As String = String.Empty
        Dim strCondition As String
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        Dim strTableName As String = String.Empty
        Dim blnDbOpen As Boolean = False
        Dim blnRsOpen1 As Boolean = False
        Try
            If BackEndDatabase = 1 Then
                strSQLServerName = "MonitorInfo"
            End If
            strTableName = "[" & ADConnectionManager.GetSQLTablesName & strSQLServerName & "tblScheduleInterval]"
            strCondition = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
            If BackEndDatabase = 0 Then
                db = CreateObject("ADODB.Connection")
                blnDbOpen = OpenConnectionDX(db, strDatabaseName, "FindScheduleInterval")
            ElseIf BackEndDatabase = 1 Then
                blnDbOpen = OpenDBConnectionEx(db, strDatabaseName, "FindScheduleInterval")
            End If
            If blnDbOpen = True Then
                If BackEndDatabase = 0 Then
                    rs = CreateObject("ADODB.Recordset")
                    blnRsOpen1 = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, "Select [Interval],[Unit] FROM" & strTableName & strCondition, db, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.CTUseODBCSettings, Hyper_V_Suite_Common.mGlob.LockTypeEnum.LTReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.CLUseClient)
                ElseIf BackEndDatabase = 1 Then
                    blnRsOpen1 = OpenRecordsetEx(db, rs, "Select [Interval],[Unit] FROM" & strTableName & strCondition)
                End If
                
                If blnRsOpen1 = True Then
                    Do While Not rs.EOF
                        ' The Interval value is converted on assignment to the Integer output, so
                        ' a value that cannot convert raises into the Catch.
                        strIntervals = rs("Interval").Value
                        strUnits = rs("Unit").Value
                        rs.MoveNext()
                    Loop
                    If BackEndDatabase = 0 Then
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
                    Else
                        CloseRecordsetEx(rs)
                    End If
                End If
                If BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(db)
                Else
                    CloseDBConnectionEx(db)
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ReportExportPath & "\Pelvera Virtualization Management Suite.Log", Err.Number, ex.Message, MODULE_NAME, "FindScheduleInterval")
            If BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
            If BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reads the selected counters for a task, and for a host when a task name is given, from
    ''' tblSelectedCounters, whose task column is [Task Name] with a space. Each row whose Counters
    ''' column equals the text "VM Summary " ignoring case adds its Counter Variable to
    ''' lstVMSummary. Every other row is keyed by Counter Path, and the first row for each new path
    ''' adds the path, a CounterInstance and, if its name is new, a name → category entry. All four
    ''' collections belong to the caller and are appended to, not cleared.
    ''' </summary>
    Public Sub GetSelectedCounterForHostAndVM(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef lstCounterPath As List(Of String), ByRef lstCounterInstance As List(Of CounterInstance), dCounterCategory As Dictionary(Of String, String), ByRef lstVMSummary As List(Of String))
        On Error GoTo Error_Handler
        Dim rs As Object = Nothing
        Dim db As Object = Nothing
        Dim blnDbOpen As Boolean = False
        Dim blnRsOpen As Boolean = False
        Dim strCondition As String
        Dim objCntrInstance As CounterInstance
        Dim strSQLServerName As String = String.Empty
        If BackEndDatabase = 1 Then
            strSQLServerName = "MonitorInfo"
        End If
        Dim strTableName As String = "[" & ADConnectionManager.GetSQLTablesName & strSQLServerName & "tblSelectedCounters]"
        strCondition = " WHERE [Task Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        If Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) = False Then
            strCondition = strCondition & " And [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strHostName)
        End If
        If BackEndDatabase = 0 Then
            db = CreateObject("ADODB.Connection")
            blnDbOpen = OpenConnectionDX(db, strDatabaseName, "GetHostDomain")
        Else
            blnDbOpen = OpenDBConnectionEx(db, strDatabaseName, "GetHostDomain")
        End If
        If blnDbOpen = True Then
            If BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                blnRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, "SELECT [Counter Name],[Counter Variable],[Counter Path],[Counters] FROM " & strTableName & strCondition, db, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.CTUseODBCSettings, Hyper_V_Suite_Common.mGlob.LockTypeEnum.LTReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.CLUseClient)
            Else
                blnRsOpen = OpenRecordsetEx(db, rs, "SELECT [Counter Name],[Counter Variable],[Counter Path],[Counters] FROM " & strTableName & strCondition)
            End If
            If blnRsOpen = True Then
                Do While Not rs.EOF
                    If String.Equals(rs("Counters").Value, "VM Summary ", System.StringComparison.InvariantCultureIgnoreCase) Then
                        If (lstVMSummary.Contains(rs("Counter Variable").Value)) = False Then
                            lstVMSummary.Add(rs("Counter Variable").Value)
                        End If
                    Else
                        ' lstCounterPath doubles as the seen-set: a path already present is
                        ' skipped, so for paths added during this call lstCounterPath and
                        ' lstCounterInstance stay in step, with one instance per path.
                        If (lstCounterPath.Contains(rs("Counter Path").Value)) = False Then
                            lstCounterPath.Add(rs("Counter Path").Value)
                            objCntrInstance = New CounterInstance
                            objCntrInstance.CounterPath = rs("Counter Path").Value
                            objCntrInstance.CounterCategory = rs("Counters").Value
                            objCntrInstance.CounterVariable = rs("Counter Variable").Value
                            objCntrInstance.CounterName = rs("Counter Name").value
                            lstCounterInstance.Add(objCntrInstance)
                            ' dCounterCategory is passed ByVal, but a Dictionary is a reference
                            ' type, so entries added here are visible to the caller; the first
                            ' category seen for a counter name is kept.
                            If dCounterCategory.ContainsKey(rs("Counter Name").Value) = False Then
                                dCounterCategory.Add(rs("Counter Name").Value, rs("Counters").Value)
                            End If
                        End If
                    End If
                    rs.MoveNext()
                Loop
            End If
            If BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)

            End If
        End If
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(db)
        Else
            CloseDBConnectionEx(db)

        End If
' Cleanup runs on both the normal path and the error path, closing through the routine that
' matches the back end.
TryAgain:
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)

        End If
        If BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(db)
        Else
            CloseDBConnectionEx(db)

        End If
        Exit Sub
Error_Handler:
        Resume TryAgain
    End Sub
End Class
