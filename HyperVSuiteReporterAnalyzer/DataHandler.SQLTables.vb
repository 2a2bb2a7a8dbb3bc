' Maps resource names to table-name fragments and database names, and creates, seeds and probes
' per-resource tables over a late-bound ADO connection. Table names are built by joining the
' prefix from VSSuiteAnalyzerDB.GetSQLTablesName, the resource name and a fixed suffix, so callers
' must pass the same resource string to each method for the names to line up. In the two lookup
' functions a resource of "." stands for the global GStr_Resource. MakeDefaultSQLTablesWithRes and
' TableNotExist log their errors through WriteToLog, while UpgradeSinglesResTable and
' CheckTableExists let exceptions reach the caller.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports VSSuiteAnalyzerDB = Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common


Partial Public Class DataHandler

    'MODULE_NAME is the Module name used for logging errors, This is passed as parameter to WriteToLog function.

    Public Function GetTableResName(ByVal AStr_Resource As String) As String
        ' AStr_Resource is ByVal, so swapping in GStr_Resource does not change the caller's
        ' variable.
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        ' Several resources share one fragment: Filter, Schedule, TempScheduleInfo and others all
        ' give "Info". Any name not listed, such as "VMSettings", returns an empty string, so
        ' callers should test for it.
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                GetTableResName = "Info"
            Case "DomainList", "ServerList"
                GetTableResName = "MainDB"
            Case "Domains"
                GetTableResName = "StandardDom"
            Case "TempScheduleInfo"
                GetTableResName = "Info"
            Case "Enumerator"
                GetTableResName = "Enumeration"
            Case "EvalSettings"
                GetTableResName = "Eval"
            Case "Archive"
                GetTableResName = "Archive"
            Case "SavedProfiles"
                GetTableResName = "SavedProfiles"
            Case "NetworkConfigurations"
                GetTableResName = "VMNetConfig"
            Case "Memory"
                GetTableResName = "VMMemConfig"
            Case "Summary"
                GetTableResName = "VMSummaryInfo"
            Case "Processor"
                GetTableResName = "VMProcessorInfo"
            Case "CurrentStatus"
                GetTableResName = "VMCurrentStatus"
            Case "DVDDrive"
                GetTableResName = "VMDVDDriveInfo"
            Case "IntegrationServices"
                GetTableResName = "VMIntegerationServicesInfo"
            Case "HardDisk"
                GetTableResName = "VMHardDiskInfo"
            Case "Snapshots"
                GetTableResName = "VMSnapshotsInfo"
            Case "Replication"
                GetTableResName = "VMReplicationInfo"
            Case "Networking"
                GetTableResName = "VMNetworkingStatus"
            Case "MonitorSchedule"
                GetTableResName = "MonitorInfo"
            Case Else
                GetTableResName = ""
        End Select
    End Function
    ''' <summary>
    ''' For resource "Summary" this creates three tables whose names are the SQL prefix, then
    ''' "Summary", then tblError, tblStatus or tblComparison.
    ''' </summary>
    Public Sub MakeDefaultSQLTablesWithRes(ByRef ObjSqlConnection As Object, ByVal stDBName As String, ByVal strResourceName As String)

        ' All three statements share one Try, so the first failure skips the rest. If tblError
        ' already exists, for example, tblStatus and tblComparison are not created by this call,
        ' and the error is logged rather than rethrown.
        Try

            ObjSqlConnection.Execute("Create Table [" & VSSuiteAnalyzerDB.GetSQLTablesName & strResourceName & "tblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber bigint, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , 128S)
            ObjSqlConnection.Execute("Create Table [" & VSSuiteAnalyzerDB.GetSQLTablesName & strResourceName & "tblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))", , 128S)
            ObjSqlConnection.Execute("Create Table [" & VSSuiteAnalyzerDB.GetSQLTablesName & strResourceName & "tblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , 128S)
        Catch ex As Exception
            ' A VB.NET Catch block fills the Err object, which is why Err.Number and
            ' Err.Description hold this exception's details.
            WriteToLog(VB.Err.Number, VB.Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")

        End Try
    End Sub
    ''' <summary>
    ''' Only the listed resources get a database name; any other gives "". For example,
    ''' "TempScheduleInfo" and "Archive" return "" here even though GetTableResName maps them.
    ''' </summary>
    Public Function SingleSQLDbName(ByVal AStr_Resource As String) As String
        SingleSQLDbName = ""
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList", "Domains", "Enumerator", "EvalSettings", "SavedProfiles", "NetworkConfigurations", "Replication", "Memory", "CurrentStatus", "DVDDrive", "IntegrationServices", "Summary", "Processor", "Networking", "Snapshots", "HardDisk", "VMSettings", "MonitorSchedule", "DataCollector", "PerformanceReports"
                SingleSQLDbName = VIRTUALIZATIONSQLDBNAME
                ' Falls back to a fixed default name when the configured VIRTUALIZATIONSQLDBNAME
                ' is empty.
                If ISEmpty(SingleSQLDbName) Then SingleSQLDbName = "PelveraVirtualizationManagementSuite"
        End Select
        ' An empty result is left as is, so an unknown resource never turns into just "-" plus the
        ' computer name.
        If Not String.IsNullOrEmpty(SingleSQLDbName) Then
            If VSSuiteAnalyzerDB.SQLDatabaseCreation = SQLDatabaseCreation.StorePerComputer Then
                ' In per-computer mode the machine name is appended to the database name. For
                ' example, a computer named PC01 gives
                ' "PelveraVirtualizationManagementSuite-PC01".
                SingleSQLDbName = SingleSQLDbName & "-" & My.Computer.Name
            End If
        End If
        SingleSQLDbName = SingleSQLDbName
    End Function

    ''' <summary>
    ''' The LIKE pattern is stResName plus "%", so this counts every object whose name starts with
    ''' stResName. It returns True when at least one matches, and False when none match or the query
    ''' throws. Any "_" or "%" inside stResName also acts as a wildcard.
    ''' </summary>
    Private Function TableNotExist(ByVal pObjAdoConn As Object, ByRef stResName As String) As Boolean
        Dim PObjAdoRst As Object = Nothing
        Dim strSQL As String
        TableNotExist = False
        Try
            TableNotExist = False
            PObjAdoRst = VB.CreateObject("ADODB.Recordset")
            strSQL = "Select count(*) as FldCount from sys.objects where name like " & Quotes(stResName & "%")
            PObjAdoRst = pObjAdoConn.Execute(strSQL)
            ' A nonzero state means the recordset is open; if it is closed, the result stays
            ' False.
            If PObjAdoRst.state Then
                If PObjAdoRst.Fields("FldCount").Value = 0 Then
                    TableNotExist = False
                ElseIf PObjAdoRst.Fields("FldCount").Value > 0 Then
                    TableNotExist = True
                End If
            End If


        Catch ex As Exception
            WriteToLog(VB.Err.Number, VB.Err.Description, MODULE_NAME, "ResourceTableExistsSQL")

        Finally
            ' Runs whether or not the query threw, so an open recordset is always closed before
            ' returning.
            If PObjAdoRst IsNot Nothing AndAlso PObjAdoRst.State <> 0 Then PObjAdoRst.Close()
            PObjAdoRst = Nothing
        End Try
        Return TableNotExist
    End Function
    ''' <summary>
    ''' Seeds default rows. It writes 'Y' into tblTipSetting if that table is empty, and five
    ''' settings into tblCustomPropertySettings if that table is empty. Existing rows are never
    ''' changed.
    ''' </summary>
    Private Sub UpgradeSinglesResTable(ByRef pObjTargetDB As Object, ByVal stResourceName As String)
        Dim PObjAdoRst As Object = Nothing
        If VSSuiteAnalyzerDB.BackEndDatabase = BackendStorage.MSAccess Then
            PObjAdoRst = VB.CreateObject("ADODB.Recordset")
            PObjAdoRst.Open("Select * from [" & stResourceName & "tblTipSetting]", pObjTargetDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic)
        Else
            OpenRecordsetEx(pObjTargetDB, PObjAdoRst, "Select * from [" & VSSuiteAnalyzerDB.GetSQLTablesName & stResourceName & "tblTipSetting]")
        End If

        ' EOF and BOF both True means the recordset has no rows.
        If PObjAdoRst.EOF And PObjAdoRst.bof Then
            pObjTargetDB.execute("insert into [" & VSSuiteAnalyzerDB.GetSQLTablesName & stResourceName & "tblTipSetting] values ('Y')", , 128S)
        End If
        PObjAdoRst.Close()

        ' The same recordset object is opened again after the Close above. On the non-Access path,
        ' OpenRecordsetEx fills it.
        If VSSuiteAnalyzerDB.BackEndDatabase = BackendStorage.MSAccess Then
            PObjAdoRst.Open("Select * from [" & VSSuiteAnalyzerDB.GetSQLTablesName & stResourceName & "tblCustomPropertySettings]", pObjTargetDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic)
        Else
            OpenRecordsetEx(pObjTargetDB, PObjAdoRst, "Select * from [" & VSSuiteAnalyzerDB.GetSQLTablesName & stResourceName & "tblCustomPropertySettings]")
        End If

        ' The recordset is not requeried between these checks, so the test gives the same answer
        ' each time. An empty table gets all five rows, and a table with any row gets none, so the
        ' settings are seeded all or nothing.
        If PObjAdoRst.EOF And PObjAdoRst.bof Then
            pObjTargetDB.execute("insert into [" & VSSuiteAnalyzerDB.GetSQLTablesName & stResourceName & "tblCustomPropertySettings] values ('ShowActionPane','Y')", , 128S)
        End If
        If PObjAdoRst.EOF And PObjAdoRst.bof Then
            pObjTargetDB.execute("insert into [" & VSSuiteAnalyzerDB.GetSQLTablesName & stResourceName & "tblCustomPropertySettings] values ('AutoHideMode','Y')", , 128S)
        End If
        If PObjAdoRst.EOF And PObjAdoRst.bof Then
            pObjTargetDB.execute("insert into [" & VSSuiteAnalyzerDB.GetSQLTablesName & stResourceName & "tblCustomPropertySettings] values ('ActionPaneAlertMSG','Y')", , 128S)
        End If
        If PObjAdoRst.EOF And PObjAdoRst.bof Then
            pObjTargetDB.execute("insert into [" & VSSuiteAnalyzerDB.GetSQLTablesName & stResourceName & "tblCustomPropertySettings] values ('ShowConfigPane','Y')", , 128S)
        End If
        If PObjAdoRst.EOF And PObjAdoRst.bof Then
            pObjTargetDB.execute("insert into [" & VSSuiteAnalyzerDB.GetSQLTablesName & stResourceName & "tblCustomPropertySettings] values ('Startup','Y')", , 128S)
        End If
        PObjAdoRst.Close()

        PObjAdoRst = Nothing

    End Sub

    ''' <summary>
    ''' Unlike TableNotExist, this matches the exact name and returns True when the count is above
    ''' zero. With no Try, ADO errors go to the caller.
    ''' </summary>
    Private Function CheckTableExists(ByVal pObjAdoConn As Object, ByRef stResName As String) As Boolean
        Dim PObjAdoRst As Object
        Dim strSQL As String

        PObjAdoRst = Nothing
        CheckTableExists = False

        PObjAdoRst = CreateObject("ADODB.Recordset")
        strSQL = "Select count(*) as FldCount from sys.objects where name = " & Quotes(stResName)
        PObjAdoRst = pObjAdoConn.Execute(strSQL)

        If PObjAdoRst.state Then
            If PObjAdoRst.Fields("FldCount").Value = 0 Then
                CheckTableExists = False
            ElseIf PObjAdoRst.Fields("FldCount").Value > 0 Then
                CheckTableExists = True
            End If
        End If
        ' If an earlier line throws, this close is skipped.
        CloseRecordsetEx(PObjAdoRst)

    End Function


End Class
